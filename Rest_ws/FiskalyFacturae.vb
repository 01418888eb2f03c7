' Converts a Facturae XML invoice into nested dictionaries shaped as an invoice-registration
' request body, and can also write that body to disk as indented JSON. It reads the document in
' order: the Invoice header and totals, then the buyer party (turned into the single recipient),
' then each InvoiceLine (turned into an item with its VAT category and amount), then any IRPF
' withholding. These are assembled into a content/data/metadata tree. The one shared function
' keeps no state between calls and throws when the Invoice, the key header values or the
' BuyerParty are missing.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Xml
Imports System.Xml.Linq
Imports System.Globalization

Imports System.Text.RegularExpressions


Partial Public Class Fiskaly


    ''' <summary>
    ''' Returns a dictionary holding "content" and "metadata". Parse errors from DateTime.Parse and
    ''' Decimal.Parse are not caught and reach the caller. A blank saveJsonPath only skips the file
    ''' write; the result is returned either way.
    ''' </summary>
    Public Shared Function Parse_facturae_to_fiskaly_invoice(xmlPath As String, Optional saveJsonPath As String = "") As Dictionary(Of String, Object)
        ' 1) Carga
        Dim xdoc = XDocument.Load(xmlPath)

        ' 2) Encuentra <Invoice>
        Dim invoiceElem = xdoc.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Invoice")
        ' The Invoice is the first element anywhere in the document whose local name is Invoice,
        ' whatever its namespace or depth. Later child lookups reuse this element's own namespace,
        ' so every child must share it.
        If invoiceElem Is Nothing Then
            Throw New Exception("No se encontró <Invoice> en el XML.")
        End If

        ' 3) Sub-nodos
        Dim headerElem = invoiceElem.Element(invoiceElem.Name.Namespace + "InvoiceHeader")
        ' Each lookup yields Nothing when the element is absent, and the null-conditional reads
        ' below then give Nothing instead of throwing.
        Dim issueElem = invoiceElem.Element(invoiceElem.Name.Namespace + "InvoiceIssueData")
        Dim totalsElem = invoiceElem.Element(invoiceElem.Name.Namespace + "InvoiceTotals")
        ' If a Corrective block is present, it later replaces the data "text" with a rectification
        ' note.
        Dim correctiveElem = headerElem?.Element(headerElem.Name.Namespace + "Corrective")

        ' 4) Sacamos serie, número, fecha, total
        Dim serieCode = headerElem?.Element(headerElem.Name.Namespace + "InvoiceSeriesCode")?.Value
        Dim invoiceNumber = headerElem?.Element(headerElem.Name.Namespace + "InvoiceNumber")?.Value
        Dim issueDateStr = issueElem?.Element(issueElem.Name.Namespace + "IssueDate")?.Value
        Dim invoiceTotalStr = totalsElem?.Element(totalsElem.Name.Namespace + "InvoiceTotal")?.Value

        ' An element that is present but empty yields "" rather than Nothing. It passes this check
        ' and then fails in the parse calls below.
        If serieCode Is Nothing OrElse invoiceNumber Is Nothing OrElse issueDateStr Is Nothing OrElse invoiceTotalStr Is Nothing Then
            Throw New Exception("Faltan datos clave: Serie, Número, Fecha o Total.")
        End If

        ' === FECHA Y NÚMERO ÚNICO ===
        Dim fechaBase As DateTime = DateTime.Parse(issueDateStr, System.Globalization.CultureInfo.InvariantCulture)

        ' Queremos la hora actual para no chocar con el historial
        Dim nowReal = DateTime.Now
        ' Creamos un DateTime con la misma fecha que la factura pero con la hora "actual"
        Dim dateTimeToRegister As New DateTime(
            fechaBase.Year, fechaBase.Month, fechaBase.Day,
            nowReal.Hour, nowReal.Minute, nowReal.Second
        )

        ' Para fiskaly, la 'issued_at' debe ser string, con formato "dd-MM-yyyy HH:mm:ss"
        Dim issuedAtStr As String = dateTimeToRegister.ToString("dd-MM-yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        ' Para la cabecera "transaction_date", solo la fecha en formato dd-MM-yyyy
        Dim tDate As String = fechaBase.ToString("dd-MM-yyyy", System.Globalization.CultureInfo.InvariantCulture)
        ' Para "full_amount"
        Dim invoiceTotalDec As Decimal = Decimal.Parse(invoiceTotalStr.Replace(",", "."), System.Globalization.CultureInfo.InvariantCulture)
        ' Commas become dots before parsing, so "1210,5" parses as 1210.5 and is sent as
        ' "1210.50".
        Dim fullAmountStr As String = invoiceTotalDec.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)

        ' Usamos serie + numero
        Dim uniqueInvoiceNumber = serieCode & "-" & invoiceNumber
        ' This goes to content "type", while the data block below is sent with "type" SIMPLIFIED.
        Dim invoiceType = "COMPLETE"

        ' --------------------------------------------------------------------------
        ' 5) PARTIES
        ' --------------------------------------------------------------------------
        Dim partiesElem = xdoc.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Parties")
        ' Parties is searched across the whole document, not only under Invoice, and the first
        ' match is used. BuyerParty must be its direct child.
        Dim buyerPartyElem = partiesElem?.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "BuyerParty")
        If buyerPartyElem Is Nothing Then
            Throw New Exception("No se encontró <BuyerParty> en el XML.")
        End If

        ' This is the first TaxIdentificationNumber at any depth under the buyer. It can be
        ' Nothing, and the id construction below calls methods on it.
        Dim buyerTaxId = buyerPartyElem.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "TaxIdentificationNumber")?.Value

        Dim buyerCorpName As String = Nothing
        Dim legalEntityElem = buyerPartyElem.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "LegalEntity")
        Dim individualElem = buyerPartyElem.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Individual")

        ' LegalEntity wins when both LegalEntity and Individual are present. If neither is
        ' present, legal_name is sent as Nothing.
        If legalEntityElem IsNot Nothing Then
            buyerCorpName = legalEntityElem.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "CorporateName")?.Value
        ElseIf individualElem IsNot Nothing Then
            Dim individualName = individualElem.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Name")?.Value
            Dim firstSurname = individualElem.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "FirstSurname")?.Value
            Dim secondSurname = individualElem.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "SecondSurname")?.Value
            Dim parts As String() = {individualName, firstSurname, secondSurname}
            ' Missing or blank name parts are dropped, so Name plus FirstSurname with no
            ' SecondSurname becomes two words joined by one space.
            buyerCorpName = String.Join(" ", parts.Where(Function(x) Not String.IsNullOrWhiteSpace(x)))
        End If

        Dim addressInSpainElem = buyerPartyElem.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "AddressInSpain")
        Dim overseasAddressElem = buyerPartyElem.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "OverseasAddress")
        ' A Spanish address is preferred. The overseas one is used only when no AddressInSpain
        ' exists.
        If addressInSpainElem Is Nothing Then
            addressInSpainElem = overseasAddressElem
        End If

        Dim addressToUse = addressInSpainElem
        Dim addressStr As String = Nothing
        Dim postalCodeStr As String = Nothing
        Dim townStr As String = Nothing
        Dim countryCodeStr As String = Nothing

        If addressToUse IsNot Nothing Then
            addressStr = addressToUse.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Address")?.Value
            postalCodeStr = addressToUse.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "PostCode")?.Value
            townStr = addressToUse.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Town")?.Value
            countryCodeStr = addressToUse.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "CountryCode")?.Value
        End If

        ' With no address, or a blank CountryCode, the buyer is treated as Spanish.
        If String.IsNullOrWhiteSpace(countryCodeStr) Then
            countryCodeStr = "ESP"
        End If

        ' Missing parts become empty text in the interpolation. The regex keeps only digits, Latin
        ' letters including Spanish accented ones, spaces and the listed punctuation. For example,
        ' "C/ Mayor 5; 2º" becomes "C/ Mayor 5 2º".
        Dim fullAddress As String = $"{addressStr} {townStr} {countryCodeStr}"
        fullAddress = Regex.Replace(
            fullAddress,
            "[^ 0-9A-Za-zñÑáÁàÀéÉèÈíÍïÏóÓòÒúÚüÜçÇ°ºª·.,()\-_/]",
            ""
        )

        ' Pasar de 3 letras a 2 si procede
        Dim countryCodeFiskaly = countryCodeStr ' p.ej. "ESP"
        ' Keys use the default case-sensitive comparer, so a lower-case code such as "esp" is not
        ' shortened.
        Dim countryCodeMapping As New Dictionary(Of String, String) From {
            {"ESP", "ES"},
            {"PRT", "PT"},
            {"DEU", "DE"},
            {"FRA", "FR"},
            {"ITA", "IT"},
            {"USA", "US"},
            {"GBR", "GB"},
            {"NLD", "NL"},
            {"BEL", "BE"},
            {"MEX", "MX"},
            {"MAR", "MA"},
            {"AUT", "AT"},
            {"BGR", "BG"},
            {"CYP", "CY"},
            {"CZE", "CZ"},
            {"DNK", "DK"},
            {"EST", "EE"},
            {"FIN", "FI"},
            {"GRC", "GR"},
            {"HRV", "HR"},
            {"HUN", "HU"},
            {"IRL", "IE"},
            {"LTU", "LT"},
            {"LUX", "LU"},
            {"LVA", "LV"},
            {"MLT", "MT"},
            {"POL", "PL"},
            {"ROU", "RO"},
            {"SWE", "SE"},
            {"SVN", "SI"},
            {"SVK", "SK"}
        }
        ' Only the listed 3-letter codes are shortened: every EU member state and a few
        ' others. Any other code, e.g. "CHE", stays 3 letters, so it matches neither "ES" nor
        ' the EU set and the buyer is sent as DOCUMENT.
        If countryCodeFiskaly.Length = 3 AndAlso countryCodeMapping.ContainsKey(countryCodeFiskaly) Then
            countryCodeFiskaly = countryCodeMapping(countryCodeFiskaly)
        End If

        ' ----------------------------------------------------------------------
        '  Tabla de prefijos UE
        ' ----------------------------------------------------------------------
        Dim euVatPrefixes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "AT", "BE", "BG", "CY", "CZ", "DE", "DK", "EE", "ES",
            "FI", "FR", "GR", "HR", "HU", "IE", "IT", "LT", "LU",
            "LV", "MT", "NL", "PL", "PT", "RO", "SE", "SI", "SK"
        }

        ' Spain is tested first with an exact "ES" match, even though "ES" is also in the EU set.
        ' The EU test ignores case.
        Dim isSpain As Boolean = (countryCodeFiskaly = "ES")
        Dim isEuForVat As Boolean = euVatPrefixes.Contains(countryCodeFiskaly)

        ' ----------------------------------------------------------------------
        '  Construimos "id" con legal_name, type, number, country_code, etc.
        ' ----------------------------------------------------------------------
        Dim idDict As New Dictionary(Of String, Object)
        idDict("legal_name") = buyerCorpName

        ' The buyer id takes one of three shapes. Spanish buyers get only tax_number, with "ES"
        ' text removed. EU buyers get type TAX_NUMBER. All others get type DOCUMENT. Every shape
        ' carries legal_name.
        If isSpain Then
            ' =>  tax_number => solo el NIF sin el prefijo
            idDict("tax_number") = buyerTaxId.Replace("ES", "").Trim()
        Else
            If isEuForVat Then
                ' =>   type = TAX_NUMBER, number = buyerTaxId, country_code
                idDict("type") = "TAX_NUMBER"
                ' For EU and non-EU buyers the number is sent trimmed but otherwise as written,
                ' including any country prefix.
                idDict("number") = buyerTaxId.Trim()
                idDict("country_code") = countryCodeFiskaly
            Else
                ' => type = DOCUMENT, number, country_code
                idDict("type") = "DOCUMENT"
                idDict("number") = buyerTaxId.Trim()
                idDict("country_code") = countryCodeFiskaly
            End If
        End If

        ' Town and country exist only inside address_line. postal_code is Nothing when no address
        ' element was found.
        Dim buyerPartyJson As New Dictionary(Of String, Object) From {
            {"id", idDict},
            {"address_line", fullAddress},      ' Dirección
            {"postal_code", postalCodeStr}      ' CP
        }

        ' --------------------------------------------------------------------------
        ' 6) LÍNEAS
        ' --------------------------------------------------------------------------
        Dim allInvoiceLines = invoiceElem.Element(invoiceElem.Name.Namespace + "Items").Elements().Where(Function(e) e.Name.LocalName = "InvoiceLine")
        ' Items are added in document order. Items must exist under Invoice, and each line needs
        ' Quantity and UnitPriceWithoutTax, or .Value throws on Nothing.
        Dim fiskalyLines As New List(Of Object)

        ' The SpecialTaxableEventCode is mapped to an exemption cause, and codes "01" and "02"
        ' both give TAXABLE_EXEMPT_1. Any other or missing code returns Nothing, and the line is
        ' then handled as an ordinary VAT line at its rate.
        Dim mapIva As Func(Of String, String) = Function(code As String) As String
                                                    Select Case code
                                                        Case "01" : Return "TAXABLE_EXEMPT_1"
                                                        Case "02" : Return "TAXABLE_EXEMPT_1"
                                                        Case "03" : Return "TAXABLE_EXEMPT_3"
                                                        Case "04" : Return "TAXABLE_EXEMPT_4"
                                                        Case "05" : Return "TAXABLE_EXEMPT_5"
                                                        Case "06" : Return "TAXABLE_EXEMPT_6"
                                                        Case "07" : Return "NON_TAXABLE_1"
                                                        Case Else : Return Nothing
                                                    End Select
                                                End Function

        For Each lineElem As XElement In allInvoiceLines
            Dim itemDesc = lineElem.Element(lineElem.Name.Namespace + "ItemDescription")?.Value
            If String.IsNullOrWhiteSpace(itemDesc) Then itemDesc = "Sin descripción"
            ' The comma-to-dot replacement lets "2,5" parse as 2.5.
            Dim qtyDec = Decimal.Parse(lineElem.Element(lineElem.Name.Namespace + "Quantity").Value.Replace(",", "."), CultureInfo.InvariantCulture)
            Dim unitPWithoutTax = Decimal.Parse(lineElem.Element(lineElem.Name.Namespace + "UnitPriceWithoutTax").Value.Replace(",", "."), CultureInfo.InvariantCulture)
            Dim lineDiscount As Decimal = 0.0D
            ' Only the first DiscountAmount anywhere under the line is read. Its amount, a
            ' TotalAmount child or else its own value, is the whole line's discount, not a
            ' per-unit value.
            Dim discountAmount = lineElem.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "DiscountAmount")
            If discountAmount IsNot Nothing Then
                Dim discTotal = If(discountAmount.Element(discountAmount.Name.Namespace + "TotalAmount"), discountAmount).Value
                If discTotal IsNot Nothing Then
                    lineDiscount = Decimal.Parse(discTotal.Replace(",", "."), CultureInfo.InvariantCulture)
                End If
            End If

            ' Calculamos el descuento por unidad
            Dim discountPerUnit As Decimal = 0.0D
            ' The per-unit discount is rounded to cents. A 10.00 discount on quantity 3 gives
            ' 3.33. A zero quantity skips the division and leaves no discount.
            If qtyDec <> 0 AndAlso lineDiscount <> 0 Then
                discountPerUnit = Math.Round(lineDiscount / qtyDec, 2)
            End If

            Dim taxRate = 0.0D
            Dim specialCode As String = Nothing
            Dim taxesOutputsElem = lineElem.Element(lineElem.Name.Namespace + "TaxesOutputs")
            ' Only the first Tax under TaxesOutputs is read. The rate stays 0 when there is no
            ' TaxesOutputs, no Tax or no TaxRate.
            If taxesOutputsElem IsNot Nothing Then
                Dim taxElem = taxesOutputsElem.Element(taxesOutputsElem.Name.Namespace + "Tax")
                If taxElem IsNot Nothing Then
                    Dim rateValue = taxElem.Element(taxElem.Name.Namespace + "TaxRate")?.Value
                    If rateValue IsNot Nothing Then
                        taxRate = Decimal.Parse(rateValue.Replace(",", "."), CultureInfo.InvariantCulture)
                    End If
                End If
            End If

            Dim specialTaxEventElem = lineElem.Element(lineElem.Name.Namespace + "SpecialTaxableEvent")
            If specialTaxEventElem IsNot Nothing Then
                Dim specialCodeLocal = specialTaxEventElem.Element(specialTaxEventElem.Name.Namespace + "SpecialTaxableEventCode")?.Value
                ' A code that does not map leaves specialCode Nothing, just as a missing
                ' SpecialTaxableEvent does.
                specialCode = mapIva(specialCodeLocal)
            End If

            ' Valor base para IVA
            Dim lineBase As Decimal
            Dim grossAmountElem = lineElem.Element(lineElem.Name.Namespace + "GrossAmount")
            ' A GrossAmount in the XML is used as the base unchanged. Without it, the base is
            ' rebuilt from the rounded per-unit discount: quantity 3, price 20.00 and discount
            ' 3.33 give (20.00 - 3.33) * 3 = 50.01, not 50.00.
            If grossAmountElem IsNot Nothing Then
                lineBase = Decimal.Parse(grossAmountElem.Value.Replace(",", "."), CultureInfo.InvariantCulture)
            Else
                lineBase = Math.Round((unitPWithoutTax - discountPerUnit) * qtyDec, 2)
            End If

            ' Exempt and zero-rate lines keep full_amount equal to the base.
            Dim fullAmt = lineBase
            ' VAT is added only for lines with no exemption code and a positive rate. The rate
            ' is a percentage: base 100.00 at 21 gives 21.00, so full_amount is 121.00. Half a
            ' cent rounds up.
            If specialCode Is Nothing AndAlso taxRate > 0 Then
                Dim ivaAmt = Math.Round(lineBase * (taxRate / 100D), 2, MidpointRounding.AwayFromZero)
                fullAmt += ivaAmt
            End If

            Dim categoryDict As New Dictionary(Of String, Object)
            ' An exempt line is sent as NO_VAT with its cause and no rate. Every other line is
            ' sent as VAT with the rate written as text, e.g. 21 becomes "21.00" and a missing
            ' rate becomes "0.00".
            If specialCode IsNot Nothing Then
                categoryDict("type") = "NO_VAT"
                categoryDict("cause") = specialCode
            Else
                categoryDict("type") = "VAT"
                categoryDict("rate") = taxRate.ToString("F2", CultureInfo.InvariantCulture)
            End If

            Dim systemDict = New Dictionary(Of String, Object) From {
                {"type", "REGULAR"},
                {"category", categoryDict}
            }

            ' unit_amount is the price before discount, and full_amount already includes VAT.
            ' "discount" is added only when the per-unit discount is nonzero.
            Dim itemDict As New Dictionary(Of String, Object) From {
                {"text", itemDesc},
                {"quantity", qtyDec.ToString("F2", CultureInfo.InvariantCulture)},
                {"unit_amount", unitPWithoutTax.ToString("F2", CultureInfo.InvariantCulture)},
                {"full_amount", fullAmt.ToString("F2", CultureInfo.InvariantCulture)},
                {"system", systemDict}
            }
            If discountPerUnit <> 0 Then
                itemDict("discount") = discountPerUnit.ToString("F2", CultureInfo.InvariantCulture)
            End If

            fiskalyLines.Add(itemDict)
        Next

        ' --------------------------------------------------------------------------
        '  TaxesWithheld => vat_withholding
        ' --------------------------------------------------------------------------
        Dim retencionAmount As String = Nothing
        ' TaxesWithheld must be a direct child of Invoice. Without it, no withholding is sent.
        Dim taxesWithheldElem = invoiceElem.Element(invoiceElem.Name.Namespace + "TaxesWithheld")

        If taxesWithheldElem IsNot Nothing Then
            ' Only the withheld Tax whose TaxTypeCode is "04" (IRPF) counts, and only the
            ' TotalAmount of its TaxAmount. Blank, zero or negative amounts leave
            ' vat_withholding out entirely.
            Dim irpfWithheldNode = taxesWithheldElem.Descendants().FirstOrDefault(
                Function(e) e.Name.LocalName = "Tax" AndAlso
                   e.Elements().Any(Function(x) x.Name.LocalName = "TaxTypeCode" AndAlso x.Value = "04")
            )
            If irpfWithheldNode IsNot Nothing Then
                ' The parent check takes the TotalAmount inside TaxAmount, so a TotalAmount under
                ' another parent, such as the taxable base, is not picked up.
                Dim retencionNode = irpfWithheldNode.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "TotalAmount" AndAlso e.Parent.Name.LocalName = "TaxAmount")
                If retencionNode IsNot Nothing Then
                    Dim amtVal = retencionNode.Value
                    If Not String.IsNullOrWhiteSpace(amtVal) Then
                        Dim amtDec = Decimal.Parse(amtVal.Replace(",", "."), CultureInfo.InvariantCulture)
                        If amtDec > 0 Then
                            retencionAmount = amtDec.ToString("F2", CultureInfo.InvariantCulture)
                        End If
                    End If
                End If
            End If
        End If

        ' --------------------------------------------------------------------------
        '  DATA (cabecera)
        ' --------------------------------------------------------------------------
        Dim dataDict As New Dictionary(Of String, Object) From {
            {"type", "SIMPLIFIED"},
            {"number", uniqueInvoiceNumber},
            {"series", serieCode},
            {"issued_at", issuedAtStr},       ' <-- hora real
            {"transaction_date", tDate},      ' <-- fecha sin hora
            {"text", "Factura generada desde XML"},
            {"full_amount", fullAmountStr},
            {"items", fiskalyLines.ToArray}
        }

        ' A missing InvoiceNumber, series or reason prints as empty text, so the note can read
        ' "Rectif. factura -15. Motivo: " when the series is absent.
        If correctiveElem IsNot Nothing Then
            Dim corrInvoiceNumber = correctiveElem.Element(correctiveElem.Name.Namespace + "InvoiceNumber")?.Value
            Dim corrSeriesCode = correctiveElem.Element(correctiveElem.Name.Namespace + "InvoiceSeriesCode")?.Value
            Dim corrReason = correctiveElem.Element(correctiveElem.Name.Namespace + "ReasonDescription")?.Value
            dataDict("text") = $"Rectif. factura {corrSeriesCode}-{corrInvoiceNumber}. Motivo: {corrReason}"
        End If

        ' The buyer is the only recipient.
        Dim contentDict As New Dictionary(Of String, Object) From {
            {"type", invoiceType},
            {"data", dataDict},
            {"recipients", New List(Of Object) From {buyerPartyJson}}
        }

        ' The withholding is placed on content, beside "data", not inside it.
        If retencionAmount IsNot Nothing Then
            contentDict("vat_withholding") = retencionAmount
        End If

        Dim finalJson As New Dictionary(Of String, Object) From {
            {"content", contentDict},
            {"metadata", New Dictionary(Of String, Object) From {
                {"source", "Facturae XML"}
            }}
        }

        If Not String.IsNullOrWhiteSpace(saveJsonPath) Then
            ' The nested dictionaries and the items array serialize as JSON objects and an array.
            ' WriteAllText replaces any existing file at saveJsonPath.
            Dim text = Newtonsoft.Json.JsonConvert.SerializeObject(finalJson, Newtonsoft.Json.Formatting.Indented)
            File.WriteAllText(saveJsonPath, text)
        End If

        ' The caller gets the same tree that was serialized, whether or not a file was written.
        Return finalJson

    End Function

End Class
