' Converts a Facturae invoice XML file into the nested dictionary shape of a Fiskaly invoice
' request, optionally saving it as indented JSON. The single shared function reads the XML in one
' pass, in this order: header fields, buyer identity and address, one item per InvoiceLine, then
' an extra negative item for any global discount and an optional withholding amount. Those pieces
' are assembled into "data", then "content", and finally a root holding "content" and "metadata".
' Missing key header values or a missing BuyerParty raise an exception before anything is built or
' written.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq
Imports System.Xml.Linq
Imports System.IO
Imports System.Globalization

Partial Public Class Fiskaly
    ''' <summary>
    ''' Returns the root dictionary whether or not saveJsonPath is given. Numbers are emitted as
    ''' invariant-culture strings with two decimals, and decimal commas in the XML are accepted by
    ''' swapping them for dots before parsing.
    ''' </summary>
    Public Shared Function Parse_facturae_to_fiskaly_invoice_V5(xmlPath As String,
                                                        Optional saveJsonPath As String = "") _
             As Dictionary(Of String, Object)

        ' Invoice is found anywhere in the document by local name, so any Facturae namespace
        ' prefix is accepted. Its child elements are then looked up in Invoice's own namespace.
        Dim xdoc = XDocument.Load(xmlPath)

        '— Cabecera Facturae
        Dim inv = xdoc.Descendants() _
              .FirstOrDefault(Function(e) e.Name.LocalName = "Invoice")
        If inv Is Nothing Then
            Throw New Exception("No se encontró <Invoice> en el XML.")
        End If

        ' Any of these three may be Nothing; the null-conditional reads below then yield Nothing
        ' and trip the required-data check.
        Dim header = inv.Element(inv.Name.Namespace + "InvoiceHeader")
        Dim issd = inv.Element(inv.Name.Namespace + "InvoiceIssueData")
        Dim totals = inv.Element(inv.Name.Namespace + "InvoiceTotals")

        '— Corrección (nodo <Corrective>)
        Dim corrective = header?.Element(header.Name.Namespace + "Corrective")

        Dim series = header?.Element(header.Name.Namespace + "InvoiceSeriesCode")?.Value
        Dim number = header?.Element(header.Name.Namespace + "InvoiceNumber")?.Value
        Dim issued = issd?.Element(issd.Name.Namespace + "IssueDate")?.Value
        ' For example, an InvoiceTotal of "121,00" becomes 121, and fullAmount becomes "121.00".
        Dim total = totals?.Element(totals.Name.Namespace + "InvoiceTotal")?.Value

        ' Series, number, issue date and total are the only required header values; everything
        ' else has a fallback or is simply left out.
        If series Is Nothing OrElse number Is Nothing OrElse
           issued Is Nothing OrElse total Is Nothing Then
            Throw New Exception("Faltan datos clave: Serie, Número, Fecha o Total.")
        End If

        '— Formateo de fechas y totales
        Dim dt = DateTime.Parse(issued)
        ' The time part is the literal text 00:00:00, so only the date of IssueDate is kept.
        Dim issuedAt = dt.ToString("dd-MM-yyyy 00:00:00")
        Dim shortDate = dt.ToString("dd-MM-yyyy")
        Dim amount = Decimal.Parse(total.Replace(",", "."),
                               Globalization.CultureInfo.InvariantCulture)
        Dim fullAmount = amount.ToString("F2",
                                     Globalization.CultureInfo.InvariantCulture)

        '— ID externo
        Dim externalId = $"{series}-{number}"
        ' With series "A" and number "12", the number sent is "A-12", while the series is also
        ' sent on its own.
        Dim postType = "COMPLETE"

        '— Datos del cliente (Facturae/Anexos)
        Dim partiesElement = xdoc.Descendants() _
          .FirstOrDefault(Function(e) e.Name.LocalName = "Parties")

        ' Parties is the first one anywhere in the document, and BuyerParty must be its direct
        ' child.
        Dim buyerParty = partiesElement?.Elements() _
                 .FirstOrDefault(Function(e) e.Name.LocalName = "BuyerParty")

        If buyerParty Is Nothing Then
            Throw New Exception("No se encontró <BuyerParty> en el XML.")
        End If

        Dim buyerTIN = buyerParty.Descendants() _
                 .FirstOrDefault(Function(e) e.Name.LocalName = "TaxIdentificationNumber")?.Value

        Dim legalName As String = Nothing

        Dim legalEnt = buyerParty.Elements() _
                 .FirstOrDefault(Function(e) e.Name.LocalName = "LegalEntity")
        Dim ind = buyerParty.Elements() _
                 .FirstOrDefault(Function(e) e.Name.LocalName = "Individual")

        ' A LegalEntity is preferred over an Individual. If neither is present, legal_name stays
        ' Nothing.
        If legalEnt IsNot Nothing Then
            legalName =
                legalEnt.Elements() _
                        .FirstOrDefault(Function(e) e.Name.LocalName = "CorporateName")?.Value
        ElseIf ind IsNot Nothing Then
            Dim nameT = ind.Elements() _
               .FirstOrDefault(Function(e) e.Name.LocalName = "Name")?.Value
            Dim sur1 = ind.Elements() _
               .FirstOrDefault(Function(e) e.Name.LocalName = "FirstSurname")?.Value
            Dim sur2 = ind.Elements() _
               .FirstOrDefault(Function(e) e.Name.LocalName = "SecondSurname")?.Value
            ' Blank parts are skipped, so Name "Ana", no FirstSurname and SecondSurname "Ruiz"
            ' give "Ana Ruiz".
            legalName = String.Join(" ",
                          {nameT, sur1, sur2}.Where(Function(x) Not String.IsNullOrWhiteSpace(x)))
        End If

        '— Dirección en España y Extranjero
        Dim spainAddr = buyerParty.Descendants() _
               .FirstOrDefault(Function(e) e.Name.LocalName = "AddressInSpain")
        Dim foreignAddr = buyerParty.Descendants() _
               .FirstOrDefault(Function(e) e.Name.LocalName = "OverseasAddress")
        ' A Spanish address is preferred over an overseas one when both exist.
        Dim addrEl = If(spainAddr, foreignAddr)

        Dim street As String = Nothing
        Dim postalCode As String = Nothing
        Dim town As String = Nothing
        Dim countryCode As String = Nothing

        If addrEl IsNot Nothing Then
            street = addrEl.Elements() _
                  .FirstOrDefault(Function(e) e.Name.LocalName = "Address")?.Value

            postalCode = addrEl.Elements() _
                    .FirstOrDefault(Function(e) e.Name.LocalName = "PostCode")?.Value

            town = addrEl.Elements() _
                 .FirstOrDefault(Function(e) e.Name.LocalName = "Town")?.Value

            countryCode = addrEl.Elements() _
                     .FirstOrDefault(Function(e) e.Name.LocalName = "CountryCode")?.Value
        End If

        ' When there is no address or no CountryCode, the buyer is treated as Spanish.
        If String.IsNullOrWhiteSpace(countryCode) Then countryCode = "ESP"

        Dim addressLine = ComposeAddressLine(street, town, countryCode)

        '— Sanitizar dirección completa
        addressLine = addressLine.Replace("""", "").Replace("\", "")
        ' Solo letras (incluidas ñÑ), números y símbolos comunes permitidos:
        addressLine = Regex.Replace(addressLine, "[^ 0-9A-Za-zñÑáÁàÀéÉèÈíÍïÏóÓòÒúÚüÜĿŀçÇ°ºª·.,()\-_/&ß']", "")

        '— Ajustar countryCode y clasificarlo con ambito_fac
        Dim isoCountryCode = countryCode
        ' Only these alpha-3 codes are converted, every EU member state and a few others; any
        ' other three-letter code passes through unchanged and is then classed as neither
        ' Spanish nor EU.
        Dim alpha3ToAlpha2 = New Dictionary(Of String, String) From {
            {"ESP", "ES"}, {"PRT", "PT"}, {"DEU", "DE"}, {"FRA", "FR"}, {"ITA", "IT"},
            {"USA", "US"}, {"GBR", "GB"}, {"NLD", "NL"}, {"BEL", "BE"}, {"MEX", "MX"},
            {"MAR", "MA"},
            {"AUT", "AT"}, {"BGR", "BG"}, {"CYP", "CY"}, {"CZE", "CZ"}, {"DNK", "DK"},
            {"EST", "EE"}, {"FIN", "FI"}, {"GRC", "GR"}, {"HRV", "HR"}, {"HUN", "HU"},
            {"IRL", "IE"}, {"LTU", "LT"}, {"LUX", "LU"}, {"LVA", "LV"}, {"MLT", "MT"},
            {"POL", "PL"}, {"ROU", "RO"}, {"SWE", "SE"}, {"SVN", "SI"}, {"SVK", "SK"}
        }
        ' Two-letter codes skip the conversion, so "ES" already counts as Spanish.
        If isoCountryCode.Length = 3 AndAlso alpha3ToAlpha2.ContainsKey(isoCountryCode) Then
            isoCountryCode = alpha3ToAlpha2(isoCountryCode)
        End If

        Dim isSpanish As Boolean = (isoCountryCode = "ES")

        ' ES is in this set but is never reached here, because Spanish buyers take the first
        ' branch below.
        Dim isEUOtherCountries As Boolean = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "AT", "BE", "BG", "CY", "CZ", "DE", "DK", "EE", "ES", "FI", "FR",
            "GR", "HR", "HU", "IE", "IT", "LT", "LU", "LV", "MT", "NL", "PL",
            "PT", "RO", "SE", "SI", "SK"
        }.Contains(isoCountryCode)

        '— Montar el bloque “id”
        Dim idBlock As New Dictionary(Of String, Object) From {
            {"legal_name", legalName}
        }

        ' For a TIN such as "ES12345678Z", the Spanish branch sends tax_number "12345678Z".
        ' Foreign buyers instead get a typed id carrying the converted country code. For example,
        ' "PRT" becomes "PT", so the type is TAX_NUMBER, while "USA" becomes "US", so the type is
        ' DOCUMENT.
        If isSpanish Then
            idBlock("tax_number") = buyerTIN.Replace("ES", "").Trim()
        Else
            If isEUOtherCountries Then
                idBlock("type") = "TAX_NUMBER"
            Else
                idBlock("type") = "DOCUMENT"
            End If
            idBlock("number") = buyerTIN.Trim()
            idBlock("country_code") = isoCountryCode
        End If

        '— Recipient
        Dim rec As New Dictionary(Of String, Object) From {
            {"id", idBlock},
            {"address_line", addressLine},
            {"postal_code", postalCode}
        }
        '— Items y descuentos
        Dim items = inv.Element(inv.Name.Namespace + "Items")
        Dim invoiceLines = items?.Elements() _
                    .Where(Function(e) e.Name.LocalName = "InvoiceLine")

        Dim itemsList As New List(Of Object)

        ' Maps a SpecialTaxableEventCode to an exemption cause. Codes 01 and 02 share the same
        ' cause, and an unknown or absent code returns Nothing, which makes the line fall back to
        ' ordinary VAT.
        Dim MapTax As Func(Of String, String) = Function(code)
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

        ' If Items is absent, invoiceLines is Nothing and no item is produced.
        For Each ln In invoiceLines

            '— Descripción (permitiendo letras, números, puntuación básica y ñÑ) y fallback si queda vacía
            Dim itemText = ln.Element(ln.Name.Namespace + "ItemDescription")?.Value
            If itemText IsNot Nothing Then
                ' This allowed set differs from the address filter: it also keeps colon, double
                ' quote and question and exclamation marks. The "No descripción" fallback applies
                ' when nothing survives the filter.
                itemText = Regex.Replace(itemText, "[^ 0-9A-Za-zñÑáÁàÀéÉèÈíÍïÏóÓòÒúÚüÜçÇ°ºª·.,:""()¿?¡!\-_/]", "")
            End If
            If String.IsNullOrWhiteSpace(itemText) Then itemText = "No descripción"

            ' Quantity and UnitPriceWithoutTax are read without null checks, so every InvoiceLine
            ' is expected to carry both.
            Dim qty = Decimal.Parse(
                          ln.Element(ln.Name.Namespace + "Quantity").Value.Replace(",", "."),
                          Globalization.CultureInfo.InvariantCulture)

            Dim unitPrice = Decimal.Parse(
                          ln.Element(ln.Name.Namespace + "UnitPriceWithoutTax").Value.Replace(",", "."),
                          Globalization.CultureInfo.InvariantCulture)

            ' Descuento proporcional
            Dim discountAmountEl = ln.Descendants() _
          .FirstOrDefault(Function(e) e.Name.LocalName = "DiscountAmount")

            ' Only the first DiscountAmount under the line is used: its TotalAmount child, or
            ' else its own value.
            Dim discountTotal As Decimal = 0
            If discountAmountEl IsNot Nothing Then
                Dim ta As XElement = If(discountAmountEl.Element(discountAmountEl.Name.Namespace + "TotalAmount"), discountAmountEl)
                If ta IsNot Nothing Then
                    discountTotal = Decimal.Parse(ta.Value.Replace(",", "."),
                                 Globalization.CultureInfo.InvariantCulture)
                End If
            End If

            Dim discountPerUnit As Decimal = 0D
            ' The line discount is spread per unit and rounded away from zero. For example, a
            ' discount of 10 over quantity 3 gives 3.33. A zero quantity leaves the discount at 0.
            If qty <> 0D AndAlso discountTotal <> 0D Then
                discountPerUnit = Math.Round(discountTotal / qty, 2, MidpointRounding.AwayFromZero)
            End If

            Dim vatRate As Decimal = 0D
            Dim taxExemptCode As String = Nothing

            ' Only the first Tax under TaxesOutputs is read. Without a TaxRate the rate stays 0,
            ' which is sent as "0.00".
            Dim taxesOutputsEl = ln.Element(ln.Name.Namespace + "TaxesOutputs")
            If taxesOutputsEl IsNot Nothing Then
                Dim taxEl = taxesOutputsEl.Element(taxesOutputsEl.Name.Namespace + "Tax")
                If taxEl IsNot Nothing Then
                    ' — Leer TaxRate si está presente
                    Dim rateNode = taxEl.Element(taxEl.Name.Namespace + "TaxRate")
                    If rateNode IsNot Nothing Then
                        vatRate = Decimal.Parse(rateNode.Value.Replace(",", "."),
                                        Globalization.CultureInfo.InvariantCulture)
                    End If
                End If
            End If

            Dim specialTaxableEventEl = ln.Element(ln.Name.Namespace + "SpecialTaxableEvent")
            If specialTaxableEventEl IsNot Nothing Then
                Dim codeNode = specialTaxableEventEl.Element(specialTaxableEventEl.Name.Namespace + "SpecialTaxableEventCode")
                taxExemptCode = MapTax(codeNode?.Value)
            End If

            ' An exemption cause, when mapped, replaces the VAT rate entirely, so an exempt line
            ' carries no rate.
            Dim category As New Dictionary(Of String, Object)
            If taxExemptCode IsNot Nothing Then
                category("type") = "NO_VAT"
                category("cause") = taxExemptCode
            Else
                category("type") = "VAT"
                category("rate") = vatRate.ToString("F2", Globalization.CultureInfo.InvariantCulture)
            End If

            Dim system As New Dictionary(Of String, Object) From {
                {"type", "REGULAR"},
                {"category", category}
            }

            ' Calcular grossAmount y fullAmount
            Dim grossAmountEl = ln.Element(ln.Name.Namespace + "GrossAmount")
            Dim grossAmount As Decimal
            ' A GrossAmount from the XML takes precedence. Otherwise the amount is computed with
            ' Math.Round's default to-even rounding. For example, unit price 20, discount per unit
            ' 3.33 and quantity 3 give 16.67 × 3 = 50.01.
            If grossAmountEl IsNot Nothing Then
                grossAmount = Decimal.Parse(grossAmountEl.Value.Replace(",", "."),
                                       Globalization.CultureInfo.InvariantCulture)
            Else
                grossAmount = Math.Round((unitPrice - discountPerUnit) * qty, 2)
            End If

            Dim full_amount As Decimal = grossAmount

            Dim itm As New Dictionary(Of String, Object) From {
                {"text", itemText},
                {"quantity", qty.ToString("F2", Globalization.CultureInfo.InvariantCulture)},
                {"unit_amount", unitPrice.ToString("F2", Globalization.CultureInfo.InvariantCulture)},
                {"full_amount", full_amount.ToString("F2", Globalization.CultureInfo.InvariantCulture)},
                {"system", system}
            }

            ' The discount key is added only when a per-unit discount exists.
            If discountPerUnit <> 0 Then
                itm("discount") = discountPerUnit.ToString("F2", Globalization.CultureInfo.InvariantCulture)
            End If

            itemsList.Add(itm)

        Next

        '— Descuento global
        Dim discNode = totals.Element(totals.Name.Namespace + "TotalGeneralDiscounts")
        If discNode IsNot Nothing Then
            Dim discGen = Decimal.Parse(discNode.Value.Replace(",", "."),
                         Globalization.CultureInfo.InvariantCulture)
            ' The discount becomes one extra item with negative amounts. For example, 5.5 gives
            ' unit_amount and full_amount of "-5.50". It reuses the first item's "system"
            ' dictionary instance, so it needs at least one InvoiceLine to exist.
            If discGen > 0D Then
                Dim sysPh = CType(itemsList(0)("system"), Dictionary(Of String, Object))
                Dim discItem As New Dictionary(Of String, Object) From {
                 {"text", "Descuento global"},
                 {"quantity", "1.00"},
                 {"unit_amount", (-discGen).ToString("F2", Globalization.CultureInfo.InvariantCulture)},
                 {"discount", "0.00"},
                 {"full_amount", (-discGen).ToString("F2", Globalization.CultureInfo.InvariantCulture)},
                 {"system", sysPh}
            }
                ' Only the discount line gets a concept, and only for non-Spanish buyers.
                If Not isSpanish Then
                    discItem("concept") = "INTERNATIONAL_SERVICE"
                End If
                itemsList.Add(discItem)
            End If
        End If

        '— vat_withholding
        Dim vatWithholding As String = Nothing
        Dim taxesWithhEl = inv.Element(inv.Name.Namespace + "TaxesWithheld")
        If taxesWithhEl IsNot Nothing Then
            ' Only the first Tax whose TaxTypeCode is "04" (IRPF) counts toward the withholding,
            ' with the TotalAmount of its TaxAmount.
            Dim retencionTax = taxesWithhEl.Descendants() _
                               .FirstOrDefault(
                                   Function(e) e.Name.LocalName = "Tax" AndAlso
                                   e.Elements().Any(
                                       Function(x) _
                                           x.Name.LocalName = "TaxTypeCode" AndAlso
                                           x.Value = "04"))
            ' Only a positive TotalAmount is emitted, and content gets a vat_withholding key only
            ' in that case.
            If retencionTax IsNot Nothing Then
                Dim totalAmountStr = retencionTax.Descendants() _
                                .FirstOrDefault(Function(e) e.Name.LocalName = "TotalAmount" AndAlso e.Parent.Name.LocalName = "TaxAmount")?.Value
                If Not String.IsNullOrWhiteSpace(totalAmountStr) Then
                    Dim taxVal = Decimal.Parse(totalAmountStr.Replace(",", "."),
                                    Globalization.CultureInfo.InvariantCulture)
                    If taxVal > 0D Then
                        vatWithholding = (taxVal).ToString("F2", Globalization.CultureInfo.InvariantCulture)
                    End If
                End If
            End If
        End If

        '— “data”
        Dim data As New Dictionary(Of String, Object) From {
            {"type", "SIMPLIFIED"},
            {"number", externalId},
            {"series", series},
            {"issued_at", issuedAt},
            {"transaction_date", shortDate},
            {"text", "Factura generada desde XML"},
            {"full_amount", fullAmount},
            {"items", itemsList.ToArray()}
        }

        ' Incluir información de corrección si procede
        If corrective IsNot Nothing Then
            ' Any of these may be Nothing, and interpolation then leaves it empty. For example, a
            ' missing reason yields "Rectif. factura A-12. Motivo: ".
            Dim invoiceNumberToCorrect = corrective.Element(corrective.Name.Namespace + "InvoiceNumber")?.Value
            Dim invoiceSeriesToCorrect = corrective.Element(corrective.Name.Namespace + "InvoiceSeriesCode")?.Value
            Dim correctionReason = corrective.Element(corrective.Name.Namespace + "ReasonDescription")?.Value

            ' El descriptor de corrección sustituye al "text" existente
            data("text") = _
                $"Rectif. factura {invoiceSeriesToCorrect}-{invoiceNumberToCorrect}. Motivo: {correctionReason}"
        End If

        '— “content”
        Dim content As New Dictionary(Of String, Object) From {
            {"type", postType},
            {"data", data},
            {"recipients", New List(Of Object) From {rec}}
        }
        ' Leaving the key out, rather than sending Nothing, keeps it absent from the serialized
        ' JSON.
        If vatWithholding IsNot Nothing Then
            content("vat_withholding") = vatWithholding
        End If
        '— JSON final
        Dim finalJson As New Dictionary(Of String, Object) From {
            {"content", content},
            {"metadata", New Dictionary(Of String, Object) From {
                {"source", "Facturae XML"}
            }}
        }

        ' The JSON is written only when a non-blank path is given, replacing any existing file at
        ' that path.
        If Not String.IsNullOrWhiteSpace(saveJsonPath) Then
            Dim json = JsonConvert.SerializeObject(finalJson, Formatting.Indented)
            IO.File.WriteAllText(saveJsonPath, json)
        End If

        Return finalJson
    End Function
End Class
