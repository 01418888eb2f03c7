Imports Newtonsoft.Json.Linq
Imports Rest_ws.Rest_ws

Public Class FiskalyParseTests
    ''' <summary>
    ''' Every test reads through the "content" dictionary of the parsed invoice. CType throws
    ''' InvalidCastException if the parser stores another type there, so a change of shape fails the
    ''' test.
    ''' </summary>
    Private Shared Function Content(ByVal invoice As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Return CType(invoice("content"), Dictionary(Of String, Object))
    End Function

    <Fact>
    Public Sub Parse_TwoLinesWithVatAndDiscount_GivesNumberTotalsAndRecipient()
        Dim invoice = Fiskaly.Parse_facturae_to_fiskaly_invoice(DataFile("factura_2_lineas.xml"))
        Dim data = CType(Content(invoice)("data"), Dictionary(Of String, Object))
        Assert.Equal("COMPLETE", Content(invoice)("type"))
        Assert.Equal("F25-0641", data("number"))
        ' Amounts are compared as strings with two decimals, so "229.9" would fail. The document
        ' total is the sum of the two line totals below: 121.00 + 108.90 = 229.90.
        Assert.Equal("229.90", data("full_amount"))
        Dim items = CType(data("items"), Object())
        Assert.Equal(2, items.Length)
        Dim first = CType(items(0), Dictionary(Of String, Object))
        Dim second = CType(items(1), Dictionary(Of String, Object))
        Assert.Equal("121.00", first("full_amount"))
        Assert.Equal("108.90", second("full_amount"))
        Assert.Equal("5.00", second("discount"))
        ' Recipients come back as a List(Of Object), while items above are an Object() array, so
        ' each needs its own cast.
        Dim recipient = CType(CType(Content(invoice)("recipients"), List(Of Object))(0), Dictionary(Of String, Object))
        Dim id = CType(recipient("id"), Dictionary(Of String, Object))
        Assert.Equal("12345678Z", id("tax_number"))
        Assert.Equal("Ana Lopez Ruiz", id("legal_name"))
        Assert.Equal("46001", recipient("postal_code"))
    End Sub

    <Fact>
    Public Sub BuildTaxpayerContent_GivesTaxpayerJson()
        ' The HttpContent is read synchronously through .Result and parsed back into a JObject, so
        ' its fields can be checked by path; city is an optional argument passed by name.
        Dim json = JObject.Parse(Fiskaly.BuildTaxpayerContent("B12345674", "Laboratorio Demo SL", "SPAIN_OTHER", city:="Madrid").ReadAsStringAsync().Result)
        Assert.Equal("Laboratorio Demo SL", json.SelectToken("content.issuer.legal_name").ToString())
        Assert.Equal("COMPANY", json.SelectToken("content.type").ToString())
    End Sub
End Class
