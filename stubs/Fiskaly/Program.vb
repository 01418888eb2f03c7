' Stand-in for the fiskaly SIGN ES API (Verifactu) that Rest_ws.Fiskaly and OwsSolrara's WS_Fiskaly call.
' Usage: FiskalyStub.exe PORT STATEFILE API_KEY API_SECRET
' Listens on http://127.0.0.1:PORT/ ; the program's registry Fiskaly\Url is http://127.0.0.1:PORT/api/v1 (the
' "/api/v1" prefix is optional here). State (taxpayer, agreement, clients, signers, invoices) is kept in STATEFILE
' as JSON, read at start when it exists and written after every change. The software data (GET /software) and the
' AEAT check URL come from FiskalyStub.settings.json beside the exe.
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports QRCoder
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Public Module Program

    Private sApiKey As String
    Private sApiSecret As String
    Private sStateFile As String
    Private sBaseUrl As String
    Private estado As JObject
    Private ajustes As JObject
    Private ReadOnly tokens As New Dictionary(Of String, DateTime)

    Private Class ErrorHttp
        Inherits Exception
        Public ReadOnly Status As Integer
        Public ReadOnly Codigo As String
        Public Sub New(status As Integer, codigo As String, mensaje As String)
            MyBase.New(mensaje)
            Me.Status = status
            Me.Codigo = codigo
        End Sub
    End Class

    ' What a route answers: JSON, or bytes with their content type.
    Private Class Respuesta
        Public Status As Integer = 200
        Public Json As JToken
        Public Bytes As Byte()
        Public ContentType As String
    End Class

    Sub Main(args As String())
        If args.Length < 4 Then
            Console.Error.WriteLine("Uso: FiskalyStub.exe PORT STATEFILE API_KEY API_SECRET")
            Environment.Exit(2)
        End If
        Dim port = Integer.Parse(args(0))
        sStateFile = args(1)
        sApiKey = args(2)
        sApiSecret = args(3)
        sBaseUrl = "http://127.0.0.1:" & port & "/api/v1"

        Dim ajustesFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FiskalyStub.settings.json")
        ajustes = JObject.Parse(File.ReadAllText(ajustesFile))

        If File.Exists(sStateFile) AndAlso New FileInfo(sStateFile).Length > 0 Then
            estado = JObject.Parse(File.ReadAllText(sStateFile))
        Else
            estado = New JObject()
        End If
        For Each k In {"clients", "signers", "invoices"}
            If estado(k) Is Nothing Then estado(k) = New JObject()
        Next

        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("FiskalyStub listening on " & sBaseUrl)
        Console.Out.Flush()

        While True
            Dim ctx = listener.GetContext()
            Try
                Atender(ctx)
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString())
            End Try
        End While
    End Sub

    Private Sub Atender(ctx As HttpListenerContext)
        Dim req = ctx.Request
        Dim res As Respuesta
        Try
            Dim cuerpo As String
            Using r As New StreamReader(req.InputStream, Encoding.UTF8)
                cuerpo = r.ReadToEnd()
            End Using
            ' The program joins "Url" and "/auth" etc., so doubled slashes and the /api/v1 prefix are folded.
            Dim ruta = Regex.Replace(req.Url.AbsolutePath, "/+", "/")
            If ruta.StartsWith("/api/v1/") Then ruta = ruta.Substring(7)
            ruta = ruta.TrimEnd("/"c)
            res = Encaminar(req.HttpMethod.ToUpperInvariant(), ruta, cuerpo, req.Headers("Authorization"))
        Catch ex As ErrorHttp
            res = Fallo(ex.Status, ex.Codigo, ex.Message)
        Catch ex As JsonException
            res = Fallo(400, "E_BAD_JSON", ex.Message)
        Catch ex As Exception
            res = Fallo(500, "E_INTERNAL", ex.Message)
        End Try

        Dim bytes As Byte()
        If res.Bytes IsNot Nothing Then
            bytes = res.Bytes
            ctx.Response.ContentType = res.ContentType
        Else
            bytes = Encoding.UTF8.GetBytes(res.Json.ToString(Formatting.None))
            ctx.Response.ContentType = "application/json"
        End If
        ctx.Response.StatusCode = res.Status
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.OutputStream.Close()
    End Sub

    Private Function Fallo(status As Integer, codigo As String, mensaje As String) As Respuesta
        Return New Respuesta With {.Status = status,
            .Json = New JObject From {{"status_code", status}, {"code", codigo}, {"message", mensaje}}}
    End Function

    Private Function Contenido(valor As JToken) As Respuesta
        Return New Respuesta With {.Json = New JObject From {{"content", valor}}}
    End Function

    Private Function Encaminar(metodo As String, ruta As String, cuerpo As String, auth As String) As Respuesta
        If metodo = "POST" AndAlso ruta = "/auth" Then Return Autenticar(cuerpo)

        ComprobarToken(auth)
        Dim p = ruta.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim body As JObject = If(String.IsNullOrWhiteSpace(cuerpo), New JObject(), JObject.Parse(cuerpo))

        Select Case True
            Case ruta = "/taxpayer" AndAlso metodo = "PUT" : Return CrearTaxpayer(body)
            Case ruta = "/taxpayer" AndAlso metodo = "GET" : Return Contenido(Taxpayer())
            Case ruta = "/taxpayer" AndAlso metodo = "PATCH" : Return PatchTaxpayer(body)
            Case p.Length = 2 AndAlso p(0) = "taxpayers" AndAlso metodo = "PATCH" : Return ActualizarTaxpayer(p(1), body)
            Case ruta = "/taxpayer/agreement" AndAlso metodo = "POST" : Return CrearAcuerdo(body)
            Case ruta = "/taxpayer/agreement" AndAlso metodo = "PUT" : Return SubirAcuerdoFirmado(body)
            Case ruta = "/taxpayer/agreement" AndAlso metodo = "GET" : Return Contenido(VistaAcuerdo())
            Case ruta = "/taxpayer/agreement.pdf" AndAlso metodo = "GET" : Return PdfAcuerdo()
            Case ruta = "/software" AndAlso metodo = "GET" : Return Contenido(ajustes("software"))
            Case ruta = "/validation/tin" AndAlso metodo = "POST" : Return ValidarTins(body)
            Case p.Length = 2 AndAlso (p(0) = "clients" OrElse p(0) = "signers") AndAlso metodo = "PUT" : Return CrearClienteOSigner(p(0), p(1), body)
            Case p.Length = 2 AndAlso (p(0) = "clients" OrElse p(0) = "signers") AndAlso metodo = "PATCH" : Return PatchClienteOSigner(p(0), p(1), body)
            Case p.Length = 4 AndAlso p(0) = "clients" AndAlso p(2) = "invoices" AndAlso metodo = "PUT" : Return CrearFactura(p(1), p(3), body)
            Case p.Length = 4 AndAlso p(0) = "clients" AndAlso p(2) = "invoices" AndAlso metodo = "GET" : Return Contenido(Factura(p(1), p(3)))
        End Select
        Throw New ErrorHttp(404, "E_NOT_FOUND", metodo & " " & ruta & " no existe")
    End Function

    Private Sub Guardar()
        File.WriteAllText(sStateFile, estado.ToString(Formatting.Indented))
    End Sub

    Private Function Ahora() As String
        Return DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)
    End Function

