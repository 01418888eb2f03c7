Imports System.Diagnostics
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports iTextSharp.text.pdf

''' <summary>
''' OwsSolrara's fiskaly account verbs, each run as a process with its own HOME whose registry the host
''' settings stand-in (stubs/HostSettings) writes, against the fiskaly stand-in (stubs/Fiskaly).
''' </summary>
Public Class FiskalyAccountTests
    ''' <summary>
    ''' Registry key where the program keeps its fiskaly settings; Fiskaly &amp; "/01" is the
    ''' company's subkey.
    ''' </summary>
    Private Const Fiskaly As String = "software/bralario software/global/configuracion/sesion/fiskaly"
    Private Const Clave As String = "clave_api"
    Private Const Secreto As String = "secreto_api"

    ''' <summary>A program copy, a fiskaly stand-in and the host settings pointing at it.</summary>
    Private Class Entorno
        Implements IDisposable
        Public ReadOnly Host As New OwsHost()
        Public ReadOnly Stub As New StubServer("FiskalyStub.exe", Clave, Secreto)
        Public ReadOnly Export As String

        Public Sub New(ParamArray ajustes As String())
            Export = Path.Combine(Host.Home, "export")
            ' Stub.Url ends with a slash, giving ".../api/v1"; extra settings go after the
            ' defaults, and VerifySoft_ConOtraClave relies on a later API_SECRET taking effect.
            Dim args = {"URL=" & Stub.Url & "api/v1", "API_KEY=" & Clave, "API_SECRET=" & Secreto, "EXPORT=" & Export}.Concat(ajustes)
            Host.HostSettings(args.ToArray())
        End Sub

        ''' <summary>Runs each verb ("create taxpayer") in turn.</summary>
        Public Sub Verbos(ParamArray verbos As String())
            For Each v In verbos
                ' Each verb is split on spaces into separate arguments and run as its own process,
                ' one after another.
                Host.Run(v.Split(" "c))
            Next
        End Sub

        ''' <summary>A value as Mono keeps it in HOME's registry (Nothing when absent).</summary>
        Public Function Reg(ByVal clave As String, ByVal nombre As String) As String
            ' Mono keeps each registry key as values.xml under HOME/.mono/registry/CurrentUser,
            ' with the key path as folders.
            Dim f = Path.Combine(Host.Home, ".mono", "registry", "CurrentUser", clave, "values.xml")
            If Not File.Exists(f) Then Return Nothing
            ' The first value element whose name attribute matches; Nothing when none matches.
            Return XDocument.Load(f).Root.Elements("value").Where(Function(e) CStr(e.Attribute("name")) = nombre).Select(Function(e) e.Value).FirstOrDefault()
        End Function

        ''' <summary>What the stand-in holds.</summary>
        Public Function Estado() As JObject
            Return JObject.Parse(File.ReadAllText(Stub.StateFile))
        End Function

        Public Function LogTexto() As String
            ' Joins every log file matching the *_*_*.txt pattern, so checks see all runs'
            ' messages together.
            Return String.Concat(Directory.GetFiles(Host.LogDir(), "*_*_*.txt").Select(Function(f) File.ReadAllText(f)))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The server stops before its state file is deleted.
            Stub.Dispose()
            Host.Dispose()
            File.Delete(Stub.StateFile)
        End Sub
    End Class

    ''' <summary>The first page's content stream, where the written lines stand as strings.</summary>
    Private Shared Function TextoPdf(ByVal file As String) As String
        Dim r As New PdfReader(file)
        Try
            ' ISO-8859-1 maps each byte to one character, so string literals in the page content
            ' stream can be searched with Contains.
            Return Text.Encoding.GetEncoding("ISO-8859-1").GetString(r.GetPageContent(1))
        Finally
            r.Close()
        End Try
    End Function

    <Fact>
    Public Sub VerifySoft_ConLaClaveBuena_EstadoReady()
        Using e As New Entorno()
            e.Verbos("verify soft")
            Assert.Equal("Ready", e.Reg(Fiskaly, "Estado"))
            ' On success Verifactu is left unwritten; only a failed check writes "0".
            Assert.Null(e.Reg(Fiskaly, "Verifactu"))
        End Using
    End Sub

    <Fact>
    Public Sub VerifySoft_ConOtraClave_EstadoUnauthorizedYVerifactu0()
        Using e As New Entorno("API_SECRET=otro")
            e.Verbos("verify soft")
            Assert.Equal("Unauthorized", e.Reg(Fiskaly, "Estado"))
            Assert.Equal("0", e.Reg(Fiskaly, "Verifactu"))
            ' The HTTP status text from the refused request is expected in the log.
            Assert.Contains("401 Unauthorized", e.LogTexto())
        End Using
    End Sub

    <Fact>
    Public Sub RetrieveSoft_GuardaElSoftwareEnElRegistro()
        Using e As New Entorno()
            e.Verbos("retrieve soft")
            Dim soft = JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FiskalyStub.settings.json")))("software")
            Assert.Equal(CStr(soft("name")), e.Reg(Fiskaly, "sofname"))
            Assert.Equal(CStr(soft("version")), e.Reg(Fiskaly, "sofversion"))
            Assert.Equal(CStr(soft("license")), e.Reg(Fiskaly, "soflicense"))
            Assert.Equal(CStr(soft("company")("legal_name")), e.Reg(Fiskaly, "soflegal_name"))
            Assert.Equal(CStr(soft("company")("tax_number")), e.Reg(Fiskaly, "softaxNumber"))
        End Using
    End Sub

    <Fact>
    Public Sub CreateTaxpayer_DaDeAltaLaEmpresaDelRegistro()
        Using e As New Entorno("DOC_CIF=A58818501", "DOC_LEGALNAME=Protesis Norte SA", "DOC_TERRITORY=BIZKAIA")
            e.Verbos("create taxpayer")
            Dim t = e.Estado()("taxpayer")
            Assert.Equal("A58818501", CStr(t("issuer")("tax_number")))
            Assert.Equal("Protesis Norte SA", CStr(t("issuer")("legal_name")))
            Assert.Equal("BIZKAIA", CStr(t("territory")))
        End Using
    End Sub

    <Fact>
    Public Sub RetrieveTaxpayer_GuardaElContribuyenteTambienBajoLaEmpresa()
        Using e As New Entorno("DOC_CIF=12345678Z", "DOC_LEGALNAME=Ana Ruiz")
            e.Verbos("create taxpayer", "retrieve taxpayer")
            ' The taxpayer is expected under both the fiskaly key and the company's /01 subkey.
            For Each k In {Fiskaly, Fiskaly & "/01"}
                Assert.Equal("Ana Ruiz", e.Reg(k, "Mylegal_name"))
                Assert.Equal("12345678Z", e.Reg(k, "MytaxNumber"))
                Assert.Equal("INDIVIDUAL", e.Reg(k, "Mytype"))
                Assert.Equal("SPAIN_OTHER", e.Reg(k, "Myterritory"))
                Assert.Equal("ENABLED", e.Reg(k, "Mystate"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub RetrieveInfo_GuardaContribuyenteYSoftware()
        Using e As New Entorno()
            e.Verbos("create taxpayer", "retrieve info")
            Assert.Equal("COMPANY", e.Reg(Fiskaly & "/01", "Mytype"))
            ' With no DOC_ settings the test expects this tax number and type COMPANY from the
            ' default company.
            Assert.Equal("B12345674", e.Reg(Fiskaly, "MytaxNumber"))
            Assert.NotNull(e.Reg(Fiskaly, "sofname"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTaxpayer_EnviaLaDireccionConElNumeroAparte()
        Using e As New Entorno("DOC_DIR=Avenida de la Paz 27", "DOC_CP=48001", "DOC_POB=Bilbao", "DOC_PROV=Bizkaia")
            e.Verbos("create taxpayer", "update taxpayer")
            Dim d = e.Estado()("taxpayer")("address")
            ' "Avenida de la Paz 27" is expected split, with the trailing 27 sent as number and
            ' the rest as street.
            Assert.Equal("Avenida de la Paz", CStr(d("street")))
            Assert.Equal("27", CStr(d("number")))
            Assert.Equal("48001", CStr(d("postal_code")))
            Assert.Equal("Bilbao", CStr(d("city")))
            Assert.Equal("Bizkaia", CStr(d("municipality")))
            Assert.Equal("ES", CStr(d("country_code")))
        End Using
    End Sub

    <Fact>
    Public Sub CreateUnsignedAgreement_PdfEnExportConElRepresentante()
        Using e As New Entorno()
            e.Verbos("create taxpayer", "create unsignedagreement")
            Dim texto = TextoPdf(Path.Combine(e.Export, "fiskaly_agreement.pdf"))
            ' The default company's name and tax number are expected in the agreement's
            ' representative line.
            Assert.Contains("Representante: Laboratorio Demo SL - NIF B12345674", texto)
            Assert.Contains("Calle Mayor 5 28001 Madrid", texto)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadAgreement_PdfEnLog()
        Using e As New Entorno()
            e.Verbos("create taxpayer", "create unsignedagreement", "download agreement")
            ' The downloaded agreement in the log folder must match the exported PDF byte for
            ' byte.
            Assert.Equal(File.ReadAllBytes(Path.Combine(e.Export, "fiskaly_agreement.pdf")),
                         File.ReadAllBytes(Path.Combine(e.Host.LogDir(), "fiskaly_agreement.pdf")))
        End Using
    End Sub

    <Fact>
    Public Sub UploadAgreementForSignature_SinElFirmadoLoAnota_ConElFirmadoQuedaFirmado()
        Using e As New Entorno()
            e.Verbos("create taxpayer", "create unsignedagreement", "upload agreementforsignature")
            Assert.Contains("No se encontró el PDF firmado.", e.LogTexto())
            Assert.Equal("CREATED", CStr(e.Estado()("agreement")("state")))

            ' A line starting with % is a PDF comment, so appending it keeps a valid PDF whose
            ' bytes differ from the unsigned one.
            Dim firmado = File.ReadAllBytes(Path.Combine(e.Export, "fiskaly_agreement.pdf")).Concat(Text.Encoding.ASCII.GetBytes("% firmado" & vbLf)).ToArray()
            File.WriteAllBytes(Path.Combine(e.Export, "fiskaly_agreement_signed.pdf"), firmado)
            e.Verbos("upload agreementforsignature")
            Assert.Contains("Acuerdo subido correctamente. Estado: SIGNED", e.LogTexto())
            Assert.Equal(firmado, Convert.FromBase64String(CStr(e.Estado()("agreement")("signed_pdf"))))
        End Using
    End Sub

    <Fact>
    Public Sub DownloadSignedAgreement_DescargaElFirmado()
        Using e As New Entorno()
            e.Verbos("create taxpayer", "create unsignedagreement")
            Dim firmado = File.ReadAllBytes(Path.Combine(e.Export, "fiskaly_agreement.pdf")).Concat(Text.Encoding.ASCII.GetBytes("% firmado" & vbLf)).ToArray()
            File.WriteAllBytes(Path.Combine(e.Export, "fiskaly_agreement_signed.pdf"), firmado)
            e.Verbos("upload agreementforsignature", "download signedagreement")
            Assert.Equal(firmado, File.ReadAllBytes(Path.Combine(e.Export, "fiskaly_agreement_signed_by_fiskaly.pdf")))
        End Using
    End Sub

    <Fact>
    Public Sub RetrieveSignedAgreement_GuardaFirmanteYDocumento()
        Using e As New Entorno("DOC_LEGALNAME=Dental Sur SL", "DOC_CIF=B12345674")
            e.Verbos("create taxpayer", "create unsignedagreement", "retrieve signedagreement")
            Assert.Equal("Dental Sur SL", e.Reg(Fiskaly, "signatory"))
            Assert.Equal("B12345674", e.Reg(Fiskaly, "tax_number"))
            Assert.Equal(e.Stub.Url & "api/v1/taxpayer/agreement.pdf", e.Reg(Fiskaly, "document_url"))
            Assert.False(String.IsNullOrEmpty(e.Reg(Fiskaly, "signed_at")))
        End Using
    End Sub

    <Fact>
    Public Sub CreateFiskalyClient_GuardaElIdDelClienteDadoDeAlta()
        Using e As New Entorno()
            e.Verbos("create fiskaly_client")
            Dim id = e.Reg(Fiskaly, "Api_Cli")
            Assert.Equal(id, e.Reg(Fiskaly & "/01", "Api_Cli"))
            Assert.Equal("ENABLED", CStr(e.Estado()("clients")(id)("state")))
        End Using
    End Sub

    <Fact>
    Public Sub DisableFiskalyClient_DesactivaElClienteDelRegistro()
        Using e As New Entorno()
            e.Verbos("create fiskaly_client", "disable fiskaly_client")
            ' Disabling uses the id the create verb left in the registry.
            Assert.Equal("DISABLED", CStr(e.Estado()("clients")(e.Reg(Fiskaly, "Api_Cli"))("state")))
        End Using
    End Sub

    <Fact>
    Public Sub CreateFiskalySigner_GuardaIdYNumeroDeSerie()
        Using e As New Entorno()
            e.Verbos("create fiskaly_signer")
            Dim id = e.Reg(Fiskaly, "Api_Sig")
            Assert.Equal(id, e.Reg(Fiskaly & "/01", "Api_Sig"))
            Dim signer = e.Estado()("signers")(id)
            Assert.Equal("ENABLED", CStr(signer("state")))
            ' The code writes the serial number after moving to the company's key.
            Assert.Equal(CStr(signer("certificate")("serial_number")), e.Reg(Fiskaly & "/01", "serial_number_sig"))
        End Using
    End Sub

    <Fact>
    Public Sub DisableFiskalySigner_DesactivaElFirmanteDelRegistro()
        Using e As New Entorno()
            e.Verbos("create fiskaly_signer", "disable fiskaly_signer")
            ' Disabling uses the signer id the create verb stored.
            Assert.Equal("DISABLED", CStr(e.Estado()("signers")(e.Reg(Fiskaly, "Api_Sig"))("state")))
        End Using
    End Sub

    <Theory>
    <InlineData("12345678Z", "VALID")>
    <InlineData("X1234567L", "VALID")>
    <InlineData("12345678A", "INVALID")>
    <InlineData("B12345670", "INVALID")>
    Public Sub ValidarNif_FicheroConElResultado(ByVal nif As String, ByVal resultado As String)
        Using e As New Entorno()
            e.Verbos("validar_nif " & nif)
            ' The result file's name holds the NIF and the verdict, so a wrong verdict means the
            ' file is not found.
            Dim f = Path.Combine(e.Host.LogDir(), "nif_info_" & nif & "_" & resultado & ".txt")
            Dim r = JObject.Parse(File.ReadAllText(f))("results")(0)("content")
            Assert.Equal(nif, CStr(r("tin")))
            Assert.Equal(resultado, CStr(r("result")))
        End Using
    End Sub

    <Theory>
    <InlineData("nif", "2027-06-30")>
    <InlineData("cif", "2027-01-01")>
    Public Sub UpdateDate_FechaVFDeLaEmpresa(ByVal tipo As String, ByVal fecha As String)
        ' A separate database with companies 01 and 02, passed to the host settings as DB.
        Dim db = Path.Combine(Path.GetTempPath(), "psdb_" & Guid.NewGuid().ToString("N") & ".mdb")
        TestDb.Create(db)
        TestDb.Exec(db, "INSERT INTO Empresas (Codigo, Fecha_VF) VALUES ('01', NULL), ('02', NULL)")
        Try
            Using e As New Entorno("DB=" & db)
                e.Verbos("update_date " & tipo)
            End Using
            ' The database is read after the environment is torn down; only company 01 may have
            ' been updated.
            Dim t = TestDb.Query(db, "SELECT Codigo, Fecha_VF FROM Empresas ORDER BY Codigo")
            Assert.Equal(Date.Parse(fecha), CDate(t.Rows(0)("Fecha_VF")))
            Assert.True(IsDBNull(t.Rows(1)("Fecha_VF")))
        Finally
            File.Delete(db)
        End Try
    End Sub

    <Fact>
    Public Sub CleanLog_BorraLosFicherosDeMasDe30Dias()
        Using e As New Entorno()
            Directory.CreateDirectory(e.Host.LogDir())
            Dim viejo = Path.Combine(e.Host.LogDir(), "viejo.txt")
            Dim reciente = Path.Combine(e.Host.LogDir(), "reciente.txt")
            File.WriteAllText(viejo, "x")
            File.WriteAllText(reciente, "x")
            ' 31 and 29 days sit either side of the 30-day limit.
            File.SetLastWriteTime(viejo, Date.Now.AddDays(-31))
            File.SetLastWriteTime(reciente, Date.Now.AddDays(-29))
            e.Verbos("clean log")
            Assert.False(File.Exists(viejo))
            Assert.True(File.Exists(reciente))
        End Using
    End Sub
End Class
