Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports Microsoft.Win32
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports Org.BouncyCastle.Security
Imports System.Xml
Imports iTextSharp.text.pdf.security

''' <summary>
''' Settings are read again from HKEY_CURRENT_USER on every call. Results and errors are written
''' to the console; a signing error is also thrown to the caller.
''' </summary>
Public Class FirmaDigitalLib
    ' Rutas del registro
    Private baseRegistryPath As String = "SOFTWARE\Bralario Software\Global\Configuracion\Sesion\eFac"
    Private certKey As String = "Cert"
    Private passKey As String = "Pass"
    Private UseStorekey As String = "UsarAlmacen"
    Private SubjectFilterKey As String = "CN"


    Private UseStore As String = "0"

    ' Certificado seleccionado
    Private certSeleccionado As X509Certificate2

#Region "Pruebas Firma"

    ''' <summary>
    ''' A failure is printed; an error while signing is thrown again. The output is saved beside the
    ''' input and any existing copy is overwritten, e.g. C:\f\inv.pdf gives C:\f\inv_signed.pdf.
    ''' </summary>
    Public Sub FirmarArchivo(archivoPath As String)
        Try
            ' Leer las claves del registro
            Dim cert As String = String.Empty
            Dim pass As String = String.Empty
            Dim registrySubjectFilterValue As String = String.Empty

            ' The registry is read before the file is checked, so a missing key stops the call
            ' even for a valid file.
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(baseRegistryPath)
                If key IsNot Nothing Then
                    cert = key.GetValue(certKey, String.Empty).ToString()
                    ' xSigner keeps the password encrypted (DPAPI); a plain text value is read as it is.
                    Dim valorPass = key.GetValue(passKey, String.Empty)
                    pass = If(TypeOf valorPass Is Byte(), DescifrarDatos(valorPass), valorPass.ToString())
                    registrySubjectFilterValue = key.GetValue(SubjectFilterKey, String.Empty).ToString()
                    ' Only the exact text "1" selects the store. Any other value, or a missing
                    ' value, means the certificate file is used.
                    UseStore = (key.GetValue(UseStorekey, "0").ToString = "1")
                Else
                    Console.WriteLine("La clave del registro no existe.")
                    Exit Sub
                End If
            End Using

            ' Validar archivo
            If String.IsNullOrEmpty(archivoPath) OrElse Not File.Exists(archivoPath) Then
                Console.WriteLine("Error: Archivo no válido")
                Exit Sub
            End If

            ' Obtener el certificado
            Dim certificado As X509Certificate2 = Nothing
            If UseStore Then
                ' Buscar en el almacén de certificados
                Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
                store.Open(OpenFlags.ReadOnly)

                ' Obtener certificados válidos que cumplan la fecha
                Dim validCertificates = store.Certificates.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                store.Close()

                ' Filtrar por el Subject con el patrón esperado
                For Each possibleCert As X509Certificate2 In validCertificates
                    ' Extraer CN del Subject
                    Dim subjectCN As String = GetCNFromSubject(possibleCert.Subject)

                    Console.WriteLine("CN encontrado: " & subjectCN)

                    ' With an empty filter, the first time-valid certificate in store order is
                    ' taken. The find above checks dates only, so this certificate may have no
                    ' private key and an untrusted chain.
                    If String.IsNullOrEmpty(registrySubjectFilterValue) OrElse subjectCN.Equals(registrySubjectFilterValue, StringComparison.OrdinalIgnoreCase) Then
                        certificado = possibleCert
                        Console.WriteLine("Certificado seleccionado automáticamente (CN): " & subjectCN)
                        Exit For
                    End If
                Next

                ' Verificar si se encontró un certificado
                If certificado Is Nothing Then
                    Console.WriteLine("No se encontró ningún certificado válido que cumpla el filtro (CN): '" & registrySubjectFilterValue & "'.")
                    Exit Sub
                End If
            Else
                ' Cargar desde archivo físico
                If File.Exists(cert) Then
                    ' If the path in the registry does not exist, certificado stays Nothing and
                    ' the check below stops the call. Pass is an empty string when its registry
                    ' value is missing.
                    certificado = New X509Certificate2(cert, pass, X509KeyStorageFlags.MachineKeySet)
                End If
            End If

            If certificado Is Nothing Then
                Console.WriteLine("No se pudo obtener un certificado válido.")
                Exit Sub
            End If

            ' Firmar archivo
            If archivoPath.ToLower.EndsWith(".xml") Then
                Dim xmlDoc As New XmlDocument()
                ' Whitespace is part of the canonical form, so keeping it makes the saved file
                ' match the bytes that were digested.
                xmlDoc.PreserveWhitespace = True

                ' Cargar el archivo XML
                xmlDoc.Load(archivoPath)

                ' Firmar el documento
                Dim signedXmlDoc As XmlDocument = FirmarXML(xmlDoc, certificado)

                ' Guardar el archivo
                signedXmlDoc.Save(Path.Combine(Path.GetDirectoryName(archivoPath), Path.GetFileNameWithoutExtension(archivoPath) & "_signed.xml"))

                Console.WriteLine("Archivo XML firmado.")
            ElseIf archivoPath.ToLower.EndsWith(".pdf") Then
                ' Definir la ruta del archivo PDF firmado
                Dim outputPdf As String = Path.Combine(Path.GetDirectoryName(archivoPath), Path.GetFileNameWithoutExtension(archivoPath) & "_signed.pdf")

                ' Firmar el PDF con el certificado obtenido
                FirmarPDF(archivoPath, outputPdf, certificado)

                Console.WriteLine("Archivo PDF firmado.")
            Else
                Console.WriteLine("Tipo de archivo no soportado.")
            End If

        Catch ex As Exception
            Console.WriteLine("Error al firmar: " & ex.Message)
            Throw
        End Try
    End Sub

    ' Método para extraer el CN del Subject
    Private Function GetCNFromSubject(subject As String) As String
        ' Dividir el Subject por comas y buscar el valor que empieza con "CN="
        Dim subjectParts As String() = subject.Split(","c)
        For Each part As String In subjectParts
            If part.Trim().StartsWith("CN=", StringComparison.OrdinalIgnoreCase) Then
                Return part.Trim().Substring(3).Trim() ' Extraer el CN
            End If
        Next
        ' Without a CN, the whole subject is compared with the filter.
        Return subject ' Si no encuentra "CN=", devolver el Subject completo
    End Function

    Private Function FirmarXML(xmlDoc As XmlDocument, cert As X509Certificate2) As XmlDocument
        ' Crear el objeto SignedXml
        Dim xmlFirmado As New SignedXml(xmlDoc)
        xmlFirmado.SigningKey = cert.PrivateKey

        ' Crear la referencia
        Dim referencia As New Reference()
        ' An empty URI signs the whole document. The enveloped transform leaves the Signature
        ' element out of the digest, so appending it afterwards keeps the digest valid.
        referencia.Uri = "" ' Referenciar todo el documento

        ' Aplicar transformaciones
        referencia.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        referencia.AddTransform(New XmlDsigC14NTransform())

        xmlFirmado.AddReference(referencia) ' Añadir la referencia después de las transformaciones

        ' Crear KeyInfo para incluir el certificado
        Dim infoClave As New KeyInfo()
        infoClave.AddClause(New KeyInfoX509Data(cert))
        xmlFirmado.KeyInfo = infoClave

        ' Firmar el documento
        xmlFirmado.ComputeSignature()

        ' Obtener el nodo de la firma
        Dim xmlDigitalSignature As XmlElement = xmlFirmado.GetXml()

        ' Añadir la firma al documento XML
        xmlDoc.DocumentElement.AppendChild(xmlDoc.ImportNode(xmlDigitalSignature, True))

        ' This is the same instance that was passed in, with the signature added as the last child
        ' of the root.
        Return xmlDoc
    End Function

    ''' <summary>
    ''' The stamper is in append mode, so the original revision is kept and the signature is added
    ''' as an incremental update.
    ''' </summary>
    Private Sub FirmarPDF(inputPdf As String, outputPdf As String, cert As X509Certificate2)
        Try
            ' Crear el PdfReader
            Using reader As New PdfReader(inputPdf)
                ' Crear el archivo de salida
                Using fs As New FileStream(outputPdf, FileMode.Create, FileAccess.Write, FileShare.None)
                    ' Crear el PdfStamper
                    Dim stamper = PdfStamper.CreateSignature(reader, fs, ControlChars.NullChar, Nothing, True)

                    ' Configurar la apariencia de la firma
                    Dim appearance As PdfSignatureAppearance = stamper.SignatureAppearance
                    ' Points from the lower-left corner: a 200 by 40 box near the bottom of the
                    ' last page.
                    appearance.SetVisibleSignature(New Rectangle(50, 10, 250, 50), reader.NumberOfPages, "Firma")
                    appearance.SignDate = DateTime.Now
                    appearance.Reason = "Firma Digital"
                    appearance.Location = "España"

                    ' Obtener la clave privada
                    Dim claveRsa As RSA = cert.GetRSAPrivateKey()
                    ' Nothing is returned for non-RSA keys and for certificates without a private
                    ' key. CNG and CryptoAPI keys both sign.
                    If claveRsa Is Nothing Then
                        Throw New CryptographicException("La clave privada no es RSA.")
                    End If

                    ' Crear el firmante externo
                    Dim signature As IExternalSignature = New RSACngSignature(claveRsa, "SHA256")

                    ' Crear la cadena de certificados
                    Dim chain As IList(Of Org.BouncyCastle.X509.X509Certificate) = New List(Of Org.BouncyCastle.X509.X509Certificate) From {
                        DotNetUtilities.FromX509Certificate(cert)
                    }

                    ' Firmar el PDF
                    MakeSignature.SignDetached(appearance, signature, chain, Nothing, Nothing, Nothing, 0, CryptoStandard.CMS)
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine("Error al firmar el PDF: " & ex.Message)
            ' The output of a failed signing is empty or broken.
            File.Delete(outputPdf)
            Throw
        End Try
    End Sub


    ' Cifrar datos
    Private Function CifrarDatos(datos As String) As Byte()
        Dim datosBytes As Byte() = Encoding.UTF8.GetBytes(datos)
        ' DPAPI with CurrentUser means only the same Windows user can decrypt the data.
        Return ProtectedData.Protect(datosBytes, Nothing, DataProtectionScope.CurrentUser)
    End Function

    ' Descifrar datos
    Private Function DescifrarDatos(datosCifrados As Byte()) As String
        Dim datosDescifrados As Byte() = ProtectedData.Unprotect(datosCifrados, Nothing, DataProtectionScope.CurrentUser)
        Return Encoding.UTF8.GetString(datosDescifrados)
    End Function

#End Region

End Class


' Se crea un firmante externo para la clave RSA (CNG o CryptoAPI)
Public Class RSACngSignature
    Implements IExternalSignature

    Private ReadOnly claveRsa As RSA
    Private ReadOnly hashAlgorithm As String

    Public Sub New(rsa As RSA, hashAlgorithm As String)
        claveRsa = rsa
        Me.hashAlgorithm = hashAlgorithm
    End Sub

    ''' <summary>
    ''' iText records and digests with this name, and Sign always hashes with SHA-256, so the two
    ''' must agree.
    ''' </summary>
    Public Function GetHashAlgorithm() As String Implements IExternalSignature.GetHashAlgorithm
        Return hashAlgorithm
    End Function

    Public Function GetEncryptionAlgorithm() As String Implements IExternalSignature.GetEncryptionAlgorithm
        Return "RSA"
    End Function

    ''' <summary>
    ''' SignData hashes the message itself and signs with PKCS#1 v1.5 padding.
    ''' </summary>
    Public Function Sign(message As Byte()) As Byte() Implements IExternalSignature.Sign
        Return claveRsa.SignData(message, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
    End Function
End Class