#Region "Auth"

    Private Function Autenticar(cuerpo As String) As Respuesta
        Dim c = JObject.Parse(cuerpo)("content")
        If c Is Nothing OrElse CStr(c("api_key")) <> sApiKey OrElse CStr(c("api_secret")) <> sApiSecret Then
            Throw New ErrorHttp(401, "E_UNAUTHORIZED", "api_key o api_secret incorrectos")
        End If
        Dim token = Convert.ToBase64String(Guid.NewGuid().ToByteArray()).TrimEnd("="c).Replace("+", "-").Replace("/", "_")
        Dim caduca = DateTime.UtcNow.AddMinutes(CDbl(ajustes("token_minutes")))
        tokens(token) = caduca
        Return Contenido(New JObject From {
            {"access_token", New JObject From {{"bearer", token}, {"expires_at", caduca.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)}}}})
    End Function

    Private Sub ComprobarToken(auth As String)
        Dim token = If(auth, "")
        If token.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then token = token.Substring(7).Trim()
        Dim caduca As DateTime
        If Not tokens.TryGetValue(token, caduca) OrElse caduca < DateTime.UtcNow Then
            Throw New ErrorHttp(401, "E_UNAUTHORIZED", "Token ausente, desconocido o caducado")
        End If
    End Sub

