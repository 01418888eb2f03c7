' Stand-in for the laboratory's order portal (the web service at uristring_ws & Cod, and the
' Daltarel service at uristring_ws_lg) that OwsSolrara trades JSON with. Only the routes that
' MainModule.WS_Call calls. State is kept in the JSON file named on the command line, read
' before and written after every request, so a run can seed it and read back what came in.
'
'   LabWsStub.exe PORT STATEFILE [APIKEY]      listens on http://127.0.0.1:PORT/
'
' Routes (by the last segment of the path; any other path is the base):
'   GET  base                        pending prescriptions ("prescripciones"; taken ones go to "tomadas")
'   POST base                        a returned prescription list (items with an Orden are taken)
'                                    or an Orden_Estado list (verb aceptar, recorded in "estados")
'   GET  base/prescriptioncomments   pending comments; POST: handed-over ones leave the list
'   GET  base/NewPartners            new partners; POST base/ConfirmPartners: confirmed ones leave
'   POST base/couriers, partners, prescribers, deliveries, estadosprescripciones: stored by key
'   POST base/Orders                 stores the orders, numbering those without a prescription; answers the last number
'   GET/POST magicexportarpedido, POST magicimportarpedido, magicimportardocs  (?apikey=, else 401)
'
' State keys: prescripciones / tomadas / estados, comentarios / comentariosEntregados,
' nuevosClientes / clientesConfirmados, couriers, partners, prescribers, deliveries,
' estadosprescripciones, magicimportarpedido, magicimportardocs (objects by key), ordenes and
' ultimaPrescripcion (last number given, 1000 when unset), pedidos / pedidosTomados (Daltarel),
' apikey ("token-lab" when unset; APIKEY on the command line wins).
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module Program
    Private sStateFile As String
    Private sApikey As String = Nothing

    ' Key field(s) of the items of each stored route: a later post of the same key replaces the earlier.
    Private ReadOnly claves As New Dictionary(Of String, String()) From {
        {"couriers", {"Codigo"}},
        {"partners", {"Codigo"}},
        {"prescribers", {"Id"}},
        {"deliveries", {"Orden"}},
        {"estadosprescripciones", {"Orden"}},
        {"magicimportarpedido", {"Numero"}},
        {"magicimportardocs", {"Numero"}}}

    Sub Main(args As String())
        Dim port As Integer = CInt(args(0))
        sStateFile = Path.GetFullPath(args(1))
        If args.Length > 2 Then sApikey = args(2)

        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("LabWsStub listening on http://127.0.0.1:" & port & "/ state " & sStateFile)

        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim status As Integer = 200
            Dim answer As String
            Try
                answer = Atender(ctx.Request, status)
            Catch ex As Exception
                status = 500
                answer = JsonConvert.SerializeObject(New With {.error = ex.Message})
            End Try
            Dim bytes = Encoding.UTF8.GetBytes(answer)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json; charset=utf-8"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.OutputStream.Close()
        Loop
    End Sub

    Private Function Atender(ByVal req As HttpListenerRequest, ByRef status As Integer) As String
        Dim state = LeerEstado()
        Dim segs = req.Url.AbsolutePath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim ruta As String = If(segs.Length > 0, segs(segs.Length - 1).ToLowerInvariant(), "")
        Dim body As String = ""
        If req.HasEntityBody Then
            Using r As New StreamReader(req.InputStream, Encoding.UTF8)
                body = r.ReadToEnd()
            End Using
        End If
        Dim esGet As Boolean = req.HttpMethod = "GET"
        Dim answer As String

        Select Case ruta
            Case "magicexportarpedido", "magicimportarpedido", "magicimportardocs"
                If req.QueryString("apikey") <> CStr(state("apikey")) Then
                    status = 401
                    Return JsonConvert.SerializeObject(New With {.error = "apikey"})
                End If
        End Select

        Select Case ruta
            Case "prescriptioncomments"
                If esGet Then Return Lista(state, "comentarios").ToString(Formatting.None)
                ' Handed-over comments (id <> 0) leave the pending list; id 0 (order not found) stay.
                Dim n As Integer = 0
                For Each c As JObject In Items(body)
                    If CInt(c("id")) = 0 Then Continue For
                    If Quitar(Lista(state, "comentarios"), "id", c("id")) Then
                        Lista(state, "comentariosEntregados").Add(c)
                        n += 1
                    End If
                Next
                answer = Recibidos(n)
            Case "newpartners"
                If Not esGet Then status = 405 : Return ""
                Return Lista(state, "nuevosClientes").ToString(Formatting.None)
            Case "confirmpartners"
                Dim n As Integer = 0
                For Each p As JObject In Items(body)
                    If Quitar(Lista(state, "nuevosClientes"), "ExternalID", p("ExternalID")) Then
                        Lista(state, "clientesConfirmados").Add(p)
                        n += 1
                    End If
                Next
                answer = Recibidos(n)
            Case "couriers", "partners", "prescribers", "deliveries", "estadosprescripciones", "magicimportarpedido", "magicimportardocs"
                If esGet Then status = 405 : Return ""
                Dim tabla = Objeto(state, ruta)
                Dim n As Integer = 0
                For Each it As JObject In Items(body)
                    Dim clave As JToken = Nothing
                    For Each k In claves(ruta)
                        If it(k) IsNot Nothing AndAlso it(k).Type <> JTokenType.Null Then clave = it(k) : Exit For
                    Next
                    tabla(If(clave Is Nothing, "", clave.ToString())) = it
                    n += 1
                Next
                answer = Recibidos(n)
            Case "orders"
                If esGet Then status = 405 : Return ""
                ' Each new order (no Id_Prescripcion) gets the next prescription number, which is the
                ' answer; an order that carries one (send ordenes) keeps it.
                Dim num As Integer = CInt(state("ultimaPrescripcion"))
                For Each o As JObject In Items(body)
                    If String.IsNullOrEmpty(CStr(o("Id_Prescripcion"))) Then
                        num += 1
                        o("Id_Prescripcion") = num.ToString()
                    End If
                    Lista(state, "ordenes").Add(o)
                Next
                state("ultimaPrescripcion") = num
                answer = num.ToString()
            Case "magicexportarpedido"
                If esGet Then Return Lista(state, "pedidos").ToString(Formatting.None)
                ' Returned orders that carry orden_magic are taken.
                Dim n As Integer = 0
                For Each p As JObject In Items(body)
                    If String.IsNullOrEmpty(CStr(p("orden_magic"))) Then Continue For
                    If Quitar(Lista(state, "pedidos"), "id", p("id")) Then
                        Lista(state, "pedidosTomados").Add(p)
                        n += 1
                    End If
                Next
                answer = Recibidos(n)
            Case Else
                ' The base route.
                If esGet Then Return Lista(state, "prescripciones").ToString(Formatting.None)
                Dim n As Integer = 0
                For Each it As JObject In Items(body)
                    If it.Property("Estado") IsNot Nothing Then
                        ' An Orden_Estado (aceptar): the order's state, also set on a taken prescription.
                        Lista(state, "estados").Add(it)
                        For Each t As JObject In Lista(state, "tomadas")
                            If CInt(t("id")) = CInt(it("id")) Then t("estado") = it("Estado")
                        Next
                        n += 1
                    ElseIf Not String.IsNullOrEmpty(CStr(it("Orden"))) Then
                        ' A returned prescription with its order: it is taken.
                        If Quitar(Lista(state, "prescripciones"), "id", it("id")) Then
                            Lista(state, "tomadas").Add(it)
                            n += 1
                        End If
                    End If
                Next
                answer = Recibidos(n)
        End Select

        GuardarEstado(state)
        Return answer
    End Function

    Private Function Recibidos(ByVal n As Integer) As String
        Return JsonConvert.SerializeObject(New With {.recibidos = n})
    End Function

    Private Function Items(ByVal body As String) As IEnumerable(Of JObject)
        If String.IsNullOrWhiteSpace(body) Then Return New List(Of JObject)
        Dim tok = JToken.Parse(body)
        If tok.Type = JTokenType.Object Then Return {CType(tok, JObject)}
        Return tok.Children(Of JObject)().ToList()
    End Function

    ''' <summary>Removes the first item of the list whose field equals the value; true when one was.</summary>
    Private Function Quitar(ByVal lista As JArray, ByVal campo As String, ByVal valor As JToken) As Boolean
        If valor Is Nothing Then Return False
        For Each it As JObject In lista
            If it(campo) IsNot Nothing AndAlso it(campo).ToString() = valor.ToString() Then
                it.Remove()
                Return True
            End If
        Next
        Return False
    End Function

    Private Function Lista(ByVal state As JObject, ByVal nombre As String) As JArray
        If state(nombre) Is Nothing OrElse state(nombre).Type <> JTokenType.Array Then state(nombre) = New JArray()
        Return CType(state(nombre), JArray)
    End Function

    Private Function Objeto(ByVal state As JObject, ByVal nombre As String) As JObject
        If state(nombre) Is Nothing OrElse state(nombre).Type <> JTokenType.Object Then state(nombre) = New JObject()
        Return CType(state(nombre), JObject)
    End Function

    Private Function LeerEstado() As JObject
        Dim state As JObject
        If File.Exists(sStateFile) AndAlso New FileInfo(sStateFile).Length > 0 Then
            state = JObject.Parse(File.ReadAllText(sStateFile))
        Else
            state = New JObject()
        End If
        If sApikey IsNot Nothing Then state("apikey") = sApikey
        If state("apikey") Is Nothing Then state("apikey") = "token-lab"
        If state("ultimaPrescripcion") Is Nothing Then state("ultimaPrescripcion") = 1000
        Return state
    End Function

    Private Sub GuardarEstado(ByVal state As JObject)
        Dim tmp = sStateFile & ".tmp"
        File.WriteAllText(tmp, state.ToString(Formatting.Indented))
        If File.Exists(sStateFile) Then File.Delete(sStateFile)
        File.Move(tmp, sStateFile)
    End Sub
End Module
