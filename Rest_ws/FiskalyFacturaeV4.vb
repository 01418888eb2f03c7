' Converts a Facturae-style invoice XML file into a nested payload of dictionaries, lists and
' strings that is ready for JSON serialization, and can optionally write that payload to disk. One
' shared function reads the header, totals and buyer party. It turns the buyer's country into a
' Spain, EU or other decision, which sets both the shape of the recipient id and whether each item
' gets a concept. It then builds one item per InvoiceLine, plus an optional negative
' global-discount item, and adds withholding and corrective text last. Amounts are read by turning
' commas into dots, parsed with the invariant culture, and written back with two decimals.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class Fiskaly
    ''' <summary>
    ''' Returns a dictionary with "content" and "metadata" keys. It throws if no Invoice element is
    ''' found, if any of series, number, issue date or total is missing, or if there is no
    ''' BuyerParty under Parties. A blank saveJsonPath skips writing the file.
    ''' </summary>
    Public Shared Function Parse_facturae_to_fiskaly_invoice_V4(xmlPath As String, Optional saveJsonPath As String = "") As Dictionary(Of String, Object)
        Dim facturaeDoc = XDocument.Load(xmlPath)

        ' Buscar la estructura con namespace flexible (sin prefix)
        Dim invoice = facturaeDoc.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Invoice")
        If invoice Is Nothing Then Throw New Exception("No se encontró <Invoice> en el XML.")

        ' These direct child lookups use the Invoice element's own namespace, so the children must
        ' share it; the buyer lookups further down match on local name only.
        Dim invoiceHeader = invoice.Element(invoice.Name.Namespace + "InvoiceHeader")
        Dim invoiceIssueData = invoice.Element(invoice.Name.Namespace + "InvoiceIssueData")
        Dim invoiceTotals = invoice.Element(invoice.Name.Namespace + "InvoiceTotals")
        ' Stays Nothing when there is no header or no Corrective node, and that later decides
        ' whether the rectification text replaces the default text.
        Dim corrective = invoiceHeader?.Element(invoiceHeader.Name.Namespace + "Corrective")

        Dim serie = invoiceHeader?.Element(invoiceHeader.Name.Namespace + "InvoiceSeriesCode")?.Value
        Dim invoiceNumber = invoiceHeader?.Element(invoiceHeader.Name.Namespace + "InvoiceNumber")?.Value
        Dim issueDateStr = invoiceIssueData?.Element(invoiceIssueData.Name.Namespace + "IssueDate")?.Value
        Dim totalStr = invoiceTotals?.Element(invoiceTotals.Name.Namespace + "InvoiceTotal")?.Value

        ' Only a missing element fails here; an element that is present but empty passes and
        ' reaches the parsing below.
        If serie Is Nothing OrElse invoiceNumber Is Nothing OrElse issueDateStr Is Nothing OrElse totalStr Is Nothing Then
            Throw New Exception("Faltan datos clave: Serie, Número, Fecha o Total.")
        End If

        ' DateTime.Parse uses the current culture. Both derived strings use day-month-year with
        ' dashes, and issuedAt always has its time fixed at midnight.
        Dim issueDate = DateTime.Parse(issueDateStr)
        Dim issuedAt = issueDate.ToString("dd-MM-yyyy 00:00:00")
        Dim transactionDate = issueDate.ToString("dd-MM-yyyy")
        ' Example: "1234,50" becomes "1234.50", parses to 1234.50 and is formatted as "1234.50";
        ' "99" becomes "99.00".
        Dim totalAmount = Decimal.Parse(totalStr.Replace(",", "."), CultureInfo.InvariantCulture)
        Dim totalAmountStr = totalAmount.ToString("F2", CultureInfo.InvariantCulture)


        ' Series and number joined by a dash, e.g. series "A" and number "15" give "A-15".
        Dim fullNumber As String = serie & "-" & invoiceNumber
        ' The content type is COMPLETE, while the data block built below is typed SIMPLIFIED; the
        ' two are separate keys in the payload.
        Dim invoiceType As String = "COMPLETE"

        ' --------------------- comprador -------------------------------

        ' Buscar el nodo <BuyerParty> de forma flexible con el namespace
        Dim buyerPartyNode = facturaeDoc.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Parties")?.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "BuyerParty")
        If buyerPartyNode Is Nothing Then Throw New Exception("No se encontró <BuyerParty> en el XML.")

        ' Takes the first TaxIdentificationNumber at any depth under the buyer.
        Dim nif = buyerPartyNode.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "TaxIdentificationNumber")?.Value
        Dim corporateName = buyerPartyNode.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "LegalEntity")?.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "CorporateName")?.Value

        Dim name As String = Nothing
        Dim individual = buyerPartyNode.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Individual")
        ' LegalEntity wins even if an Individual node also exists; name stays Nothing when neither
        ' is present or CorporateName is missing.
        If buyerPartyNode.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "LegalEntity") IsNot Nothing Then
            name = corporateName
        ElseIf individual IsNot Nothing Then
            Dim firstName = individual.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Name")?.Value
            Dim firstSurname = individual.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "FirstSurname")?.Value
            Dim secondSurname = individual.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "SecondSurname")?.Value
            ' Blank parts are dropped before joining, so a name with an empty second surname
            ' yields two words separated by a single space.
            name = String.Join(" ", {firstName, firstSurname, secondSurname}.Where(Function(x) Not String.IsNullOrWhiteSpace(x)))
        End If


        ' A Spanish address is preferred, and the overseas address is used only when
        ' AddressInSpain is absent.
        Dim addressNode = buyerPartyNode.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "AddressInSpain")
        Dim overseasAddressNode = buyerPartyNode.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "OverseasAddress")
        If addressNode Is Nothing Then
            addressNode = overseasAddressNode
        End If
        Dim addressNode_Comprador = addressNode
        Dim address As String = Nothing
        Dim postalCode As String = Nothing
        Dim city As String = Nothing
        Dim countryCode As String = Nothing

        If addressNode_Comprador IsNot Nothing Then
            address = addressNode_Comprador.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Address")?.Value
            postalCode = addressNode_Comprador.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "PostCode")?.Value
            city = addressNode_Comprador.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Town")?.Value
            countryCode = addressNode_Comprador.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "CountryCode")?.Value
        End If

        ' A missing country becomes "ESP", which the mapping below turns into "ES", so a buyer
        ' without a country is treated as Spanish.
        If String.IsNullOrWhiteSpace(countryCode) Then
            countryCode = "ESP" ' Valor por defecto si no se proporciona
        End If
        Dim addressLine = ComposeAddressLine(address, city, countryCode)
        ' Limpieza de dobles comillas y símbolo de escape
        addressLine = addressLine.Replace("""", "").Replace("\", "")
        ' Eliminación de símbolos no permitidos
        addressLine = Regex.Replace(addressLine, "[^ 0-9A-Za-zñÑáÁàÀéÉèÈíÍïÏóÓòÒúÚüÜĿŀçÇ°ºª·.,()\-_/&ß']", "")
        ' A separate variable, so the alpha-3 to alpha-2 conversion leaves countryCode, already
        ' used for the address line, untouched.
        Dim countryCodeForRecipient As String = countryCode

        ' Mapeo de ISO 3166-1 alpha-3 (3 letras) a alpha-2 (2 letras)
        Dim alpha3To2 As New Dictionary(Of String, String) From {
            {"ESP", "ES"}, {"PRT", "PT"}, {"DEU", "DE"}, {"FRA", "FR"}, {"ITA", "IT"},
            {"USA", "US"}, {"GBR", "GB"}, {"NLD", "NL"}, {"BEL", "BE"}, {"MEX", "MX"},
            {"MAR", "MA"},
            {"AUT", "AT"}, {"BGR", "BG"}, {"CYP", "CY"}, {"CZE", "CZ"}, {"DNK", "DK"},
            {"EST", "EE"}, {"FIN", "FI"}, {"GRC", "GR"}, {"HRV", "HR"}, {"HUN", "HU"},
            {"IRL", "IE"}, {"LTU", "LT"}, {"LUX", "LU"}, {"LVA", "LV"}, {"MLT", "MT"},
            {"POL", "PL"}, {"ROU", "RO"}, {"SWE", "SE"}, {"SVN", "SI"}, {"SVK", "SK"}
        }

        ' Si es ISO 3166-1 alpha-3, conviértelo a alpha-2
        If countryCodeForRecipient.Length = 3 AndAlso alpha3To2.ContainsKey(countryCodeForRecipient) Then
            ' Codes missing from this table, none of them an EU member state, pass through
            ' unchanged. An unlisted three-letter code is then neither "ES" nor in the EU set.
            countryCodeForRecipient = alpha3To2(countryCodeForRecipient)
        End If

        ' Define si es España ('ES') o Comunitario
        Dim esEspana As Boolean = countryCodeForRecipient = "ES"
        ' The EU set ignores case, but the Spain check above and the alpha-3 lookup are
        ' case-sensitive. A lowercase "es" therefore counts as a non-Spanish EU code.
        Dim esComunitario As Boolean = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "AT", "BE", "BG", "CY", "CZ", "DE", "DK", "EE", "ES", "FI",
            "FR", "GR", "HR", "HU", "IE", "IT", "LT", "LU", "LV", "MT",
            "NL", "PL", "PT", "RO", "SE", "SI", "SK"
        }.Contains(countryCodeForRecipient)

        ' Construcción del bloque id con o sin tipo de identificador según el país
        Dim recipientId As New Dictionary(Of String, Object) From {
            {"legal_name", name}
        }
        ' For Spain the id carries only tax_number, with every "ES" substring removed. For
        ' example, "ESX1234567Y" becomes "X1234567Y".
        If esEspana Then
            ' Si es España, solo NIF limpio (sin el ES) y sin type
            recipientId("tax_number") = nif.Replace("ES", "").Trim()
        Else
            ' Si es extranjero, se añade type y number, y country_code con valor alpha-2
            If esComunitario Then
                ' Example: "PRT" maps to "PT", which is in the EU set, so the type is TAX_NUMBER.
                recipientId("type") = "TAX_NUMBER"
            Else
                ' Example: "USA" maps to "US", which is outside the EU set, so the type is
                ' DOCUMENT.
                recipientId("type") = "DOCUMENT"
            End If
            ' Foreign numbers keep any country prefix; they are only trimmed.
            recipientId("number") = nif.Trim()
            recipientId("country_code") = countryCodeForRecipient
        End If

        ' Construcción de recipients con id, dirección y código postal
        Dim recipientsObj As New Dictionary(Of String, Object) From {
            {"id", recipientId},
            {"address_line", addressLine},
            {"postal_code", postalCode}
        }

        ' --------------------- Lineas -------------------------------
        Dim itemsNode = invoice.Element(invoice.Name.Namespace + "Items")
        ' Only direct InvoiceLine children of Items become items.
        Dim lineItems = itemsNode?.Elements().Where(Function(e) e.Name.LocalName = "InvoiceLine")

        '--------------------- tabla códigos especiales -------------------------------
        Dim MapSpecialTaxCodeToFiskaly As Func(Of String, String) =
            Function(code)
                ' Codes must match exactly. "01" and "02" share one cause, and a missing code
                ' (Nothing) falls to Case Else.
                Select Case code
                    Case "01" : Return "TAXABLE_EXEMPT_1"        ' Exportaciones
                    Case "02" : Return "TAXABLE_EXEMPT_1"
                    Case "03" : Return "TAXABLE_EXEMPT_3"        ' Entregas con IGIC
                    Case "04" : Return "TAXABLE_EXEMPT_4"        ' Inmovilizados en misión comercial
                    Case "05" : Return "TAXABLE_EXEMPT_5"        ' Transmisiones empresariales
                    Case "06" : Return "TAXABLE_EXEMPT_6"        ' Oro/metales preciosos
                    Case "07" : Return "NON_TAXABLE_1"           ' Sin IGIC
                    Case Else : Return Nothing                  ' Código desconocido ⇒ IVA normal
                End Select
            End Function

        Dim items As New List(Of Object)

        For Each line In lineItems
            ' Descripción
            Dim description = line.Element(line.Name.Namespace + "ItemDescription")?.Value

            ' Si hay descripción, quita solo símbolos prohibidos y limpia la cadena
            If description IsNot Nothing Then
                ' The description filter allows colon, quotes and ¿?¡!, but unlike the address
                ' filter it removes & and apostrophes.
                description = Regex.Replace(description, "[^ 0-9A-Za-zñÑáÁàÀéÉèÈíÍïÏóÓòÒúÚüÜĿŀçÇ°ºª·.,:""()¿?¡!\-_/]", "")

            End If
            ' Si la descripción queda vacía o nula, pon "No descripción"
            If String.IsNullOrWhiteSpace(description) Then
                ' Also covers descriptions made up entirely of removed symbols.
                description = "No descripción"
            End If
            ' Quantity and UnitPriceWithoutTax are required on every line; Element returns Nothing
            ' when either is absent, and reading Value then throws.
            Dim quantity As Decimal = Decimal.Parse(line.Element(line.Name.Namespace + "Quantity").Value.Replace(",", "."), CultureInfo.InvariantCulture)
            Dim unitAmount As Decimal = Decimal.Parse(line.Element(line.Name.Namespace + "UnitPriceWithoutTax").Value.Replace(",", "."), CultureInfo.InvariantCulture)

            ' ----------- Descuento DE LÍNEA (opcional) -----------
            ' Buscar el importe total del descuento (<TotalAmount>) dentro de <DiscountAmount>
            Dim discountAmount As Decimal = 0D

            ' Only the first DiscountAmount found in the line is used, its TotalAmount child or
            ' else its own value. Several discounts on one line are not added together.
            Dim discountNode = line.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "DiscountAmount")
            If discountNode IsNot Nothing Then
                ' When DiscountAmount has no TotalAmount child, its own text is parsed, so both
                ' nested and flat forms work.
                Dim totalAmountNode = If(discountNode.Element(discountNode.Name.Namespace + "TotalAmount"), discountNode)
                If totalAmountNode IsNot Nothing Then
                    discountAmount = Decimal.Parse(totalAmountNode.Value.Replace(",", "."), CultureInfo.InvariantCulture)
                End If
            End If

            ' El descuento se envía por unidad: importe total del descuento / cantidad
            Dim discountPerUnit As Decimal = 0D
            ' Example: a discount of 10.00 on a quantity of 3 gives 3.333…, rounded to 3.33 per
            ' unit. A zero quantity or zero discount leaves it at 0.
            If quantity > 0 And discountAmount > 0 Then
                discountPerUnit = Math.Round(discountAmount / quantity, 2, MidpointRounding.AwayFromZero)
            End If

            ' Impuestos por línea
            Dim vatRate As Decimal = 0
            Dim specialTaxCode As String = Nothing
            ' Only the first Tax under TaxesOutputs supplies the rate; without one the rate stays
            ' 0 and is sent as "0.00".
            Dim rateAmount = line.Element(line.Name.Namespace + "TaxesOutputs")?.Element(line.Name.Namespace + "Tax")?.Element(line.Name.Namespace + "TaxRate")?.Value
            If rateAmount IsNot Nothing Then vatRate = Decimal.Parse(rateAmount.Replace(",", "."), CultureInfo.InvariantCulture)

            Dim specialTaxEvent = line.Element(line.Name.Namespace + "SpecialTaxableEvent")
            If specialTaxEvent IsNot Nothing Then
                Dim Code = specialTaxEvent.Element(specialTaxEvent.Name.Namespace + "SpecialTaxableEventCode")?.Value

                ' An unknown code maps to Nothing, so the line falls back to the VAT category with
                ' vatRate.
                specialTaxCode = MapSpecialTaxCodeToFiskaly.Invoke(Code)
            End If

            Dim system As Dictionary(Of String, Object)
            ' Mapped special codes replace the rate with a NO_VAT cause. Both branches keep the
            ' REGULAR system type.
            If specialTaxCode IsNot Nothing Then
                system = New Dictionary(Of String, Object) From {
    {"type", "REGULAR"},
    {"category", New Dictionary(Of String, Object) From {
        {"type", "NO_VAT"},
        {"cause", specialTaxCode}
    }}
}
            Else
                system = New Dictionary(Of String, Object) From {
    {"type", "REGULAR"},
    {"category", New Dictionary(Of String, Object) From {
        {"type", "VAT"},
        {"rate", vatRate.ToString("F2", CultureInfo.InvariantCulture)}
    }}
}
            End If
            ' En el bucle, antes de crear el ítem:
            Dim grossAmount = line.Element(line.Name.Namespace + "GrossAmount")
            Dim itemFullAmount As Decimal
            ' A GrossAmount from the XML always takes priority over the computed value.
            If grossAmount IsNot Nothing Then
                itemFullAmount = Decimal.Parse(grossAmount.Value.Replace(",", "."), CultureInfo.InvariantCulture)
            Else
                ' fallback
                itemFullAmount = Math.Round((unitAmount - discountPerUnit) * quantity, 2)
            End If

            Dim item As New Dictionary(Of String, Object) From {
    {"text", description},
    {"quantity", quantity.ToString("F2", CultureInfo.InvariantCulture)},
    {"unit_amount", unitAmount.ToString("F2", CultureInfo.InvariantCulture)},
    {"full_amount", itemFullAmount.ToString("F2", CultureInfo.InvariantCulture)},
    {"system", system}
}
            ' The discount key is only present when there is a per-unit discount.
            If discountPerUnit > 0 Then
                item("discount") = discountPerUnit.ToString("F2", CultureInfo.InvariantCulture)
            End If

            ' Añade 'concept' solo si NO es España
            If Not esEspana Then
                ' Every item of a non-Spanish buyer gets this concept, including EU buyers.
                item("concept") = "INTERNATIONAL_SERVICE"
            End If

            items.Add(item)

        Next

        ' A global discount is added as an extra item instead of being spread over the lines.
        Dim totalGeneralDiscountsNode = invoiceTotals.Element(invoiceTotals.Name.Namespace + "TotalGeneralDiscounts")
        If totalGeneralDiscountsNode IsNot Nothing Then
            Dim globalDiscount As Decimal = Decimal.Parse(totalGeneralDiscountsNode.Value.Replace(",", "."), CultureInfo.InvariantCulture)
            If globalDiscount > 0 Then
                ' Reuses the first item's system dictionary instance, so the discount item carries
                ' the first line's tax category and shares that same object in the payload.
                Dim systemGlobalDisc = CType(items(0)("system"), Dictionary(Of String, Object))
                ' Example: a TotalGeneralDiscounts of 15 gives unit_amount and full_amount
                ' "-15.00" with quantity "1.00".
                Dim itemGlobalDisc As New Dictionary(Of String, Object) From {
            {"text", "Descuento global"},
            {"quantity", "1.00"},
            {"unit_amount", (-globalDiscount).ToString("F2", CultureInfo.InvariantCulture)},
            {"discount", "0.00"},
            {"full_amount", (-globalDiscount).ToString("F2", CultureInfo.InvariantCulture)},
            {"system", systemGlobalDisc}
        }
                ' Matches the per-line rule so every item of a foreign buyer has the same concept.
                If Not esEspana Then
                    itemGlobalDisc("concept") = "INTERNATIONAL_SERVICE"
                End If
                items.Add(itemGlobalDisc)
            End If
        End If


        Dim vatWithholding As String = Nothing
        Dim taxesWithhelNode = invoice.Element(invoice.Name.Namespace + "TaxesWithheld")
        If taxesWithhelNode IsNot Nothing Then
            ' Buscar el bloque <Tax> cuyo <TaxTypeCode> sea "04" (IRPF)
            Dim taxNode = taxesWithhelNode.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Tax" AndAlso e.Elements().Any(Function(x) x.Name.LocalName = "TaxTypeCode" AndAlso x.Value = "04"))
            If taxNode IsNot Nothing Then
                ' Buscar el <TotalAmount> del <TaxAmount> de ese <Tax>
                Dim totalAmountStrW = taxNode.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "TotalAmount" AndAlso e.Parent.Name.LocalName = "TaxAmount")?.Value
                If Not String.IsNullOrWhiteSpace(totalAmountStrW) Then
                    Dim vatWithholdingValue As Decimal = Decimal.Parse(totalAmountStrW.Replace(",", "."), CultureInfo.InvariantCulture)
                    ' Zero or negative withholding leaves vatWithholding as Nothing, so the key is
                    ' left out of the content.
                    If vatWithholdingValue > 0 Then
                        vatWithholding = vatWithholdingValue.ToString("F2", CultureInfo.InvariantCulture)
                    End If
                End If
            End If
        End If


        ' The items list is copied to an array, so later changes to the list do not reach the
        ' payload.
        Dim data As New Dictionary(Of String, Object) From {
    {"type", "SIMPLIFIED"},
    {"number", fullNumber},
    {"series", serie},
    {"issued_at", issuedAt},
    {"transaction_date", transactionDate},
    {"text", "Factura generada desde XML"},
    {"full_amount", totalAmountStr},
    {"items", items.ToArray()}
}
        ' FACTURA RECTIFICATIVA: Reference y Reason usando el nodo <Corrective>
        If corrective IsNot Nothing Then

            Dim correctedInvoiceNumber = corrective.Element(corrective.Name.Namespace + "InvoiceNumber")?.Value
            Dim correctedSerieCode = corrective.Element(corrective.Name.Namespace + "InvoiceSeriesCode")?.Value
            Dim correctedReason = corrective.Element(corrective.Name.Namespace + "ReasonDescription")?.Value
            ' Example: corrected series "A", number "7" and a reason give "Rectif. factura A-7.
            ' Motivo: …"; missing parts interpolate as empty text.
            data("text") = $"Rectif. factura {correctedSerieCode}-{correctedInvoiceNumber}. Motivo: {correctedReason}"
        End If

        ' The recipients list always holds exactly the single buyer built above.
        Dim content As New Dictionary(Of String, Object) From {
    {"type", invoiceType},
    {"data", data},
    {"recipients", New List(Of Object) From {recipientsObj}}
}

        ' Added after construction so the key appears only when a positive withholding was found.
        If vatWithholding IsNot Nothing Then content("vat_withholding") = vatWithholding

        Dim output As New Dictionary(Of String, Object) From {
    {"content", content},
    {"metadata", New Dictionary(Of String, Object) From {
        {"source", "Facturae XML"}
    }}
}


        ' Guardar el JSON resultante (opcional)
        If Not String.IsNullOrWhiteSpace(saveJsonPath) Then
            ' Serializes the same dictionary that is returned, indented; WriteAllText replaces any
            ' existing file at that path.
            Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(output, Newtonsoft.Json.Formatting.Indented)
            File.WriteAllText(saveJsonPath, json)
        End If

        ' The caller receives the in-memory structure whether or not a file was written.
        Return output ' Objeto final para enviar a Fiskaly
    End Function


End Class
