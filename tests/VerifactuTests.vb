Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Rest_ws.Rest_ws
Imports iTextSharp.text.pdf

''' <summary>
''' Verifactu invoices: the library's forms called directly (Parse_*, the correcting and remedy
''' builders, the QR and PDF writers).
''' </summary>
Public Class VerifactuLibraryTests
    Implements IDisposable

    ''' <summary>
    ''' Fixed fiskaly invoice id used in the built answers and retrieve files, then compared back in
    ''' the results.
    ''' </summary>
    Private Const FiskalyId As String = "500a9c4a-5174-4987-baa8-4d5e452f2f7f"
    ''' <summary>
    ''' xUnit makes a new instance for every test, so each test gets its own temp folder. Dispose
    ''' removes it with all its contents.
    ''' </summary>
    Private ReadOnly tmp As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "vf_" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(tmp, True)
    End Sub

    Private Function TmpFile(ByVal name As String) As String
        Return Path.Combine(tmp, name)
    End Function

    ''' <summary>
    ''' Casts a parsed node to the dictionary form the parsers return. Any other type throws
    ''' InvalidCastException.
    ''' </summary>
    Private Shared Function D(ByVal o As Object) As Dictionary(Of String, Object)
        Return CType(o, Dictionary(Of String, Object))
    End Function

    ''' <summary>
    ''' Path content.data of a parsed invoice.
    ''' </summary>
    Private Shared Function Data(ByVal invoice As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Return D(D(invoice("content"))("data"))
    End Function

    ''' <summary>
    ''' items is an Object array. i counts from zero.
    ''' </summary>
    Private Shared Function Item(ByVal invoice As Dictionary(Of String, Object), ByVal i As Integer) As Dictionary(Of String, Object)
        Return D(CType(Data(invoice)("items"), Object())(i))
    End Function

    ''' <summary>
    ''' Path items[i].system.category, which holds type, rate or cause.
    ''' </summary>
    Private Shared Function Category(ByVal invoice As Dictionary(Of String, Object), ByVal i As Integer) As Dictionary(Of String, Object)
        Return D(D(Item(invoice, i)("system"))("category"))
    End Function

    ''' <summary>factura_2_lineas.xml changed by edit, written into dir.</summary>
    Friend Shared Function XmlVariant(ByVal dir As String, ByVal edit As Action(Of XDocument)) As String
        ' Every variant starts from the same base file. The random name keeps several variants in
        ' one test from overwriting each other.
        Dim doc = XDocument.Load(DataFile("factura_2_lineas.xml"))
        edit(doc)
        Dim p = Path.Combine(dir, "fact_" & Guid.NewGuid().ToString("N") & ".xml")
        doc.Save(p)
        Return p
    End Function

    ''' <summary>
    ''' The i-th InvoiceLine in document order, counting from zero.
    ''' </summary>
    Private Shared Function Line(ByVal doc As XDocument, ByVal i As Integer) As XElement
        Return doc.Descendants("InvoiceLine").ElementAt(i)
    End Function

    ''' <summary>A fiskaly-shaped invoice answer carrying a PNG QR of its url.</summary>
    Friend Shared Function FiskalyAnswer(ByVal id As String) As String
        ' A 21 by 21 pattern, black where x*y is a multiple of 3. What it shows doesn't matter; it
        ' only has to be a PNG that decodes, and tests compare its bytes after the library writes
        ' them.
        Dim png As Byte()
        Using bmp As New System.Drawing.Bitmap(21, 21)
            For x = 0 To 20
                For y = 0 To 20
                    bmp.SetPixel(x, y, If((x * y) Mod 3 = 0, System.Drawing.Color.Black, System.Drawing.Color.White))
                Next
            Next
            Using ms As New MemoryStream()
                bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                png = ms.ToArray()
            End Using
        End Using
        ' The answer carries content.id, compliance.text, compliance.url and
        ' compliance.code.image.data, the paths the library reads.
        Return New JObject(New JProperty("content", New JObject(
            New JProperty("id", id),
            New JProperty("compliance", New JObject(
                New JProperty("text", "QR tributario: VERI*FACTU"),
                New JProperty("url", "https://prewww2.aeat.es/wlpl/TIKE-CONT/ValidarQR?nif=B12345674&numserie=F25-0641&fecha=14-03-2025&importe=229.90"),
                New JProperty("code", New JObject(New JProperty("image", New JObject(New JProperty("data", Convert.ToBase64String(png))))))))))).ToString()
    End Function

    ' ---------------- Parse_facturae_to_fiskaly_invoice: rules ----------------

    <Fact>
    Public Sub Parse_LineWithoutGrossAmount_SpreadsDiscountPerUnitAndAddsVatOnRecomputedBase()
        ' The second line loses GrossAmount, so the parser must work the amount out from quantity
        ' and unit price. "20,00" uses a comma as decimal separator, which must still parse.
        Dim xml = XmlVariant(tmp, Sub(doc)
                                 Dim l = Line(doc, 1)
                                 l.Element("GrossAmount").Remove()
                                 l.SetElementValue("Quantity", "3")
                                 l.SetElementValue("UnitPriceWithoutTax", "20,00")
                                 l.Descendants("TaxRate").First().Value = "10.00"
                             End Sub)
        Dim inv = Fiskaly.Parse_facturae_to_fiskaly_invoice(xml)
        ' 10.00 over 3 units is 3.33 each; (20 - 3.33) * 3 = 50.01, plus 10 % VAT 5.00.
        Assert.Equal("3.33", Item(inv, 1)("discount"))
        Assert.Equal("55.01", Item(inv, 1)("full_amount"))
        Assert.Equal("10.00", Category(inv, 1)("rate"))
        ' The untouched first line has no discount key at all, rather than "0.00".
        Assert.False(Item(inv, 0).ContainsKey("discount"))
    End Sub

    <Fact>
    Public Sub Parse_SpecialTaxableEvent_MakesLineNoVatWithCauseAndNoTaxAdded()
        ' A SpecialTaxableEvent with code 01 is added to the first line only.
        Dim xml = XmlVariant(tmp, Sub(doc) Line(doc, 0).Add(New XElement("SpecialTaxableEvent",
                                 New XElement("SpecialTaxableEventCode", "01"),
                                 New XElement("SpecialTaxableEventReason", "Exenta"))))
        Dim inv = Fiskaly.Parse_facturae_to_fiskaly_invoice(xml)
        Assert.Equal("NO_VAT", Category(inv, 0)("type"))
        Assert.Equal("TAXABLE_EXEMPT_1", Category(inv, 0)("cause"))
        Assert.False(Category(inv, 0).ContainsKey("rate"))
        ' full_amount equals the line's base of 100.00, with no VAT added.
        Assert.Equal("100.00", Item(inv, 0)("full_amount"))
        ' The other line keeps its VAT.
        Assert.Equal("VAT", Category(inv, 1)("type"))
    End Sub

    ''' <summary>Parse_facturae_to_fiskaly_invoice and its older forms v3, V4, V5 and V6.</summary>
    Private Shared ReadOnly Parsers As Func(Of String, Dictionary(Of String, Object))() = {
        Function(x) Fiskaly.Parse_facturae_to_fiskaly_invoice(x), Function(x) Fiskaly.Parse_facturae_to_fiskaly_invoice_v3(x),
        Function(x) Fiskaly.Parse_facturae_to_fiskaly_invoice_V4(x), Function(x) Fiskaly.Parse_facturae_to_fiskaly_invoice_V5(x),
        Function(x) Fiskaly.Parse_facturae_to_fiskaly_invoice_V6(x)}

    <Fact>
    Public Sub Parse_WithheldIncomeTax04_GoesBesideDataAsItsTaxAmount()
        ' Two withheld taxes follow TaxesOutputs. Only the one with code 04 counts: 15 % of 190.00
        ' is 28.50. The code 02 entry, with a comma amount, is ignored.
        Dim xml = XmlVariant(tmp, Sub(doc) doc.Descendants("Invoice").First().Element("TaxesOutputs").AddAfterSelf(
                                 New XElement("TaxesWithheld",
                                     New XElement("Tax", New XElement("TaxTypeCode", "04"), New XElement("TaxRate", "15.00"),
                                         New XElement("TaxableBase", New XElement("TotalAmount", "190.00")), New XElement("TaxAmount", New XElement("TotalAmount", "28.50"))),
                                     New XElement("Tax", New XElement("TaxTypeCode", "02"), New XElement("TaxRate", "10.00"),
                                         New XElement("TaxAmount", New XElement("TotalAmount", "19,00"))))))
        ' Every parser form must put the amount on content, beside data, not inside data.
        For Each parse In Parsers
            Dim inv = parse(xml)
            Assert.Equal("28.50", D(inv("content"))("vat_withholding"))
            Assert.False(Data(inv).ContainsKey("vat_withholding"))
        Next
    End Sub

    <Fact>
    Public Sub Parse_CorrectiveInInvoiceHeader_SetsRectificationText()
        ' A Corrective element in the header gives the text "Rectif. factura <series>-<number>.
        ' Motivo: <description>". Here F25 and 0600 give F25-0600.
        Dim xml = XmlVariant(tmp, Sub(doc) doc.Descendants("InvoiceHeader").First().Add(New XElement("Corrective",
                                 New XElement("InvoiceNumber", "0600"), New XElement("InvoiceSeriesCode", "F25"),
                                 New XElement("ReasonCode", "01"), New XElement("ReasonDescription", "Número de la factura"))))
        For Each parse In Parsers
            Assert.Equal("Rectif. factura F25-0600. Motivo: Número de la factura", Data(parse(xml))("text"))
        Next
    End Sub

    <Fact>
    Public Sub Parse_BuyerInAustria_IsSentByTaxNumberWithAlpha2Country()
        ' The buyer gets an Austrian tax number, an overseas address and the three-letter code
        ' AUT. It must go out as a TAX_NUMBER with the two-letter code AT.
        Dim xml = XmlVariant(tmp, Sub(doc)
                                 Dim buyer = doc.Descendants("BuyerParty").First()
                                 buyer.Descendants("TaxIdentificationNumber").First().Value = "ATU12345678"
                                 buyer.Descendants("AddressInSpain").First().Name = "OverseasAddress"
                                 buyer.Descendants("CountryCode").First().Value = "AUT"
                             End Sub)
        ' v3 has no country rules.
        For Each parse In {Parsers(0), Parsers(2), Parsers(3), Parsers(4)}
            ' recipients is a List(Of Object), unlike items, which is an array.
            Dim id = D(D(CType(D(parse(xml)("content"))("recipients"), List(Of Object))(0))("id"))
            Assert.Equal("TAX_NUMBER", id("type"))
            Assert.Equal("AT", id("country_code"))
        Next
    End Sub

    <Fact>
    Public Sub Parse_DiscountAmountAsPlainValue_CountsLikeItsTotalAmount()
        ' DiscountAmount's child elements are replaced by plain text. The items are compared as
        ' serialised JSON text, so the whole item tree must be equal to that of the unchanged
        ' file.
        Dim xml = XmlVariant(tmp, Sub(doc) doc.Descendants("DiscountAmount").First().ReplaceNodes("10.00"))
        For Each parse In Parsers
            Assert.Equal(JToken.FromObject(Data(parse(DataFile("factura_2_lineas.xml")))("items")).ToString(), JToken.FromObject(Data(parse(xml))("items")).ToString())
        Next
    End Sub

    <Fact>
    Public Sub Parse_WithoutInvoiceOrBuyerParty_Throws()
        ' Removing Invoices also removes every Invoice inside it. Each error message must name the
        ' missing element.
        Dim noInvoice = XmlVariant(tmp, Sub(doc) doc.Descendants("Invoices").Remove())
        Dim noBuyer = XmlVariant(tmp, Sub(doc) doc.Descendants("BuyerParty").Remove())
        Assert.Contains("<Invoice>", Assert.ThrowsAny(Of Exception)(Function() Fiskaly.Parse_facturae_to_fiskaly_invoice(noInvoice)).Message)
        Assert.Contains("<BuyerParty>", Assert.ThrowsAny(Of Exception)(Function() Fiskaly.Parse_facturae_to_fiskaly_invoice(noBuyer)).Message)
    End Sub

    ' ---------------- The older forms, on the same XML ----------------

    <Fact>
    Public Sub ParseV3_SendsWholeLineDiscountAndVatOnPriceTimesQuantity()
        ' Unlike the current parser, v3 puts "0.00" on a line with no discount and sends the
        ' line's whole discount on a single line.
        Dim inv = Fiskaly.Parse_facturae_to_fiskaly_invoice_v3(DataFile("factura_2_lineas.xml"))
        Assert.Equal("14-03-2025 00:00:00", Data(inv)("issued_at"))
        Assert.Equal("0.00", Item(inv, 0)("discount"))
        Assert.Equal("10.00", Item(inv, 1)("discount"))
        Assert.Equal("108.90", Item(inv, 1)("full_amount"))
        Assert.Equal("Avenida del Puerto 10 Valencia ESP", D(CType(D(inv("content"))("recipients"), List(Of Object))(0))("address_line"))
    End Sub

    <Fact>
    Public Sub ParseV4_SendsGrossAmountAsLineTotalAndDiscountPerUnit()
        Dim json = TmpFile("saved.json")
        ' V4 also writes the JSON to the second path. The recipient's tax number is read back from
        ' that file.
        Dim inv = Fiskaly.Parse_facturae_to_fiskaly_invoice_V4(DataFile("factura_2_lineas.xml"), json)
        Assert.Equal("F25-0641", Data(inv)("number"))
        Assert.Equal("90.00", Item(inv, 1)("full_amount"))
        Assert.Equal("5.00", Item(inv, 1)("discount"))
        Assert.False(Item(inv, 0).ContainsKey("concept"))
        Assert.Equal("12345678Z", JObject.Parse(File.ReadAllText(json)).SelectToken("content.recipients[0].id.tax_number").ToString())
    End Sub

    <Fact>
    Public Sub ParseV5_SendsNetLineAmountsAndMidnightIssue()
        ' Line amounts go out net: 100.00 + 90.00 = 190.00, and the total of 229.90 is that base
        ' plus 21 % VAT (39.90).
        Dim inv = Fiskaly.Parse_facturae_to_fiskaly_invoice_V5(DataFile("factura_2_lineas.xml"))
        Assert.Equal("14-03-2025 00:00:00", Data(inv)("issued_at"))
        Assert.Equal("229.90", Data(inv)("full_amount"))
        Assert.Equal("100.00", Item(inv, 0)("full_amount"))
        Assert.Equal("90.00", Item(inv, 1)("full_amount"))
        Assert.Equal("21.00", Category(inv, 0)("rate"))
    End Sub

    <Fact>
    Public Sub ParseV6_AddsVatToGrossAmountAtMidnightIssue()
        ' VAT is added to each line's amount at 21 %: 100.00 gives 121.00, and 90.00 gives 108.90.
        Dim inv = Fiskaly.Parse_facturae_to_fiskaly_invoice_V6(DataFile("factura_2_lineas.xml"))
        Assert.Equal("14-03-2025 00:00:00", Data(inv)("issued_at"))
        Assert.Equal("121.00", Item(inv, 0)("full_amount"))
        Assert.Equal("108.90", Item(inv, 1)("full_amount"))
        Assert.Equal("5.00", Item(inv, 1)("discount"))
    End Sub

    ' ---------------- Correcting and remedy invoices ----------------

    Private Function RetrieveFile(ByVal id As String) As String
        ' A saved retrieve answer in state ISSUED. With Nothing, the answer carries no id.
        Dim p = TmpFile("retrieve_" & Guid.NewGuid().ToString("N") & ".json")
        File.WriteAllText(p, If(id Is Nothing, "{""content"":{""state"":""ISSUED""}}", "{""content"":{""id"":""" & id & """,""state"":""ISSUED""}}"))
        Return p
    End Function

    <Fact>
    Public Sub CorrectingInvoice_NamesOriginalIdUnderNewSeriesNumberAndDate_AndThrowsWithoutId()
        Dim saved = TmpFile("saved.json")
        ' Series R, number 641R and a new issue date replace the XML's own values. The id comes
        ' from the retrieve file, and the built JSON is also written to saved.
        Dim inv = Fiskaly.Build_correcting_invoice_from_xml(DataFile("factura_2_lineas.xml"), RetrieveFile(FiskalyId), "R", "641R", New Date(2025, 4, 2), saved)
        Dim content = D(inv("content"))
        Assert.Equal("CORRECTING", content("type"))
        Assert.Equal(FiskalyId, content("id"))
        Assert.Equal("R", Data(inv)("series"))
        Assert.Equal("641R", Data(inv)("number"))
        Assert.Equal("02-04-2025 00:00:00", Data(inv)("issued_at"))
        Assert.Equal("229.90", Data(inv)("full_amount"))
        Assert.Equal(FiskalyId, JObject.Parse(File.ReadAllText(saved)).SelectToken("content.id").ToString())
        ' Called without the save path, a retrieve file with no id makes the builder throw.
        Assert.ThrowsAny(Of Exception)(Function() Fiskaly.Build_correcting_invoice_from_xml(DataFile("factura_2_lineas.xml"), RetrieveFile(Nothing), "R", "641R", Date.Today))
    End Sub

    <Fact>
    Public Sub RemedyInvoice_SendsXmlInvoiceAgainForOriginalId()
        Dim saved = TmpFile("saved.json")
        Dim inv = Fiskaly.Build_remedy_invoice_from_xml_and_retrieve(DataFile("factura_2_lineas.xml"), RetrieveFile(FiskalyId), saved)
        Assert.Equal("REMEDY", D(inv("content"))("type"))
        Assert.Equal(FiskalyId, D(inv("content"))("id"))
        Assert.Equal("F25-0641", Data(inv)("number"))
        Assert.Equal("121.00", Item(inv, 0)("full_amount"))
        Assert.Equal("REMEDY", JObject.Parse(File.ReadAllText(saved)).SelectToken("content.type").ToString())
    End Sub

    <Fact>
    Public Sub ExtractGuidAndSId_SplitsAtLastDash()
        ' The split is at the last dash because the GUID has dashes of its own. A string without a
        ' dash gives the whole string and an empty second part.
        Assert.Equal((FiskalyId, "641"), Fiskaly.Extract_Guid_and_sId(FiskalyId & "-641"))
        Assert.Equal(("641", ""), Fiskaly.Extract_Guid_and_sId("641"))
    End Sub

    ' ---------------- QR files ----------------

    <Fact>
    Public Sub ExtraerYGuardarQr_WritesPngAndLogsTextAndUrl()
        Dim dir = tmp
        Dim png = Path.Combine(dir, "qr.png")
        Dim log = Path.Combine(dir, "log.txt")
        Dim answer = FiskalyAnswer(FiskalyId)
        ' The PNG file must hold exactly the decoded base64 bytes. The log gets one line for the
        ' QR text and one for the URL.
        Fiskaly.Extraer_y_guardar_QR_fiskaly(answer, png, log)
        Assert.Equal(Convert.FromBase64String(JObject.Parse(answer).SelectToken("content.compliance.code.image.data").ToString()), File.ReadAllBytes(png))
        Dim text = File.ReadAllText(log)
        Assert.Contains("Texto QR: QR tributario: VERI*FACTU", text)
        Assert.Contains("URL AEAT: https://prewww2.aeat.es/", text)
    End Sub

    <Fact>
    Public Sub GuardarQrYInfoBmpDb_WritesBmpInfoAndVerifactuRow()
        Dim dir = tmp
        ' A fresh database made from the shipped schema.
        Dim db = TestDb.Create(Path.Combine(dir, "Psdb.db"))
        Dim bmp = Path.Combine(dir, "qr.bmp")
        Dim info = Path.Combine(dir, "qr_info.txt")
        Fiskaly.Guardar_QR_y_info_BMP_db(FiskalyAnswer(FiskalyId), bmp, info, db, 641, Path.Combine(dir, "log.txt"))
        Dim bytes = File.ReadAllBytes(bmp)
        ' "BM" is the BMP file signature, so the PNG in the answer was converted. The Qr column
        ' then holds the very bytes of that BMP file.
        Assert.Equal("BM", Encoding.ASCII.GetString(bytes, 0, 2))
        Assert.Contains("Factura ID: " & FiskalyId, File.ReadAllText(info))
        Dim row = TestDb.Query(db, "SELECT Id_fiskaly, url, Qr, Texto_qr FROM Facturas_Verifactu WHERE Codigo = 641").Rows.Cast(Of DataRow).Single()
        Assert.Equal(FiskalyId, row("Id_fiskaly"))
        Assert.StartsWith("https://prewww2.aeat.es/", row("url").ToString())
        Assert.Equal(bytes, CType(row("Qr"), Byte()))
        Assert.Equal("QR tributario: VERI*FACTU", row("Texto_qr"))
        ' An answer without a QR image, saved under the same file name, stores no QR.
        Dim sinQr = JObject.Parse(FiskalyAnswer(FiskalyId))
        ' The token's parent is the "code" property. Removing it drops the image data along with
        ' it.
        sinQr.SelectToken("content.compliance.code").Parent.Remove()
        Fiskaly.Guardar_QR_y_info_BMP_db(sinQr.ToString(), bmp, info, db, 642)
        ' A row is still written for 642, but its Qr is NULL.
        Assert.True(IsDBNull(TestDb.Query(db, "SELECT Qr FROM Facturas_Verifactu WHERE Codigo = 642").Rows(0)("Qr")))
    End Sub

    <Fact>
    Public Sub GuardarQrYInfoBmpDb_UnreadableAnswer_IsLoggedAndReachesCaller()
        Dim db = TestDb.Create(TmpFile("Psdb.db"))
        Dim log = TmpFile("log.txt")
        ' The parse error's message holds the brace.
        Dim answer = FiskalyAnswer(FiskalyId) & "}"
        ' Without a log path the parse error still reaches the caller.
        Assert.ThrowsAny(Of Exception)(Sub() Fiskaly.Guardar_QR_y_info_BMP_db(answer, TmpFile("qr.bmp"), TmpFile("qr.txt"), db, 641))
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Fiskaly.Guardar_QR_y_info_BMP_db(answer, TmpFile("qr.bmp"), TmpFile("qr.txt"), db, 641, log))
        ' With a log path the same message is also written to the log.
        Assert.Contains("An error occurred: " & ex.Message, File.ReadAllText(log))
        ' Neither failing call wrote a row.
        Assert.Empty(TestDb.Query(db, "SELECT * FROM Facturas_Verifactu").Rows)
    End Sub

    ' ---------------- PDF ----------------

    Private Function PdfOf(ByVal write As Action(Of String, String, String, String)) As String
        Dim dir = tmp
        Dim qr = Path.Combine(dir, "qr.bmp")
        ' The answer's PNG is decoded and saved as a BMP, the QR file form the PDF writers are
        ' given here.
        Using ms As New MemoryStream(Convert.FromBase64String(JObject.Parse(FiskalyAnswer(FiskalyId)).SelectToken("content.compliance.code.image.data").ToString()))
            Using img = System.Drawing.Image.FromStream(ms)
                img.Save(qr, System.Drawing.Imaging.ImageFormat.Bmp)
            End Using
        End Using
        Dim pdf = Path.Combine(dir, "641_eFactura.pdf")
        write(DataFile("factura_2_lineas.xml"), pdf, qr, "QR tributario: VERI*FACTU")
        Dim reader As New PdfReader(pdf)
        Assert.Equal(1, reader.NumberOfPages)
        ' The page content bytes are read as Windows-1252 text so the literal strings in it can be
        ' searched.
        Dim page = Encoding.GetEncoding(1252).GetString(reader.GetPageContent(1))
        Dim xobjects = reader.GetPageN(1).GetAsDict(PdfName.Resources)?.GetAsDict(PdfName.Xobject)
        ' The page's resources must hold at least one XObject, meaning the QR image was placed.
        Assert.True(xobjects IsNot Nothing AndAlso xobjects.Size > 0, "QR image on the page")
        reader.Close()
        Return page
    End Function

    <Fact>
    Public Sub FacturaeXmlToPdf_WritesOnePageWithQrNumberAndClient()
        Dim page = PdfOf(Sub(x, p, q, t) toPdf.Facturae_XML_to_PDF(x, p, q, t))
        Assert.DoesNotContain("Error al insertar QR", page)
        Assert.Contains("QR tributario: VERI*FACTU", page)
        Assert.Contains("0641", page)
        Assert.Contains("Ana Lopez Ruiz", page)
    End Sub

    <Fact>
    Public Sub FacturaeXmlToPdf_GeneralDiscountLowersBaseBeforeVat()
        Dim xml = XmlVariant(tmp, Sub(doc) doc.Descendants("TotalGeneralDiscounts").First().Value = "19.00")
        ' The lambda passes the edited variant instead of the base file it receives.
        Dim page = PdfOf(Sub(x, p, q, t) toPdf.Facturae_XML_to_PDF(xml, p, q, t))
        ' 190.00 less 19.00 is a base of 171.00, with 35.91 of VAT at 21 %.
        Assert.Contains("171,00", page)
        Assert.Contains("35,91", page)
        ' Total of 171,00 + 35,91. The PDF writes amounts with comma decimals.
        Assert.Contains("206,91", page)
    End Sub

    <Fact>
    Public Sub FacturaeXmlToPdfV1_WritesOnePageWithQrNumberAndClient()
        Dim page = PdfOf(Sub(x, p, q, t) toPdf.Facturae_XML_to_PDF_v1(x, p, q, t))
        Assert.DoesNotContain("Error al insertar QR", page)
        Assert.Contains("QR tributario: VERI*FACTU", page)
        Assert.Contains("0641", page)
        Assert.Contains("Ana Lopez Ruiz", page)
    End Sub
End Class

''' <summary>
''' Verifactu invoices: the invoice verbs of OwsSolrara.exe run as processes against the fiskaly
''' stand-in, with the host settings written into the run's own registry and a database.
''' </summary>
Public Class VerifactuVerbTests
    Implements IDisposable

    Private stub As StubServer
    ''' <summary>
    ''' Each test gets its own program copy and HOME, so the registry, Log folder and config are its
    ''' own.
    ''' </summary>
    Private ReadOnly host As New OwsHost()
    Private ReadOnly db As String
    ''' <summary>
    ''' Folder the program reads n_eFactura.xml from and writes PDFs into.
    ''' </summary>
    Private ReadOnly export As String
    Private extraStub As Process

    Public Sub New()
        db = TestDb.Create(Path.Combine(host.Dir, "Psdb.db"))
        export = Path.Combine(host.Dir, "export")
        stub = New StubServer("FiskalyStub.exe", "k1", "s1")
        Settings(stub.Port)
        host.Run("create", "taxpayer")
        host.Run("create", "fiskaly_client")
    End Sub

    ''' <summary>The host program's settings (stubs/HostSettings) in the run's registry.</summary>
    Private Sub Settings(ByVal port As Integer)
        host.HostSettings("DB=" & db, "EXPORT=" & export, "URL=http://127.0.0.1:" & port & "/api/v1", "API_KEY=k1", "API_SECRET=s1")
    End Sub

    ''' <summary>Exports xml as invoice n, runs create_invoice n and gives the fiskaly id kept for it.</summary>
    Private Function CreateInvoice(ByVal n As Integer, Optional ByVal xml As String = Nothing) As String
        ' Overwrite is on, so the same number can be exported again.
        File.Copy(If(xml, DataFile("factura_2_lineas.xml")), Path.Combine(export, n & "_eFactura.xml"), True)
        host.Run("create_invoice", n.ToString())
        ' Last is used because remedy and correcting invoices add further rows for the same
        ' Codigo.
        Return Rows(n).Last()("Id_fiskaly").ToString()
    End Function

    Private Function Rows(ByVal n As Integer) As DataRow()
        ' n is bound as a Double.
        Return TestDb.Query(db, "SELECT Id_fiskaly, url, Qr, Texto_qr FROM Facturas_Verifactu WHERE Codigo = ?", CDbl(n)).Rows.Cast(Of DataRow).ToArray()
    End Function

    Private Function StoredInvoice(ByVal id As String) As JObject
        Return CType(JObject.Parse(File.ReadAllText(stub.StateFile))("invoices")(id), JObject)
    End Function

    Private Function LogFile(ByVal name As String) As String
        Return Path.Combine(host.LogDir(), name)
    End Function

    <Fact>
    Public Sub CreateInvoice_RegistersAtFiskalyAndKeepsQrRowAndLogFiles()
        ' The Log files are named after the fiskaly id: qr_<id>.bmp and qr_info_<id>.txt.
        Dim id = CreateInvoice(641)
        Dim row = Rows(641).Single()
        Assert.Equal("REGISTERED", StoredInvoice(id).SelectToken("transmission.registration").ToString())
        Assert.Contains("nif=B12345674&numserie=F25-0641&fecha=14-03-2025&importe=229.90", row("url").ToString())
        Assert.StartsWith("QR tributario", row("Texto_qr").ToString())
        Dim bmp = File.ReadAllBytes(LogFile("qr_" & id & ".bmp"))
        Assert.Equal("BM", Encoding.ASCII.GetString(bmp, 0, 2))
        Assert.Equal(bmp, CType(row("Qr"), Byte()))
        Assert.Contains("Factura ID: " & id, File.ReadAllText(LogFile("qr_info_" & id & ".txt")))
    End Sub

    <Fact>
    Public Sub RetrieveInvoice_SavesFiskalyAnswerInLog()
        Dim id = CreateInvoice(641)
        host.Run("retrieve_invoice", id)
        Dim answer = JObject.Parse(File.ReadAllText(LogFile("fiskaly_invoice_retrieve_" & id & ".json")))
        Assert.Equal(id, answer.SelectToken("content.id").ToString())
        Assert.Equal("F25-0641", answer.SelectToken("content.data.number").ToString())
    End Sub

    ''' <summary>Restarts the stand-in on its state with one stored invoice's transmission gone.</summary>
    Private Sub DropTransmission(ByVal id As String)
        stub.Dispose()
        Dim state = JObject.Parse(File.ReadAllText(stub.StateFile))
        ' The invoice's transmission becomes JSON null.
        state("invoices")(id)("transmission") = JValue.CreateNull()
        File.WriteAllText(stub.StateFile, state.ToString())
        Dim port = StubServer.FreePort()
        Dim psi As New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FiskalyStub.exe"), port.ToString(), stub.StateFile, "k1", "s1"}.Select(Function(a) """" & a & """")))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        extraStub = Process.Start(psi)
        extraStub.StandardOutput.ReadLine()
        ' The registry URL is rewritten so the program reaches the new port.
        Settings(port)
    End Sub

    <Fact>
    Public Sub RetrieveListInvoices_MarksRegisteredValidatedFailedRejectedUnreadableInError()
        Dim registered = CreateInvoice(641)
        ' An invalid recipient tax number makes this invoice's registration fail.
        Dim failed = CreateInvoice(642, VerifactuLibraryTests.XmlVariant(host.Dir, Sub(doc) doc.Descendants("BuyerParty").Descendants("TaxIdentificationNumber").First().Value = "ES12345678A"))
        Dim unreadable = CreateInvoice(643)
        ' Invoice 644 reuses the registered id. If it were asked for, it would look registered;
        ' since its date lies outside the window, it must stay 8.
        TestDb.Exec(db, "INSERT INTO Facturas_Verifactu (Codigo, Id_fiskaly) VALUES (644, ?)", registered)
        For Each n In {641, 642, 643}
            ' Every invoice starts with Facturado 8, dated two days back.
            TestDb.Exec(db, "INSERT INTO Facturas (Numero, Fecha, Facturado) VALUES (?, ?, 8)", CDbl(n), Date.Today.AddDays(-2).ToString("yyyy-MM-dd HH:mm:ss"))
        Next
        ' Outside the window of 15 days: not asked for.
        TestDb.Exec(db, "INSERT INTO Facturas (Numero, Fecha, Facturado) VALUES (644, ?, 8)", Date.Today.AddDays(-40).ToString("yyyy-MM-dd HH:mm:ss"))
        DropTransmission(unreadable)

        ' -15 is the window in days counted back from today.
        host.Run("retrieve_list_invoices", "-15")

        Dim f = TestDb.Query(db, "SELECT Numero, Facturado, registrationCsv, invoiceId FROM Facturas ORDER BY Numero").Rows.Cast(Of DataRow).ToArray()
        ' Read in Numero order: 641 registered becomes 11, 642 failed becomes 9, 643 unreadable
        ' becomes 10, and 644 stays 8.
        Assert.Equal({11L, 9L, 10L, 8L}, f.Select(Function(r) CLng(r("Facturado"))).ToArray())
        Assert.Equal(StoredInvoice(registered).SelectToken("transmission.registration_csv").ToString(), f(0)("registrationCsv"))
        Assert.Equal(registered, f(0)("invoiceId"))
        Assert.Equal("E_RECIPIENT_TAX_NUMBER: NIF del destinatario no válido: 12345678A", f(1)("registrationCsv"))
        Assert.Equal(unreadable, f(2)("invoiceId"))
        Assert.False(String.IsNullOrEmpty(f(2)("registrationCsv").ToString()))
        ' The retrieve answer of the failed invoice is also saved in Log.
        Assert.True(File.Exists(LogFile("fiskaly_invoice_retrieve_" & failed & ".json")))
    End Sub

    <Fact>
    Public Sub RemedyInvoice_SendsXmlAgainForOriginalIdUnderNewId()
        Dim id = CreateInvoice(641)
        host.Run("retrieve_invoice", id)
        ' The argument is "<id>-641". Splitting at its last dash gives the fiskaly id and the
        ' invoice number.
        host.Run("remedy_invoice", id & "-641")
        Dim filas = Rows(641)
        ' The remedy adds a second row for 641, holding the remedy's own id.
        Assert.Equal(2, filas.Length)
        Dim remedy = StoredInvoice(filas(1)("Id_fiskaly").ToString())
        Assert.Equal("REMEDY", remedy("type").ToString())
        Assert.Equal(id, remedy("original_id").ToString())
        Assert.Equal("F25-0641", remedy.SelectToken("data.number").ToString())
        Assert.True(File.Exists(LogFile("qr_remedy_" & filas(1)("Id_fiskaly").ToString() & ".bmp")))
    End Sub

    <Fact>
    Public Sub CreateCorrectingInvoice_NeedsRetrieveFile_ThenCorrectsOriginalId()
        Dim id = CreateInvoice(641)
        ' Without the saved retrieve answer of the original nothing is sent.
        host.Run("create_correcting_invoice", id & "-641")
        Assert.Single(Rows(641))
        host.Run("retrieve_invoice", id)
        host.Run("create_correcting_invoice", id & "-641")
        Dim filas = Rows(641)
        Assert.Equal(2, filas.Length)
        Dim correcting = StoredInvoice(filas(1)("Id_fiskaly").ToString())
        Assert.Equal("CORRECTING", correcting("type").ToString())
        Assert.Equal(id, correcting("original_id").ToString())
        Assert.Equal("641R", correcting.SelectToken("data.number").ToString())
        Assert.Equal("R", correcting.SelectToken("data.series").ToString())
        ' The built request is kept in Log and names the original id.
        Assert.Equal(id, JObject.Parse(File.ReadAllText(LogFile("fiskaly_invoice_correcting_debug.json"))).SelectToken("content.id").ToString())
    End Sub

    <Fact>
    Public Sub CreatePdfInvoice_WritesInvoicePdfWithStoredQr()
        CreateInvoice(641)
        host.Run("create_pdf_invoice", "641")
        Dim reader As New PdfReader(Path.Combine(export, "641_eFactura.pdf"))
        Assert.Equal(1, reader.NumberOfPages)
        Dim page = Encoding.GetEncoding(1252).GetString(reader.GetPageContent(1))
        ' "/img0 Do" is the PDF operator that draws the image XObject img0, the stored QR.
        Assert.Contains("/img0 Do", page)
        Assert.DoesNotContain("Error al insertar QR", page)
        Assert.Contains("QR tributario", page)
        Assert.Contains("0641", page)
        ' The line discount is off the base: 190.00 and 39.90 of VAT.
        Assert.Contains("229,90", page)
        reader.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        stub.Dispose()
        If extraStub IsNot Nothing AndAlso Not extraStub.HasExited Then extraStub.Kill()
        extraStub?.WaitForExit(5000)
        File.Delete(stub.StateFile)
        host.Dispose()
    End Sub
End Class
