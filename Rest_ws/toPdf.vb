Imports System.Globalization
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf

''' <summary>
''' Static helpers that turn an invoice XML into a PDF. Facturae_XML_to_PDF is the current layout
''' and Facturae_XML_to_PDF_v1 the older one.
''' </summary>
Public Class toPdf

    ''' <summary>
    ''' Reads a Facturae-style XML, sums bases and VAT per rate, and writes an A4 PDF. pdfPath may
    ''' be a file path or an existing directory. A missing qrPath file skips the QR block, and the
    ''' method throws when no Invoice element exists.
    ''' </summary>
    Public Shared Sub Facturae_XML_to_PDF(xmlPath As String,
                                          pdfPath As String,
                                          qrPath As String,
                                          textoQr As String)

        Dim culture = CultureInfo.InvariantCulture
        Dim culturaEs = New CultureInfo("es-ES")
        ' Amounts are parsed with the invariant culture, so the XML must use a dot as decimal
        ' separator, e.g. "1234.56" gives 1234.56. Nothing, empty or whitespace gives 0, so a
        ' missing element counts as zero.
        Dim ToDecimal = Function(s As String) If(String.IsNullOrWhiteSpace(s), 0D, Decimal.Parse(s, culture))
        ' This is the Spanish display form with a thousands dot and two decimals, e.g. 1234.5
        ' gives "1.234,50".
        Dim ToText = Function(v As Decimal) v.ToString("N2", culturaEs)

        ' Cargar el XML Facturae
        Dim doc = XDocument.Load(xmlPath)
        ' Matching on LocalName ignores the XML namespace, so any namespaced variant of the schema
        ' is accepted. The first Invoice in document order is used.
        Dim facturaNode = doc.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Invoice")
        If facturaNode Is Nothing Then
            Throw New Exception("No se encontró el nodo <Invoice> en el XML.")
        End If

        ' These are searched inside the chosen Invoice. Missing values stay Nothing and print as
        ' empty text.
        Dim numFactura = facturaNode.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "InvoiceNumber")?.Value
        Dim fechaFactura = facturaNode.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "IssueDate")?.Value

        ' — Datos básicos de la emisora: Emisora → SellerParty
        Dim fSellerParty = doc.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "SellerParty")
        ' → TaxIdentificationNumber y Address
        Dim factorNIF = fSellerParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "TaxIdentificationNumber")?.Value
        ' XElement.Value joins the text of all descendants with no separator, so an Address with
        ' child elements prints as one run-on string.
        Dim factorDireccion = fSellerParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Address")?.Value
        Dim factorPoblac = fSellerParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Town")?.Value
        Dim factorProvincia = fSellerParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Province")?.Value
        ' → Name + FirstSurname + SecondSurname
        Dim corpFactor As String = ""
        Dim legalEntityFactor = fSellerParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "LegalEntity")
        Dim individualFactor = fSellerParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Individual")
        ' LegalEntity wins when both are present. With neither, the name stays empty.
        If legalEntityFactor IsNot Nothing Then
            corpFactor = legalEntityFactor.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "CorporateName")?.Value
        ElseIf individualFactor IsNot Nothing Then
            Dim nameFactor = individualFactor.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Name")?.Value
            Dim firstSurnameFactor = individualFactor.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "FirstSurname")?.Value
            ' Trim only removes the outer spaces. A missing SecondSurname gives "A B", but a
            ' missing FirstSurname leaves "A  C" with a double space.
            Dim secondSurnameFactor = individualFactor.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "SecondSurname")?.Value
            ' Montamos la cadena “Nombre Apellido1 Apellido2”
            corpFactor = $"{nameFactor} {firstSurnameFactor} {secondSurnameFactor}".Trim()
        End If

        ' — Datos del cliente: Receptor → BuyerParty
        Dim bParty = doc.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "BuyerParty")
        ' → TaxIdentificationNumber y Address
        Dim cliNIF = bParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "TaxIdentificationNumber")?.Value
        Dim cliDireccion = bParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Address")?.Value
        Dim cliPoblac = bParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Town")?.Value
        Dim cliProvincia = bParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Province")?.Value
        ' → Name + FirstSurname + SecondSurname
        Dim corpCliente As String = ""
        Dim legalEntityCliente = bParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "LegalEntity")
        Dim individualCliente = bParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Individual")
        ' The client follows the same precedence as the seller: LegalEntity first, then
        ' Individual, otherwise empty.
        If legalEntityCliente IsNot Nothing Then
            corpCliente = legalEntityCliente.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "CorporateName")?.Value
        ElseIf individualCliente IsNot Nothing Then
            Dim nameCliente = individualCliente.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Name")?.Value
            Dim firstSurnameCliente = individualCliente.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "FirstSurname")?.Value
            Dim secondSurnameCliente = individualCliente.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "SecondSurname")?.Value
            ' Montamos la cadena “Nombre Apellido1 Apellido2”
            corpCliente = $"{nameCliente} {firstSurnameCliente} {secondSurnameCliente}".Trim()
        End If

        ' Si pdfPath es un directorio, construimos el nombre Factura_<Nº Factura>.pdf
        If Directory.Exists(pdfPath) Then
            ' For example, an existing directory C:\out and invoice number 12 give
            ' C:\out\Factura_12.pdf. A missing InvoiceNumber gives Factura_.pdf.
            pdfPath = Path.Combine(pdfPath, $"Factura_{numFactura}.pdf")
        End If

        ' Asegurar que el directorio de pdfPath exista antes de crear (sin asumir)
        Dim pdfDirectory As String = Path.GetDirectoryName(pdfPath)
        ' GetDirectoryName is empty for a bare file name, which is then written to the current
        ' working directory. CreateDirectory also builds any missing parent folders.
        If Not String.IsNullOrEmpty(pdfDirectory) AndAlso Not Directory.Exists(pdfDirectory) Then
            Directory.CreateDirectory(pdfDirectory)
        End If

        ' Definir el documento PDF en tamaño A4, márgenes de 40 a los lados, 50 arriba y 60 abajo
        Dim pdfDoc As New Document(PageSize.A4, 40, 40, 50, 60)

        ' FileMode.Create overwrites an existing file of the same name, and FileShare.None keeps
        ' other processes out until the stream is released. pdfDoc.Close inside this block writes
        ' the end of the PDF, so it must run before the stream is disposed.
        Using stream As New FileStream(pdfPath, FileMode.Create, FileAccess.Write, FileShare.None)
            Dim writer = PdfWriter.GetInstance(pdfDoc, stream)
            ' The handler is registered before Open so OnEndPage runs for every page, including
            ' the first.
            Dim footerEvent As New PdfFooter()  ' CLASE PDF FOOTER
            writer.PageEvent = footerEvent      'CLASE PDF PAGE NUMERATE

            ' Opening creates page 1, and the QR drawing below lands on it.
            pdfDoc.Open()

            ' Insertar QR si el archivo existe
            Try
                If File.Exists(qrPath) Then
                    ' Tamanyo y margen
                    Dim MM_TO_POINTS As Single = 2.83465F ' point = 1 ,  1 mm = 2.83465 point
                    Dim qrSizePoints As Single = 25 * MM_TO_POINTS ' px a mm  a point  (por ejemplo con 25 mm de lado)
                    Dim qrImage As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(qrPath)
                    qrImage.ScaleAbsolute(qrSizePoints, qrSizePoints)

                    Dim qrMargin As Single = 35   ' margen en puntos
                    Dim qrX = qrMargin            ' Margen izquierdo
                    ' A4 is 842 points high and the image is 25 mm = 70.87 points square. Its
                    ' lower-left corner is at y = 842 - 70.87 - 45 = 726.13, so its top is 45
                    ' points below the page edge.
                    Dim qrY = pdfDoc.PageSize.Height - qrSizePoints - 45

                    qrImage.SetAbsolutePosition(qrX, qrY)

                    ' Añadimos la imagen como fondo (por debajo del texto)
                    Dim cb = writer.DirectContentUnder
                    ' DirectContentUnder draws beneath the flowing text at absolute coordinates.
                    ' It does not move the document's write position, so the spacer below must
                    ' keep the flowing content clear of this block.
                    cb.AddImage(qrImage)

                    ' Texto del pie del QR, lo dibujamos muy cerca (un pequeño desplazamiento vertical)
                    If Not String.IsNullOrWhiteSpace(textoQr) Then
                        ' This is standard Helvetica, not embedded, with Windows-1252 encoding.
                        ' textoQr can only use characters from that code page, which covers
                        ' Spanish accents, ñ and €.
                        Dim qrBaseFont = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
                        ' BeginText and EndText must wrap SetFontAndSize and ShowTextAligned on a
                        ' PdfContentByte.
                        cb.BeginText()
                        cb.SetFontAndSize(qrBaseFont, 9)
                        ' Justo debajo de la imagen QR (Yimage - 12 pts)
                        cb.ShowTextAligned(PdfContentByte.ALIGN_LEFT, textoQr, qrX, qrY - 12, 0)
                        cb.EndText()
                    End If

                    ' Dibujar la línea horizontal debajo del QR y su texto
                    Dim lineY = qrY - 35 ' 35 puntos de separación
                    cb.SetLineWidth(0.5F)
                    ' These stroke settings stay in effect on DirectContentUnder for anything
                    ' drawn later on the same page.
                    cb.SetGrayStroke(0.5F)
                    cb.MoveTo(qrMargin, lineY)
                    cb.LineTo(pdfDoc.PageSize.Width - qrMargin, lineY)
                    cb.Stroke()

                End If
            Catch ex As Exception
                ' Any failure loading or drawing the QR is written into the PDF as grey text
                ' instead of stopping, so the invoice is still produced. The spacer that follows
                ' is added either way.
                pdfDoc.Add(New Paragraph("Error al insertar QR: " & ex.Message,
                                         FontFactory.GetFont("Helvetica-Oblique", 8, BaseColor.GRAY)))
            End Try

            ' Espacio reservado bajo el QR
            Dim espacioSuperior As New Paragraph(" ")
            espacioSuperior.SpacingBefore = 0
            ' This pushes the first table below the QR, its caption and the rule. With the
            ' 50-point top margin, flow starts at y = 792 and the rule sits near y = 691. 130
            ' points plus the blank line's own height bring the client table below it.
            espacioSuperior.SpacingAfter = 130
            pdfDoc.Add(espacioSuperior)

            ' Datos Cliente, emisora y cliente tabla
            Dim titleFont = FontFactory.GetFont("Helvetica-Bold", 16)
            Dim headingFont = FontFactory.GetFont("Helvetica-Bold", 10)
            Dim normalFont = FontFactory.GetFont("Helvetica", 9)
            Dim smallFont = FontFactory.GetFont("Helvetica-Oblique", 8, BaseColor.GRAY)

            ' --- Front Cliente ---
            Dim tblClienteDatos As New PdfPTable(2)
            tblClienteDatos.WidthPercentage = 100
            tblClienteDatos.SetWidths({50, 50})

            ' Emisora a la izquierda
            Dim celdaEmisora As New PdfPCell()
            celdaEmisora.Border = 0
            celdaEmisora.HorizontalAlignment = Element.ALIGN_LEFT
            Dim textoEmisora As String = $"{corpFactor}" & vbCrLf &
                                         $"NIF: {factorNIF}" & vbCrLf &
                                         $"{factorDireccion}" & vbCrLf &
                                         $"{factorPoblac} ({factorProvincia})"
            celdaEmisora.AddElement(New Paragraph(textoEmisora, normalFont))
            tblClienteDatos.AddCell(celdaEmisora)

            ' Cliente a la derecha, con el título "Cliente" encima de sus datos
            Dim celdaCliente As New PdfPCell()
            celdaCliente.Border = 0
            celdaCliente.HorizontalAlignment = Element.ALIGN_RIGHT
            Dim tituloCliente As New Paragraph("Cliente", titleFont)
            ' As with the client data, only the paragraph's alignment counts in a cell filled with
            ' AddElement.
            tituloCliente.Alignment = Element.ALIGN_RIGHT
            tituloCliente.SpacingAfter = 2
            celdaCliente.AddElement(tituloCliente)
            Dim datosCliente As New Paragraph($"{corpCliente}" & vbCrLf &
                                              $"NIF: {cliNIF}" & vbCrLf &
                                              $"{cliDireccion}" & vbCrLf &
                                              $"{cliPoblac} ({cliProvincia})",
                                              normalFont)
            ' This paragraph is added to the cell with AddElement, so iTextSharp ignores the
            ' cell's HorizontalAlignment. The paragraph's own alignment is what right-aligns the
            ' client block.
            datosCliente.Alignment = Element.ALIGN_RIGHT
            celdaCliente.AddElement(datosCliente)
            tblClienteDatos.AddCell(celdaCliente)

            pdfDoc.Add(tblClienteDatos)
            pdfDoc.Add(New Paragraph(" "))


            ' Datos de factura ---
            Dim Ftitle As New Paragraph("FACTURA", titleFont)
            Ftitle.Alignment = Element.ALIGN_CENTER
            pdfDoc.Add(Ftitle)
            pdfDoc.Add(New Paragraph($"Fecha: {fechaFactura}", normalFont) With {.Alignment = Element.ALIGN_CENTER})
            pdfDoc.Add(New Paragraph($"Nº Factura: {numFactura}", normalFont) With {.Alignment = Element.ALIGN_CENTER})
            pdfDoc.Add(New Paragraph(" "))

            '=============================================
            ' Cálculo fiscal acumulado
            '=============================================
            Dim totalBaseImpon As Decimal = 0D
            Dim totalCuotaIVA As Decimal = 0D
            Dim dictIvaGrupo = New Dictionary(Of Decimal, Decimal)()

            '— Bucle de líneas para base e IVA
            For Each det In facturaNode.Descendants().Where(Function(x) x.Name.LocalName = "InvoiceLine")

                ' The line's base is its GrossAmount, TotalCost less the line's own discounts.
                Dim importeBruto = ToDecimal(det.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "GrossAmount")?.Value)
                Dim tipoIva = ToDecimal(det.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "TaxRate")?.Value)

                ' A missing, empty, zero or negative TaxRate is treated as exempt. The amount goes
                ' into the base but into no rate group.
                If tipoIva > 0D Then
                    ' Calculo la cuota de IVA para esta línea
                    Dim cuotaIva As Decimal = importeBruto * tipoIva / 100D

                    ' Acumulo cuota y base imponible
                    totalCuotaIVA += cuotaIva
                    ' For example, lines of 100 and 50 at 21 give quotas of 21 and 10.5, a base of
                    ' 150, and dictIvaGrupo(21) = 150.
                    totalBaseImpon += importeBruto

                    ' Agrupo en el diccionario cada tipo de IVA (Key) y suma de bases (Value)
                    ' (esto lo ocupamos posteriormente para realizar el resumen de IVA)
                    If dictIvaGrupo.ContainsKey(tipoIva) Then
                        dictIvaGrupo(tipoIva) += importeBruto
                    Else
                        dictIvaGrupo.Add(tipoIva, importeBruto)
                    End If
                Else
                    ' Bases exentas no generan “IVA”, pero sí suplementan el total
                    totalBaseImpon += importeBruto
                End If
            Next

            '— Cálculo de cantidades estáticas
            Dim totalDescuentosGenerales = ToDecimal(facturaNode.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "TotalGeneralDiscounts")?.Value)
            ' The general discount lowers the taxable base before VAT, shared among the rates in
            ' proportion to their bases. For example, base 150, VAT 21 % and
            ' TotalGeneralDiscounts 15 give a base of 135, VAT 28.35 and 163.35.
            If totalDescuentosGenerales <> 0D AndAlso totalBaseImpon <> 0D Then
                Dim factorDto = (totalBaseImpon - totalDescuentosGenerales) / totalBaseImpon
                totalCuotaIVA *= factorDto
                For Each tipo In dictIvaGrupo.Keys.ToList()
                    dictIvaGrupo(tipo) *= factorDto
                Next
            End If
            Dim totalFactura As Decimal = totalBaseImpon + totalCuotaIVA - totalDescuentosGenerales

            ' Definir columnas dinámicas para el detalle de factura ---
            Dim conIvaRows As Boolean = dictIvaGrupo.Count > 0
            Dim nColsDetalle = If(conIvaRows, 6, 5)
            Dim tblDetalle As New PdfPTable(nColsDetalle)
            tblDetalle.WidthPercentage = 100

            ' AÑADIR COLUMNA DE IVA DINAMICA (si existen bases con IVA)
            If conIvaRows Then
                ' The widths are relative and sum to 100. Each array must have exactly
                ' nColsDetalle entries, and the same holds for the 5-column case below.
                tblDetalle.SetWidths({45, 12, 12, 10, 10, 11})
            Else
                tblDetalle.SetWidths({50, 12, 12, 10, 16})
            End If

            ' Encabezados
            Dim header = If(conIvaRows,
                                      {"Descripción", "Cantidad", "Precio", "Dto. (%)", "IVA", "Importe"},
                                      {"Descripción", "Cantidad", "Precio", "Dto. (%)", "Importe"})
            For Each titulo In header
                ' Only the description header is left-aligned; the numeric headers sit
                ' right-aligned over their figures.
                tblDetalle.AddCell(New PdfPCell(New Phrase(titulo, headingFont)) With {
                        .BackgroundColor = BaseColor.LightGray,
                        .HorizontalAlignment = If(titulo = "Descripción", Element.ALIGN_LEFT, Element.ALIGN_RIGHT)
                    })
            Next

            ' Por cada línea de detalle, sacamos:
            For Each det In facturaNode.Descendants().Where(Function(x) x.Name.LocalName = "InvoiceLine")
                Dim desc = det.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "ItemDescription")?.Value
                Dim cant = ToDecimal(det.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Quantity")?.Value)
                Dim precio = ToDecimal(det.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "UnitPriceWithoutTax")?.Value)
                ' A zero or missing DiscountRate or TaxRate prints as a blank cell instead of 0,00
                ' %.
                Dim descPct = ToDecimal(det.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "DiscountRate")?.Value)
                Dim ivaPct = ToDecimal(det.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "TaxRate")?.Value)
                ' GrossAmount, the line's amount after its discount, is printed as given and is not
                ' recomputed from quantity, price and discount.
                Dim importe = ToDecimal(det.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "GrossAmount")?.Value)
                ' — DECIDIR EL TEXTO de Dto (%) y IVA para mostrar:
                Dim descColString As String = If(descPct > 0D, ToText(descPct) & " %", " ")
                Dim ivaColString As String = If(ivaPct > 0D, ToText(ivaPct) & " %", " ")
                ' — Agregar cada columna
                tblDetalle.AddCell(New PdfPCell(New Phrase(desc, normalFont)) With {.HorizontalAlignment = Element.ALIGN_LEFT})
                tblDetalle.AddCell(New PdfPCell(New Phrase(ToText(cant), normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
                tblDetalle.AddCell(New PdfPCell(New Phrase(ToText(precio), normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
                tblDetalle.AddCell(New PdfPCell(New Phrase(descColString, normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
                If conIvaRows Then
                    ' This cell is added under the same condition as the IVA header, so each row
                    ' has exactly nColsDetalle cells. Adding it always would push every later cell
                    ' one column over.
                    tblDetalle.AddCell(New PdfPCell(New Phrase(ivaColString, normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
                End If
                tblDetalle.AddCell(New PdfPCell(New Phrase(ToText(importe), normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
            Next
            pdfDoc.Add(tblDetalle)
            pdfDoc.Add(New Paragraph(" "))

            ' --- Insertar tabla Resumen de IVA ---
            Dim tblResumenIva As New PdfPTable(3)
            ' The table takes 60% of the usable width and sits against the right edge.
            tblResumenIva.WidthPercentage = 60
            tblResumenIva.HorizontalAlignment = Element.ALIGN_RIGHT
            ' The widths are relative, so the three columns split the table equally.
            tblResumenIva.SetWidths({25, 25, 25})

            tblResumenIva.AddCell(New PdfPCell(New Phrase("% IVA", headingFont)) With {.BackgroundColor = BaseColor.LightGray})
            tblResumenIva.AddCell(New PdfPCell(New Phrase("Base Imponible", headingFont)) With {.BackgroundColor = BaseColor.LightGray, .HorizontalAlignment = Element.ALIGN_RIGHT})
            tblResumenIva.AddCell(New PdfPCell(New Phrase("Cuota IVA", headingFont)) With {.BackgroundColor = BaseColor.LightGray, .HorizontalAlignment = Element.ALIGN_RIGHT})

            ' Hasta X% rellenas tantas líneas como claves en dictIvaGrupo
            If dictIvaGrupo.Count > 0 Then
                ' Each quota is recomputed from its grouped base, after any general discount, e.g.
                ' 150 × 21 / 100 = 31.5, the same as 21 + 10.5 from the lines. In a mixed invoice,
                ' zero-rate lines count in the total but get no row here.
                For Each kvp In dictIvaGrupo  ' Key= %IVA, Value= Base Imponible
                    Dim baseImp = kvp.Value
                    Dim cuotaB = (baseImp * kvp.Key) / 100D
                    tblResumenIva.AddCell(New PdfPCell(New Phrase($"{ToText(kvp.Key)} %", normalFont)))
                    tblResumenIva.AddCell(New PdfPCell(New Phrase($"{ToText(baseImp)} €", normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
                    tblResumenIva.AddCell(New PdfPCell(New Phrase($"{ToText(cuotaB)} €", normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
                Next
            Else
                ' Bases Exentas: base imponsable suplemantaria, cuota 0,00
                tblResumenIva.AddCell(New PdfPCell(New Phrase("Exento (art. 20 Ley 37/1992)", normalFont)))
                ' This branch is reached only when no line has a positive rate, so this single row
                ' carries the whole base.
                tblResumenIva.AddCell(New PdfPCell(New Phrase(ToText(totalBaseImpon) & " €", normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
                ' The literal is in the same es-ES "N2" form that ToText produces.
                tblResumenIva.AddCell(New PdfPCell(New Phrase("0,00 €", normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
            End If

            ' IMP. DTO si existe
            If totalDescuentosGenerales > 0D Then
                ' Extraer cadena con Dto. General del nodo GeneralDiscount
                Dim nodoDtoGral = facturaNode.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "GeneralDiscount")
                ' The rate is searched only inside GeneralDiscount, so a line-level DiscountRate
                ' is never picked up. Without that node the rate is 0 and the label shows no
                ' percentage.
                Dim descuentoPct = ToDecimal((nodoDtoGral?.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "DiscountRate")?.Value))
                ' Si queremos “Dto. General (xx %)” arriba, pero aquí sólo cabe importe, colocamos etiqueta “Imp. Dto.” y signo “–”
                Dim labelDto As String = "Imp. Dto."
                If descuentoPct > 0D Then
                    labelDto &= $" ({ToText(descuentoPct)} %)"
                End If
                ' Celda de etiqueta (colspan=2 para ocupar Base Imponible y Cuota IVA)
                tblResumenIva.AddCell(New PdfPCell(New Phrase(labelDto, headingFont)) With {.Colspan = 2})
                ' This row appears only when TotalGeneralDiscounts is positive. The amount is
                ' shown with a leading minus, e.g. -10,00 €.
                tblResumenIva.AddCell(New PdfPCell(New Phrase("-" & ToText(totalDescuentosGenerales) & " €", normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
            End If

            ' TOTAL FACTURA
            tblResumenIva.AddCell(New PdfPCell(New Phrase("TOTAL FACTURA", headingFont)) With {.Colspan = 2, .Border = 1})
            tblResumenIva.AddCell(New PdfPCell(New Phrase(ToText(totalFactura) & " €", headingFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT, .Border = 1})
            pdfDoc.Add(tblResumenIva)
            pdfDoc.Add(New Paragraph(" "))

            ' PIE TEXT LPD: Mensaje sobre protección de datos
            Dim protTxt As String = "Conforme con lo establecido en el Reglamento (UE) 2016/679 (RGPD), sus datos personales serán tratados conforme a la normativa vigente. Puede ejercer sus derechos de acceso, rectificación, cancelación, supresión, limitación de tratamiento, portabilidad y oposición mediante solicitud escrita junto con copia de su DNI."
            pdfDoc.Add(New Paragraph(protTxt, smallFont))

            ' Cerrar documento
            pdfDoc.Close()
        End Using
    End Sub  ' Facturae_XML_to_PDF

    ' FUNCION VERSION INICIAL ANTIGUA: BASE DE FACTURA
    Public Shared Sub Facturae_XML_to_PDF_v1(xmlPath As String,
                                          pdfPath As String,
                                          qrPath As String,
                                          textoQr As String)

        ' This is the older layout. The seller name is the first CorporateName anywhere under
        ' SellerParty, with no Individual fallback. Five blank paragraphs replace the fixed
        ' spacer, "Cliente" is a left heading above both columns, and no general discount is read
        ' or subtracted.
        Dim culture = CultureInfo.InvariantCulture
        Dim culturaEs = New CultureInfo("es-ES")
        Dim ToDecimal = Function(s As String) If(String.IsNullOrWhiteSpace(s), 0D, Decimal.Parse(s, culture))
        Dim ToText = Function(v As Decimal) v.ToString("N2", culturaEs)

        ' Cargar el XML Facturae
        Dim doc = XDocument.Load(xmlPath)
        ' The lookup is namespace-agnostic and throws on a missing Invoice, as in the current
        ' layout.
        Dim facturaNode = doc.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Invoice")
        If facturaNode Is Nothing Then
            Throw New Exception("No se encontró el nodo <Invoice> en el XML.")
        End If

        Dim numFactura = facturaNode.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "InvoiceNumber")?.Value
        Dim fechaFactura = facturaNode.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "IssueDate")?.Value

        ' — Datos de la emisora: Emisora → SellerParty
        Dim fSellerParty = doc.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "SellerParty")
        ' → TaxIdentificationNumber y Address
        Dim factorCorp = fSellerParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "CorporateName")?.Value
        Dim factorNIF = fSellerParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "TaxIdentificationNumber")?.Value
        Dim factorDireccion = fSellerParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Address")?.Value
        Dim factorPoblac = fSellerParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Town")?.Value
        Dim factorProvincia = fSellerParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Province")?.Value

        ' — Datos del cliente: Receptor → BuyerParty
        Dim bParty = doc.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "BuyerParty")
        ' → TaxIdentificationNumber y Address
        Dim cliNIF = bParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "TaxIdentificationNumber")?.Value
        Dim cliDireccion = bParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Address")?.Value
        Dim cliPoblac = bParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Town")?.Value
        Dim cliProvincia = bParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Province")?.Value
        ' → Name + FirstSurname + SecondSurname
        Dim corpCliente As String = ""
        Dim legalEntity = bParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "LegalEntity")
        Dim individual = bParty.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Individual")
        If legalEntity IsNot Nothing Then
            corpCliente = legalEntity.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "CorporateName")?.Value
        ElseIf individual IsNot Nothing Then
            Dim name = individual.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Name")?.Value
            Dim firstSurname = individual.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "FirstSurname")?.Value
            Dim secondSurname = individual.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "SecondSurname")?.Value
            ' Montamos la cadena “Nombre Apellido1 Apellido2”
            corpCliente = $"{name} {firstSurname} {secondSurname}".Trim()
        End If

        ' Si pdfPath es un directorio, construimos el nombre Factura_<Nº Factura>.pdf
        If Directory.Exists(pdfPath) Then
            pdfPath = Path.Combine(pdfPath, $"Factura_{numFactura}.pdf")
        End If

        ' Asegurar que el directorio de pdfPath exista antes de crear (sin asumir)
        Dim pdfDirectory As String = Path.GetDirectoryName(pdfPath)
        If Not String.IsNullOrEmpty(pdfDirectory) AndAlso Not Directory.Exists(pdfDirectory) Then
            Directory.CreateDirectory(pdfDirectory)
        End If

        ' Definir el documento PDF en tamaño A4, márgenes de 40 a los lados, 50 arriba y 60 abajo
        Dim pdfDoc As New Document(PageSize.A4, 40, 40, 50, 60)

        ' The same file rules apply: the file is overwritten if present, locked while writing, and
        ' closed after pdfDoc.Close.
        Using stream As New FileStream(pdfPath, FileMode.Create, FileAccess.Write, FileShare.None)
            Dim writer = PdfWriter.GetInstance(pdfDoc, stream)
            Dim footerEvent As New PdfFooter()  ' CLASE PDF FOOTER
            writer.PageEvent = footerEvent      'CLASE PDF PAGE NUMERATE

            pdfDoc.Open()

            ' Insertar QR si el archivo existe
            Try
                If File.Exists(qrPath) Then
                    ' Tamanyo y margen
                    Dim MM_TO_POINTS As Single = 2.83465F ' point = 1 ,  1 mm = 2.83465 point
                    Dim qrSizePoints As Single = 25 * MM_TO_POINTS ' px a mm  a point  (por ejemplo con 25 mm de lado)
                    Dim qrImage As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(qrPath)
                    qrImage.ScaleAbsolute(qrSizePoints, qrSizePoints)

                    Dim qrMargin As Single = 35   ' margen en puntos
                    Dim qrX = qrMargin            ' Margen izquierdo
                    Dim qrY = pdfDoc.PageSize.Height - qrSizePoints - 45

                    qrImage.SetAbsolutePosition(qrX, qrY)

                    ' Añadimos la imagen como fondo (por debajo del texto)
                    Dim cb = writer.DirectContentUnder
                    cb.AddImage(qrImage)

                    ' Texto del pie del QR, lo dibujamos muy cerca (un pequeño desplazamiento vertical)
                    If Not String.IsNullOrWhiteSpace(textoQr) Then
                        Dim qrBaseFont = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
                        cb.BeginText()
                        cb.SetFontAndSize(qrBaseFont, 9)
                        ' Justo debajo de la imagen QR (Yimage - 12 pts)
                        cb.ShowTextAligned(PdfContentByte.ALIGN_LEFT, textoQr, qrX, qrY - 12, 0)
                        cb.EndText()
                    End If

                    ' Dibujar la línea horizontal debajo del QR y su texto
                    Dim lineY = qrY - 35 ' 35 puntos de separación
                    cb.SetLineWidth(0.5F)
                    cb.SetGrayStroke(0.5F)
                    cb.MoveTo(qrMargin, lineY)
                    cb.LineTo(pdfDoc.PageSize.Width - qrMargin, lineY)
                    cb.Stroke()

                End If
            Catch ex As Exception
                ' As in the current layout, QR errors are printed in the PDF instead of stopping
                ' it.
                pdfDoc.Add(New Paragraph("Error al insertar QR: " & ex.Message,
                                         FontFactory.GetFont("Helvetica-Oblique", 8, BaseColor.GRAY)))
            End Try

            ' These blank lines stand in for the 130-point spacer. Their combined height is what
            ' keeps the tables below the QR block.
            pdfDoc.Add(New Paragraph(" "))
            pdfDoc.Add(New Paragraph(" "))
            pdfDoc.Add(New Paragraph(" "))
            pdfDoc.Add(New Paragraph(" "))
            pdfDoc.Add(New Paragraph(" "))

            ' Datos Cliente, emisora y cliente tabla
            Dim titleFont = FontFactory.GetFont("Helvetica-Bold", 16)
            Dim headingFont = FontFactory.GetFont("Helvetica-Bold", 10)
            Dim normalFont = FontFactory.GetFont("Helvetica", 9)
            Dim smallFont = FontFactory.GetFont("Helvetica-Oblique", 8, BaseColor.GRAY)

            pdfDoc.Add(New Paragraph("Cliente", titleFont))

            ' --- Cliente y. emisora ---
            Dim tblClienteDatos As New PdfPTable(2)
            tblClienteDatos.WidthPercentage = 100
            tblClienteDatos.SetWidths({50, 50})

            tblClienteDatos.AddCell(New PdfPCell(New Phrase($"{factorCorp}" & vbCrLf &
                                                            $"NIF: {factorNIF}" & vbCrLf &
                                                            $"{factorDireccion}" & vbCrLf &
                                                            $"{factorPoblac} ({factorProvincia})",
                                             normalFont
                                            )) With {.Border = 0})

            ' Here the cells hold a Phrase directly, so the cell's own HorizontalAlignment does
            ' take effect.
            tblClienteDatos.AddCell(New PdfPCell(New Phrase($"{corpCliente}" & vbCrLf &
                                                            $"NIF: {cliNIF}" & vbCrLf &
                                                            $"{cliDireccion}" & vbCrLf &
                                                            $"{cliPoblac} ({cliProvincia})",
                                             normalFont
                                            )) With {.Border = 0, .HorizontalAlignment = Element.ALIGN_RIGHT})

            pdfDoc.Add(tblClienteDatos)
            pdfDoc.Add(New Paragraph(" "))


            ' --- Datos de factura ---
            Dim Ftitle As New Paragraph("FACTURA", titleFont)
            Ftitle.Alignment = Element.ALIGN_CENTER
            pdfDoc.Add(Ftitle)
            pdfDoc.Add(New Paragraph($"Fecha: {fechaFactura}", normalFont) With {.Alignment = Element.ALIGN_CENTER})
            pdfDoc.Add(New Paragraph($"Nº Factura: {numFactura}", normalFont) With {.Alignment = Element.ALIGN_CENTER})
            pdfDoc.Add(New Paragraph(" "))

            '=============================================
            ' Cálculo fiscal acumulado
            '=============================================
            Dim totalBaseImpon As Decimal = 0D
            Dim totalCuotaIVA As Decimal = 0D
            Dim dictIvaGrupo = New Dictionary(Of Decimal, Decimal)()

            '— Bucle de líneas para base e IVA
            For Each det In facturaNode.Descendants().Where(Function(x) x.Name.LocalName = "InvoiceLine")

                ' The line's base is its GrossAmount, TotalCost less the line's own discounts.
                Dim importeBruto = ToDecimal(det.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "GrossAmount")?.Value)
                Dim tipoIva = ToDecimal(det.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "TaxRate")?.Value)

                If tipoIva > 0D Then
                    ' Calculo la cuota de IVA para esta línea
                    Dim cuotaIva As Decimal = importeBruto * tipoIva / 100D

                    ' Acumulo cuota y base imponible
                    totalCuotaIVA += cuotaIva
                    totalBaseImpon += importeBruto

                    ' Agrupo en el diccionario cada tipo de IVA (Key) y suma de bases (Value)
                    ' (esto lo ocupamos posteriormente para realizar el resumen de IVA)
                    If dictIvaGrupo.ContainsKey(tipoIva) Then
                        dictIvaGrupo(tipoIva) += importeBruto
                    Else
                        dictIvaGrupo.Add(tipoIva, importeBruto)
                    End If
                Else
                    ' Bases exentas no generan “IVA”, pero sí suplementan el total
                    totalBaseImpon += importeBruto
                End If
            Next

            '— Cálculo de cantidades estáticas
            Dim totalFactura As Decimal = totalBaseImpon + totalCuotaIVA

            ' Definir columnas dinámicas para el detalle de factura ---
            Dim conIvaRows As Boolean = dictIvaGrupo.Count > 0
            Dim nColsDetalle = If(conIvaRows, 6, 5)
            Dim tblDetalle As New PdfPTable(nColsDetalle)
            tblDetalle.WidthPercentage = 100

            ' AÑADIR COLUMNA DE IVA DINAMICA (si existen bases con IVA)
            If conIvaRows Then
                ' The same width rule applies: the entries must match nColsDetalle.
                tblDetalle.SetWidths({45, 12, 12, 10, 10, 11})
            Else
                tblDetalle.SetWidths({50, 12, 12, 10, 16})
            End If

            ' Encabezados
            Dim header = If(conIvaRows,
                                      {"Descripción", "Cantidad", "Precio", "Dto. (%)", "IVA", "Importe"},
                                      {"Descripción", "Cantidad", "Precio", "Dto. (%)", "Importe"})
            For Each titulo In header
                tblDetalle.AddCell(New PdfPCell(New Phrase(titulo, headingFont)) With {
                        .BackgroundColor = BaseColor.LightGray,
                        .HorizontalAlignment = If(titulo = "Descripción", Element.ALIGN_LEFT, Element.ALIGN_RIGHT)
                    })
            Next

            ' Por cada línea de detalle, sacamos:
            For Each det In facturaNode.Descendants().Where(Function(x) x.Name.LocalName = "InvoiceLine")
                Dim desc = det.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "ItemDescription")?.Value
                Dim cant = ToDecimal(det.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "Quantity")?.Value)
                Dim precio = ToDecimal(det.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "UnitPriceWithoutTax")?.Value)
                Dim descPct = ToDecimal(det.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "DiscountRate")?.Value)
                Dim ivaPct = ToDecimal(det.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "TaxRate")?.Value)
                Dim importe = ToDecimal(det.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "GrossAmount")?.Value)
                ' — DECIDIR EL TEXTO de Dto (%) y IVA para mostrar:
                Dim descColString As String = If(descPct > 0D, ToText(descPct) & " %", " ")
                Dim ivaColString As String = If(ivaPct > 0D, ToText(ivaPct) & " %", " ")
                ' — Agregar cada columna
                tblDetalle.AddCell(New PdfPCell(New Phrase(desc, normalFont)) With {.HorizontalAlignment = Element.ALIGN_LEFT})
                tblDetalle.AddCell(New PdfPCell(New Phrase(ToText(cant), normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
                tblDetalle.AddCell(New PdfPCell(New Phrase(ToText(precio), normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
                tblDetalle.AddCell(New PdfPCell(New Phrase(descColString, normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
                If conIvaRows Then
                    ' This cell is added only when the IVA header exists, so each row keeps the
                    ' header's column count.
                    tblDetalle.AddCell(New PdfPCell(New Phrase(ivaColString, normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
                End If
                tblDetalle.AddCell(New PdfPCell(New Phrase(ToText(importe), normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
            Next
            pdfDoc.Add(tblDetalle)
            pdfDoc.Add(New Paragraph(" "))

            ' --- Insertar tabla Resumen de IVA ---
            Dim tblResumenIva As New PdfPTable(3)
            tblResumenIva.WidthPercentage = 60
            tblResumenIva.HorizontalAlignment = Element.ALIGN_RIGHT
            tblResumenIva.SetWidths({25, 25, 25})

            tblResumenIva.AddCell(New PdfPCell(New Phrase("% IVA", headingFont)) With {.BackgroundColor = BaseColor.LightGray})
            tblResumenIva.AddCell(New PdfPCell(New Phrase("Base Imponible", headingFont)) With {.BackgroundColor = BaseColor.LightGray, .HorizontalAlignment = Element.ALIGN_RIGHT})
            tblResumenIva.AddCell(New PdfPCell(New Phrase("Cuota IVA", headingFont)) With {.BackgroundColor = BaseColor.LightGray, .HorizontalAlignment = Element.ALIGN_RIGHT})

            ' Hasta X% rellenas tantas líneas como claves en dictIvaGrupo
            If dictIvaGrupo.Count > 0 Then
                For Each kvp In dictIvaGrupo  ' Key= %IVA, Value= Base Imponible
                    Dim baseImp = kvp.Value
                    Dim cuotaB = (baseImp * kvp.Key) / 100D
                    tblResumenIva.AddCell(New PdfPCell(New Phrase($"{ToText(kvp.Key)} %", normalFont)))
                    tblResumenIva.AddCell(New PdfPCell(New Phrase($"{ToText(baseImp)} €", normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
                    tblResumenIva.AddCell(New PdfPCell(New Phrase($"{ToText(cuotaB)} €", normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
                Next
            Else
                ' Bases Exentas: base imponsable suplemantaria, cuota 0,00
                tblResumenIva.AddCell(New PdfPCell(New Phrase("Exento (art. 20 Ley 37/1992)", normalFont)))
                ' The same exempt rule applies: this is reached only when no line has a positive
                ' rate.
                tblResumenIva.AddCell(New PdfPCell(New Phrase(ToText(totalBaseImpon) & " €", normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
                tblResumenIva.AddCell(New PdfPCell(New Phrase("0,00 €", normalFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT})
            End If


            ' TOTAL FACTURA
            tblResumenIva.AddCell(New PdfPCell(New Phrase("TOTAL FACTURA", headingFont)) With {.Colspan = 2, .Border = 1})
            tblResumenIva.AddCell(New PdfPCell(New Phrase(ToText(totalFactura) & " €", headingFont)) With {.HorizontalAlignment = Element.ALIGN_RIGHT, .Border = 1})
            pdfDoc.Add(tblResumenIva)
            pdfDoc.Add(New Paragraph(" "))

            ' PIE TEXT LPD: Mensaje sobre protección de datos
            Dim protTxt As String = "Conforme con lo establecido en el Reglamento (UE) 2016/679 (RGPD), sus datos personales serán tratados conforme a la normativa vigente. Puede ejercer sus derechos de acceso, rectificación, cancelación, supresión, limitación de tratamiento, portabilidad y oposición mediante solicitud escrita junto con copia de su DNI."
            pdfDoc.Add(New Paragraph(protTxt, smallFont))

            ' Cerrar documento
            pdfDoc.Close()
        End Using
    End Sub  ' Facturae_XML_to_PDF_v1

    ' CLASES PDF-FOOTER / NUMERADOR PAGINAS
    Public Class PdfFooter
        Inherits iTextSharp.text.pdf.PdfPageEventHelper

        ''' <summary>
        ''' The font is built once in the constructor and reused for every page.
        ''' </summary>
        Private ReadOnly fFooter As iTextSharp.text.Font

        Public Sub New()
            fFooter = iTextSharp.text.FontFactory.GetFont("Helvetica", 8, iTextSharp.text.BaseColor.GRAY)
        End Sub

        ''' <summary>
        ''' Called once per finished page, it writes "Página n" in grey at the bottom right.
        ''' PageNumber is the page just ending, and no total page count is shown.
        ''' </summary>
        Public Overrides Sub OnEndPage(ByVal writer As iTextSharp.text.pdf.PdfWriter, ByVal document As iTextSharp.text.Document)
            Dim pdfContent = writer.DirectContent
            Dim etiquetaPie As String = "Página " + writer.PageNumber.ToString()
            ' PdfContentByte needs a BaseFont, so it is taken from the cached Font.
            Dim font = fFooter.BaseFont

            pdfContent.BeginText()
            pdfContent.SetFontAndSize(font, 8)
            ' The fill colour sets the text colour here, separately from the Font's own colour.
            pdfContent.SetColorFill(iTextSharp.text.BaseColor.GRAY)

            Dim x = document.PageSize.Width - document.RightMargin
            ' With the 40-point right margin and 60-point bottom margin on A4, this gives x = 555,
            ' y = 30. The text is right-aligned to the text edge, halfway down the bottom margin.
            Dim y = document.BottomMargin / 2

            pdfContent.ShowTextAligned(iTextSharp.text.pdf.PdfContentByte.ALIGN_RIGHT, etiquetaPie, x, y, 0)
            pdfContent.EndText()
        End Sub

    End Class  ' PdfFooter

End Class  ' toPdf
