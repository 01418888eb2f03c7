' Stand-in for Windows' certificate selection dialog (X509Certificate2UI of System.Security), which
' Mono does not implement: a small modal WinForms dialog with the title, the message, the
' certificates (CN and expiry date), Aceptar and Cancelar. Compiled into xSigner only.
Imports System.Windows.Forms

Namespace Global.System.Security.Cryptography.X509Certificates
    Friend NotInheritable Class X509Certificate2UI
        ''' <summary>The chosen certificates; an empty collection on Cancelar.</summary>
        Public Shared Function SelectFromCollection(ByVal certificates As X509Certificate2Collection, ByVal title As String, ByVal message As String, ByVal selectionFlag As X509SelectionFlag) As X509Certificate2Collection
            Dim elegidos As New X509Certificate2Collection()
            Using dlg As New Form With {.Text = title, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent,
                                         .ClientSize = New Drawing.Size(420, 250), .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False}
                Dim lista As New ListBox With {.Left = 10, .Top = 35, .Width = 400, .Height = 170,
                                               .SelectionMode = If(selectionFlag = X509SelectionFlag.MultiSelection, SelectionMode.MultiExtended, SelectionMode.One)}
                For Each c In certificates
                    lista.Items.Add(c.GetNameInfo(X509NameType.SimpleName, False) & "  (caduca " & c.NotAfter.ToShortDateString() & ")")
                Next
                If lista.Items.Count > 0 Then lista.SelectedIndex = 0
                Dim aceptar As New Button With {.Text = "Aceptar", .DialogResult = DialogResult.OK, .Left = 250, .Top = 215}
                Dim cancelar As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Left = 335, .Top = 215}
                dlg.Controls.AddRange({New Label With {.Text = message, .Left = 10, .Top = 10, .Width = 400}, lista, aceptar, cancelar})
                dlg.AcceptButton = aceptar
                dlg.CancelButton = cancelar
                If dlg.ShowDialog() = DialogResult.OK Then
                    For Each i As Integer In lista.SelectedIndices
                        elegidos.Add(certificates(i))
                    Next
                End If
            End Using
            Return elegidos
        End Function
    End Class
End Namespace