#End Region

#Region "Taxpayer and agreement"

    Private Function Taxpayer() As JObject
        Dim t = TryCast(estado("taxpayer"), JObject)
        If t Is Nothing Then Throw New ErrorHttp(404, "E_TAXPAYER_NOT_FOUND", "No hay taxpayer")
        Return t
    End Function

    Private Function CrearTaxpayer(body As JObject) As Respuesta
        Dim c = body("content")
        Dim nif = CStr(c?("issuer")?("tax_number"))
        Dim nombre = CStr(c?("issuer")?("legal_name"))
        If String.IsNullOrWhiteSpace(nif) OrElse String.IsNullOrWhiteSpace(nombre) Then
            Throw New ErrorHttp(400, "E_VALIDATION", "issuer.tax_number y issuer.legal_name son obligatorios")
        End If
        If Not TinValido(nif) Then Throw New ErrorHttp(400, "E_TAX_NUMBER", "tax_number no válido: " & nif)
        Dim t = TryCast(estado("taxpayer"), JObject)
        If t Is Nothing Then
            t = New JObject From {{"id", Guid.NewGuid().ToString()}, {"created_at", Ahora()}}
            estado("taxpayer") = t
        End If
        t("issuer") = New JObject From {{"tax_number", nif.Trim().ToUpperInvariant()}, {"legal_name", nombre}}
        t("territory") = CStr(c("territory"))
        t("type") = TipoContribuyente(nif)
        t("state") = "ENABLED"
        If body("metadata") IsNot Nothing Then t("metadata") = body("metadata")
        Guardar()
        Return Contenido(t)
    End Function

    Private Function PatchTaxpayer(body As JObject) As Respuesta
        Dim t = Taxpayer()
        Dim dir = TryCast(body("content")?("address"), JObject)
        If dir Is Nothing Then Throw New ErrorHttp(400, "E_VALIDATION", "content.address es obligatorio")
        t("address") = dir
        Guardar()
        Return Contenido(t)
    End Function

    ' Update_Taxpayer: PATCH /taxpayers/{id} with any object; its "content" (or itself) is merged.
    Private Function ActualizarTaxpayer(id As String, body As JObject) As Respuesta
        Dim t = Taxpayer()
        If id <> CStr(t("id")) AndAlso Not id.Equals(CStr(t("issuer")("tax_number")), StringComparison.OrdinalIgnoreCase) Then
            Throw New ErrorHttp(404, "E_TAXPAYER_NOT_FOUND", "Taxpayer desconocido: " & id)
        End If
        Dim cambios = If(TryCast(body("content"), JObject), body)
        For Each prop In cambios.Properties().ToList()
            If prop.Name = "id" OrElse prop.Name = "type" Then Continue For
            If TypeOf prop.Value Is JObject AndAlso TypeOf t(prop.Name) Is JObject Then
                CType(t(prop.Name), JObject).Merge(prop.Value)
            Else
                t(prop.Name) = prop.Value
            End If
        Next
        Guardar()
        Return Contenido(t)
    End Function

    Private Function TipoContribuyente(nif As String) As String
        Dim n = nif.Trim().ToUpperInvariant()
        If n.StartsWith("ES") AndAlso n.Length > 9 Then n = n.Substring(2)
        Return If(Regex.IsMatch(n, "^[ABCDEFGHJNPQRSUVW]"), "COMPANY", "INDIVIDUAL")
    End Function

    Private Function CrearAcuerdo(body As JObject) As Respuesta
        Dim t = Taxpayer()
        Dim rep = TryCast(body("content")?("representative"), JObject)
        If rep Is Nothing OrElse String.IsNullOrWhiteSpace(CStr(rep("full_name"))) OrElse String.IsNullOrWhiteSpace(CStr(rep("tax_number"))) Then
            Throw New ErrorHttp(400, "E_VALIDATION", "representative.full_name y representative.tax_number son obligatorios")
        End If
        Dim creado = Ahora()
        Dim pdf = PdfDeAcuerdo(t, rep, creado)
        estado("agreement") = New JObject From {
            {"created_at", creado}, {"state", "CREATED"}, {"representative", rep},
            {"pdf", Convert.ToBase64String(pdf)}, {"signed_pdf", Nothing}, {"signed_at", Nothing}}
        Guardar()
        Return New Respuesta With {.Bytes = pdf, .ContentType = "application/pdf"}
    End Function

    Private Function PdfDeAcuerdo(t As JObject, rep As JObject, creado As String) As Byte()
        Dim dir = rep("address")
        Dim lineaDir = String.Join(" ", {CStr(dir?("street")), CStr(dir?("number")), CStr(dir?("postal_code")), CStr(dir?("city")), CStr(dir?("municipality")), CStr(dir?("country_code"))}.Where(Function(s) Not String.IsNullOrWhiteSpace(s)))
        Using ms As New MemoryStream()
            Dim doc As New Document(PageSize.A4, 50, 50, 50, 50)
            PdfWriter.GetInstance(doc, ms)
            doc.Open()
            doc.Add(New Paragraph("Acuerdo de colaboración social - representación ante la AEAT (VERI*FACTU)", FontFactory.GetFont(FontFactory.HELVETICA_BOLD, 14)))
            Dim f = FontFactory.GetFont(FontFactory.HELVETICA, 11)
            doc.Add(New Paragraph(" ", f))
            doc.Add(New Paragraph("Obligado tributario: " & CStr(t("issuer")("legal_name")) & " (" & CStr(t("issuer")("tax_number")) & ")", f))
            doc.Add(New Paragraph("Representante: " & CStr(rep("full_name")) & " - NIF " & CStr(rep("tax_number")), f))
            doc.Add(New Paragraph("Domicilio: " & lineaDir, f))
            doc.Add(New Paragraph("Fecha: " & creado, f))
            doc.Add(New Paragraph(" ", f))
            doc.Add(New Paragraph("Firma del representante: ______________________________", f))
            doc.Close()
            Return ms.ToArray()
        End Using
    End Function

    Private Function Acuerdo() As JObject
        Dim a = TryCast(estado("agreement"), JObject)
        If a Is Nothing Then Throw New ErrorHttp(404, "E_AGREEMENT_NOT_FOUND", "No hay acuerdo creado")
        Return a
    End Function

    Private Function VistaAcuerdo() As JObject
        Dim a = Acuerdo()
        Return New JObject From {
            {"created_at", a("created_at")}, {"state", a("state")}, {"signed_at", a("signed_at")},
            {"representative", a("representative")}, {"document_url", sBaseUrl & "/taxpayer/agreement.pdf"}}
    End Function

    Private Function SubirAcuerdoFirmado(body As JObject) As Respuesta
        Dim a = Acuerdo()
        Dim bin = CStr(body("content")?("binary"))
        Dim bytes As Byte()
        Try
            bytes = Convert.FromBase64String(If(bin, ""))
        Catch ex As FormatException
            Throw New ErrorHttp(400, "E_VALIDATION", "content.binary no es base64")
        End Try
        If bytes.Length < 5 OrElse Encoding.ASCII.GetString(bytes, 0, 5) <> "%PDF-" Then
            Throw New ErrorHttp(400, "E_VALIDATION", "content.binary no es un PDF")
        End If
        a("signed_pdf") = bin
        a("signed_at") = Ahora()
        a("state") = "SIGNED"
        Guardar()
        Return Contenido(VistaAcuerdo())
    End Function

    Private Function PdfAcuerdo() As Respuesta
        Dim a = Acuerdo()
        Dim b64 = If(CStr(a("signed_pdf")), CStr(a("pdf")))
        Return New Respuesta With {.Bytes = Convert.FromBase64String(b64), .ContentType = "application/pdf"}
    End Function

