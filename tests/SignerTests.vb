Imports System.Diagnostics
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Windows.Forms
Imports System.Xml
Imports Microsoft.Win32

''' <summary>
''' xSigner's Config form and FirmaDigitalLib, in process (the run has its own HOME, so the
''' registry and Mono's certificate store are the run's). The test certificate is made by
''' openssl in a temp folder; no key file is kept in the repository.
''' </summary>
Public Class SignerTests
    ''' <summary>
    ''' Registry key under the current user that the Config form and FirmaDigitalLib both read.
    ''' Registro deletes and rewrites it, so a test only sees the values it wrote itself.
    ''' </summary>
    Private Const RutaEFac As String = "SOFTWARE\Bralario Software\Global\Configuracion\Sesion\eFac"
    ''' <summary>
    ''' Password of the PFX that CrearCertificado writes. certmgr uses it to import the PFX, and the
    ''' tests that sign with the file pass it to the form.
    ''' </summary>
    Private Const Clave As String = "clave"
    ''' <summary>
    ''' Subject CN of the test certificate. Tests pass it as the CN filter, search the store picker
    ''' for it and look for it in printed output.
    ''' </summary>
    Private Const CN As String = "Prueba xSigner"

    ''' <summary>
    ''' The certificate is made on first use and then shared by every test in the class. Value is
    ''' the path of the PFX file.
    ''' </summary>
    Private Shared ReadOnly Certificado As New Lazy(Of String)(AddressOf CrearCertificado)
    ''' <summary>
    ''' Imports that same PFX into the run's My store, at most once. Ejecutar asserts a zero exit
    ''' code, so a failed import fails the test that first reads Value. The store tests check the
    ''' returned certmgr output for one added certificate.
    ''' </summary>
    Private Shared ReadOnly EnAlmacen As New Lazy(Of String)(Function() Ejecutar("certmgr", "-add -c -p " & Clave & " My """ & Certificado.Value & """"))

    ' openssl 3 writes AES PFX files by default; Mono's PKCS#12 reader needs 3DES and SHA1.
    ' Mono's store drops the private key of a key whose D or CRT values are shorter than full
    ' length (their padded form starts with a zero byte; about one key in twenty): such a key is
    ' made again.
    Private Shared Function CrearCertificado() As String
        ' A fresh folder per run, so the fixed names key.pem, cert.pem and cert.pfx can't meet
        ' files from another run.
        Dim dir = Path.Combine(Path.GetTempPath(), "firma_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim p As Security.Cryptography.RSAParameters
        ' Every pass overwrites the three files in the same folder, so the returned path names the
        ' key that was accepted last.
        Do
            Ejecutar("openssl", "req -x509 -newkey rsa:2048 -nodes -days 30 -subj ""/CN=" & CN & """ -keyout key.pem -out cert.pem", dir)
            Ejecutar("openssl", "pkcs12 -export -inkey key.pem -in cert.pem -out cert.pfx -passout pass:" & Clave &
                     " -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1", dir)
            ' The PFX is loaded as exportable only to read its private RSA values.
            ' ExportParameters(True) gives big-endian byte arrays, so a first byte of zero marks a
            ' value shorter than full length.
            p = CType(New X509Certificate2(Path.Combine(dir, "cert.pfx"), Clave, X509KeyStorageFlags.Exportable).PrivateKey, Security.Cryptography.RSA).ExportParameters(True)
        Loop Until {p.D, p.DP, p.DQ, p.InverseQ}.All(Function(b) b(0) <> 0)
        ' Only the PEM key is removed. cert.pem stays because Verificar loads the public
        ' certificate from it, beside the PFX.
        File.Delete(Path.Combine(dir, "key.pem"))
        Return Path.Combine(dir, "cert.pfx")
    End Function

    ''' <summary>
    ''' A nonzero exit code fails the test, and the message carries the command line, stdout and
    ''' stderr. Only stdout is returned.
    ''' </summary>
    Private Shared Function Ejecutar(ByVal exe As String, ByVal args As String, Optional ByVal dir As String = Nothing) As String
        Dim psi As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        If dir IsNot Nothing Then psi.WorkingDirectory = dir
        Using p = Process.Start(psi)
            ' stderr is drained asynchronously while stdout is read to the end. A tool that fills
            ' one pipe then can't stall while this side waits on the other.
            Dim err = p.StandardError.ReadToEndAsync()
            Dim out = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.True(p.ExitCode = 0, exe & " " & args & ": " & out & err.Result)
            Return out
        End Using
    End Function

    ''' <summary>Copies a file of tests/data into a fresh temp folder, where its signed copy goes.</summary>
    Private Shared Function Copia(ByVal nombre As String) As String
        ' Each copy gets its own folder. After signing, the only other file there is the signed
        ' copy, and the tests count files in the folder on that basis.
        Dim dir = Path.Combine(Path.GetTempPath(), "firmar_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim destino = Path.Combine(dir, nombre)
        ' DataFile resolves the name in the data folder copied beside the test assembly.
        File.Copy(DataFile(nombre), destino)
        Return destino
    End Function

    ''' <summary>
    ''' DeleteSubKeyTree with False raises no error if the key is absent. Passing Nothing leaves the
    ''' key missing altogether, the case the form and the library report as a missing registry key.
    ''' Each value is written as a string.
    ''' </summary>
    Private Shared Sub Registro(ByVal valores As Dictionary(Of String, String))
        Registry.CurrentUser.DeleteSubKeyTree(RutaEFac, False)
        If valores Is Nothing Then Return
        Using key = Registry.CurrentUser.CreateSubKey(RutaEFac)
            For Each kv In valores
                key.SetValue(kv.Key, kv.Value)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Captures what is written to Console.Out while the action runs. Finally restores the previous
    ''' writer even if the action throws, but then the captured text is lost, because Return is
    ''' never reached.
    ''' </summary>
    Private Shared Function Consola(ByVal accion As Action) As String
        Dim anterior = Console.Out
        Dim sw As New StringWriter()
        Console.SetOut(sw)
        Try
            accion()
        Finally
            Console.SetOut(anterior)
        End Try
        Return sw.ToString()
    End Function

    ''' <summary>Opens the Config form (its Load reads the registry), runs the action on it, closes it.</summary>
    Private Shared Function ConVentana(ByVal accion As Action(Of Form)) As String
        ' Show followed by DoEvents lets Load run and fill the fields from the registry before the
        ' action reads or sets them. Load, the action and Close all run inside Consola, so their
        ' output is all captured. Using disposes the form even if the action throws.
        Return Consola(Sub()
                           Using f As Form = New xSigner.Config()
                               f.Show()
                               Application.DoEvents()
                               accion(f)
                               f.Close()
                           End Using
                       End Sub)
    End Function

    ''' <summary>
    ''' Controls(nombre) looks only at the form's own top-level controls, matched by Name.
    ''' </summary>
    Private Shared Function Campo(ByVal f As Form, ByVal nombre As String) As Control
        Return f.Controls(nombre)
    End Function

    ''' <summary>
    ''' PerformClick raises the button's Click handler synchronously. So when Firmar returns, the
    ''' signing attempt and any message boxes it showed are over.
    ''' </summary>
    Private Shared Sub Firmar(ByVal f As Form, ByVal archivo As String, ByVal cert As String, ByVal pass As String, ByVal subj As String)
        Campo(f, "txtRutaArchivo").Text = archivo
        Campo(f, "txtRutaCertificado").Text = cert
        Campo(f, "txtPassword").Text = pass
        Campo(f, "txtSubjCertificado").Text = subj
        CType(Campo(f, "btnFirmar"), Button).PerformClick()
    End Sub

    ''' <summary>Runs the action and returns the texts of the message boxes it showed, each closed with OK.</summary>
    Private Shared Function Avisos(ByVal accion As Action) As List(Of String)
        ' A Windows Forms timer ticks on the UI thread. A message box's modal loop keeps pumping
        ' messages, so ticks still fire while a box is open. Each tick reads the text of every
        ' open box from its non-public field and closes it, which ends that box as if OK had been
        ' pressed. Texts are added in the order the boxes were seen.
        Dim textos As New List(Of String)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               ' ToList takes a snapshot first, because closing a box changes
                               ' Application.OpenForms during the loop.
                               For Each caja In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.GetType().Name = "MessageBoxForm").ToList()
                                   textos.Add(CStr(caja.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(caja)))
                                   caja.Close()
                               Next
                           End Sub
        t.Start()
        accion()
        ' Disposing the timer after the action keeps it from closing forms in later code.
        t.Dispose()
        Return textos
    End Function

    ''' <summary>
    ''' The signed copy sits beside the original, named with "_signed.xml". For example,
    ''' dir/para_firmar.xml gives dir/para_firmar_signed.xml. The PDF test swaps the extension for
    ''' .pdf.
    ''' </summary>
    Private Shared Function Firmado(ByVal archivo As String) As String
        Return Path.Combine(Path.GetDirectoryName(archivo), Path.GetFileNameWithoutExtension(archivo) & "_signed.xml")
    End Function

    ''' <summary>The signed XML verifies against the test certificate, with RSA-SHA256 and the certificate in KeyInfo.</summary>
    Private Shared Sub Verificar(ByVal firmadoPath As String)
        ' Whitespace is part of the signed content. Dropping it on load would change the digest
        ' and make CheckSignature fail.
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.Load(firmadoPath)
        ' Exactly one ds:Signature, as a direct child of the root element: an enveloped signature.
        Dim firmas = doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
        Assert.Equal(1, firmas.Count)
        Assert.Same(doc.DocumentElement, firmas(0).ParentNode)
        Dim sx As New SignedXml(doc)
        sx.LoadXml(CType(firmas(0), XmlElement))
        Dim cert As New X509Certificate2(Path.Combine(Path.GetDirectoryName(Certificado.Value), "cert.pem"))
        ' True means only the signature value is checked, with this certificate's public key. No
        ' chain is built for the self-signed certificate.
        Assert.True(sx.CheckSignature(cert, True))
        Assert.Equal("http://www.w3.org/2001/04/xmldsig-more#rsa-sha256", sx.SignatureMethod)
        ' KeyInfo must hold exactly one X509Data element, and its first certificate must match the
        ' test certificate by thumbprint.
        Dim x509 = sx.KeyInfo.OfType(Of KeyInfoX509Data)().Single()
        Assert.Equal(cert.Thumbprint, CType(x509.Certificates(0), X509Certificate2).Thumbprint)
    End Sub

    <Fact>
    Public Sub Abrir_LlenaCamposDelRegistro_YAvisaDeLosQueFaltan()
        ' Three registry states are checked in turn. The first has all three values, so the fields
        ' show them and nothing is printed.
        Registro(New Dictionary(Of String, String) From {{"Cert", "/tmp/uno.pfx"}, {"Pass", "secreta"}, {"CN", CN}})
        Dim leidos As String() = Nothing
        ' The lambda copies the texts while the form is still open, before ConVentana closes it.
        Dim salida = ConVentana(Sub(f) leidos = {Campo(f, "txtRutaCertificado").Text, Campo(f, "txtPassword").Text, Campo(f, "txtSubjCertificado").Text})
        Assert.Equal({"/tmp/uno.pfx", "secreta", CN}, leidos)
        Assert.Equal("", salida.Trim())

        ' With only Cert present, the password and CN fields stay empty and one message is printed
        ' for each missing value.
        Registro(New Dictionary(Of String, String) From {{"Cert", "/tmp/uno.pfx"}})
        salida = ConVentana(Sub(f) leidos = {Campo(f, "txtPassword").Text, Campo(f, "txtSubjCertificado").Text})
        Assert.Equal({"", ""}, leidos)
        Assert.Contains("No se encontró la contraseña del certificado en el Registro.", salida)
        Assert.Contains("No se encontró el CN del certificado en el Registro.", salida)

        ' With no key at all, Load prints the missing-key message. The action does nothing.
        Registro(Nothing)
        Assert.Contains("La clave especificada no existe en el Registro.", ConVentana(Sub(f)
                                                                                     End Sub))
    End Sub

    <Fact>
    Public Sub Firmar_ConPfx_GuardaLosCamposYFirmaElXml()
        ' The registry starts empty, so every value read afterwards was saved by the click.
        Registro(Nothing)
        Dim xml = Copia("para_firmar.xml")
        Dim salida = ConVentana(Sub(f) Firmar(f, xml, Certificado.Value, Clave, CN))
        Assert.Contains("Archivo XML firmado.", salida)
        Using key = Registry.CurrentUser.OpenSubKey(RutaEFac)
            Assert.Equal(Certificado.Value, key.GetValue("Cert"))
            ' The password is kept with DPAPI, not as text.
            Dim pass = Assert.IsType(Of Byte())(key.GetValue("Pass"))
            Assert.Equal(Clave, Text.Encoding.UTF8.GetString(Security.Cryptography.ProtectedData.Unprotect(pass, Nothing, Security.Cryptography.DataProtectionScope.CurrentUser)))
            Assert.Equal(CN, key.GetValue("CN"))
        End Using
        Verificar(Firmado(xml))
        Dim leida As String = Nothing
        ' Reopening the form shows Load decrypting the stored password back into the field, which
        ' completes the round trip.
        ConVentana(Sub(f) leida = Campo(f, "txtPassword").Text)
        Assert.Equal(Clave, leida)
    End Sub

    <Fact>
    Public Sub Firmar_SinRutaOConRutaInexistente_NoFirmaNiGuarda()
        Registro(Nothing)
        Dim xml = Copia("para_firmar.xml")
        ' Both an empty path and the path of a file that does not exist get the same single
        ' message.
        For Each ruta In {"", xml & ".no"}
            Dim mostrados As List(Of String) = Nothing
            ConVentana(Sub(f) mostrados = Avisos(Sub() Firmar(f, ruta, Certificado.Value, Clave, CN)))
            Assert.Equal({"Error: Selecciona un archivo válido"}, mostrados)
        Next
        ' A rejected attempt saves nothing: the registry key stays absent.
        Assert.Null(Registry.CurrentUser.OpenSubKey(RutaEFac))
        ' Only the copied original is in the folder, so no signed file was written.
        Assert.Single(Directory.GetFiles(Path.GetDirectoryName(xml)))
    End Sub

    ''' <summary>A wrong password, or a PDF that can't be read: the window tells of the error and no signed file is left.</summary>
    <Theory>
    <InlineData("para_firmar.xml", "mala")>
    <InlineData("roto.pdf", Clave)>
    Public Sub Firmar_ConError_LoAvisaEnLaVentana(ByVal nombre As String, ByVal pass As String)
        Registro(Nothing)
        ' Only the fresh folder from Copia is used. For the XML case the name equals the copy
        ' itself. For roto.pdf, a text file with a .pdf name is written there.
        Dim archivo = Path.Combine(Path.GetDirectoryName(Copia("para_firmar.xml")), nombre)
        If nombre = "roto.pdf" Then File.WriteAllText(archivo, "no es un PDF")
        Dim mostrados As List(Of String) = Nothing
        Dim salida = ConVentana(Sub(f) mostrados = Avisos(Sub() Firmar(f, archivo, Certificado.Value, pass, CN)))
        ' Exactly one box is shown, and it starts with the signing error text.
        Assert.StartsWith("Error al firmar archivo: ", Assert.Single(mostrados))
        Assert.DoesNotContain("firmado.", salida)
        ' The pattern name* matches the original and any "_signed" copy of it. A single match
        ' means no signed file was left behind.
        Assert.Single(Directory.GetFiles(Path.GetDirectoryName(archivo), Path.GetFileNameWithoutExtension(nombre) & "*"))
    End Sub

    <Theory>
    <InlineData(CN, True)>
    <InlineData("", True)>
    <InlineData("Otro", False)>
    Public Sub Firmar_DesdeAlmacen_TomaElCertificadoCuyoCNCoincide(ByVal filtro As String, ByVal firma As Boolean)
        ' Makes sure the test certificate is in the run's store before the form looks there.
        Assert.Contains("1 certificate(s) added to store My.", EnAlmacen.Value)
        ' The registry holds only UsarAlmacen, so it supplies no certificate path, password or CN.
        Registro(New Dictionary(Of String, String) From {{"UsarAlmacen", "1"}})
        Dim xml = Copia("para_firmar.xml")
        ' No certificate file is given: the certificate comes from the store.
        Dim salida = ConVentana(Sub(f) Firmar(f, xml, "", "", filtro))
        ' The CN found in the store is printed whatever the filter is. An empty filter still
        ' selects the certificate, as the "" case with True shows.
        Assert.Contains("CN encontrado: " & CN, salida)
        If firma Then
            Assert.Contains("Certificado seleccionado automáticamente (CN): " & CN, salida)
            Verificar(Firmado(xml))
        Else
            Assert.Contains("No se encontró ningún certificado válido que cumpla el filtro (CN): 'Otro'.", salida)
            Assert.False(File.Exists(Firmado(xml)))
        End If
    End Sub

    <Fact>
    Public Sub FirmarArchivo_Rechazos()
        ' FirmarArchivo reads its settings from the registry itself. Each of the three rejections
        ' below prints exactly one line, compared after Trim.
        Dim lib_ As New FirmaDigitalLib.FirmaDigitalLib()
        Dim xml = Copia("para_firmar.xml")
        Dim conPfx = New Dictionary(Of String, String) From {{"Cert", Certificado.Value}, {"Pass", Clave}, {"CN", ""}}

        Registro(Nothing)
        Assert.Equal("La clave del registro no existe.", Consola(Sub() lib_.FirmarArchivo(xml)).Trim())

        ' A certificate path that does not exist gives no certificate, and no signed file appears.
        Registro(New Dictionary(Of String, String) From {{"Cert", Certificado.Value & ".no"}, {"Pass", Clave}})
        Assert.Equal("No se pudo obtener un certificado válido.", Consola(Sub() lib_.FirmarArchivo(xml)).Trim())
        Assert.False(File.Exists(Firmado(xml)))

        Registro(conPfx)
        ' The content is the same valid XML. Only the .txt extension makes the call reject it.
        Dim txt = Path.ChangeExtension(xml, ".txt")
        File.Copy(xml, txt)
        Assert.Equal("Tipo de archivo no soportado.", Consola(Sub() lib_.FirmarArchivo(txt)).Trim())
    End Sub

    <Fact>
    Public Sub Firmar_PdfConPfx_LaFirmaSeVerifica()
        Registro(Nothing)
        Dim pdf = Copia("blanco.pdf")
        Dim salida = ConVentana(Sub(f) Firmar(f, pdf, Certificado.Value, Clave, CN))
        Assert.Contains("Archivo PDF firmado.", salida)
        Assert.DoesNotContain("Error", salida)
        ' The signed PDF's name is Firmado's name with .pdf in place of .xml, for example
        ' blanco_signed.pdf.
        Dim campos = New iTextSharp.text.pdf.PdfReader(Path.ChangeExtension(Firmado(pdf), ".pdf")).AcroFields
        ' Single requires exactly one signature field. Verify checks the PKCS#7 digest and
        ' signature against the document.
        Dim pkcs7 = campos.VerifySignature(campos.GetSignatureNames().Single())
        Assert.True(pkcs7.Verify())
        Assert.Contains("CN=" & CN, pkcs7.SigningCertificate.SubjectDN.ToString())
    End Sub

    ''' <summary>Clicks "Seleccionar de almacén" and, in the picker, takes the test certificate with Aceptar, or Cancelar.</summary>
    Private Shared Sub Elegir(ByVal f As Form, ByVal aceptar As Boolean)
        ' The timer starts before the click, because the click opens the picker modally and
        ' returns only once it is closed. Ticks then run inside the picker's modal loop. Stopping
        ' at the first tick that finds the picker makes it act once.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim dlg = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Text = "Seleccione un certificado")
                               If dlg Is Nothing Then Return
                               t.Stop()
                               Dim lista = dlg.Controls.OfType(Of ListBox)().Single()
                               ' FindString selects the first list item that starts with the test
                               ' CN.
                               lista.SelectedIndex = lista.FindString(CN)
                               If aceptar Then dlg.AcceptButton.PerformClick() Else dlg.CancelButton.PerformClick()
                           End Sub
        t.Start()
        CType(Campo(f, "btnSeleccionarDesdeAlmacen"), Button).PerformClick()
        t.Dispose()
    End Sub

    <Fact>
    Public Sub SeleccionarDeAlmacen_AceptarPoneElCN_CancelarDejaElCampo()
        Assert.Contains("1 certificate(s) added to store My.", EnAlmacen.Value)
        Registro(Nothing)
        Dim leidos As New List(Of String)
        ConVentana(Sub(f)
                       Elegir(f, True)
                       leidos.Add(Campo(f, "txtSubjCertificado").Text)
                       ' "Otro" is put in the field before the cancelled pick, so an unchanged
                       ' field shows that Cancel wrote nothing.
                       Campo(f, "txtSubjCertificado").Text = "Otro"
                       Elegir(f, False)
                       leidos.Add(Campo(f, "txtSubjCertificado").Text)
                   End Sub)
        Assert.Equal({CN, "Otro"}, leidos)
    End Sub
End Class
