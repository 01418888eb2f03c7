Namespace My
    ' The start of a WindowsForms application: Config is the main form.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = My.Forms.Config
        End Sub
    End Class
End Namespace