#End Region

#Region "Clients and signers"

    Private Function CrearClienteOSigner(coleccion As String, id As String, body As JObject) As Respuesta
        Dim g As Guid
        If Not Guid.TryParse(id, g) Then Throw New ErrorHttp(400, "E_VALIDATION", "El id debe ser un UUID: " & id)
        Dim col = CType(estado(coleccion), JObject)
        Dim o = TryCast(col(id), JObject)
        If o Is Nothing Then
            o = New JObject From {{"id", id}, {"state", "ENABLED"}, {"created_at", Ahora()}, {"metadata", body("metadata")}}
            If coleccion = "signers" Then
                Dim serie(15) As Byte
                Using rng = RandomNumberGenerator.Create()
                    rng.GetBytes(serie)
                End Using
                serie(0) = CByte(serie(0) And &H7F)
                o("certificate") = New JObject From {
                    {"serial_number", BitConverter.ToString(serie).Replace("-", "")},
                    {"expires_at", DateTime.UtcNow.AddYears(2).ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)}}
            End If
            col(id) = o
            Guardar()
        End If
        Return Contenido(o)
    End Function

    Private Function PatchClienteOSigner(coleccion As String, id As String, body As JObject) As Respuesta
        Dim o = TryCast(estado(coleccion)(id), JObject)
        If o Is Nothing Then Throw New ErrorHttp(404, "E_NOT_FOUND", coleccion & " desconocido: " & id)
        Dim nuevo = CStr(body("content")?("state"))
        If nuevo IsNot Nothing Then
            If nuevo <> "DISABLED" AndAlso nuevo <> "ENABLED" Then Throw New ErrorHttp(400, "E_VALIDATION", "state no válido: " & nuevo)
            If CStr(o("state")) = "DISABLED" AndAlso nuevo = "ENABLED" Then Throw New ErrorHttp(409, "E_DISABLED", "Un elemento desactivado no se reactiva")
            o("state") = nuevo
        End If
        If TypeOf body("metadata") Is JObject Then
            If TypeOf o("metadata") Is JObject Then CType(o("metadata"), JObject).Merge(body("metadata")) Else o("metadata") = body("metadata")
        End If
        Guardar()
        Return Contenido(o)
    End Function

