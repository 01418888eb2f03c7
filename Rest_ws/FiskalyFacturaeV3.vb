Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml.Linq
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class Fiskaly

    Public Shared Function Parse_facturae_to_fiskaly_invoice_v3(xmlPath As String,
                                                            Optional saveJsonPath As String = "") _
    As Dictionary(Of String, Object)

        '--------------------------------------------------------------------
        ' 1. CARGAR XML Y CAMPOS TOP-DE-INVOICE
        '--------------------------------------------------------------------
        Dim xmlDoc As XDocument = XDocument.Load(xmlPath)

        ' Buscar el nodo <Invoice>
        Dim invoiceNode = xmlDoc.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Invoice")
        ' Matches by local name only, so any Facturae namespace is accepted. Child lookups below
        ' then use this element's namespace.
        If invoiceNode Is Nothing Then Throw New Exception("No se encontró <Invoice> en el XML.")

        'Nodos principales
        Dim headerNode = invoiceNode.Element(invoiceNode.Name.Namespace + "InvoiceHeader")
        ' These children must share the Invoice element's namespace. Siblings in another namespace
        ' are not found and stay Nothing.
        Dim issueNode = invoiceNode.Element(invoiceNode.Name.Namespace + "InvoiceIssueData")
        Dim totalsNode = invoiceNode.Element(invoiceNode.Name.Namespace + "InvoiceTotals")
        Dim correctiveNode = headerNode?.Element(headerNode.Name.Namespace + "Corrective")

        'columnas de la cabecera
        Dim serie = headerNode?.Element(headerNode.Name.Namespace + "InvoiceSeriesCode")?.Value
        Dim numero = headerNode?.Element(headerNode.Name.Namespace + "InvoiceNumber")?.Value
        Dim fechaStr = issueNode?.Element(issueNode.Name.Namespace + "IssueDate")?.Value
        Dim totalStr = totalsNode?.Element(totalsNode.Name.Namespace + "InvoiceTotal")?.Value

        'validaciones básicas
        If serie Is Nothing OrElse numero Is Nothing OrElse
       fechaStr Is Nothing OrElse totalStr Is Nothing Then
            Throw New Exception("Faltan datos clave: Serie, Número, Fecha o Total.")
        End If

        'formatear valores
        Dim fechaDt As DateTime = DateTime.Parse(fechaStr)
        ' The time part is fixed text, so every invoice is sent as issued at midnight, in
        ' day-first order.
        Dim issuedAtEU As String = fechaDt.ToString("dd-MM-yyyy 00:00:00")  'formato FISKALY
        Dim fechaStrEU As String = fechaDt.ToString("dd-MM-yyyy")          'DB (sin hora)

        ' Accepts a comma or a dot as the decimal mark, so "1234,56" becomes 1234.56. The input
        ' must not contain a thousands separator, or the parse throws.
        Dim totalNum As Decimal = Decimal.Parse(totalStr.Replace(",", "."),
                                            CultureInfo.InvariantCulture)


        ' F2 with the invariant culture always gives two decimals and a dot, so 1234.5 becomes
        ' "1234.50".
        Dim totalFormatted As String = totalNum.ToString("F2", CultureInfo.InvariantCulture)

        ' Series and number are joined with a dash, so "S1" and "004" give "S1-004".
        Dim idFactura As String = serie & "-" & numero
        Dim tipoFactura As String = "COMPLETE"   'o "SIMPLIFIED" si procede

        '--------------------------------------------------------------------
        ' 2. EXTRAER DATOS DEL CLIENTE (BuyerParty)  
        '--------------------------------------------------------------------
        Dim partiesNode = xmlDoc.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Parties")
        ' Only the first Parties element in the document is used, and BuyerParty must be its
        ' direct child.
        Dim buyerNode = partiesNode?.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "BuyerParty")
        If buyerNode Is Nothing Then Throw New Exception("No se encontró <BuyerParty> en el XML.")

        ' Takes the first TaxIdentificationNumber anywhere under the buyer.
        Dim tax_number As String =
        buyerNode.Descendants().
            FirstOrDefault(Function(e) e.Name.LocalName = "TaxIdentificationNumber")?.Value

        Dim legal_name As String = Nothing
        Dim legalNode = buyerNode.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "LegalEntity")
        Dim individualNode = buyerNode.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Individual")

        If legalNode IsNot Nothing Then
            legal_name = legalNode.Elements().
                         FirstOrDefault(Function(e) e.Name.LocalName = "CorporateName")?.Value
        ElseIf individualNode IsNot Nothing Then
            Dim name = individualNode.Elements().
                       FirstOrDefault(Function(e) e.Name.LocalName = "Name")?.Value
            Dim surname1 = individualNode.Elements().
                           FirstOrDefault(Function(e) e.Name.LocalName = "FirstSurname")?.Value
            Dim surname2 = individualNode.Elements().
                           FirstOrDefault(Function(e) e.Name.LocalName = "SecondSurname")?.Value
            ' Blank name parts are skipped, so no double spaces appear. If all parts are missing
            ' the result is "". With neither LegalEntity nor Individual present, legal_name stays
            ' Nothing and serialises as null.
            legal_name = String.Join(" ", {name, surname1, surname2}.
                                     Where(Function(x) Not String.IsNullOrWhiteSpace(x)))
        End If

        '----- DIRECCIÓN ------------------------------------------------------
        Dim addrNode = buyerNode.Descendants().
                   FirstOrDefault(Function(e) e.Name.LocalName = "AddressInSpain")

        Dim address As String = addrNode?.Element(addrNode.Name.Namespace + "Address")?.Value
        Dim postcode As String = addrNode?.Element(addrNode.Name.Namespace + "PostCode")?.Value
        Dim town As String = addrNode?.Element(addrNode.Name.Namespace + "Town")?.Value

        Dim countryCode As String = addrNode?.Element(addrNode.Name.Namespace + "CountryCode")?.Value
        ' Only "ES" is converted to ISO3. Any other code is passed on unchanged, and a missing
        ' code passes Nothing.
        Dim countryISO3 As String = If(countryCode = "ES", "ESP", countryCode)

        Dim addressLine As String = ComposeAddressLine(address, town, countryISO3)

        addressLine = addressLine.Replace(ChrW(34), "").Replace("\", "")
        ' Characters outside the whitelist are dropped, not replaced, so "Calle #5" becomes "Calle
        ' 5".
        addressLine = Regex.Replace(addressLine,
            "[^ 0-9A-Za-zñÑáÁàÀéÉèÈíÍïÏóÓòÒúÚüÜĿŀçÇ°ºª·.,()\-_/&ß']", "")
        '--------------------------------------------------------------------
        ' 3. CONSTRUIR EL OBJETO 'recipient'
        '--------------------------------------------------------------------
        Dim recipient As New Dictionary(Of String, Object) From {
            {"id", New Dictionary(Of String, Object) From {
                {"legal_name", legal_name},
                {"tax_number", tax_number.Replace("ES", "").Trim()}
            }},
            {"address_line", addressLine},
            {"postal_code", postcode}
        }

        '--------------------------------------------------------------------
        ' 4. EXTRAER LÍNEAS
        '--------------------------------------------------------------------
        Dim itemsNode = invoiceNode.Element(invoiceNode.Name.Namespace + "Items")
        ' Only direct InvoiceLine children of Items count. Their order in the XML is the order of
        ' the items array.
        Dim lineas = itemsNode?.Elements().Where(Function(e) e.Name.LocalName = "InvoiceLine")

        If lineas Is Nothing OrElse Not lineas.Any() Then
            Throw New Exception("No se encontraron líneas.")
        End If

        Dim items As New List(Of Object)

        'Mapea el código numérico de OperationQualificationType al cause de Fiskaly
        Dim mapTaxCause As Func(Of String, String) =
            Function(code As String) As String
                ' Codes 01 and 02 share one cause. Any other code, including Nothing, returns
                ' Nothing, so that line is treated as taxed.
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

        For Each lineNode In lineas

            '--------------------------------------------------------------------
            ' 1. TEXTO
            '--------------------------------------------------------------------
            Dim description As String = lineNode.Element(lineNode.Name.Namespace + "ItemDescription")?.Value
            If description Is Nothing Then description = ""

            ' QUITAR CARACTERES PROHIBIDOS
            description = Regex.Replace(description, "[^ 0-9A-Za-zñÑáÁàÀéÉèÈíÍïÏóÓòÒúÚüÜĿŀçÇ°ºª·.,:""()¿?¡!\-_/]", "")

            ' -------- si iba vacío o sólo espacios forzamos literal -------------
            If String.IsNullOrWhiteSpace(description) Then
                ' Applied after filtering, so a description made only of removed characters also
                ' gets this placeholder.
                description = "No descripción"
            End If
            '--------------------------------------------------------------------
            ' 2. CANTIDAD – PRECIO UNITARIO
            '--------------------------------------------------------------------
            Dim quantity As Decimal =
            Decimal.Parse(lineNode.Element(lineNode.Name.Namespace + "Quantity").Value.Replace(",", "."),
                          CultureInfo.InvariantCulture)

            Dim unitPriceNoTax As Decimal =
            Decimal.Parse(lineNode.Element(lineNode.Name.Namespace + "UnitPriceWithoutTax").Value.Replace(",", "."),
                          CultureInfo.InvariantCulture)

            '--------------------------------------------------------------------
            ' 3. DESCUENTO POR LÍNEA
            '--------------------------------------------------------------------
            Dim discount As Decimal = 0D

            ' descuentos (o recargos) vienen en <DiscountsAndRebates> → <DiscountAmount> (→ <TotalAmount>)
            Dim discountAndRebates = lineNode.Descendants().
                         FirstOrDefault(Function(e) e.Name.LocalName = "DiscountAmount")
            'Se espera 0.00 si no hay descuento
            If discountAndRebates IsNot Nothing Then
                ' Only the first DiscountAmount found in the line is read, its TotalAmount child or
                ' else its own value, and further discounts are ignored. It is an amount
                ' subtracted from the base, not a percentage.
                Dim totalAmtNode = If(discountAndRebates.Element(discountAndRebates.Name.Namespace + "TotalAmount"), discountAndRebates)
                If totalAmtNode IsNot Nothing Then
                    discount = Decimal.Parse(totalAmtNode.Value.Replace(",", "."),
                                             CultureInfo.InvariantCulture)
                End If
            End If

            '--------------------------------------------------------------------
            ' 4. IVA – DETERMINAR TIPO IMPOSITIVO  
            '--------------------------------------------------------------------
            Dim taxRate As Decimal = 0D
            Dim taxCatType As String = "VAT"
            Dim taxCause As String = Nothing

            Dim taxesNode = lineNode.Element(lineNode.Name.Namespace + "TaxesOutputs")
            If taxesNode IsNot Nothing Then
                ' Only the first Tax under TaxesOutputs is read, so a second tax on the same line
                ' is ignored.
                Dim firstTax = taxesNode.Element(taxesNode.Name.Namespace + "Tax")
                If firstTax IsNot Nothing Then
                    Dim rateNode = firstTax.Element(firstTax.Name.Namespace + "TaxRate")
                    If rateNode IsNot Nothing Then
                        taxRate = Decimal.Parse(rateNode.Value.Replace(",", "."),
                                                CultureInfo.InvariantCulture)
                    End If
                End If
            End If

            ' <SpecialTaxableEvent> en cada <InvoiceLine>  – ej: no sujeta con derecho a deducción
            Dim eventNode = lineNode.Element(lineNode.Name.Namespace + "SpecialTaxableEvent")
            If eventNode IsNot Nothing Then
                Dim codeNode = eventNode.Element(eventNode.Name.Namespace + "SpecialTaxableEventCode")
                taxCause = mapTaxCause(codeNode?.Value)
            End If

            '--------------------------------------------------------------------
            ' 5. SELECCIONAR BLOQUE DE IMPUESTOS
            '--------------------------------------------------------------------
            Dim systemBlock As Dictionary(Of String, Object)

            ' A recognised SpecialTaxableEventCode takes precedence over any TaxRate and produces
            ' a NO_VAT block. A missing or unknown code falls through to the VAT branch.
            If taxCause IsNot Nothing Then
                ' Operaciones no sujetas a IVA
                systemBlock = New Dictionary(Of String, Object) From {
                    {"type", "REGULAR"},
                    {"category", New Dictionary(Of String, Object) From {
                        {"type", "NO_VAT"},
                        {"cause", taxCause}
                    }}
                }
            Else
                ' Operaciones gravadas (VAT) — siempre formateamos la tasa con 2 decimales
                systemBlock = New Dictionary(Of String, Object) From {
                    {"type", "REGULAR"},
                    {"category", New Dictionary(Of String, Object) From {
                        {"type", taxCatType},
                        {"rate", taxRate.ToString("F2", CultureInfo.InvariantCulture)}   ' ej: "21.00"
                    }}
                }
            End If

            '--------------------------------------------------------------------
            ' 6. CALCULAR IMPORTE IMPOSITIVO (IVA) SI ES GRAVADO
            '--------------------------------------------------------------------
            Dim totalBase As Decimal = (unitPriceNoTax * quantity) - discount   ' Base imponible línea
            Dim taxAmount As Decimal = 0D           'IVA
            ' taxCatType is never changed from "VAT", so in practice only a positive rate adds
            ' tax. A missing TaxRate leaves the rate at 0, and full_amount then equals the base.
            If taxCatType = "VAT" AndAlso taxRate > 0 Then
                ' Half a cent rounds up, so a tax of 3.885 (2 × 10.00 − 1.50 = 18.50 at 21 %)
                ' becomes 3.89.
                taxAmount = Math.Round(totalBase * (taxRate / 100D), 2, MidpointRounding.AwayFromZero)
            End If

            '--------------------------------------------------------------------
            ' 7. AGREGAR ITEM  (TOTAL = base + IVA)
            '--------------------------------------------------------------------
            Dim totalLine As Decimal = totalBase + taxAmount

            items.Add(New Dictionary(Of String, Object) From {
                {"text", description},
                {"quantity", quantity.ToString("F2", CultureInfo.InvariantCulture)},
                {"unit_amount", unitPriceNoTax.ToString("F2", CultureInfo.InvariantCulture)},
                {"discount", discount.ToString("F2", CultureInfo.InvariantCulture)},   '0.00 si no hay
                {"full_amount", totalLine.ToString("F2", CultureInfo.InvariantCulture)},
                {"system", systemBlock}
            })
        Next

        '--------------------------------------------------------------------
        ' 4-BIS. Añadir línea de descuento global si <TotalGeneralDiscounts> > 0
        '--------------------------------------------------------------------
        Dim totalGdNode = totalsNode.Element(totalsNode.Name.Namespace + "TotalGeneralDiscounts")
        If totalGdNode IsNot Nothing Then
            Dim totalGd As Decimal = Decimal.Parse(totalGdNode.Value.Replace(",", "."),
                                                   CultureInfo.InvariantCulture)
            ' A zero or negative total adds no line. A total of 12.30 adds one item of -12.30,
            ' appended after all invoice lines.
            If totalGd > 0D Then
                items.Add(New Dictionary(Of String, Object) From {
                    {"text", "Descuento global"},
                    {"quantity", "1.00"},
                    {"unit_amount", (-totalGd).ToString("F2", CultureInfo.InvariantCulture)},
                    {"discount", "0.00"},
                    {"full_amount", (-totalGd).ToString("F2", CultureInfo.InvariantCulture)},
                    {"system", items(0)("system")}   ' reutilizamos el IVA de la primera línea
                })
            End If
        End If

        '--------------------------------------------------------------------
        ' 4-TER. DETECTAR ‘TaxesWithheld’ (IRPF) PARA DATA.vat_withholding
        '--------------------------------------------------------------------
        Dim withheldNode As XElement = invoiceNode.Element(invoiceNode.Name.Namespace + "TaxesWithheld")
        Dim vatWithholdingStr As String = Nothing

        ' The vat_withholding key appears only when a Tax with TaxTypeCode "04" exists anywhere
        ' under TaxesWithheld and its amount is positive.
        If withheldNode IsNot Nothing Then
            ' Buscamos un <Tax> cuyo <TaxTypeCode> sea 04 (IRPF)
            Dim irpfTax As XElement =
                withheldNode.Descendants().
                    FirstOrDefault(Function(e) e.Name.LocalName = "Tax" AndAlso
                                           e.Elements().Any(
                                               Function(x) x.Name.LocalName = "TaxTypeCode" AndAlso
                                                           x.Value = "04"))

            If irpfTax IsNot Nothing Then
                'leemos el campo estándar “TotalAmount” del <TaxAmount> de ese <Tax>
                Dim totalNode =
                    irpfTax.Descendants().
                        FirstOrDefault(Function(e) e.Name.LocalName = "TotalAmount" AndAlso e.Parent.Name.LocalName = "TaxAmount")

                ' Takes the withheld amount, not the TotalAmount of its TaxableBase.
                Dim totalStrIrpf As String = totalNode?.Value

                If Not String.IsNullOrWhiteSpace(totalStrIrpf) Then
                    Dim totalNumIrpf As Decimal =
                        Decimal.Parse(totalStrIrpf.Replace(",", "."),
                                      System.Globalization.CultureInfo.InvariantCulture)

                    ' A zero amount leaves vatWithholdingStr as Nothing, so the key is omitted
                    ' rather than sent as "0.00".
                    If totalNumIrpf > 0D Then _
                        vatWithholdingStr =
                            totalNumIrpf.ToString("F2",
                                System.Globalization.CultureInfo.InvariantCulture)
                End If
            End If
        End If
        '--------------------------------------------------------------------
        ' 5. ARMAR estructura final para Fiskaly
        '--------------------------------------------------------------------
        Dim data As New Dictionary(Of String, Object) From {
            {"type", "SIMPLIFIED"},
            {"number", idFactura},
            {"series", serie},
            {"issued_at", issuedAtEU},        ' DD-MM-YYYY 00:00:00
            {"transaction_date", fechaStrEU},     ' DD-MM-YYYY
            {"text", "Factura generada desde XML"},
            {"full_amount", totalFormatted},
            {"items", items.ToArray()}
            }

        ' por ejemplo: “Rectif. factura S1-004. Motivo : B121212121”
        If correctiveNode IsNot Nothing Then
            Dim invNum As String = correctiveNode.Element(correctiveNode.Name.Namespace + "InvoiceNumber")?.Value
            Dim serieRect As String = correctiveNode.Element(correctiveNode.Name.Namespace + "InvoiceSeriesCode")?.Value
            Dim motivo As String = correctiveNode.Element(correctiveNode.Name.Namespace + "ReasonDescription")?.Value

            ' Replaces the default text. Missing parts render empty, for example "Rectif. factura
            ' -. Motivo: ".
            data("text") = $"Rectif. factura {serieRect}-{invNum}. Motivo: {motivo}"
        End If

        Dim content As New Dictionary(Of String, Object) From {
            {"type", tipoFactura},
            {"data", data},
            {"recipients", New List(Of Object) From {recipient}}
        }

        ' vat_withholding sits beside type, data and recipients, not inside data.
        If vatWithholdingStr IsNot Nothing Then
            content.Add("vat_withholding", vatWithholdingStr)
        End If
        ' ---------- ENVOLTORIO FISKALY -----------------------------------------
        Dim fiskaly As New Dictionary(Of String, Object) From {
            {"content", content},
            {"metadata", New Dictionary(Of String, Object) From {
                {"source", "Facturae XML"}
            }}
        }
        '--------------------------------------------------------------------
        ' 6. OPCIONAL: GUARDAR A JSON EN DISCO
        '--------------------------------------------------------------------
        If Not String.IsNullOrWhiteSpace(saveJsonPath) Then
            Dim jsonText As String = JsonConvert.SerializeObject(fiskaly, Formatting.Indented)
            ' Overwrites any existing file and writes UTF-8 without a byte-order mark.
            File.WriteAllText(saveJsonPath, jsonText)
        End If

        ' The dictionary is returned whether or not it was saved.
        Return fiskaly
    End Function


    ''' <summary>
    ''' Splits at the last dash only, so "x-y-z" gives ("x-y", "z"). Null or empty input gives ("",
    ''' "").
    ''' </summary>
    Public Shared Function Extract_Guid_and_sId(ByVal combinedId As String) As (Guid As String, sId As String)
        If String.IsNullOrEmpty(combinedId) Then Return ("", "")
        '   -500a9c4a-5174-4987-baa8-4d5e452f2f7f-AF1-000125
        '   |-------------------- GUID --------------------|-sId--|
        ' Buscar la última aparición del guion
        Dim lastDashIndex As Integer = combinedId.LastIndexOf("-"c)

        ' A dash at position 0 or as the final character does not count as a separator, so the
        ' whole input comes back as the first value with an empty second value.
        If lastDashIndex > 0 AndAlso lastDashIndex < combinedId.Length - 1 Then
            Dim guidPart As String = combinedId.Substring(0, lastDashIndex)
            Dim sIdPart As String = combinedId.Substring(lastDashIndex + 1)
            Return (guidPart, sIdPart)
        Else
            ' Caso improbable: no hay guion o está al final
            Return (combinedId, "")
        End If
    End Function


    ''' <summary>
    ''' Overwrites rutaTxt with the response body plus a line break, in UTF-8 with a byte-order
    ''' mark. Errors are only written to the log, never rethrown.
    ''' </summary>
    Public Shared Sub Guardar_NIF_info_txt_db(ByVal responseBody As String, ByVal rutaTxt As String, ByVal sDbfile As String, ByVal sId As String, ByVal logPath As String)

        Try
            Using writer As New StreamWriter(rutaTxt, False, System.Text.Encoding.UTF8)
                writer.WriteLine(responseBody)
            End Using
        Catch ex As Exception
            ' In VB, Nothing equals "", so a Nothing logPath also skips logging and the error is
            ' swallowed.
            If logPath <> "" Then
                Using writer As StreamWriter = File.AppendText(logPath)
                    Dim errorMessage As String = ex.Message
                    If ex.InnerException IsNot Nothing Then errorMessage += " " + ex.InnerException.Message
                    writer.WriteLine("An error occurred: " + errorMessage)
                End Using
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Any parse, decode or write error is caught and only logged when logPath is set. The image is
    ''' written only when the data token is present and non-empty.
    ''' </summary>
    Public Shared Sub Extraer_y_guardar_QR_fiskaly(ByVal responseJson As String, ByVal rutaQR As String, Optional ByVal logPath As String = "")
        ' rutaQR es el parámetro que usaremos para indicar dónde guardar la imagen del QR.

        Try
            ' Convertimos el JSON recibido en un objeto JObject para acceder a sus propiedades
            Dim jResponse As JObject = JObject.Parse(responseJson)

            ' Extraemos el string base64 de la imagen QR a través de la ruta "content.compliance.code.image.data"
            Dim base64QrString As String = jResponse.SelectToken("content.compliance.code.image.data")?.ToString()
            ' Extraemos el texto legible del QR (URL legible) que está en content.compliance.text
            Dim complianceText As String = jResponse.SelectToken("content.compliance.text")?.ToString()
            ' Extraemos la URL que lleva dentro el QR y que nos interesará (ej: "https://prewww2.aeat.es/...")
            Dim complianceUrl As String = jResponse.SelectToken("content.compliance.url")?.ToString()

            ' Verificamos que el token en base64 no esté vacío antes de decodificarlo
            If Not String.IsNullOrEmpty(base64QrString) Then
                ' Convertimos la cadena Base64 a un array de bytes
                Dim imageBytes As Byte() = Convert.FromBase64String(base64QrString)
                ' Escribimos los bytes de la imagen PNG en la ruta indicada mediante rutaQR
                File.WriteAllBytes(rutaQR, imageBytes)
            End If

            ' Si se ha indicado un path para el log (logPath), lo usamos para escribir información adicional
            If logPath <> "" Then
                ' Abrimos (o creamos) el archivo de log en modo "append" para no sobreescribir información previa
                Using writer As StreamWriter = File.AppendText(logPath)
                    ' The log block is written even when no image was decoded.
                    writer.WriteLine("=== Datos del QR ===")
                    ' Imprimimos el texto legible del QR, o "(nulo)" si no existe
                    writer.WriteLine("Texto QR: " & If(complianceText, "(nulo)"))
                    ' Imprimimos la URL extraída, o "(nulo)" si no existe
                    writer.WriteLine("URL AEAT: " & If(complianceUrl, "(nulo)"))
                    ' Indicamos dónde ha quedado guardada la imagen QR
                    writer.WriteLine("Imagen guardada en: " & rutaQR)
                    ' Imprimimos una línea separadora para facilitar la lectura
                    writer.WriteLine(New String("-"c, 50))
                End Using
            End If

        Catch ex As Exception
            ' En caso de error, verificamos si también se está usando logPath para registrar el error.
            If logPath <> "" Then
                ' This also catches failures from the log write above, so it can try the same file
                ' again.
                Using writer As StreamWriter = File.AppendText(logPath)
                    Dim errorMessage As String = ex.Message
                    If ex.InnerException IsNot Nothing Then errorMessage += " " & ex.InnerException.Message
                    writer.WriteLine("An error occurred: " & errorMessage)
                End Using
            End If

        End Try
    End Sub

End Class
