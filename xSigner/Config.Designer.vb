<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Config
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        btnSeleccionarArchivo = New Button()
        txtRutaArchivo = New TextBox()
        btnFirmar = New Button()
        btnSeleccionarCertificado = New Button()
        txtRutaCertificado = New TextBox()
        txtPassword = New TextBox()
        btnSeleccionarDesdeAlmacen = New Button()
        txtSubjCertificado = New TextBox()
        SuspendLayout()
        ' 
        ' btnSeleccionarArchivo
        ' 
        btnSeleccionarArchivo.Location = New Point(64, 18)
        btnSeleccionarArchivo.Name = "btnSeleccionarArchivo"
        btnSeleccionarArchivo.Size = New Size(216, 41)
        btnSeleccionarArchivo.TabIndex = 0
        btnSeleccionarArchivo.Text = "Seleccionar xml / Pdf"
        btnSeleccionarArchivo.UseVisualStyleBackColor = True
        ' 
        ' txtRutaArchivo
        ' 
        txtRutaArchivo.Location = New Point(303, 28)
        txtRutaArchivo.Name = "txtRutaArchivo"
        txtRutaArchivo.Size = New Size(451, 23)
        txtRutaArchivo.TabIndex = 1
        ' 
        ' btnFirmar
        ' 
        btnFirmar.Location = New Point(532, 347)
        btnFirmar.Name = "btnFirmar"
        btnFirmar.Size = New Size(222, 62)
        btnFirmar.TabIndex = 2
        btnFirmar.Text = "Firmar .. !"
        btnFirmar.UseVisualStyleBackColor = True
        ' 
        ' btnSeleccionarCertificado
        ' 
        btnSeleccionarCertificado.Location = New Point(64, 65)
        btnSeleccionarCertificado.Name = "btnSeleccionarCertificado"
        btnSeleccionarCertificado.Size = New Size(216, 42)
        btnSeleccionarCertificado.TabIndex = 2
        btnSeleccionarCertificado.Text = "Seleccionar pfx  / Password"
        btnSeleccionarCertificado.UseVisualStyleBackColor = True
        ' 
        ' txtRutaCertificado
        ' 
        txtRutaCertificado.Location = New Point(300, 76)
        txtRutaCertificado.Name = "txtRutaCertificado"
        txtRutaCertificado.Size = New Size(224, 23)
        txtRutaCertificado.TabIndex = 3
        ' 
        ' txtPassword
        ' 
        txtPassword.Location = New Point(530, 76)
        txtPassword.Name = "txtPassword"
        txtPassword.PasswordChar = "*"c
        txtPassword.Size = New Size(224, 23)
        txtPassword.TabIndex = 4
        ' 
        ' btnSeleccionarDesdeAlmacen
        ' 
        btnSeleccionarDesdeAlmacen.Location = New Point(64, 113)
        btnSeleccionarDesdeAlmacen.Name = "btnSeleccionarDesdeAlmacen"
        btnSeleccionarDesdeAlmacen.Size = New Size(216, 42)
        btnSeleccionarDesdeAlmacen.TabIndex = 5
        btnSeleccionarDesdeAlmacen.Text = "Seleccionar de almacén"
        btnSeleccionarDesdeAlmacen.UseVisualStyleBackColor = True
        ' 
        ' txtSubjCertificado
        ' 
        txtSubjCertificado.Location = New Point(300, 124)
        txtSubjCertificado.Name = "txtSubjCertificado"
        txtSubjCertificado.Size = New Size(454, 23)
        txtSubjCertificado.TabIndex = 7
        ' 
        ' Config
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Controls.Add(txtSubjCertificado)
        Controls.Add(btnSeleccionarDesdeAlmacen)
        Controls.Add(txtPassword)
        Controls.Add(txtRutaCertificado)
        Controls.Add(btnSeleccionarCertificado)
        Controls.Add(btnFirmar)
        Controls.Add(txtRutaArchivo)
        Controls.Add(btnSeleccionarArchivo)
        Name = "Config"
        Text = "Configuraciones"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents btnSeleccionarArchivo As Button
    Friend WithEvents txtRutaArchivo As TextBox
    Friend WithEvents btnFirmar As Button
    Friend WithEvents btnSeleccionarCertificado As Button
    Friend WithEvents txtRutaCertificado As TextBox
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents btnSeleccionarDesdeAlmacen As Button
    Friend WithEvents txtSubjCertificado As TextBox
End Class