#End Region

#Region "Tax number check"

    Private Function ValidarTins(body As JObject) As Respuesta
        Dim entradas = TryCast(body("content")?("entries"), JArray)
        If entradas Is Nothing OrElse entradas.Count = 0 Then Throw New ErrorHttp(400, "E_VALIDATION", "content.entries es obligatorio")
        ' Validate_tax_number's caller reads results[i].content.
        Dim resultados As New JArray()
        For Each e In entradas
            Dim tin = CStr(e("tin"))
            Dim r As New JObject From {{"tin", tin}, {"result", If(TinValido(tin), "VALID", "INVALID")}, {"country_code", "ES"}}
            resultados.Add(New JObject From {{"content", r}})
        Next
        Return New Respuesta With {.Json = New JObject From {{"results", resultados}}}
    End Function

    ' The Spanish NIF / NIE / CIF check character.
    Public Function TinValido(tin As String) As Boolean
        If String.IsNullOrWhiteSpace(tin) Then Return False
        Dim n = tin.Trim().ToUpperInvariant().Replace(" ", "").Replace("-", "")
        If n.StartsWith("ES") AndAlso n.Length = 11 Then n = n.Substring(2)
        Const letras As String = "TRWAGMYFPDXBNJZSQVHLCKE"
        If Regex.IsMatch(n, "^[0-9]{8}[A-Z]$") Then
            Return letras(CInt(Long.Parse(n.Substring(0, 8)) Mod 23)) = n(8)
        End If
        If Regex.IsMatch(n, "^[XYZ][0-9]{7}[A-Z]$") Then
            Dim num = "XYZ".IndexOf(n(0)).ToString() & n.Substring(1, 7)
            Return letras(CInt(Long.Parse(num) Mod 23)) = n(8)
        End If
        If Regex.IsMatch(n, "^[KLM][0-9]{7}[A-Z]$") Then
            Return letras(CInt(Long.Parse(n.Substring(1, 7)) Mod 23)) = n(8)
        End If
        If Regex.IsMatch(n, "^[ABCDEFGHJNPQRSUVW][0-9]{7}[0-9A-J]$") Then
            Dim suma = 0
            For i = 0 To 6
                Dim d = AscW(n(i + 1)) - 48
                If i Mod 2 = 0 Then
                    suma += (d * 2) \ 10 + (d * 2) Mod 10
                Else
                    suma += d
                End If
            Next
            Dim control = (10 - suma Mod 10) Mod 10
            Dim ultimo = n(8)
            Dim esLetra = Char.IsLetter(ultimo)
            If "PQRSNW".Contains(n(0)) AndAlso Not esLetra Then Return False
            If "ABEH".Contains(n(0)) AndAlso esLetra Then Return False
            Return If(esLetra, "JABCDEFGHI"(control) = ultimo, control = AscW(ultimo) - 48)
        End If
        Return False
    End Function

