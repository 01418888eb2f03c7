Imports System.IO
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Partial Public Class Fiskaly

    ''' <summary>
    ''' Converts one Facturae file into a nested content/metadata dictionary. It throws if
    ''' Invoice, BuyerParty or Items is missing, or if series, number, date or total is missing.
    ''' When saveJsonPath is set, the same object is also written to that path as indented JSON.
    ''' </summary>
    Public Shared Function Parse_facturae_to_fiskaly_invoice_V6(xmlPath As String, Optional saveJsonPath As String = "") As Dictionary(Of String, Object)
        Dim xdoc = XDocument.Load(xmlPath)

        ' Buscar el Invoice (ignorar namespaces)
        Dim invoiceElement = xdoc.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Invoice")
        ' The match is by local name, so any namespace prefix works, and only the first
        ' Invoice is converted. The child lookups below use the Invoice's own namespace, so
        ' children in another namespace are not found.
        If invoiceElement Is Nothing Then
            Throw New Exception("No se encontró <Invoice> en el XML.")
        End If
        ' ==========================
        ' 1) CAMPOS OBLIGATORIOS
        ' ==========================
        Dim invoiceHeader = invoiceElement.Element(invoiceElement.Name.Namespace + "InvoiceHeader")
        Dim issueData = invoiceElement.Element(invoiceElement.Name.Namespace + "InvoiceIssueData")
        Dim invoiceTotals = invoiceElement.Element(invoiceElement.Name.Namespace + "InvoiceTotals")
        Dim corrective = invoiceHeader?.Element(invoiceHeader.Name.Namespace + "Corrective")
        Dim serie As String = invoiceHeader?.Element(invoiceHeader.Name.Namespace + "InvoiceSeriesCode")?.Value
        Dim number As String = invoiceHeader?.Element(invoiceHeader.Name.Namespace + "InvoiceNumber")?.Value
        Dim issuedDateStr As String = issueData?.Element(issueData.Name.Namespace + "IssueDate")?.Value
        Dim totalStr As String = invoiceTotals?.Element(invoiceTotals.Name.Namespace + "InvoiceTotal")?.Value

        ' Only absence is checked here. An empty element passes this check and then fails in
        ' the parses below.
        If serie Is Nothing OrElse number Is Nothing OrElse issuedDateStr Is Nothing OrElse totalStr Is Nothing Then
            Throw New Exception("Faltan datos clave: Serie, Número, Fecha o Total.")
        End If

        ' Formatear fecha (dd-MM-yyyy 00:00:00)
        Dim dateObj = DateTime.Parse(issuedDateStr)
        ' The time is a fixed literal, so any time given in IssueDate is dropped.
        Dim issuedAt = dateObj.ToString("dd-MM-yyyy 00:00:00")

        ' 2) TRANSACTION_DATE (solo la fecha, dd-MM-yyyy)
        Dim transactionDate = dateObj.ToString("dd-MM-yyyy")

        ' Formatear importe total
        Dim totalDec = Decimal.Parse(totalStr.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
        ' A comma decimal separator is accepted: "1234,5" parses as 1234.5 and is sent as
        ' "1234.50".
        Dim fullAmount = totalDec.ToString("F2", Globalization.CultureInfo.InvariantCulture)

        ' "COMPLETE" si queremos un único receptor, o "INDIVIDUAL" con subrecipients
        Dim invoiceNumber As String = serie & "-" & number
        ' Tipo de factura
        Dim invoiceType As String = "COMPLETE"
        ' ==========================
        ' 2) RECEPTOR (ID FISCAL)
        ' ==========================
        Dim partiesElement = xdoc.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Parties")
        ' Parties is searched in the whole document, not only under the chosen Invoice.
        ' BuyerParty must be its direct child.
        Dim buyerParty = partiesElement?.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "BuyerParty")
        If buyerParty Is Nothing Then
            Throw New Exception("No se encontró <BuyerParty> en el XML.")
        End If

        ' TaxIdentificationNumber => ID Fiscal
        Dim taxID As String = buyerParty.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "TaxIdentificationNumber")?.Value
        ' Nombre del receptor (CorporateName o Name + Surname)
        Dim recipientName As String = Nothing

        ' Si es una empresa (LegalEntity), usamos <CorporateName>
        Dim legalEntity = buyerParty.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "LegalEntity")

        ' Si es un particular (Individual), usamos <Name> y apellidos
        Dim individual = buyerParty.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Individual")
        ' Resultado
        If legalEntity IsNot Nothing Then
            ' With neither LegalEntity nor Individual, recipientName stays Nothing and
            ' legal_name is sent as null.
            recipientName = legalEntity.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "CorporateName")?.Value
        ElseIf individual IsNot Nothing Then
            Dim firstName = individual.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Name")?.Value
            Dim firstSurname = individual.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "FirstSurname")?.Value
            Dim secondSurname = individual.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "SecondSurname")?.Value
            ' Blank parts are skipped, so a missing second surname leaves no trailing or
            ' double space.
            recipientName = String.Join(" ", {firstName, firstSurname, secondSurname}.Where(Function(x) Not String.IsNullOrWhiteSpace(x)))
        End If

        ' Extrae la dirección (prefiriendo AddressInSpain).
        Dim addressInSpain = buyerParty.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "AddressInSpain")
        Dim overseasAddress = buyerParty.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "OverseasAddress")

        ' Prefiere AddressInSpain si existe, sino OverseasAddress
        If addressInSpain Is Nothing Then
            ' OverseasAddress is used only when no AddressInSpain exists anywhere under
            ' BuyerParty.
            addressInSpain = overseasAddress
        End If

        ' Maneja el caso de direcciones extranjeras sin PostCode
        Dim address = addressInSpain
        Dim addressLine As String = Nothing
        Dim postalCode As String = Nothing
        Dim town As String = Nothing
        Dim countryCode As String = Nothing

        If address IsNot Nothing Then
            addressLine = address.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Address")?.Value
            postalCode = address.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "PostCode")?.Value ' Puede ser Nothing
            town = address.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Town")?.Value
            countryCode = address.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "CountryCode")?.Value
        End If

        ' 1) Asegurar que countryCode no quede vacío
        If String.IsNullOrWhiteSpace(countryCode) Then
            ' With no country given, the buyer is treated as Spanish below, so the Spanish
            ' tax_number branch is taken.
            countryCode = "ESP"  ' Por defecto (mejor que fallar)
        End If

        ' 2) Construir la dirección (address_line) con la calle, la ciudad y el país
        Dim addressLineConcat = $"{addressLine} {town} {countryCode}"
        ' The country appended is the code as read, before the ISO-2 conversion below.
        ' Characters outside the allowed set are removed. A missing street or town leaves
        ' extra spaces, for example " Madrid ESP".
        addressLineConcat = Regex.Replace(addressLineConcat, "[^ 0-9A-Za-zñÑáÁàÀéÉèÈíÍïÏóÓòÒúÚüÜçÇ°ºª·.,()\-_/]", "")
        Dim isoCountry = countryCode

        ' 3) Convertir códigos de 3 letras a 2 letras, si aplica (ESP->ES, PRT->PT, etc.)
        Dim isoMapping = New Dictionary(Of String, String) From {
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
        ' The map is case-sensitive and covers only these codes: every EU member state and a
        ' few others. Any other code passes through unchanged. An unlisted 3-letter code
        ' matches no EU entry and is sent as DOCUMENT.
        If isoCountry.Length = 3 AndAlso isoMapping.ContainsKey(isoCountry) Then
            isoCountry = isoMapping(isoCountry)
        End If

        ' Conjunto de países UE (ISO-2)
        Dim euCountries As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "AT", "BE", "BG", "CY", "CZ", "DE", "DK", "EE", "ES", "FI",
            "FR", "GR", "HR", "HU", "IE", "IT", "LT", "LU", "LV", "MT",
            "NL", "PL", "PT", "RO", "SE", "SI", "SK"
        }

        ' Lógica de tipos (ya convertido a ISO-2, p.e. "ES", "PT", "US", etc.)
        Dim isSpain As Boolean = (isoCountry = "ES")
        Dim isEU As Boolean = euCountries.Contains(isoCountry)

        ' ==============================
        ' Construir el bloque "id" y "recipient"
        ' ==============================
        Dim idObject As New Dictionary(Of String, Object)
        idObject("legal_name") = recipientName

        ' Spanish buyers get only tax_number, with no type or country_code. Replace removes
        ' every "ES" in the ID, wherever it appears; for example "ESB12345678" becomes
        ' "B12345678". A missing TaxIdentificationNumber throws here and in the other branch.
        If isSpain Then
            ' España => TAX_NUMBER
            idObject("tax_number") = taxID.Replace("ES", "").Trim()
        Else
            ' Buyers from EU countries other than Spain are identified by tax number. All
            ' others are identified by a document number with its country code.
            If isEU Then
                idObject("type") = "TAX_NUMBER"
            Else
                idObject("type") = "DOCUMENT"
            End If
            idObject("number") = taxID.Trim()
            idObject("country_code") = isoCountry
        End If

        ' postal_code may be Nothing, which the JSON keeps as null.
        Dim recipientObject = New Dictionary(Of String, Object) From {
            {"id", idObject},
            {"address_line", addressLineConcat},
            {"postal_code", postalCode}
        }


        ' ==========================
        ' 3) ITEMS (LÍNEAS)
        ' ==========================
        Dim invoiceLines = invoiceElement.Element(invoiceElement.Name.Namespace + "Items").Elements().Where(Function(e) e.Name.LocalName = "InvoiceLine")
        Dim itemsList As New List(Of Object)

        ' Helper para convertir codes => system.category.cause
        Dim mapCode As Func(Of String, String) = Function(code As String) As String
                                                     Select Case code
                                                         Case "01", "02" : Return "TAXABLE_EXEMPT_1"
                                                         Case "03" : Return "TAXABLE_EXEMPT_3"
                                                         Case "04" : Return "TAXABLE_EXEMPT_4"
                                                         Case "05" : Return "TAXABLE_EXEMPT_5"
                                                         Case "06" : Return "TAXABLE_EXEMPT_6"
                                                         Case "07" : Return "NON_TAXABLE_1"
                                                         Case Else : Return Nothing
                                                     End Select
                                                 End Function

        For Each line In invoiceLines
            ' ----------------------------------------------------------
            ' TEXTO DEL ITEM (nombre del producto)
            ' ----------------------------------------------------------
            Dim itemText As String = line.Element(line.Name.Namespace + "ItemDescription")?.Value
            If String.IsNullOrWhiteSpace(itemText) Then
                itemText = "Sin descripción"  ' Fallback si no hay nombre
            End If
            ' ----------------------------------------------------------
            ' CANTIDAD Y PRECIO UNITARIO
            ' ----------------------------------------------------------
            Dim quantityDec As Decimal = Decimal.Parse(line.Element(line.Name.Namespace + "Quantity").Value.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
            ' Quantity and UnitPriceWithoutTax are required. If either is missing, a
            ' NullReferenceException is thrown.
            Dim unitPriceDec As Decimal = Decimal.Parse(line.Element(line.Name.Namespace + "UnitPriceWithoutTax").Value.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
            ' ----------------------------------------------------------
            ' DESCUENTO
            ' ----------------------------------------------------------
            Dim discountAmount As Decimal = 0
            Dim discountDec As Decimal = 0
            ' This searches the whole line, so only the first DiscountAmount found counts. Its
            ' TotalAmount child is read, or else its own value.
            Dim discountElem = line.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "DiscountAmount")
            If discountElem IsNot Nothing Then
                Dim discountTotalAmountStr = If(discountElem.Element(discountElem.Name.Namespace + "TotalAmount"), discountElem).Value
                If discountTotalAmountStr IsNot Nothing Then
                    discountAmount = Decimal.Parse(discountTotalAmountStr.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)

                End If
            End If

            ' Calcular el descuento por unidad
            discountDec = 0
            ' A zero quantity skips the division, so any discount on such a line is dropped.
            If quantityDec <> 0 AndAlso discountAmount <> 0 Then
                ' The per-unit discount is rounded to cents, so the rebuilt amount can drift.
                ' For example, 10.00 off 3 units gives 3.33, and 3.33 × 3 is 9.99.
                discountDec = Math.Round(discountAmount / quantityDec, 2)
            End If

            ' ----------------------------------------------------------
            ' IVA (porcentaje) y CAUSA
            ' ----------------------------------------------------------
            Dim taxRateDec As Decimal = 0  ' Valor por defecto para IVA
            Dim cause As String = Nothing
            Dim taxesOutputs = line.Element(line.Name.Namespace + "TaxesOutputs")
            ' En ciertos casos tenemos que buscar si en SpecialTaxableEvent existe algún código de exento o no sujeto a iva
            Dim specialTaxableEvent = line.Element(line.Name.Namespace + "SpecialTaxableEvent")
            If taxesOutputs IsNot Nothing Then
                Dim tax = taxesOutputs.Element(taxesOutputs.Name.Namespace + "Tax")
                If tax IsNot Nothing Then
                    ' Only the first Tax under TaxesOutputs is used. TaxRate is a percentage;
                    ' for example, "21.00" gives 21.
                    Dim taxRateStr = tax.Element(tax.Name.Namespace + "TaxRate")?.Value

                    If taxRateStr IsNot Nothing Then
                        taxRateDec = Decimal.Parse(taxRateStr.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
                    End If
                End If
            End If

            ' Comprobar si hay código de causa
            If specialTaxableEvent IsNot Nothing Then
                Dim causeCode As String = specialTaxableEvent.Element(specialTaxableEvent.Name.Namespace + "SpecialTaxableEventCode")?.Value
                ' A mapped cause wins over any TaxRate. The line becomes NO_VAT, and its rate
                ' is neither added to full_amount nor sent. An unknown or missing code maps to
                ' Nothing, and the line stays VAT.
                cause = mapCode(causeCode)
            End If
            ' ----------------------------------------------------------
            ' IMPORTE COMPLETO (GrossAmount)
            ' ----------------------------------------------------------
            Dim grossAmountDec As Decimal
            Dim grossElement = line.Element(line.Name.Namespace + "GrossAmount")
            If grossElement IsNot Nothing Then
                grossAmountDec = Decimal.Parse(grossElement.Value.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
            Else
                ' This is used only when GrossAmount is absent. For example, price 5.00,
                ' quantity 3 and discount 10.00 give (5.00 − 3.33) × 3 = 5.01.
                grossAmountDec = Math.Round((unitPriceDec - discountDec) * quantityDec, 2)
            End If
            ' ----------------------------------------------------------
            ' FULL_AMOUNT (incluyendo IVA)
            ' ----------------------------------------------------------
            Dim totalLine As Decimal = grossAmountDec  ' Por defecto, igual sin IVA

            ' Si hay IVA y NO hay cause, se incrementa
            If cause Is Nothing AndAlso taxRateDec > 0 Then
                ' VAT is rounded per line, half a cent up; for example, 100.00 at 21 gives 21.00
                ' and a line total of 121.00. The line totals can add up to a few cents more or less than
                ' the invoice full_amount, which comes from InvoiceTotal.
                Dim vatAmount As Decimal = Math.Round(grossAmountDec * (taxRateDec / 100D), 2, MidpointRounding.AwayFromZero)
                totalLine = grossAmountDec + vatAmount
            End If
            Dim categoryDict = New Dictionary(Of String, Object)
            ' ----------------------------------------------------------
            ' MONTAR EL ITEM
            ' ----------------------------------------------------------
            If cause IsNot Nothing Then
                categoryDict.Add("type", "NO_VAT")
                categoryDict.Add("cause", cause)
            Else
                categoryDict.Add("type", "VAT")
                ' A line with no tax data and no cause is still sent as VAT at "0.00".
                categoryDict.Add("rate", taxRateDec.ToString("F2", Globalization.CultureInfo.InvariantCulture))
            End If
            Dim systemDict = New Dictionary(Of String, Object) From {
                {"type", "REGULAR"},
                {"category", categoryDict}
            }

            Dim itemObject = New Dictionary(Of String, Object) From {
                {"text", itemText},
                {"quantity", quantityDec.ToString("F2", Globalization.CultureInfo.InvariantCulture)},
                {"unit_amount", unitPriceDec.ToString("F2", Globalization.CultureInfo.InvariantCulture)},
                {"full_amount", totalLine.ToString("F2", Globalization.CultureInfo.InvariantCulture)},
                {"system", systemDict}
            }

            ' discount is sent only when non-zero. It is the per-unit value, not the line
            ' total.
            If discountDec <> 0 Then
                itemObject.Add("discount", discountDec.ToString("F2", Globalization.CultureInfo.InvariantCulture))
            End If
            ' Agregamos al arreglo de items
            itemsList.Add(itemObject)
        Next

        ' ==========================
        ' 4) VAT_WITHHOLDING (RETENCIÓN)
        ' ==========================
        Dim vatWithholdingStr As String = Nothing
        Dim taxesWithheld = invoiceElement.Element(invoiceElement.Name.Namespace + "TaxesWithheld")
        If taxesWithheld IsNot Nothing Then
            ' Only the first withheld Tax whose TaxTypeCode is "04" (IRPF) is read, and its
            ' TaxAmount. Other withheld taxes are ignored.
            Dim irpfTax = taxesWithheld.Descendants().FirstOrDefault(
                                                                    Function(e) e.Name.LocalName = "Tax" AndAlso
                                                                               e.Elements().Any(Function(x) x.Name.LocalName = "TaxTypeCode" AndAlso x.Value = "04")
                                                                   )
            If irpfTax IsNot Nothing Then
                Dim totalAmountStr = irpfTax.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "TotalAmount" AndAlso e.Parent.Name.LocalName = "TaxAmount")?.Value
                If Not String.IsNullOrWhiteSpace(totalAmountStr) Then
                    Dim totalAmountDec = Decimal.Parse(totalAmountStr.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
                    ' A zero or negative amount leaves vat_withholding out of the content.
                    If totalAmountDec > 0 Then
                        vatWithholdingStr = totalAmountDec.ToString("F2", Globalization.CultureInfo.InvariantCulture)
                    End If
                End If
            End If

        End If

        ' ==========================
        ' 5) MONTAR ESTRUCTURA
        ' ==========================
        ' Montar la data
        Dim singleData As New Dictionary(Of String, Object) From {
            {"type", "SIMPLIFIED"},
            {"number", invoiceNumber},
            {"series", serie},
            {"issued_at", issuedAt},
            {"transaction_date", transactionDate},
            {"text", "Factura generada desde XML"},
            {"full_amount", fullAmount},
            {"items", itemsList.ToArray()}
        }
        ' Si es una factura rectificativa
        If corrective IsNot Nothing Then
            ' Extraer datos de la factura rectificada
            Dim invoiceNumberRec As String = corrective.Element(corrective.Name.Namespace + "InvoiceNumber")?.Value
            ' Missing Corrective children become empty text, giving "Rectif. factura -.
            ' Motivo: ".
            Dim invoiceSeriesRec As String = corrective.Element(corrective.Name.Namespace + "InvoiceSeriesCode")?.Value
            Dim invoiceReasonRec As String = corrective.Element(corrective.Name.Namespace + "ReasonDescription")?.Value

            ' Actualizar descripción con motivo de rectificación
            singleData("text") = $"Rectif. factura {invoiceSeriesRec}-{invoiceNumberRec}. Motivo: {invoiceReasonRec}"
        End If
        ' Montar el contenido
        Dim contentData As New Dictionary(Of String, Object) From {
            {"type", invoiceType},
            {"data", singleData},
            {"recipients", New List(Of Object) From {
                recipientObject
            }}
        }

        ' Añadir vatWithholdingStr si existe
        If vatWithholdingStr IsNot Nothing Then
            contentData.Add("vat_withholding", vatWithholdingStr)
        End If

        Dim fullObject As New Dictionary(Of String, Object) From {
            {"content", contentData},
            {"metadata", New Dictionary(Of String, Object) From {
                {"source", "Facturae XML"}
            }}
        }

        ' Guardar a JSON si se provee una ruta
        If Not String.IsNullOrWhiteSpace(saveJsonPath) Then
            Dim prettyJson = JsonConvert.SerializeObject(fullObject, Formatting.Indented)
            ' This overwrites any existing file. A write failure throws, and nothing is
            ' returned.
            File.WriteAllText(saveJsonPath, prettyJson)
        End If

        Return fullObject
    End Function


End Class
