Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports FirmaDigitalLib
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml


''' <summary>
''' Configuration form where the user picks a file to sign and a certificate. It saves the
''' certificate path, password and CN under the current user's registry and starts signing through
''' FirmaDigitalLib.
''' </summary>
Public Class Config
    ''' <summary>
    ''' Path under HKEY_CURRENT_USER; GuardarConfiguracion writes to it and Config_Load reads from
    ''' it, so both must use this same path.
    ''' </summary>
    Private baseRegistryPath As String = "SOFTWARE\Bralario Software\Global\Configuracion\Sesion\eFac"
    ''' <summary>
    ''' GuardarConfiguracion writes the value names "Cert", "Pass" and "CN" as literals rather than
    ''' through these fields, so renaming a field's value alone would stop Config_Load from finding
    ''' what was saved.
    ''' </summary>
    Private certKey As String = "Cert"
    Private passKey As String = "Pass"
    Private SubjectFilterKey As String = "CN"
    ''' <summary>
    ''' Set only by the store picker; of this certificate, only the CN text reaches
    ''' txtSubjCertificado and, on signing, the registry.
    ''' </summary>
    Private certSeleccionado As X509Certificate2
    Private Sub btnSeleccionarArchivo_Click(sender As Object, e As EventArgs) Handles btnSeleccionarArchivo.Click
        ' Abre un cuadro de diálogo para seleccionar archivos XML o PDF
        Dim openFileDialog As New OpenFileDialog With {
            .Filter = "Archivos XML y PDF|*.xml;*.pdf",
            .Title = "Seleccionar Archivo a Firmar"
        }

        If openFileDialog.ShowDialog() = DialogResult.OK Then
            txtRutaArchivo.Text = openFileDialog.FileName
        End If
    End Sub

    Private Sub btnSeleccionarCertificado_Click(sender As Object, e As EventArgs) Handles btnSeleccionarCertificado.Click
        ' Abre un cuadro de diálogo para seleccionar un certificado digital (archivo .pfx)
        Dim openFileDialog As New OpenFileDialog With {
            .Filter = "Archivos PFX|*.pfx",
            .Title = "Seleccionar Certificado Digital"
        }

        If openFileDialog.ShowDialog() = DialogResult.OK Then
            txtRutaCertificado.Text = openFileDialog.FileName
        End If

    End Sub

    Private Sub btnSeleccionarDesdeAlmacen_Click(sender As Object, e As EventArgs) Handles btnSeleccionarDesdeAlmacen.Click
        ' Abre el cuadro de diálogo para seleccionar un certificado del almacén del sistema
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)

        ' With SingleSelection the collection holds at most one certificate; cancelling returns an
        ' empty collection, so the earlier selection and CN text stay unchanged.
        Dim certSelected As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(store.Certificates, "Seleccione un certificado", "Seleccione un certificado para firmar", X509SelectionFlag.SingleSelection)

        store.Close()

        If certSelected.Count > 0 Then
            certSeleccionado = certSelected(0) ' Guarda el certificado seleccionado
            txtSubjCertificado.Text = GetCNFromSubject(certSeleccionado.Subject)
        End If
    End Sub

    ''' <summary>
    ''' Splits on commas and returns the first part starting with "CN=", trimmed; e.g. "CN=Example
    ''' Signer, O=Org, C=MX" gives "Example Signer", while a subject with no CN part is returned
    ''' whole.
    ''' </summary>
    Private Function GetCNFromSubject(ByVal subject As String) As String
        ' Obtiene el valor de Common Name (CN) del Subject del certificado
        Dim subjectsParts() As String = subject.Split(","c)
        For Each part In subjectsParts
            If part.Trim().StartsWith("CN=", StringComparison.OrdinalIgnoreCase) Then
                Return part.Trim().Substring(3).Trim()
            End If
        Next
        Return subject ' Devuelve el sujeto completo si no se encuentra el CN
    End Function


    Private Sub btnFirmar_Click(sender As Object, e As EventArgs) Handles btnFirmar.Click
        ' Captura la ruta del archivo y procesa la firma
        Dim archivoPath = txtRutaArchivo.Text
        ProcesarFirma(archivoPath)
    End Sub

    ''' <summary>
    ''' Only the file path is checked here; the certificate path, password and CN are saved exactly
    ''' as typed, even when empty.
    ''' </summary>
    Private Sub ProcesarFirma(ByVal archivoPath As String)
        Try
            Dim certificadoPath = txtRutaCertificado.Text
            Dim certificadoPassword = txtPassword.Text
            Dim certificadoSubject = txtSubjCertificado.Text

            ' Verifica que la ruta del archivo esté seleccionada
            If String.IsNullOrEmpty(archivoPath) OrElse Not File.Exists(archivoPath) Then
                MessageBox.Show("Error: Selecciona un archivo válido")
                Return
            Else

                ' Settings are written before FirmarArchivo runs, so they persist even when
                ' signing then throws and the error message is shown.
                GuardarConfiguracion(certificadoPath, certificadoPassword, certificadoSubject)

                Dim firma As New FirmaDigitalLib.FirmaDigitalLib()
                firma.FirmarArchivo(archivoPath)


            End If

        Catch ex As Exception
            MessageBox.Show("Error al firmar archivo: " & ex.Message)
        End Try
    End Sub


    Private Sub GuardarConfiguracion(ByVal certificadoPath As String, ByVal certificadoPassword As String, ByVal certificadoSubject As String)
        Try
            ' CreateSubKey opens the key if it exists or creates it, so the first save also works
            ' on a machine where the key is absent.
            Using registryKey As RegistryKey = Registry.CurrentUser.CreateSubKey(baseRegistryPath)
                registryKey.SetValue("Cert", certificadoPath, RegistryValueKind.String)
                ' DPAPI: only the same user can read the password back.
                registryKey.SetValue("Pass", ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(certificadoPassword), Nothing, DataProtectionScope.CurrentUser), RegistryValueKind.Binary)
                registryKey.SetValue("CN", certificadoSubject, RegistryValueKind.String)
            End Using
        Catch ex As Exception
            ' A failed save is only written to the console, so ProcesarFirma goes on to sign
            ' without any message to the user.
            Console.WriteLine("Error al guardar la configuración: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adapter letting iTextSharp sign through an RSACng key: iTextSharp asks for the hash and
    ''' encryption algorithm names and hands over the bytes to sign.
    ''' </summary>
    Public Class RSACngSignature
        Implements iTextSharp.text.pdf.security.IExternalSignature

        Private ReadOnly rsaCng As RSACng
        Private ReadOnly hashAlgorithm As String

        Public Sub New(ByVal rsa As RSACng, ByVal hashAlgorithm As String)
            Me.rsaCng = rsa
            Me.hashAlgorithm = hashAlgorithm
        End Sub

        Public Function GetHashAlgorithm() As String Implements iTextSharp.text.pdf.security.IExternalSignature.GetHashAlgorithm
            Return Me.hashAlgorithm
        End Function

        Public Function GetEncryptionAlgorithm() As String Implements iTextSharp.text.pdf.security.IExternalSignature.GetEncryptionAlgorithm
            Return "RSA"
        End Function

        ''' <summary>
        ''' SignData hashes the message with SHA-256 and applies PKCS#1 v1.5 padding, returning the
        ''' raw RSA signature bytes.
        ''' </summary>
        Public Function Sign(ByVal message As Byte()) As Byte() Implements iTextSharp.text.pdf.security.IExternalSignature.Sign
            Return Me.rsaCng.SignData(message, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
        End Function
    End Class

    Private Sub Config_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = My.Application.Info.Title & " - Configuración"

        ' Leer la clave del registro

        Try
            ' OpenSubKey returns Nothing when the key was never saved, which is handled below
            ' rather than thrown.
            Using registryKey As RegistryKey = Registry.CurrentUser.OpenSubKey(baseRegistryPath)
                If registryKey IsNot Nothing Then

                    ' A missing value yields the String.Empty default, so the text box keeps its
                    ' designer value and only a console message is written.
                    Dim certPath As String = registryKey.GetValue(certKey, String.Empty).ToString()
                    If Not String.IsNullOrEmpty(certPath) Then
                        txtRutaCertificado.Text = certPath
                    Else
                        Console.WriteLine("No se encontró la ruta del certificado en el Registro.")
                    End If


                    Dim valorPass = registryKey.GetValue(passKey, String.Empty)
                    ' A binary value is DPAPI data written by GuardarConfiguracion and is
                    ' decrypted back to UTF-8 text; a string value is used as it is.
                    Dim certPass As String = If(TypeOf valorPass Is Byte(), System.Text.Encoding.UTF8.GetString(ProtectedData.Unprotect(valorPass, Nothing, DataProtectionScope.CurrentUser)), valorPass.ToString())
                    If Not String.IsNullOrEmpty(certPass) Then
                        txtPassword.Text = certPass
                    Else
                        Console.WriteLine("No se encontró la contraseña del certificado en el Registro.")
                    End If

                    Dim certSubj As String = registryKey.GetValue(SubjectFilterKey, String.Empty).ToString()
                    If Not String.IsNullOrEmpty(certSubj) Then
                        txtSubjCertificado.Text = certSubj
                    Else
                        Console.WriteLine("No se encontró el CN del certificado en el Registro.")
                    End If

                Else
                    Console.WriteLine("La clave especificada no existe en el Registro.")
                End If
            End Using
        Catch ex As Exception
            ' Any exception, such as Unprotect failing on data protected by another user, skips
            ' every value not yet loaded, including the CN when the password fails.
            Console.WriteLine("Error al acceder al Registro: " & ex.Message)
        End Try


    End Sub
End Class