#End Region

#Region "Invoices"

    Private Function Factura(cliente As String, id As String) As JObject
        Dim f = TryCast(estado("invoices")(id), JObject)
        If f Is Nothing OrElse CStr(f("client_id")) <> cliente Then Throw New ErrorHttp(404, "E_INVOICE_NOT_FOUND", "Factura desconocida: " & id)
        Return f
    End Function

    Private Function Dec(v As JToken) As Decimal
        Return Decimal.Parse(CStr(v).Replace(",", "."), CultureInfo.InvariantCulture)
    End Function

    Private Function CrearFactura(cliente As String, id As String, body As JObject) As Respuesta
        Dim cli = TryCast(estado("clients")(cliente), JObject)
        If cli Is Nothing Then Throw New ErrorHttp(404, "E_CLIENT_NOT_FOUND", "Cliente desconocido: " & cliente)
        If CStr(cli("state")) <> "ENABLED" Then Throw New ErrorHttp(409, "E_CLIENT_DISABLED", "Cliente desactivado: " & cliente)
        Dim g As Guid
        If Not Guid.TryParse(id, g) Then Throw New ErrorHttp(400, "E_VALIDATION", "El id debe ser un UUID: " & id)
        If estado("invoices")(id) IsNot Nothing Then Throw New ErrorHttp(409, "E_CONFLICT", "La factura ya existe: " & id)
        Dim t = Taxpayer()

        Dim c = TryCast(body("content"), JObject)
        Dim datos = TryCast(c?("data"), JObject)
        If datos Is Nothing Then Throw New ErrorHttp(400, "E_VALIDATION", "content.data es obligatorio")
        Dim tipo = CStr(c("type"))
        If tipo <> "COMPLETE" AndAlso tipo <> "CORRECTING" AndAlso tipo <> "REMEDY" Then
            Throw New ErrorHttp(400, "E_VALIDATION", "content.type no válido: " & tipo)
        End If
        Dim original As String = Nothing
        If tipo <> "COMPLETE" Then
            original = CStr(c("id"))
            Dim fo = If(String.IsNullOrEmpty(original), Nothing, TryCast(estado("invoices")(original), JObject))
            If fo Is Nothing OrElse CStr(fo("client_id")) <> cliente Then
                Throw New ErrorHttp(404, "E_INVOICE_NOT_FOUND", tipo & " sobre una factura desconocida: " & original)
            End If
        End If
        Dim items = TryCast(datos("items"), JArray)
        If items Is Nothing OrElse datos("full_amount") Is Nothing OrElse datos("number") Is Nothing OrElse datos("issued_at") Is Nothing Then
            Throw New ErrorHttp(400, "E_VALIDATION", "data.number, data.issued_at, data.full_amount y data.items son obligatorios")
        End If

        ' The checks the registration rests on.
        Dim validaciones As New JArray()
        Dim suma = items.Sum(Function(i) Dec(i("full_amount")))
        Dim retencion = If(c("vat_withholding") Is Nothing, 0D, Dec(c("vat_withholding")))
        Dim total = Dec(datos("full_amount"))
        If Math.Abs(suma - total) > 0.01D AndAlso Math.Abs(suma - retencion - total) > 0.01D Then
            validaciones.Add(New JObject From {{"code", "E_FULL_AMOUNT"},
                {"message", String.Format(CultureInfo.InvariantCulture, "La suma de las líneas ({0:F2}) no coincide con full_amount ({1:F2})", suma, total)}})
        End If
        Dim destinatarios = TryCast(c("recipients"), JArray)
        If destinatarios IsNot Nothing Then
            For Each d In destinatarios
                Dim nifDest = CStr(d("id")?("tax_number"))
                If d("id")?("tax_number") IsNot Nothing AndAlso Not TinValido(nifDest) Then
                    validaciones.Add(New JObject From {{"code", "E_RECIPIENT_TAX_NUMBER"},
                        {"message", "NIF del destinatario no válido: " & nifDest}})
                End If
            Next
        End If

        Dim registrada = validaciones.Count = 0
        Dim fecha = CStr(datos("issued_at")).Split(" "c)(0)
        Dim url = CStr(ajustes("aeat_qr_url")) &
            "?nif=" & Uri.EscapeDataString(CStr(t("issuer")("tax_number"))) &
            "&numserie=" & Uri.EscapeDataString(CStr(datos("number"))) &
            "&fecha=" & Uri.EscapeDataString(fecha) &
            "&importe=" & Uri.EscapeDataString(total.ToString("0.00", CultureInfo.InvariantCulture))
        Dim png = PngByteQRCodeHelper.GetQRCode(url, QRCodeGenerator.ECCLevel.M, 5)

        Dim f As New JObject From {
            {"id", id}, {"client_id", cliente}, {"type", tipo}, {"created_at", Ahora()},
            {"state", "ISSUED"},
            {"data", datos}, {"recipients", c("recipients")},
            {"transmission", New JObject From {
                {"registration", If(registrada, "REGISTERED", "FAILED")},
                {"registration_csv", If(registrada, Csv(id, url), Nothing)}}},
            {"validations", validaciones},
            {"compliance", Cumplimiento(url, png)}}
        If c("vat_withholding") IsNot Nothing Then f("vat_withholding") = c("vat_withholding")
        If original IsNot Nothing Then f("original_id") = original
        If body("metadata") IsNot Nothing Then f("metadata") = body("metadata")
        estado("invoices")(id) = f
        Guardar()
        Return Contenido(f)
    End Function

    Private Function Cumplimiento(url As String, png As Byte()) As JObject
        Dim imagen As New JObject From {{"format", "PNG"}, {"data", Convert.ToBase64String(png)}}
        Dim codigo As New JObject From {{"type", "QR"}, {"image", imagen}}
        Return New JObject From {
            {"text", "QR tributario: factura verificable en la sede electrónica de la AEAT (VERI*FACTU)"},
            {"url", url},
            {"code", codigo}}
    End Function

    ' The AEAT's secure verification code: 16 characters drawn from the invoice's own data.
    Private Function Csv(id As String, url As String) As String
        Const alfabeto As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
        Using sha = SHA256.Create()
            Dim h = sha.ComputeHash(Encoding.UTF8.GetBytes(id & "|" & url))
            Return New String(h.Take(16).Select(Function(b) alfabeto(b Mod alfabeto.Length)).ToArray())
        End Using
    End Function

#End Region

End Module
