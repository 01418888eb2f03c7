Imports Data
Imports Utils_vb.Utiles
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Data.Db_Class
Imports Rest_ws.Rest_ws
Imports Rest_ws.Rest_ws.Fiskaly
Imports Microsoft.Win32
Imports System.Net.Http
Imports Newtonsoft.Json.Linq

Public Module MainModule
    ''' <summary>
    ''' Shared database object for the whole module: ImportJson, ImportJson_daltarel,
    ''' ImportJson_Comentarios, ImportJson_Nuevos_Clientes, UpdateJson_NumPres and the send_* verbs
    ''' in WS_Call all read and write through this one instance. The methods call it for lookups,
    ''' which return "error" when nothing is found, and for inserts and updates built as text by
    ''' objsql.
    ''' </summary>
    Dim objdata As New Data.Db_Class
    ''' <summary>
    ''' Builds the SQL text that objdata runs. The import routines never write SQL inline; they ask
    ''' this object for a statement and pass the string straight to objdata.DoInsert, DoUpdate_Orden
    ''' or DoInsert_Orden_Principal.
    ''' </summary>
    Dim objsql As New Data.sqltxt
    ''' <summary>
    ''' Helper instance used to create the Log folder on demand, to check that the database file
    ''' exists and to split a street line into street and number for the taxpayer and agreement
    ''' payloads.
    ''' </summary>
    Private ObjUtil As New Utils_vb.Utiles.Utils
    ''' <summary>
    ''' Current-user registry path for data access. Its default value holds the active application
    ''' number, and its subkey "&lt;number&gt;\1" holds the "Data Source" path of the database that
    ''' WS_Fiskaly uses.
    ''' </summary>
    Private sRegbaseDatos As String = "SOFTWARE\Bralario Software\PS Acceso a datos\1.0\Configuracion\Datos"
    ''' <summary>
    ''' Registry key whose "Log" value decides whether WS_Fiskaly writes its trace lines; WS_Call
    ''' takes its own Log flag from the XML config instead.
    ''' </summary>
    Private sRegbaseWs As String = "SOFTWARE\Bralario Software\Global\Configuracion\Sesion\Ws"
    ''' <summary>
    ''' Registry key whose "Ruta" value overrides the default export folder, where invoice XML, PDF
    ''' and agreement files are read and written.
    ''' </summary>
    Private sRegbaseExport As String = "SOFTWARE\Bralario Software\Global\Configuracion\Sesion\eFac"
    ''' <summary>
    ''' Module-level base key for the signing service settings: Url, Api_key, Api_Pass, Api_Cli,
    ''' Api_Sig and the values stored back from the service. WS_Fiskaly shadows it with a local copy
    ''' before its verbs extend the path.
    ''' </summary>
    Private sRegbaseFiskaly As String = "SOFTWARE\Bralario Software\Global\Configuracion\Sesion\Fiskaly"
    ''' <summary>
    ''' Value name, under the key above, of the API key sent when a bearer token is requested.
    ''' </summary>
    Private sRegApikey As String = "Api_key"
    ''' <summary>
    ''' Value name of the API secret sent together with the key when a token is requested.
    ''' </summary>
    Private sRegPassKey As String = "Api_Pass"

    ''' <summary>
    ''' Entry point. The first argument picks a command family and the later arguments are read by
    ''' fixed position, so every caller must pass exactly the count that family expects. No argument
    ''' count is checked: a shorter list raises an index error here, before WS_Select runs.
    ''' </summary>
    Sub Main(cmdArgs() As String)

        ' With no arguments at all the program only shows a message box and does no work.
        If cmdArgs.Length > 0 Then
            Select Case cmdArgs(0)
                Case "get"
                    WS_Select(cmdArgs(0).ToString.ToLower(), cmdArgs(1).ToString())
                Case "ws"
                    ' "ws" shifts everything one place to the left: the second argument becomes
                    ' the verb and the third the id, so "ws entrega 55" reaches WS_Select as verb
                    ' "entrega" with id "55".
                    WS_Select(cmdArgs(1).ToString.ToLower(), cmdArgs(2).ToString())
                ' "wsdir" carries state-change data by position. Arguments that hold free text
                ' have each "{" turned into a space, so a caller can send a multi-word value as
                ' one argument by writing "{" where the spaces go.
                Case "wsdir"
                    ' Aceptar
                    If cmdArgs(1).ToString.ToLower = "aceptar" Then
                        ' "aceptar" needs nine arguments: id, prescription, delivery date, state
                        ' date, new state, document number and total, in that order. Nothing is
                        ' passed for scodigo.
                        WS_Select(cmdArgs(1).ToString.ToLower(), cmdArgs(2).ToString(), cmdArgs(3).ToString(), cmdArgs(4).ToString(), cmdArgs(5).ToString(), cmdArgs(6).ToString.Replace("{", " "), cmdArgs(7).ToString(), cmdArgs(8).ToString())
                    ElseIf cmdArgs(1).ToString.ToLower = "new_ord" Then
                        ' "new_ord" needs thirteen arguments. Positions nine to twelve become the
                        ' client code, client name, doctor and patient, and the last three get the
                        ' "{" to space conversion.
                        WS_Select(cmdArgs(1).ToString.ToLower(), cmdArgs(2).ToString(), cmdArgs(3).ToString(), cmdArgs(4).ToString(), cmdArgs(5).ToString(), cmdArgs(6).ToString.Replace("{", " "), cmdArgs(7).ToString(), cmdArgs(8).ToString(), cmdArgs(9).ToString(), cmdArgs(10).ToString.Replace("{", " "), cmdArgs(11).ToString.Replace("{", " "), cmdArgs(12).ToString.Replace("{", " "))
                    Else
                        ' Any other "wsdir" verb needs ten arguments; the tenth becomes scodigo,
                        ' which the entrega body stores as its Codigo.
                        WS_Select(cmdArgs(1).ToString.ToLower(), cmdArgs(2).ToString(), cmdArgs(3).ToString(), cmdArgs(4).ToString(), cmdArgs(5).ToString(), cmdArgs(6).ToString.Replace("{", " "), cmdArgs(7).ToString(), cmdArgs(8).ToString(), cmdArgs(9).ToString())
                    End If
                ' These verbs go to the signing-service branch of WS_Selectate, which either joins
                ' them with the second argument, as in "create" plus "taxpayer", or passes the
                ' second argument on as an id.
                Case "create", "disable", "retrieve", "update", "download", "upload", "create_invoice", "verify", "create_pdf_invoice", "retrieve_invoice", "remedy_invoice", "create_correcting_invoice", "retrieve_list_invoices", "validar_nif", "clean", "update_date"
                    WS_Select(cmdArgs(0).ToString.ToLower(), cmdArgs(1).ToString())
                ' "send" pushes local data to the web service. The second argument names what is
                ' sent, and WS_Select joins it to "send_" to pick the WS_Call case.
                Case "send"
                    Select Case cmdArgs(1)
                        ' "all" makes four separate calls in a fixed order: clients, then
                        ' addresses, carriers and collaborating clients. Each call reopens the
                        ' config and the log independently, so a failure in one does not stop the
                        ' next.
                        Case "all"
                            WS_Select(cmdArgs(0).ToString.ToLower(), "clientes")
                            WS_Select(cmdArgs(0).ToString.ToLower(), "direcciones")
                            WS_Select(cmdArgs(0).ToString.ToLower(), "transportistas")
                            WS_Select(cmdArgs(0).ToString.ToLower(), "clientes_colaboradores")
                        Case "cliente"
                            ' The seven empty slots skip to the ninth parameter, scodigo, so the
                            ' third argument travels as the client code. WS_Select then forwards
                            ' scodigo as WS_Call's id, and "send_cliente" passes it to
                            ' get_Db_Cliente.
                            WS_Select(cmdArgs(0).ToString.ToLower(), cmdArgs(1).ToString.ToLower(), , , , , , , cmdArgs(2).ToString.ToLower())
                        Case "albarandaltarel"
                            ' Here the second argument itself becomes the verb, so WS_Select
                            ' routes it straight to WS_Call with the third argument as the
                            ' delivery-note id.
                            WS_Select(cmdArgs(1).ToString.ToLower(), cmdArgs(2).ToString.ToLower())
                        Case "albaran"
                            ' Like "cliente", the third argument rides in scodigo and reaches
                            ' WS_Call as the id of "send_albaran".
                            WS_Select(cmdArgs(0).ToString.ToLower(), cmdArgs(1).ToString.ToLower(), , , , , , , cmdArgs(2).ToString.ToLower())
                        Case "albarandocumentos"
                            ' The id "0" is only a placeholder: the "albarandocumentos" case in
                            ' WS_Call does not read its id and always asks the database for the
                            ' "dia" selection.
                            WS_Select(cmdArgs(1).ToString.ToLower(), "0")
                        Case Else
                            ' Any other "send" target is lowercased and joined as "send_<target>".
                            ' A name with no matching case in WS_Call ends in that method's "No
                            ' Param" log line, not in an error.
                            WS_Select(cmdArgs(0).ToString.ToLower(), cmdArgs(1).ToString.ToLower())
                    End Select
                Case "cmd"
                    ' "cmd" is accepted but does no work beyond showing a message box.
                    MsgBox(" No Parameter ... !  " & cmdArgs(0))

                Case Else

                    ' An unknown first argument is reported only by a message box; nothing is
                    ' written to the log.
                    MsgBox("Incorrect Parameter. . !")
            End Select
        Else
            MsgBox(" OWs Ok..!  No Parameter : Send / Get / Create")
        End If
    End Sub

    ''' <summary>
    ''' Second-level router. It maps a verb plus optional positional values either to the
    ''' signing-service dispatcher or to the web-service dispatcher. For state changes it first logs
    ''' the raw inputs and builds the JSON body with Serializejson_Resp, then hands that body to
    ''' WS_Call.
    ''' </summary>
    Public Sub WS_Select(ByVal sTipo As String, ByVal sId As String, Optional sPrescrip As String = Nothing, Optional sFchEntrega As String = Nothing, Optional ByVal sFchEstado As String = Nothing, Optional ByVal sNewEstado As String = Nothing, Optional ByVal sDocF As String = Nothing, Optional ByVal stotal As String = Nothing, Optional ByVal scodigo As String = Nothing, Optional ByVal sclient As String = Nothing, Optional ByVal sDoctor As String = Nothing, Optional ByVal sPaciente As String = Nothing)

        ' "auxiliary.config" is read on every call, so a change to the XML config takes effect the
        ' next time the program runs without restarting anything.
        Dim conf As New Xml_File.info.Util.ConfigXml("auxiliary.config")
        Dim slogfile As String
        Dim sDir As String = My.Application.Info.DirectoryPath & "\Log\"
        ' Makes sure the Log folder exists before any AppendText, which would fail on a missing
        ' directory.
        ObjUtil.Carpeta_existe(sDir)

        ' Daily log name built from day, month and year with no zero padding, so day 5 of month 3
        ' gives a name beginning "5_3_" and ending ".txt". WS_Call and WS_Fiskaly build the same
        ' name, so all three write to one file per day.
        slogfile = sDir & CStr(DateTime.Now.Day) & "_" & DateTime.Now.Month & "_" & DateTime.Now.Year & ".txt"
        ' The Daltarel switch from the XML config decides, for "albaran", whether the order is
        ' sent to the alternate endpoint set instead of being turned into a JSON body here.
        Dim daltarel As Boolean = CBool(conf.GetValue("Laboratorio", "Daltarel"))

        Try
            Select Case sTipo
                ' Joins verb and id with an underscore, so "create" with "taxpayer" reaches
                ' WS_Fiskaly as "create_taxpayer" and "upload" with "agreementforsignature" as
                ' "upload_agreementforsignature".
                Case "create", "disable", "update", "download", "upload"
                    WS_Fiskaly(sTipo & "_" & sId)
                ' Invoice verbs keep their own name and pass the id as WS_Fiskaly's third
                ' parameter. What the id means depends on the verb: an invoice code for
                ' create_invoice, a service invoice id for retrieve_invoice, a tax number for
                ' validar_nif.
                Case "create_invoice", "create_pdf_invoice", "retrieve_invoice", "remedy_invoice", "create_correcting_invoice", "retrieve_list_invoices", "validar_nif", "update_date"
                    WS_Fiskaly(sTipo, , sId)
                Case "retrieve", "verify", "clean"
                    ' "info" expands to two calls in sequence, taxpayer first and then software,
                    ' so "retrieve info" refreshes both groups of registry values. "log" turns
                    ' "clean" into "clean_logs".
                    Select Case sId
                        Case "info"
                            WS_Fiskaly(sTipo & "_taxpayer")
                            WS_Fiskaly(sTipo & "_soft")
                        Case "log"
                            WS_Fiskaly(sTipo & "_logs")
                        Case Else
                            WS_Fiskaly(sTipo & "_" & sId)
                    End Select

                Case "get"
                    ' The joined name selects a WS_Call case; "get_prescripciones", for instance,
                    ' imports prescriptions and posts the updated list back.
                    WS_Call(sTipo & "_" & sId)
                Case "send"
                    ' The target code travels in scodigo, not in sId, because Main puts it in the
                    ' ninth position for "cliente" and "albaran".
                    WS_Call(sTipo & "_" & sId, , scodigo)
                Case "coment"
                    MsgBox(" No coment ... !")
                Case "albarandocumentos", "albarandaltarel"
                    ' These verbs go straight through with the id in WS_Call's third parameter,
                    ' where the delivery-note lookups read it.
                    WS_Call(sTipo, , sId)
                Case "albaran" 'AEAT
                    ' Three-way choice for a delivery note. In Daltarel mode the order id goes to
                    ' the alternate endpoint. Otherwise the prescription number decides whether an
                    ' "albaran" body is built or the call falls back to an "entrega" body.
                    If daltarel Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log(sTipo & " " & sId & " " & sFchEntrega & " " & sFchEstado & " " & sNewEstado & " " & sDocF & " " & sNewEstado & " " & stotal, w)
                        End Using
                        WS_Call("albarandaltarel", , sId)
                    ElseIf CDbl(sPrescrip) Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log(sTipo & " " & sId & " " & sFchEntrega & " " & sFchEstado & " " & sNewEstado & " " & sDocF & " " & sNewEstado & " " & stotal, w)
                        End Using
                        ' Serializejson_Resp returns one JSON object. WS_Call wraps it in square
                        ' brackets before posting, so the server always receives an array.
                        WS_Call(sTipo, Serializejson_Resp(slogfile, sTipo, sId, sPrescrip, sFchEntrega, sFchEstado, sNewEstado, sDocF, stotal, scodigo))
                    Else
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("alb.no.prescrip " & sId & " " & sFchEntrega & " " & sFchEstado & " " & sNewEstado & " " & sDocF & " " & sNewEstado & " " & stotal & " " & scodigo, w)
                        End Using
                        ' With no prescription the note is reported as a plain delivery. The body
                        ' is built as "entrega", so scodigo, rather than the prescription, fills
                        ' its Codigo field.
                        WS_Call("entrega", Serializejson_Resp(slogfile, "entrega", sId, sPrescrip, sFchEntrega, sFchEstado, sNewEstado, sDocF, stotal, scodigo))
                    End If
                Case "entrega"
                    Using w As StreamWriter = File.AppendText(slogfile)
                        Log(sTipo & " " & sId & " " & sFchEntrega & " " & sFchEstado & " " & sNewEstado & " " & sDocF & " " & sNewEstado & " " & stotal & " " & scodigo, w)
                    End Using
                    ' The log line is written before the body is built, so the raw parameters stay
                    ' in the log even if serialisation fails.
                    WS_Call("entrega", Serializejson_Resp(slogfile, sTipo, sId, sPrescrip, sFchEntrega, sFchEstado, sNewEstado, sDocF, stotal, scodigo))
                Case "aceptar" 'AEAT
                    Using w As StreamWriter = File.AppendText(slogfile)
                        Log(sTipo & " " & sId & " " & sFchEntrega & " " & sFchEstado & " " & sNewEstado & " " & sDocF & " " & sNewEstado & " " & stotal, w)
                    End Using
                    ' "aceptar" falls into Serializejson_Resp's default case, whose body carries
                    ' only prescription, order, state and delivery date.
                    WS_Call(sTipo, Serializejson_Resp(slogfile, sTipo, sId, sPrescrip, sFchEntrega, sFchEstado, sNewEstado, sDocF, stotal, scodigo))
                Case "new_ord" ' MagicLab - Comprobar cliente - Crear Albarán
                    Using w As StreamWriter = File.AppendText(slogfile)
                        Log(sTipo & " " & sId & "  " & sDocF & " " & sNewEstado, w)
                    End Using
                    ' The order id is passed a second time as WS_Call's third parameter, so the
                    ' number the server replies with can be stored against this order by
                    ' UpdateJson_NumPres.
                    WS_Call(sTipo, Serializejson_Resp(slogfile, sTipo, sId, sPrescrip, sFchEntrega, sFchEstado, sNewEstado, sDocF, stotal, scodigo, sclient, sDoctor, sPaciente), sId)
                Case "acepta_new_alb" ' MagicLab - genera Albarán proveedor
                    Using w As StreamWriter = File.AppendText(slogfile)
                        Log(sTipo & " " & sId & " " & sPrescrip & " " & sFchEntrega & " " & sFchEstado & " " & sNewEstado & " " & sDocF & " " & sNewEstado & " " & stotal, w)
                    End Using
                    ' Builds the same delivery-note body as "albaran". WS_Call posts it to the
                    ' deliveries endpoint.
                    WS_Call(sTipo, Serializejson_Resp(slogfile, sTipo, sId, sPrescrip, sFchEntrega, sFchEstado, sNewEstado, sDocF, stotal))
                Case "acepta_new"
                    Using w As StreamWriter = File.AppendText(slogfile)
                        Log(sTipo & " " & sId & " " & sPrescrip, w)
                    End Using
                    ' "acepta_new" also uses Serializejson_Resp's default state body, posted to
                    ' the base endpoint.
                    WS_Call(sTipo, Serializejson_Resp(slogfile, sTipo, sId, sPrescrip, sFchEntrega, sFchEstado, sNewEstado, sDocF, stotal))
                Case Else
                    Using w As StreamWriter = File.AppendText(slogfile)
                        ' An unknown verb is only logged; nothing is sent.
                        Log("Error Param... " & sTipo, w)
                    End Using
            End Select
        Catch ex As Exception
            Using w As StreamWriter = File.AppendText(slogfile)
                ' Any exception from the routing above, the serialisation or the web call is
                ' caught here, so one bad command never stops the process with an error. Only its
                ' message is kept in the daily log.
                Log("Error Ws_resp - WS_Select " & sTipo & " " & ex.Message.ToString(), w)
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' Runs one web-service exchange. It reads the XML config, builds every endpoint from the base
    ''' address, and goes ahead only when the database file exists. It then either pulls remote
    ''' data, imports it and posts the updated list back, or serialises local data and posts it.
    ''' </summary>
    Public Sub WS_Call(sTipo As String, Optional ByVal sRespuesta As String = Nothing, Optional ByVal sId As String = Nothing)

        Dim conf As New Xml_File.info.Util.ConfigXml("auxiliary.config")
        Dim sFileDb, sRutaWS_l As String
        Dim sRutaWS_lg_upd As String = Nothing
        Dim sRutaWS_lg_imp As String = Nothing
        Dim sRutaWS_lg_doc As String = Nothing

        Dim sJson As String
        Dim sPath As String = My.Application.Info.DirectoryPath
        sFileDb = conf.GetValue("Laboratorio", "File")
        ' A File value of "0" means "use the default database": Psdb.mdb in the Datos folder
        ' beside the executable.
        If sFileDb = "0" Then sFileDb = sPath & "\Datos\Psdb.mdb"

        Dim sCodigo As String = conf.GetValue("Laboratorio", "Cod")
        Dim sExport As String = conf.GetValue("Laboratorio", "Export")
        Dim uristringWS As String = conf.GetValue("Laboratorio", "uristring_ws")
        ' The installation code is appended to the base address unless it is "no", so one config
        ' can point either to a per-installation path or to a shared one.
        If sCodigo <> "no" Then
            uristringWS = uristringWS & sCodigo
        End If
        ' The "uristring_ws_r" address is built with the installation code in the same way as the
        ' main address.
        sRutaWS_l = conf.GetValue("Laboratorio", "uristring_ws_r") & sCodigo
        Dim token As String = conf.GetValue("Laboratorio", "token")
        Dim boolLog As Boolean = CBool(conf.GetValue("Laboratorio", "Log"))
        Dim daltarel As Boolean = CBool(conf.GetValue("Laboratorio", "Daltarel"))
        Dim apikey As Boolean = CBool(conf.GetValue("Laboratorio", "Apikey"))

        ' In Daltarel mode the base address is replaced by "uristring_ws_lg", and three fixed
        ' endpoints get the token as an "apikey" query parameter: export, import and documents.
        If daltarel = True Then
            uristringWS = conf.GetValue("Laboratorio", "uristring_ws_lg")
            sRutaWS_lg_upd = uristringWS & "magicexportarpedido"
            sRutaWS_lg_upd &= "?apikey=" & token
            sRutaWS_lg_imp = uristringWS & "magicimportarpedido"
            sRutaWS_lg_imp &= "?apikey=" & token

            sRutaWS_lg_doc = uristringWS & "magicimportardocs"
            sRutaWS_lg_doc &= "?apikey=" & token
        End If

        Dim sDir As String = sPath & "\Log\"

        ' These paths are built after the Daltarel override, so in that mode they hang off the
        ' alternate base address rather than the standard one.
        Dim sRutaWS_transportistas As String = uristringWS & "/couriers"
        Dim sRutaWS_clientes As String = uristringWS & "/partners"
        Dim sRutaWS_albaranes As String = uristringWS & "/deliveries"
        Dim sRutaWS_client_dir As String = uristringWS & "/prescribers"
        Dim sRutaWS_coment As String = uristringWS & "/prescriptioncomments"
        Dim sRutaWS_client_new As String = uristringWS & "/NewPartners"
        Dim sRutaWS_client_accept As String = uristringWS & "/ConfirmPartners"
        Dim sRutaWS_ord_estados As String = uristringWS & "/estadosprescripciones"
        Dim sRutaWS_orden_new As String = uristringWS & "/Orders"

        ObjUtil.Carpeta_existe(sDir)

        ' Each log block opens the daily file, appends and closes it, so every entry reaches disk
        ' before the next network call, even if a later step fails.
        Using w As StreamWriter = File.AppendText(sDir & CStr(DateTime.Now.Day) & "_" & DateTime.Now.Month & "_" & DateTime.Now.Year & ".txt")
            If boolLog Then Log("Path " & sPath, w)
            If boolLog Then Log("Rutas Ok  Install: " & sCodigo, w)
            If boolLog Then Log("Inicio solicitud de respuesta ", w)
        End Using

        ' Everything below needs the database file to exist. If it is missing, the only trace is
        ' the "File not found" line, and only when logging is on.
        If ObjUtil.Fichero_existe(sFileDb) Then
            Using w As StreamWriter = File.AppendText(sDir & CStr(DateTime.Now.Day) & "_" & DateTime.Now.Month & "_" & DateTime.Now.Year & ".txt")
                If boolLog Then Log("db : " & sFileDb, w)
                ' This line is written whatever the Log flag says, so every call leaves at least
                ' its verb and id in the log.
                Log(sTipo & " Ord: " & sId & " ", w)
            End Using

            Using w As StreamWriter = File.AppendText(sDir & CStr(DateTime.Now.Day) & "_" & DateTime.Now.Month & "_" & DateTime.Now.Year & ".txt")
                If boolLog Then Log("bd  Ok", w)
                If boolLog Then Log("Ws  ready " & uristringWS, w)
                ' An empty header dictionary. All the GET calls below send no extra headers.
                Dim dic As New Dictionary(Of String, String)
                If boolLog Then Log("Solicitar Servicios " & sTipo, w)
                Select Case sTipo
                    ' Full sync: fetch, import into the database, then post the updated list back
                    ' to the same endpoint so the server learns each item's local order number and
                    ' state.
                    Case "get_todos"
                        If daltarel Then
                            ' ImportJson_daltarel returns the same list with orden_magic and
                            ' estado filled in for each handled order, or Nothing if the import
                            ' failed.
                            sJson = ImportJson_daltarel(RestClient.GetResponse_GET(sRutaWS_lg_upd, dic), sDir) 'mlab_lg

                            ' Nothing means the import threw and already logged its own error;
                            ' "[]" means the server had nothing pending. Both are only reported,
                            ' and the post below still runs.
                            If boolLog And sJson = Nothing Then Log("Json con errorres", w)
                            If boolLog And sJson = "[]" Then Log("Json sin prescripciones", w)

                            sJson = RestClient.GetResponse_POST_String(sRutaWS_lg_upd, sJson)
                        Else
                            ' The standard path does three round trips in a fixed order:
                            ' prescriptions, then comments, then new contacts. Each fetch is
                            ' imported and its updated list posted back before the next fetch
                            ' starts.
                            sJson = ImportJson(RestClient.GetResponse_GET(uristringWS, dic), sDir)

                            If boolLog And sJson = Nothing Then Log("Json con errorres", w)
                            If boolLog And sJson = "[]" Then Log("Json sin prescripciones", w)

                            ' Posting the imported list back to the same endpoint acknowledges it.
                            ' The body now carries Orden and "proceso" for each prescription that
                            ' was inserted or updated.
                            sJson = RestClient.GetResponse_POST_String(uristringWS, sJson)

                            sJson = ImportJson_Comentarios(RestClient.GetResponse_GET(sRutaWS_coment, dic), sDir)
                            If boolLog And sJson = Nothing Then Log("Json con errorres", w)
                            If boolLog And sJson = "[]" Then Log("Json sin comentarios", w)

                            ' Comment entries that matched no local order come back with id 0,
                            ' which tells the server they were not applied.
                            sJson = RestClient.GetResponse_POST_String(sRutaWS_coment, sJson)

                            sJson = ImportJson_Nuevos_Clientes(RestClient.GetResponse_GET(sRutaWS_client_new, dic), sDir) ' Contactos Aceptados
                            If boolLog And sJson = Nothing Then Log("Json con errorres", w)
                            If boolLog And sJson = "[]" Then Log("Json sin Contactos", w)

                            ' New contacts are fetched from NewPartners, but the acknowledgement
                            ' goes to ConfirmPartners.
                            sJson = RestClient.GetResponse_POST_String(sRutaWS_client_accept, sJson)

                        End If

                    Case "get_prescripciones" 'Vita
                        sJson = ImportJson(RestClient.GetResponse_GET(uristringWS, dic), sDir)

                        If boolLog And sJson = Nothing Then Log("Json con errorres", w)
                        If boolLog And sJson = "[]" Then Log("Json sin comentarios", w)

                        sJson = RestClient.GetResponse_POST_String(uristringWS, sJson)
                    ' Test variant: it imports comments into the database but posts nothing back,
                    ' so the server is not told which ones were applied.
                    Case "get_comentariostest" 'Vita
                        sJson = ImportJson_Comentarios(RestClient.GetResponse_GET(sRutaWS_coment, dic), sDir)

                        If boolLog And sJson = Nothing Then Log("Json con errorres", w)
                        If boolLog And sJson = "[]" Then Log("Json sin comentarios", w)
                    Case "get_comentarios"
                        sJson = ImportJson_Comentarios(RestClient.GetResponse_GET(sRutaWS_coment, dic), sDir)

                        If boolLog And sJson = Nothing Then Log("Json con errorres", w)
                        If boolLog And sJson = "[]" Then Log("Json sin comentarios", w)

                        sJson = RestClient.GetResponse_POST_String(sRutaWS_coment, sJson)
                    Case "send_transportistas"
                        ' The send_* cases serialise a database query result as JSON and post it
                        ' as is; the server's reply is only logged.
                        sJson = JsonConvert.SerializeObject(objdata.get_Db_Transportistas())
                        sJson = RestClient.GetResponse_POST_String(sRutaWS_transportistas, sJson)
                    Case "get_nuevos_clientes" 'Acepta bien
                        sJson = ImportJson_Nuevos_Clientes(RestClient.GetResponse_GET(sRutaWS_client_new, dic), sDir)

                        If boolLog And sJson = Nothing Then Log("Json con errorres", w)

                        sJson = RestClient.GetResponse_POST_String(sRutaWS_client_accept, sJson)
                    Case "send_clientes"
                        sJson = JsonConvert.SerializeObject(objdata.get_Db_Clientes())
                        sJson = RestClient.GetResponse_POST_String(sRutaWS_clientes, sJson)
                    Case "send_cliente"
                        ' The client code read from the command line is passed as sId to this
                        ' single-client query.
                        sJson = JsonConvert.SerializeObject(objdata.get_Db_Cliente(sId))
                        sJson = RestClient.GetResponse_POST_String(sRutaWS_clientes, sJson)
                    Case "send_clientes_colaboradores"
                        sJson = JsonConvert.SerializeObject(objdata.get_Db_Clientes_Colaboradores())
                        sJson = RestClient.GetResponse_POST_String(sRutaWS_client_dir, sJson)
                    Case "send_direcciones"
                        sJson = JsonConvert.SerializeObject(objdata.get_Db_Clientes_direcciones())
                        ' Addresses are posted to the same partners endpoint as clients.
                        sJson = RestClient.GetResponse_POST_String(sRutaWS_clientes, sJson)
                    Case "send_ordenes"
                        sJson = JsonConvert.SerializeObject(objdata.get_Db_Ordenes_ws())
                        sJson = RestClient.GetResponse_POST_String(sRutaWS_orden_new, sJson)
                    Case "send_ordenes_estado" 'Desarrollada apde envio Ordenes
                        sJson = JsonConvert.SerializeObject(objdata.get_Db_Estado_Ordenes())
                        sJson = RestClient.GetResponse_POST_String(sRutaWS_ord_estados, sJson)
                    Case "albarandaltarel"
                        ' In Daltarel mode a delivery note is rebuilt from the database by its id
                        ' and the export setting, then posted to the import endpoint.
                        sJson = JsonConvert.SerializeObject(objdata.get_Db_Alb_lag_ws(sId, sExport))
                        sJson = RestClient.GetResponse_POST_String(sRutaWS_lg_imp, sJson)
                    Case "albarandocumentos"

                        ' Both modes send the documents of the "dia" selection; only the target
                        ' endpoint changes with the Daltarel flag.
                        If daltarel Then
                            If boolLog Then Log("Ruta : " & uristringWS & "magicimportarpedido", w)
                            sJson = JsonConvert.SerializeObject(objdata.get_Db_Alb_doc_ws("dia", sExport))
                            sJson = RestClient.GetResponse_POST_String(sRutaWS_lg_doc, sJson)
                        Else
                            sJson = JsonConvert.SerializeObject(objdata.get_Db_Alb_doc_ws("dia", sExport))
                            sJson = RestClient.GetResponse_POST_String(sRutaWS_albaranes, sJson)
                        End If
                        If boolLog Then Log("json : [" & sRespuesta & "]", w)

                    ' In Daltarel mode the body is rebuilt from the database by id. Otherwise the
                    ' JSON from Serializejson_Resp is wrapped as a one-element array.
                    Case "albaran", "send_albaran" 'Nuevo albarán
                        If boolLog Then Log("Ruta : " & sRutaWS_albaranes, w)
                        If boolLog Then Log("json : [" & sRespuesta & "]", w)
                        If daltarel Then
                            sJson = JsonConvert.SerializeObject(objdata.get_Db_Alb_lag_ws(sId, sExport))
                            If boolLog Then Log("Json " & sJson, w)
                            sJson = RestClient.GetResponse_POST_String(sRutaWS_lg_imp, sJson)
                        Else
                            sJson = RestClient.GetResponse_POST_String(sRutaWS_albaranes, "[" & sRespuesta & "]")
                        End If
                    ' Delivery bodies go to the deliveries endpoint, each wrapped in brackets.
                    Case "entrega", "acepta_new_alb" 'Nuevo albarán
                        If boolLog Then Log("Ruta : " & sRutaWS_albaranes, w)
                        If boolLog Then Log("json[" & sRespuesta & "]", w)
                        sJson = RestClient.GetResponse_POST_String(sRutaWS_albaranes, "[" & sRespuesta & "]")
                    Case "aceptar", "acepta_new"
                        If boolLog Then Log("json[" & sRespuesta & "]", w)
                        ' State acceptance bodies are posted to the base endpoint itself, not to a
                        ' sub-path.
                        sJson = RestClient.GetResponse_POST_String(uristringWS, "[" & sRespuesta & "]")
                    Case "new_ord"
                        If boolLog Then Log("json[" & sRespuesta & "]", w)
                        sJson = RestClient.GetResponse_POST_String(sRutaWS_orden_new, "[" & sRespuesta & "]")
                        ' A numeric reply is taken as the prescription number the server assigned.
                        ' It is stored against the local order passed in sId; any other reply is
                        ' only logged.
                        If IsNumeric(sJson) Then
                            UpdateJson_NumPres(sJson, sId)
                        End If
                    Case Else
                        If boolLog Then Log("No Param . " & sTipo, w)
                End Select
                ' With logging on, the server's last reply is kept in full for this verb.
                If boolLog Then Log("Ok " & sJson, w)
            End Using

        Else
            Using w As StreamWriter = File.AppendText(sDir & CStr(DateTime.Now.Day) & "_" & DateTime.Now.Month & "_" & DateTime.Now.Year & ".txt")
                If boolLog Then Log("File not found " & sFileDb, w)
            End Using
        End If

        Using w As StreamWriter = File.AppendText(sDir & CStr(DateTime.Now.Day) & "_" & DateTime.Now.Month & "_" & DateTime.Now.Year & ".txt")
            If boolLog Then Log("Fin Respuesta - WS_Call " & sTipo, w)
        End Using
    End Sub

    ''' <summary>
    ''' Signing-service dispatcher. It resolves the app number, the database path, the export
    ''' folder, the log switch, the service base URL and the credentials from the current-user
    ''' registry, then runs one verb. Almost every verb first asks for a bearer token, waits on the
    ''' async helper, and catches and logs its own errors, so one failing verb never escapes this
    ''' method.
    ''' </summary>
    Public Sub WS_Fiskaly(sTipo As String, Optional ByVal sRespuesta As String = Nothing, Optional ByVal sId As String = Nothing)
        ' Default app number, used when the registry has no value or only a blank one.
        Dim sAppN As String = "01"
        Dim sconfiDir As String
        Dim slogfile, sFileDb As String

        Dim sPath As String = My.Application.Info.DirectoryPath
        ' Default export folder under the user's Documents; the registry "Ruta" value replaces it
        ' when present.
        Dim sExport As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Bralario Software", "Export")

        sFileDb = sPath & "\Datos\Psdb.mdb"

        Using keyApp As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegbaseDatos)
            ' Passing Nothing as the name reads the key's default value, which holds the active
            ' app number.
            sAppN = keyApp.GetValue(Nothing, "01").ToString
        End Using

        ' A blank or whitespace value also falls back to "01", so the subkey path below is never
        ' built with an empty segment.
        sAppN = If(Len(Trim(sAppN)) = 0, "01", sAppN)

        ' The database path is read from the app's own subkey. For app "01" that is
        ' "...\Datos\01\1", and the default Psdb.mdb path stays when "Data Source" is absent.
        Using keyApp As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegbaseDatos & "\" & sAppN & "\1")
            sFileDb = keyApp.GetValue("Data Source", sFileDb).ToString()
        End Using

        Using keyApp As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegbaseExport)
            sExport = keyApp.GetValue("Ruta", sExport).ToString
        End Using


        'Log variables
        Dim boolLog As Boolean = False

        Using keyApp As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegbaseWs)
            ' The value is read as an object and converted, so any nonzero number, such as 1,
            ' turns logging on, and 0 or a missing value keeps it off.
            Dim boolLogObj = keyApp.GetValue("Log", 0)
            If boolLogObj IsNot Nothing Then
                boolLog = Convert.ToInt32(boolLogObj) <> 0
            End If
        End Using

        ' A call's own copy: the verbs below append "\" & sAppN to it, which must not carry into the next call ("retrieve info").
        Dim sRegbaseFiskaly As String = MainModule.sRegbaseFiskaly
        Dim sUrlstr, sauth, sSigners, sClient, sTaxpayer, apikey, apipass As String
        ' Every endpoint comes from the one Url value: given a base U, tokens come from U/auth,
        ' signers live under U/signers/, clients under U/clients/ and the taxpayer at U/taxpayer.
        Using keyApp As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegbaseFiskaly)
            sUrlstr = keyApp.GetValue("Url", String.Empty).ToString
            sauth = sUrlstr & "/auth"
            sSigners = sUrlstr & "/signers/"
            sClient = sUrlstr & "/clients/"
            sTaxpayer = sUrlstr & "/taxpayer"
            ' Both credentials default to an empty string when absent, so the token request still
            ' goes out and any failure surfaces from the service.
            apikey = keyApp.GetValue(sRegApikey, String.Empty).ToString
            apipass = keyApp.GetValue(sRegPassKey, String.Empty).ToString
        End Using

        sconfiDir = sPath & "\Log\"

        slogfile = sconfiDir & DateTime.Now.Day & "_" & DateTime.Now.Month & "_" & DateTime.Now.Year & ".txt"

        ' The log folder is created before the first AppendText, which would fail if the folder
        ' were missing.
        ObjUtil.Carpeta_existe(sconfiDir)

        ' The database check here only decides what is logged. Verbs still run when the file is
        ' absent, and those that need it fail in their own try block.
        If boolLog Then
            Using w As StreamWriter = File.AppendText(slogfile)
                Log("Path " & sPath, w)
                Log("Inicio solicitud de respuesta Fiskaly ", w)
            End Using

            If ObjUtil.Fichero_existe(sFileDb) Then
                Using w As StreamWriter = File.AppendText(slogfile)
                    Log("db : " & sFileDb, w)
                End Using

                Using w As StreamWriter = File.AppendText(slogfile)
                    Log("bd  Ok", w)
                    Log("Ws  ready " & sUrlstr, w)
                    Log("Solicitar Servicios " & sTipo, w)
                End Using
            Else
                Using w As StreamWriter = File.AppendText(slogfile)
                    Log("db : No encontrada", w)
                End Using
            End If
        End If


        Select Case sTipo

            ' The trimmed, lowercased id chooses which date is written; the database helper stamps
            ' it with the current moment for this app number.
            Case "update_date"
                ' =====================================================
                ' update_date
                ' Actualiza manualmente una fecha de validación VF
                ' =====================================================

                Try
                    ' Leer parámetros
                    Dim sTipoFecha As String = LCase(Trim(sId))

                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("=== update_date ===", w)
                            Log("Tipo fecha a actualizar: " & sTipoFecha, w)
                        End Using
                    End If

                    ' Actualizar VF con la fecha actual (Date.Now)
                    Db_Class.Actualizar_Fiskaly_Fecha(sTipoFecha, sAppN, sFileDb)

                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("Fecha VF actualizada correctamente para tipo: " & sTipoFecha, w)
                            w.WriteLine(New String("-"c, 50))
                        End Using
                    End If

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Dim msg As String = ex.Message
                            If ex.InnerException IsNot Nothing Then
                                msg &= " | Inner: " & ex.InnerException.Message
                            End If
                            Log("Error en update_date: " & msg, w)
                        End Using
                    End If
                End Try

            ' Deletes files older than 30 days from the log folder. The folder also holds the
            ' retrieved invoice JSON and QR files, so those age out by the same rule.
            Case "clean_logs"
                ' =====================================================
                ' clean_logs
                ' Limpia logs con más de 30 días en la carpeta
                ' =====================================================
                Try
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("=== LIMPIEZA DE LOGS (30 DÍAS) ===", w)
                            Log("Ruta: " & sconfiDir, w)
                        End Using
                    End If

                    ' A failure here is logged and swallowed; the closing log line still runs.
                    Utils_vb.Utiles.Utils.LimpiarCarpetaPorFecha(sconfiDir, 30)

                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("Limpieza completada correctamente.", w)
                            w.WriteLine(New String("-"c, 50))
                        End Using
                    End If

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("Error en limpiar_logs_30dias: " & ex.Message, w)
                        End Using
                    End If
                End Try

            ' Validates a tax number against the service, logs the main fields, and hands the raw
            ' reply to a helper that writes a text file and updates the database.
            Case "validar_nif"
                ' ===================== VALIDAR NIF CON REVERSE CHARGE =====================
                Try
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("=== VALIDAR NIF ===", w)
                        End Using
                    End If

                    ' Obtener token
                    Dim tokenTask As Task(Of String) = Retrieve_access_token(sauth, apikey, apipass)
                    ' Wait blocks until the token call finishes. A failure inside it surfaces as
                    ' an AggregateException, which the Catch below logs.
                    tokenTask.Wait()
                    Dim authData = JObject.Parse(tokenTask.Result)
                    ' The bearer token sits at content.access_token.bearer in the auth reply; a
                    ' reply without that path throws and ends this verb.
                    Dim access_token As String = authData("content")("access_token")("bearer").ToString()

                    ' NIF recibido
                    Dim nif_raw As String = sId.Trim()

                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("NIF recibido: " & nif_raw, w)
                        End Using
                    End If

                    ' Llamar a validación
                    Dim nifTask As Task(Of String) = Validate_tax_number(access_token, sUrlstr, nif_raw, slogfile)
                    ' The call gets the log file path so it can add its own trace lines.
                    nifTask.Wait()

                    Dim sRespuestaNif As String = nifTask.Result

                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            w.WriteLine("RAW RESPONSE:")
                            w.WriteLine(sRespuestaNif)
                        End Using
                    End If

                    ' Parsear JSON y extraer campos clave
                    Dim tin As String = ""
                    Dim result As String = ""
                    Dim legalName As String = ""
                    Dim countryCode As String = ""

                    Try
                        ' The reply is read as results[0].content. The null-conditional steps
                        ' leave a field Nothing when a node is missing, and the empty Catch keeps
                        ' all four as "" if the text is not JSON at all.
                        Dim jsonNif As JObject = JObject.Parse(sRespuestaNif)

                        ' Mantenemos estructura por nodos para evitar errores con el tipeo de clases
                        tin = jsonNif("results")?(0)?("content")?("tin")?.ToString()
                        result = jsonNif("results")?(0)?("content")?("result")?.ToString()
                        legalName = jsonNif("results")?(0)?("content")?("legal_name")?.ToString()
                        countryCode = jsonNif("results")?(0)?("content")?("country_code")?.ToString()

                    Catch

                    End Try

                    ' Log detallado
                    If boolLog Then
                        ' The output file is named from the raw number and the result, or
                        ' "UNKNOWN" when no result was found. For example, number B123 with a
                        ' result VALID gives "nif_info_B123_VALID.txt" in the log folder.
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("--- RESULTADO VALIDACIÓN NIF ---", w)
                            Log("TIN          : " & tin, w)
                            Log("Resultado    : " & result, w)
                            Log("Legal Name   : " & legalName, w)
                            Log("Country Code : " & countryCode, w)
                        End Using
                    End If

                    ' Guardar el fichero original y actualizar el estado en la DB
                    Dim output_file_path As String = Path.Combine(sconfiDir, "nif_info_" & nif_raw & "_" & If(String.IsNullOrEmpty(result), "UNKNOWN", result) & ".txt")

                    ' Llamamos al método que hace todo: guardar archivo + actualizar DB
                    Rest_ws.Rest_ws.Fiskaly.Guardar_NIF_info_txt_db(sRespuestaNif, output_file_path, sFileDb, sId, slogfile)

                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("Resultado guardado en: " & output_file_path, w)
                        End Using
                    End If


                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Dim msg As String = ex.Message
                            If ex.InnerException IsNot Nothing Then
                                msg &= " " & ex.InnerException.Message
                            End If
                            Log("Error en validar_nif: " & msg, w)
                        End Using
                    End If
                End Try


            ' Polls the registration state of invoices still pending. For each pending invoice it
            ' fetches the invoice, saves the raw JSON, and marks it validated, rejected or errored
            ' in the database according to the transmission state.
            Case "retrieve_list_invoices"
                Try
                    'obtener token
                    Dim tokenTask As Task(Of String) = Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim authData = JObject.Parse(tokenTask.Result)
                    ' One token is used for the whole loop, so every invoice in this run is
                    ' fetched with the same bearer.
                    Dim access_token As String = authData("content")("access_token")("bearer").ToString()

                    Dim sApi_Cli As String
                    ' CreateSubKey opens the key, or creates it when it is missing. A missing
                    ' Api_Cli gives "", so the URL becomes ".../clients//invoices/<id>".
                    Using keyApp As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        sApi_Cli = CStr(keyApp.GetValue("Api_Cli", String.Empty))
                    End Using

                    'Buscar Pdt de Validar AEAT
                    Dim objDbFiskaly As New Db_Class()
                    ' The id is converted with CInt and passed to the pending-invoice query, so it
                    ' must be numeric; otherwise the outer Catch ends the verb before any invoice
                    ' is read.
                    Dim facturasPendientes As List(Of FacturaPendiente) = objDbFiskaly.Get_Facturas_Pendientes_AEAT(sFileDb, CInt(sId))
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("=== retrieve_list_invoices ===", w)
                            Log("Facturas pendientes encontradas: " & facturasPendientes.Count, w)
                        End Using
                    End If
                    ' Invoices are handled one by one. Errors inside an iteration are caught per
                    ' invoice, so one failure does not stop the rest.
                    For Each factura In facturasPendientes
                        Dim sIdFiskaly As String = factura.IdFiskaly
                        ' The local invoice code is a Double because the database helpers below
                        ' take it as one.
                        Dim sCodigoFact As Double = factura.Codigo

                        Dim sRutaInvoices As String = sClient & sApi_Cli & "/invoices/" & sIdFiskaly
                        If boolLog Then
                            Using w As StreamWriter = File.AppendText(slogfile)
                                Log("Url (retrieve_invoice): " & sRutaInvoices, w)
                                Log("Factura Código: " & sCodigoFact & " | Fiskaly ID: " & sIdFiskaly, w)
                            End Using
                        End If

                        Dim sResponseBody As String = ""
                        Try
                            ' A plain GET with the bearer header. A non-success status raises
                            ' WebException, handled just below.
                            Dim request As HttpWebRequest = CType(WebRequest.Create(sRutaInvoices), HttpWebRequest)
                            request.Method = "GET"
                            request.Headers("Authorization") = "Bearer " & access_token
                            request.ContentType = "application/json"

                            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                                Using reader As New StreamReader(response.GetResponseStream())
                                    sResponseBody = reader.ReadToEnd()
                                End Using
                            End Using
                        Catch ex As WebException
                            If boolLog Then
                                Using w As StreamWriter = File.AppendText(slogfile)
                                    Dim msg As String = ex.Message
                                    ' When the server sent an error body it is read and appended
                                    ' to the message, so the log holds the service's own
                                    ' explanation.
                                    If ex.Response IsNot Nothing Then
                                        Using reader As New StreamReader(ex.Response.GetResponseStream())
                                            msg &= " | Response: " & reader.ReadToEnd()
                                        End Using
                                    End If
                                    Log("Error recuperando factura (retrieve_invoice): " & msg, w)
                                End Using
                            End If
                            ' The failed invoice keeps its database state and is retried on the
                            ' next run; the loop goes on with the next one.
                            Continue For
                        End Try

                        ' The raw JSON is saved before parsing, under the same name that
                        ' retrieve_invoice writes and that correcting and remedy read, so it
                        ' exists even if parsing fails.
                        File.WriteAllText(Path.Combine(sconfiDir, "fiskaly_invoice_retrieve_" & sIdFiskaly & ".json"), sResponseBody)

                        Try
                            Dim jsonInvoice As JObject = JObject.Parse(sResponseBody)
                            ' The indexers up to "transmission" are not null-safe, so a reply
                            ' without those nodes throws and is handled by the internal-error
                            ' branch below.
                            Dim registration As String = jsonInvoice("content")("transmission")("registration")?.ToString()
                            Dim registrationCsv As String = jsonInvoice("content")("transmission")("registration_csv")?.ToString()
                            Dim validationsNode As JToken = jsonInvoice("content")("validations")

                            If boolLog Then
                                Using w As StreamWriter = File.AppendText(slogfile)
                                    Log("Registration: " & registration, w)
                                    Log("Registration CSV: " & registrationCsv, w)
                                End Using
                            End If

                            ' Exactly three states are acted on: REGISTERED stores the
                            ' registration CSV, FAILED or ERROR store the joined validation
                            ' messages, and PENDING is only logged. Any other value leaves the
                            ' invoice unchanged.
                            If registration = "REGISTERED" Then
                                Db_Class.MarcarFacturaValidada(sCodigoFact, sIdFiskaly, registrationCsv, sFileDb)
                                If boolLog Then
                                    Using w As StreamWriter = File.AppendText(slogfile)
                                        Log("Factura " & sCodigoFact & " VALIDADA por AEAT", w)
                                    End Using
                                End If

                            ElseIf registration = "FAILED" OrElse registration = "ERROR" Then
                                Dim sError As String = ""
                                ' Validation entries become "code: message" joined by " | ". Two
                                ' entries with codes E1 and E2 and messages "bad date" and "no
                                ' NIF" give "E1: bad date | E2: no NIF".
                                If validationsNode IsNot Nothing AndAlso validationsNode.HasValues Then
                                    Dim sErrores As New List(Of String)()
                                    For Each vErr In validationsNode
                                        sErrores.Add(vErr("code").ToString() & ": " & vErr("message").ToString())
                                    Next
                                    sError = String.Join(" | ", sErrores)
                                Else
                                    ' A failed transmission with no validation list still gets a
                                    ' stored reason, so the rejected row never has an empty error
                                    ' text.
                                    sError = "Transmisión fallida sin detalle"
                                End If

                                Db_Class.MarcarFacturaRechazada(sCodigoFact, sIdFiskaly, sError, sFileDb)
                                If boolLog Then
                                    Using w As StreamWriter = File.AppendText(slogfile)
                                        Log("Factura " & sCodigoFact & " RECHAZADA por AEAT - " & sError, w)
                                    End Using
                                End If

                            ElseIf registration = "PENDING" Then
                                If boolLog Then
                                    Using w As StreamWriter = File.AppendText(slogfile)
                                        Log("Factura " & sCodigoFact & " todavía pendiente AEAT (PENDING)", w)
                                    End Using
                                End If
                            End If

                        Catch ex As Exception
                            Dim strError As String = ex.Message
                            If ex.InnerException IsNot Nothing Then strError &= " | Inner: " & ex.InnerException.Message

                            ' Parsing or database errors mark the invoice with an error state and
                            ' the message, so they can be told apart from rejections by the tax
                            ' agency.
                            Db_Class.MarcarFacturaError(sCodigoFact, sIdFiskaly, strError, sFileDb)
                            If boolLog Then
                                Using w As StreamWriter = File.AppendText(slogfile)
                                    Log("Factura " & sCodigoFact & " ERROR interno: " & strError, w)
                                End Using
                            End If
                        End Try
                    Next
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("=== FIN retrieve_list_invoices ===", w)
                            w.WriteLine(New String("-"c, 50))
                        End Using
                    End If
                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Dim strError As String = ex.Message
                            If ex.InnerException IsNot Nothing Then
                                strError &= " | Inner: " & ex.InnerException.Message
                            End If
                            Log("Error en retrieve_list_invoices: " & strError, w)
                        End Using
                    End If
                End Try

            ' Builds the PDF from the invoice's XML, named "<id>_eFactura.xml" in the export
            ' folder. The QR and verification URL are read from the database by the same id.
            Case "create_pdf_invoice"
                Try
                    Dim sFile_path As String = Path.Combine(sExport, sId & "_eFactura.xml")
                    Dim sPdf_path As String = Path.Combine(sExport, sId & "_eFactura.pdf")
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("Pdf: " & sFile_path, w)
                        End Using
                    End If

                    ' Leer QR y URL desde la DB
                    Dim verifData = Db_Class.Leer_Verifactu(CDbl(sId), sFileDb)
                    Dim verifiqr = verifData.Item1        ' QR en bytes (puede ser Nothing si error)
                    Dim verifiurl As String = verifData.Item2        ' URL

                    ' No PDF is produced when the database has no QR bytes. The log wording
                    ' mentions the XML, but the check is on the QR.
                    If verifiqr IsNot Nothing Then
                        ' Convertir QR a BMP temporal
                        Dim imgPathTemp As String = Path.Combine(sExport, "qr_" & sId & ".bmp")
                        ' The QR bytes are written as a .bmp file beside the PDF because the PDF
                        ' builder takes an image path, not bytes.
                        IO.File.WriteAllBytes(imgPathTemp, verifiqr)
                        toPdf.Facturae_XML_to_PDF(sFile_path, sPdf_path, imgPathTemp, verifiurl)
                    Else
                        If boolLog Then
                            Using w As StreamWriter = File.AppendText(slogfile)
                                Log("Error No datos de xml : " & sFile_path, w)
                            End Using
                        End If
                    End If
                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Dim strError As String = ex.Message
                            If ex.InnerException IsNot Nothing Then strError &= " | Inner: " & ex.InnerException.Message
                            Log("Error en create_invoice: " & strError, w)
                        End Using
                    End If
                End Try

            ' Sends a correcting invoice. It needs the original invoice's XML in the export folder
            ' and its retrieved JSON in the log folder, so retrieve_invoice or
            ' retrieve_list_invoices must have run first for that invoice id.
            Case "create_correcting_invoice"
                ' =================== CREATE CORRECTING INVOICE (fiskaly SIGN ES) ===================
                Try
                    'obtener token
                    Dim tokenTask As Task(Of String) = Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim authData = JObject.Parse(tokenTask.Result)
                    Dim access_token As String = authData("content")("access_token")("bearer").ToString()

                    'Extraer GUID y sId del combinedId (se guardaba como "guid_tx:0641" en Create_invoice_transaction)
                    Dim combinedId As String = sId

                    ' Splits the combined id into the service invoice id and the local invoice
                    ' code; both are needed to find the two input files.
                    Dim extracted = Rest_ws.Rest_ws.Fiskaly.Extract_Guid_and_sId(combinedId)
                    Dim sIdFiskaly As String = extracted.Item1
                    Dim sCodigoFact As String = extracted.Item2

                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("DEBUG Correcting: combinedId recibido = [" & combinedId & "]", w)
                        End Using
                    End If

                    ' Rutas locales
                    Dim sXml_path As String = Path.Combine(sExport, sCodigoFact & "_eFactura.xml")
                    Dim invoiceFile As String = Path.Combine(sconfiDir, "fiskaly_invoice_retrieve_" & sIdFiskaly & ".json")
                    Dim debugFile As String = Path.Combine(sconfiDir, "fiskaly_invoice_correcting_debug.json")

                    ' Deducir RectSeries / RectNumber
                    Dim rectSeries As String = "R" 'series sId 
                    Dim rectNumber As String = sCodigoFact & "R" ' numero sId + R
                    Dim issueDate = Date.Today

                    ' Build JSON de corrección
                    Dim correctingJson As String = JsonConvert.SerializeObject(
                    Rest_ws.Rest_ws.Fiskaly.Build_correcting_invoice_from_xml(
                        sXml_path, invoiceFile, rectSeries, rectNumber, issueDate, debugFile))

                    ' client id de fiskaly_api_keys
                    Dim sApi_Cli As String
                    Using keyApp As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        sApi_Cli = CStr(keyApp.GetValue("Api_Cli", String.Empty))
                    End Using

                    ' Enviar a fiskaly (nuevo invoice_id porque es correcting)
                    Dim invoiceIdnew As String = Guid.NewGuid().ToString()
                    ' A new invoice id is generated on every run, so repeating the verb sends
                    ' another correcting invoice rather than retrying the same one.
                    Dim sRuta As String = sClient & sApi_Cli & "/invoices/" & invoiceIdnew
                    Dim sRespuestaFis As String =
                    Rest_ws.Rest_ws.Fiskaly.Create_invoice_transaction(
                        access_token, sRuta, correctingJson).Result

                    ' QR/URL seguro (el QR ya se genera en Create_invoice_transaction, así que aquí seguimos el patrón existente)
                    Dim imgPathTemp As String = Path.Combine(sconfiDir, "qr_correcting_" & invoiceIdnew & ".bmp")
                    Dim infoFile As String = Path.Combine(sconfiDir, "qr_info_correcting_" & invoiceIdnew & ".txt")
                    ' The reply's QR and verification info are stored against the original local
                    ' code, converted with CDbl, so the database row of the corrected invoice
                    ' receives them.
                    Rest_ws.Rest_ws.Fiskaly.Guardar_QR_y_info_BMP_db(sRespuestaFis, imgPathTemp, infoFile,
                                                                 sFileDb, CDbl(sCodigoFact), slogfile)

                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("Factura CORRECTING enviada a Fiskaly:", w)
                            Log("Client ID: " & sApi_Cli, w)
                            Log("Invoice ID nuevo: " & invoiceIdnew, w)
                            Log("GUID original: " & sIdFiskaly, w)
                            Log("Código interno (sId actual): " & sCodigoFact, w)
                            Log("RectSeries: " & rectSeries, w)
                            Log("RectNumber: " & rectNumber, w)
                            Log("JSON enviado:", w)
                            Log(correctingJson, w)
                            Log("Respuesta Fiskaly:", w)
                            Log(sRespuestaFis, w)
                            w.WriteLine(New String("-"c, 50))
                        End Using
                    End If

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Dim strError As String = ex.Message
                            If ex.InnerException IsNot Nothing Then strError &= " | Inner: " & ex.InnerException.Message
                            Log("Error en create_correcting_invoice: " & strError, w)
                        End Using
                    End If
                End Try

            ' Resends an invoice as a remedy. It has the same inputs as the correcting case: the
            ' XML by local code and the retrieved JSON by service id, here with no series or
            ' number change.
            Case "remedy_invoice"
                ' ========================== REMEDY INVOICE ==========================
                Try
                    'token
                    Dim tokenTask As Task(Of String) = Rest_ws.Rest_ws.Fiskaly.Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim access_token As String = JObject.Parse(tokenTask.Result)("content")("access_token")("bearer").ToString()

                    'Extraer GUID y sId
                    Dim extracted = Rest_ws.Rest_ws.Fiskaly.Extract_Guid_and_sId(sId)
                    Dim sIdFiskaly As String = extracted.Item1
                    Dim sCodigoFact As String = extracted.Item2

                    'Rutas locales
                    Dim sXml_path As String = Path.Combine(sExport, sCodigoFact & "_eFactura.xml")
                    Dim invoiceFile As String = Path.Combine(sconfiDir, "fiskaly_invoice_retrieve_" & sIdFiskaly & ".json")

                    'Construir JSON de remedy a partir del XML + invoice original
                    Dim remedyJson As String = JsonConvert.SerializeObject(
                    Rest_ws.Rest_ws.Fiskaly.Build_remedy_invoice_from_xml_and_retrieve(
                        sXml_path, invoiceFile, sconfiDir & "fiskaly_invoice_remedy_debug.json"))

                    ' client id de fiskaly_api_keys  
                    Dim sApi_Cli As String
                    Using keyApp As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        sApi_Cli = CStr(keyApp.GetValue("Api_Cli", String.Empty))
                    End Using

                    'Enviar a fiskaly (nuevo invoice_id porque es remedy)
                    Dim invoiceIdRemedy As String = Guid.NewGuid().ToString()
                    Dim sRuta As String = sClient & sApi_Cli & "/invoices/" & invoiceIdRemedy
                    Dim respuesta As String =
                    Rest_ws.Rest_ws.Fiskaly.Create_invoice_transaction(
                        access_token, sRuta, remedyJson).Result

                    ' QR/URL seguro
                    Dim imgPathTemp As String = Path.Combine(sconfiDir, "qr_remedy_" & invoiceIdRemedy & ".bmp")
                    Dim infoFile As String = Path.Combine(sconfiDir, "qr_info_remedy_" & invoiceIdRemedy & ".txt")
                    ' QR and info files are named after the new id, while the database update goes
                    ' to the original local code.
                    Rest_ws.Rest_ws.Fiskaly.Guardar_QR_y_info_BMP_db(respuesta, imgPathTemp, infoFile,
                                                                 sFileDb, CDbl(sCodigoFact), slogfile)

                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("Factura REMEDY enviada a fiskaly (remedy_invoice):", w)
                            Log("Client ID: " & sApi_Cli, w)
                            Log("Invoice ID (nuevo): " & invoiceIdRemedy, w)
                            Log("Previous GUID: " & sIdFiskaly, w)
                            Log("sId actual: " & sCodigoFact, w)
                            Log("Response: " & respuesta, w)
                            w.WriteLine(New String("-"c, 50))
                        End Using
                    End If

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Dim strError As String = ex.Message
                            If ex.InnerException IsNot Nothing Then strError &= " | Inner: " & ex.InnerException.Message
                            Log("Error en remedy_invoice: " & strError, w)
                        End Using
                    End If
                End Try


            ' Fetches one invoice by its service id and saves the raw JSON as
            ' "fiskaly_invoice_retrieve_<id>.json" in the log folder, the file that the correcting
            ' and remedy cases read.
            Case "retrieve_invoice"
                Try
                    'token
                    Dim tokenTask As Task(Of String) = Rest_ws.Rest_ws.Fiskaly.Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim access_token As String = JObject.Parse(tokenTask.Result)("content")("access_token")("bearer").ToString()

                    ' Obtener client id de fiskaly_api_keys
                    Dim sApi_Cli As String
                    Using keyApp As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        sApi_Cli = CStr(keyApp.GetValue("Api_Cli", String.Empty))
                    End Using

                    'Construir la URL para recuperar la invoice
                    Dim invoiceId As String = sId
                    ' With an empty Api_Cli the path has an empty client segment, and the call's
                    ' failure shows up in the WebException branch.
                    Dim sRuta As String = sClient & sApi_Cli & "/invoices/" & invoiceId

                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("Url (retrieve_invoice): " & sRuta, w)
                        End Using
                    End If

                    'Petición GET
                    Dim request As HttpWebRequest = CType(WebRequest.Create(sRuta), HttpWebRequest)
                    request.Method = "GET"
                    request.Headers("Authorization") = "Bearer " & access_token
                    request.ContentType = "application/json"
                    Dim sResponseBody As String = ""
                    Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                        Using reader As New StreamReader(response.GetResponseStream())
                            sResponseBody = reader.ReadToEnd()
                        End Using
                    End Using

                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("Factura recuperada de fiskaly (retrieve_invoice):", w)
                            Log("Client ID: " & sApi_Cli, w)
                            Log("Invoice ID: " & invoiceId, w)
                            Log("Response: " & sResponseBody, w)
                            w.WriteLine(New String("-"c, 50))
                        End Using
                    End If

                    ' The file is written only after a successful read, so a failed GET leaves any
                    ' earlier copy in place.
                    File.WriteAllText(Path.Combine(sconfiDir, "fiskaly_invoice_retrieve_" & invoiceId & ".json"), sResponseBody)

                Catch ex As WebException
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Dim strError As String = ex.Message
                            If ex.Response IsNot Nothing Then
                                Using reader As New StreamReader(ex.Response.GetResponseStream())
                                    strError &= " | Response: " & reader.ReadToEnd()
                                End Using
                            End If
                            Log("Error en retrieve_invoice: " & strError, w)
                        End Using
                    End If
                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Dim strError As String = ex.Message
                            If ex.InnerException IsNot Nothing Then strError &= " | Inner: " & ex.InnerException.Message
                            Log("Error en retrieve_invoice: " & strError, w)
                        End Using
                    End If
                End Try

            ' Issues a new invoice. The XML "<id>_eFactura.xml" in the export folder is converted
            ' to the service's JSON, sent under a freshly generated invoice id, and the returned
            ' QR and info are stored against the local id.
            Case "create_invoice"

                '1. Obtener access_token
                '2. Parsear Facturae a fiskaly_invoice_p1.
                '3. Enviarla a fiskaly (create_invoice_transaction).
                Try
                    'token
                    Dim tokenTask As Task(Of String) = Rest_ws.Rest_ws.Fiskaly.Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim access_token As String = JObject.Parse(tokenTask.Result)("content")("access_token")("bearer").ToString()

                    'Generar el JSON de la factura a partir del XML de Facturae
                    Dim sXml_path As String = Path.Combine(sExport, sId & "_eFactura.xml")
                    ' The converter also writes "fiskaly_invoice_debug.json" to the log folder,
                    ' overwriting the previous one, so only the last conversion is kept.
                    Dim invoiceJson As String = JsonConvert.SerializeObject(
                    Rest_ws.Rest_ws.Fiskaly.Parse_facturae_to_fiskaly_invoice(
                        sXml_path, sconfiDir & "fiskaly_invoice_debug.json"))

                    ' Obtener client id de fiskaly_api_keys
                    Dim sApi_Cli As String
                    Using keyApp As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        sApi_Cli = CStr(keyApp.GetValue("Api_Cli", String.Empty))
                    End Using

                    'Construir la URL de la invoice
                    Dim invoiceId As String = Guid.NewGuid().ToString()
                    ' Every run uses a new invoice id, so running create_invoice twice for one
                    ' local id sends two invoices.
                    Dim sRuta As String = sClient & sApi_Cli & "/invoices/" & invoiceId
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("Url: " & sRuta, w)
                        End Using
                    End If

                    'Enviar la invoice a fiskaly
                    Dim respuesta As String =
                    Rest_ws.Rest_ws.Fiskaly.Create_invoice_transaction(
                        access_token, sRuta, invoiceJson).Result

                    ' QR/URL seguro
                    Dim imgPathTemp As String = Path.Combine(sconfiDir, "qr_" & invoiceId & ".bmp")
                    Dim infoFile As String = Path.Combine(sconfiDir, "qr_info_" & invoiceId & ".txt")
                    ' The local id is converted with CDbl, so it must be numeric. QR files are
                    ' named by the service invoice id, which links the saved files to the
                    ' submission.
                    Rest_ws.Rest_ws.Fiskaly.Guardar_QR_y_info_BMP_db(respuesta, imgPathTemp, infoFile, sFileDb, CDbl(sId), slogfile)

                    'Log de la invoice ( debug create_invoice)
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("Factura enviada a fiskaly (create_invoice):", w)
                            Log("Client ID: " & sApi_Cli, w)
                            Log("Invoice ID: " & invoiceId, w)
                            Log("Response: " & respuesta, w)
                            w.WriteLine(New String("-"c, 50))
                        End Using
                    End If

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Dim strError As String = ex.Message
                            If ex.InnerException IsNot Nothing Then strError &= " | Inner: " & ex.InnerException.Message
                            Log("Error en create_invoice: " & strError, w)
                        End Using
                    End If
                End Try

            ' Reads the signed agreement's metadata and stores creation date, representative name,
            ' representative tax number and document URL in the base registry key.
            Case "retrieve_signedagreement"

                Try
                    ' --- 1. TOKEN de fiskaly
                    Dim tokenTask As Task(Of String) = Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim access_token As String = JObject.Parse(tokenTask.Result)("content")("access_token")("bearer").ToString()

                    ' --- 2. GET al contrato firmado

                    ' Llamada a la función (esto es asíncrono, hay que esperar el resultado)
                    Dim agreementTask As Task(Of String) = Get_signed_agreement(access_token, sTaxpayer)
                    agreementTask.Wait()
                    Dim sFile_result As String = agreementTask.Result

                    ' --- 3. PARSEAR EL RESULTADO
                    Dim agreement As JObject = JObject.Parse(sFile_result)

                    ' Each field uses null-conditional access, so a missing node yields Nothing
                    ' and that registry value is skipped, keeping its old contents.
                    Dim signed_at As String = agreement("content")?("created_at")?.ToString()
                    Dim representative As String = agreement("content")?("representative")?("full_name")?.ToString()
                    Dim tax_number As String = agreement("content")?("representative")?("tax_number")?.ToString()
                    Dim document_url As String = agreement("content")?("document_url")?.ToString()

                    ' Guardar la info en la clave de registro de Fiskaly
                    Using keyApp As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        If signed_at IsNot Nothing Then keyApp.SetValue("signed_at", signed_at, RegistryValueKind.String)
                        If representative IsNot Nothing Then keyApp.SetValue("signatory", representative, RegistryValueKind.String)
                        If tax_number IsNot Nothing Then keyApp.SetValue("tax_number", tax_number, RegistryValueKind.String)
                        If document_url IsNot Nothing Then keyApp.SetValue("document_url", document_url, RegistryValueKind.String)
                    End Using

                    ' --- 4. LOG de resultados
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log(" - Acuerdo firmado:", w)
                            Log(" - Fecha firma: " & signed_at, w)
                            Log(" - Firmante: " & representative, w)
                            w.WriteLine(New String("-"c, 50))
                        End Using
                    End If

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Dim strError As String = ex.Message
                            If ex.InnerException IsNot Nothing Then strError &= " | Inner: " & ex.InnerException.Message
                            Log("Error en get_signed_agreement: " & strError, w)
                        End Using
                    End If
                End Try

            ' Downloads the agreement PDF countersigned by the service into the export folder
            ' under a fixed name, replacing any previous download.
            Case "download_signedagreement"
                Try

                    Dim tokenTask As Task(Of String) = Rest_ws.Rest_ws.Fiskaly.Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim authData = JObject.Parse(tokenTask.Result)
                    Dim access_token As String = authData("content")("access_token")("bearer").ToString()


                    ' Descargar el contrato firmado
                    Dim output_file_path As String = Path.Combine(sExport, "fiskaly_agreement_signed_by_fiskaly.pdf")
                    ' The helper's task is waited on directly; any failure surfaces as an
                    ' exception and is logged below.
                    Rest_ws.Rest_ws.Fiskaly.DownloadSignedAgreement(access_token, sTaxpayer, output_file_path).Wait()

                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("Acuerdo definitivo firmado por fiskaly descargado correctamente en: " & output_file_path, w)
                        End Using
                    End If

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Dim strError As String = ex.Message
                            If ex.InnerException IsNot Nothing Then strError &= " " & ex.InnerException.Message
                            Log("Error al descargar el acuerdo firmado: " & strError, w)
                        End Using
                    End If
                End Try
            ' Uploads the signed agreement. It expects "fiskaly_agreement_signed.pdf" in the
            ' export folder, and a missing file raises FileNotFoundException, which is caught and
            ' logged like any other error.
            Case "upload_agreementforsignature"

                Try
                    ' ===============================
                    ' 1. Obtener access_token
                    ' ===============================
                    Dim tokenTask As Task(Of String) = Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim authData = JObject.Parse(tokenTask.Result)
                    Dim access_token As String = authData("content")("access_token")("bearer").ToString()

                    ' ===============================
                    ' 2. Subir el acuerdo firmado
                    ' ===============================
                    Dim signed_file_path As String = Path.Combine(sExport, "fiskaly_agreement_signed.pdf")

                    'inicio = no se explica en el webservice , pero es necesario para simular la firma.
                    If File.Exists(signed_file_path) Then

                        Dim uploadtask As Task(Of JObject) = UploadAgreementForSignature(access_token, sTaxpayer, signed_file_path)
                        uploadtask.Wait()
                        Dim uploadResult As JObject = uploadtask.Result

                        ' validar el estado resultante
                        Dim estadoResultante As String = uploadResult("content")?("state")?.ToString()
                        If boolLog Then
                            Using w As StreamWriter = File.AppendText(slogfile)
                                Log("Acuerdo subido correctamente. Estado: " & estadoResultante, w)
                            End Using
                        End If

                    Else
                        Throw New IO.FileNotFoundException("No se encontró el PDF firmado.", signed_file_path)
                    End If

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Dim strError As String = ex.Message
                            If ex.InnerException IsNot Nothing Then strError &= " " & ex.InnerException.Message
                            Log("An error occurred: " & strError, w)
                        End Using
                    End If
                End Try


            ' Downloads the unsigned agreement into the log folder, unlike
            ' create_unsignedagreement, which saves its PDF in the export folder.
            Case "download_agreement"
                Try
                    'token
                    Dim tokenTask As Task(Of String) = Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim authData = JObject.Parse(tokenTask.Result)
                    Dim access_token As String = authData("content")("access_token")("bearer").ToString()

                    'Descargar el acuerdo no firmado
                    Dim pdf_path As String = Path.Combine(sconfiDir, "fiskaly_agreement.pdf")

                    Dim downloadTask = Download_agreement_pdf(access_token, pdf_path, sTaxpayer)
                    ' Nothing is logged on success; only failures leave a trace in the log.
                    downloadTask.Wait()

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Dim strError As String = ex.Message
                            If ex.InnerException IsNot Nothing Then strError &= " | Inner: " & ex.InnerException.Message
                            Log("Error en download_agreement: " & strError, w)
                        End Using
                    End If
                End Try

            ' Creates the unsigned agreement from the company data in the base registry key and
            ' saves the returned PDF in the export folder.
            Case "create_unsignedagreement"

                Try
                    'token
                    Dim tokenTask As Task(Of String) = Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim authData = JObject.Parse(tokenTask.Result)
                    Dim access_token As String = authData("content")("access_token")("bearer").ToString()

                    'Crear el agreement
                    Dim legal_name As String
                    Dim tax_number As String = ""
                    Dim state As String = ""
                    Dim city As String = ""
                    Dim street As String = ""
                    Dim number As String = ""
                    Dim postal_code As String = ""

                    ' Obtener la información para el agreement DOC
                    Using keyApp_fis As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        tax_number = keyApp_fis.GetValue("Doc_Cif", String.Empty).ToString
                        legal_name = keyApp_fis.GetValue("Doc_LegalName", String.Empty).ToString
                        state = keyApp_fis.GetValue("Doc_Prov", String.Empty).ToString
                        city = keyApp_fis.GetValue("Doc_pob", String.Empty).ToString
                        street = keyApp_fis.GetValue("Doc_Dir", String.Empty).ToString()
                        postal_code = keyApp_fis.GetValue("Doc_Cp", String.Empty).ToString
                    End Using
                    ' The stored street line is split into street and number because the payload
                    ' wants them as separate fields.
                    Dim streetParts = ObjUtil.SepararDireccionYNumero(street)
                    street = streetParts.Item1
                    number = streetParts.Item2

                    ' The country code is fixed to "ES". Values absent from the registry go in as
                    ' empty strings.
                    Dim jsonContent As Net.Http.StringContent = Rest_ws.Rest_ws.Fiskaly.BuildUnsignedAgreement(
                        legal_name, tax_number, state, city, street, postal_code, number, "ES"
                    )
                    Dim pdf_path As String = Path.Combine(sExport, "fiskaly_agreement.pdf")

                    Dim unsignedtask = Create_unsignedagreement_and_save_pdf(access_token, sTaxpayer, jsonContent, pdf_path)
                    unsignedtask.Wait() 'Proceso unsigned control

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Dim strError As String = ex.Message
                            If ex.InnerException IsNot Nothing Then strError &= " " & ex.InnerException.Message
                            Log("An error occurred: " & strError, w)
                        End Using
                    End If
                End Try

            ' Sends an address-only update of the taxpayer, built from the Doc_* registry values
            ' with the street split into name and number.
            Case "update_taxpayer"

                Try
                    'token
                    Dim tokenTask As Task(Of String) = Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim authData = JObject.Parse(tokenTask.Result)
                    Dim access_token As String = authData("content")("access_token")("bearer").ToString()
                    Dim Doc_Prov As String = ""
                    Dim Doc_pob As String = ""
                    Dim Doc_Dir As String = ""
                    Dim Doc_Cp As String = ""
                    Dim Doc_Num_Calle As String = ""


                    Dim updateTaxpayerJson As Net.Http.StringContent
                    Using keyApp_fis As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        Doc_Prov = keyApp_fis.GetValue("Doc_Prov", String.Empty).ToString
                        Doc_pob = keyApp_fis.GetValue("Doc_pob", String.Empty).ToString
                        Doc_Dir = keyApp_fis.GetValue("Doc_Dir", String.Empty).ToString()
                        Doc_Cp = keyApp_fis.GetValue("Doc_Cp", String.Empty).ToString
                    End Using
                    Dim streetParts = ObjUtil.SepararDireccionYNumero(Doc_Dir)
                    Doc_Dir = streetParts.Item1
                    Doc_Num_Calle = streetParts.Item2

                    updateTaxpayerJson = Rest_ws.Rest_ws.Fiskaly.BuildTaxpayerPatchAddressOnly(Doc_Prov, Doc_pob, Doc_Dir, Doc_Cp, Doc_Num_Calle, "ES")
                    ' The reply is read only so the wait completes. Failures arrive as exceptions
                    ' through Wait and are logged below.
                    Dim updateTask = Rest_ws.Rest_ws.Fiskaly.PatchTaxpayerWithContent(access_token, sTaxpayer, updateTaxpayerJson)
                    updateTask.Wait()
                    ' Usa el resultado
                    Dim respuesta As String = updateTask.Result
                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("An error occurred: " & ex.Message & " " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ""), w)
                        End Using
                    End If
                End Try


            ' Creates the taxpayer from five registry values: tax number, legal name, territory,
            ' province and town. The street and postal code read here are not part of this
            ' payload.
            Case "create_taxpayer"

                Try
                    'token
                    Dim tokenTask As Task(Of String) = Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim authData = JObject.Parse(tokenTask.Result)
                    Dim access_token As String = authData("content")("access_token")("bearer").ToString()
                    Dim tax_number As String = ""
                    Dim legal_name As String
                    Dim Doc_Territory As String = ""
                    Dim Doc_Prov As String = ""
                    Dim Doc_pob As String = ""
                    Dim Doc_Dir As String = ""
                    Dim Doc_Cp As String = ""

                    Dim jsonContent As Net.Http.StringContent

                    Using keyApp_fis As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        tax_number = keyApp_fis.GetValue("Doc_Cif", String.Empty).ToString
                        legal_name = keyApp_fis.GetValue("Doc_LegalName", String.Empty).ToString
                        Doc_Territory = keyApp_fis.GetValue("Doc_Territory", String.Empty).ToString
                        Doc_Prov = keyApp_fis.GetValue("Doc_Prov", String.Empty).ToString
                        Doc_pob = keyApp_fis.GetValue("Doc_pob", String.Empty).ToString
                        Doc_Dir = keyApp_fis.GetValue("Doc_Dir", String.Empty).ToString()
                        Doc_Cp = keyApp_fis.GetValue("Doc_Cp", String.Empty).ToString
                    End Using
                    Dim streetParts = ObjUtil.SepararDireccionYNumero(Doc_Dir)
                    Doc_Dir = streetParts.Item1
                    jsonContent = Rest_ws.Rest_ws.Fiskaly.BuildTaxpayerContent_min(tax_number, legal_name, Doc_Territory, Doc_Prov, Doc_pob)

                    ' Llama a taxpayer como si fuera normal
                    Dim taxpayertask As Task(Of String) = Create_taxpayer(access_token, sTaxpayer, jsonContent)
                    ' Waiting surfaces any HTTP failure as an AggregateException, whose inner
                    ' message is appended in the log line below.
                    taxpayertask.Wait()
                    ' Usa el resultado
                    Dim respuesta As String = taxpayertask.Result

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("An error occurred: " & ex.Message & " " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ""), w)
                        End Using
                    End If
                End Try

            ' Reads the taxpayer record and copies legal name, tax number, state, territory and
            ' type into the registry, once in the base key and once in the app's subkey.
            Case "retrieve_taxpayer"

                Try
                    'token
                    Dim tokenTask As Task(Of String) = Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim authData = JObject.Parse(tokenTask.Result)
                    Dim access_token As String = authData("content")("access_token")("bearer").ToString()
                    'Recuperar el agreement 

                    Dim taxpayertask As Task(Of String) = Retrieve_taxpayer_information(access_token, sTaxpayer)
                    taxpayertask.Wait()

                    ' Usa el resultado
                    Dim respuesta As String = taxpayertask.Result

                    ' Parsear el JSON y extraer los campos necesarios
                    Dim jsonRespuesta = JObject.Parse(respuesta)
                    ' These indexers are not null-safe, so a reply missing any of the five nodes
                    ' throws before anything is written to the registry.
                    Dim legal_name As String = jsonRespuesta("content")("issuer")("legal_name").ToString()
                    Dim tax_number As String = jsonRespuesta("content")("issuer")("tax_number").ToString()
                    Dim estado As String = jsonRespuesta("content")("state").ToString()
                    Dim territory As String = jsonRespuesta("content")("territory").ToString()
                    Dim tipo As String = jsonRespuesta("content")("type").ToString()

                    ' Guardar los valores en el registro
                    Using keyApp_fis As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        keyApp_fis.SetValue("Mylegal_name", legal_name, RegistryValueKind.String)
                        keyApp_fis.SetValue("MytaxNumber", tax_number, RegistryValueKind.String)
                        keyApp_fis.SetValue("Mystate", estado, RegistryValueKind.String)
                        keyApp_fis.SetValue("Myterritory", territory, RegistryValueKind.String)
                        keyApp_fis.SetValue("Mytype", tipo, RegistryValueKind.String)
                    End Using
                    ' After this line the variable points at "<base>\<app number>", so the second
                    ' block writes the same five values into the per-app subkey.
                    sRegbaseFiskaly = sRegbaseFiskaly & "\" & sAppN
                    Using keyApp_fis As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        keyApp_fis.SetValue("Mylegal_name", legal_name, RegistryValueKind.String)
                        keyApp_fis.SetValue("MytaxNumber", tax_number, RegistryValueKind.String)
                        keyApp_fis.SetValue("Mystate", estado, RegistryValueKind.String)
                        keyApp_fis.SetValue("Myterritory", territory, RegistryValueKind.String)
                        keyApp_fis.SetValue("Mytype", tipo, RegistryValueKind.String)
                    End Using

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("An error occurred: " & ex.Message & " " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ""), w)
                        End Using
                    End If
                End Try

            ' Registers a new client with a generated id. The id is saved as Api_Cli only after
            ' the create call has returned, so a failed call leaves the registry unchanged.
            Case "create_fiskaly_client"

                Try
                    'token
                    Dim tokenTask As Task(Of String) = Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim authData = JObject.Parse(tokenTask.Result)
                    Dim access_token As String = authData("content")("access_token")("bearer").ToString()

                    Dim client_id As String = Guid.NewGuid().ToString() ' Generar el UUID del cliente

                    'Crear el cliente.
                    Dim ClientTask As Task(Of String) = Create_Client(access_token, client_id, sClient)
                    ' If the create call fails, Wait throws here and the registry writes below
                    ' never run.
                    ClientTask.Wait()

                    ' Save the client_id in the registry
                    Using keyApp_fis As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        keyApp_fis.SetValue("Api_Cli", client_id, RegistryValueKind.String)
                    End Using
                    ' The client id is saved both in the shared key and in the app's subkey; the
                    ' invoice verbs read it from the shared key.
                    sRegbaseFiskaly = sRegbaseFiskaly & "\" & sAppN
                    Using keyApp_fis As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        keyApp_fis.SetValue("Api_Cli", client_id, RegistryValueKind.String)
                    End Using

                    'Usa el resultado
                    Dim respuesta As String = ClientTask.Result

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("An error occurred: " & ex.Message & " " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ""), w)
                        End Using
                    End If
                End Try

            ' Disables the client whose id is stored as Api_Cli in the shared key.
            Case "disable_fiskaly_client"
                Try
                    'token
                    Dim tokenTask As Task(Of String) = Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim authData = JObject.Parse(tokenTask.Result)
                    Dim access_token As String = authData("content")("access_token")("bearer").ToString()

                    Dim sApi_Cli As String
                    Using keyApp As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        sApi_Cli = CStr(keyApp.GetValue("Api_Cli", String.Empty))
                    End Using

                    Dim ClientTask As Task(Of String) = Disable_Client(access_token, sApi_Cli, sClient)
                    ClientTask.Wait()

                    'Usa el resultado
                    Dim respuesta As String = ClientTask.Result

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("An error occurred: " & ex.Message & " " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ""), w)
                        End Using
                    End If
                End Try

            ' Creates a signer. The generated signer id is saved to both keys before the create
            ' call, so if the call fails the stored Api_Sig names a signer that was never created.
            Case "create_fiskaly_signer"

                Try
                    'token
                    Dim tokenTask As Task(Of String) = Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim authData = JObject.Parse(tokenTask.Result)
                    Dim access_token As String = authData("content")("access_token")("bearer").ToString()

                    Dim signer_key_id As String = Guid.NewGuid().ToString() ' Generar el UUID 
                    'Crear el signer.
                    ' Save the signer id in the registry
                    Using keyApp_fis As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        keyApp_fis.SetValue("Api_Sig", signer_key_id, RegistryValueKind.String)
                    End Using
                    sRegbaseFiskaly = sRegbaseFiskaly & "\" & sAppN
                    Using keyApp_fis As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        keyApp_fis.SetValue("Api_Sig", signer_key_id, RegistryValueKind.String)
                    End Using
                    ' The signer is created at U/signers/ with the id saved above.
                    Dim SignerTask As Task(Of String) = Create_signer(access_token, signer_key_id, sSigners)
                    SignerTask.Wait()

                    ' Usa el resultado
                    Dim respuesta As String = SignerTask.Result
                    Dim json = JObject.Parse(respuesta)
                    ' The certificate serial number is read from
                    ' content.certificate.serial_number; a reply without it throws after the
                    ' signer already exists.
                    Dim serialNumberSig As String = json("content")("certificate")("serial_number").ToString()

                    ' Guarda en Registry el numero de serie
                    Using keyApp_fis As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        keyApp_fis.SetValue("serial_number_sig", serialNumberSig, RegistryValueKind.String)
                    End Using

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("An error occurred: " & ex.Message & " " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ""), w)
                        End Using
                    End If
                End Try

            ' Disables the signer whose id is stored as Api_Sig in the shared key.
            Case "disable_fiskaly_signer"

                Try
                    'token
                    Dim tokenTask As Task(Of String) = Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim authData = JObject.Parse(tokenTask.Result)
                    Dim access_token As String = authData("content")("access_token")("bearer").ToString()

                    Dim sApi_Sig As String
                    Using keyApp As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegbaseFiskaly)
                        sApi_Sig = keyApp.GetValue("Api_Sig", String.Empty).ToString
                    End Using

                    Dim SignerTask As Task(Of String) = Disable_signer(access_token, sApi_Sig, sSigners)
                    SignerTask.Wait()

                    'Usa el resultado
                    Dim respuesta As String = SignerTask.Result

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("An error occurred: " & ex.Message & " " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ""), w)
                        End Using
                    End If
                End Try

            ' Reads the software record and copies company legal name, tax number, license, name
            ' and version into the shared registry key under "sof"-prefixed names.
            Case "retrieve_soft"

                Try

                    'token
                    Dim tokenTask As Task(Of String) = Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim authData = JObject.Parse(tokenTask.Result)
                    Dim access_token As String = authData("content")("access_token")("bearer").ToString()

                    'get software
                    Dim taskSofwareInformation As Task(Of String) = Retrieve_software_information(access_token, sUrlstr)
                    taskSofwareInformation.Wait()
                    Dim respuesta As String = taskSofwareInformation.Result

                    ' Parsear el JSON y extraer los campos necesarios
                    Dim jsonRespuesta = JObject.Parse(respuesta)
                    ' Non-null-safe indexers: a reply missing any of these nodes throws before the
                    ' registry is touched, so the old values stay.
                    Dim legal_name As String = jsonRespuesta("content")("company")("legal_name").ToString()
                    Dim tax_number As String = jsonRespuesta("content")("company")("tax_number").ToString()
                    Dim license As String = jsonRespuesta("content")("license").ToString()
                    Dim name As String = jsonRespuesta("content")("name").ToString()
                    Dim version As String = jsonRespuesta("content")("version").ToString()

                    ' Guardar los valores en el registro
                    Using keyApp_fis As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        keyApp_fis.SetValue("soflegal_name", legal_name, RegistryValueKind.String)
                        keyApp_fis.SetValue("softaxNumber", tax_number, RegistryValueKind.String)
                        keyApp_fis.SetValue("soflicense", license, RegistryValueKind.String)
                        keyApp_fis.SetValue("sofname", name, RegistryValueKind.String)
                        keyApp_fis.SetValue("sofversion", version, RegistryValueKind.String)
                    End Using

                Catch ex As Exception
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("An error occurred: " & ex.Message & " " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ""), w)
                        End Using
                    End If
                End Try

            ' Checks the credentials by asking for a token only. Success sets Estado to "Ready";
            ' no other endpoint is called.
            Case "verify_soft"

                Try
                    'token información legal
                    Dim tokenTask As Task(Of String) = Retrieve_access_token(sauth, apikey, apipass)
                    tokenTask.Wait()
                    Dim authData = JObject.Parse(tokenTask.Result)
                    Dim access_token As String = authData("content")("access_token")("bearer").ToString()

                    Using keyApp_fis As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                        keyApp_fis.SetValue("Estado", "Ready", RegistryValueKind.String)
                    End Using

                Catch ex As AggregateException
                    ' Failures from Wait arrive wrapped. A wrapped HttpRequestException whose
                    ' message contains "401" sets Estado to "Unauthorized" and Verifactu to "0";
                    ' any other inner error sets Estado to "Unknown".
                    For Each innerException As Exception In ex.InnerExceptions
                        If TypeOf innerException Is HttpRequestException AndAlso innerException.Message.Contains("401") Then
                            Using keyApp_fis As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                                keyApp_fis.SetValue("Estado", "Unauthorized", RegistryValueKind.String)
                                keyApp_fis.SetValue("Verifactu", "0", RegistryValueKind.String)
                            End Using
                            If boolLog Then
                                Using w As StreamWriter = File.AppendText(slogfile)
                                    Log("Licencia desactivada o token inválido (401 Unauthorized).", w)
                                End Using
                            End If
                        Else
                            Using keyApp_fis As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegbaseFiskaly)
                                keyApp_fis.SetValue("Estado", "Unknown", RegistryValueKind.String)
                            End Using
                            If boolLog Then
                                Using w As StreamWriter = File.AppendText(slogfile)
                                    Log("Error inesperado: " & innerException.Message, w)
                                End Using
                            End If
                        End If
                    Next
                Catch ex As HttpRequestException When ex.Message.Contains("401")
                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Log("Licencia desactivada o token inválido (401 Unauthorized).", w)
                        End Using
                    End If
                Catch ex As Exception

                    If boolLog Then
                        Using w As StreamWriter = File.AppendText(slogfile)
                            Dim strError As String = ex.Message
                            If ex.InnerException IsNot Nothing Then strError &= " | Inner: " & ex.InnerException.Message
                            Log("Error general en verify_soft: " & strError, w)
                        End Using
                    End If
                End Try
        End Select


        ' Closing log line for every verb, including names that matched no case.
        If boolLog Then
            Using w As StreamWriter = File.AppendText(slogfile)
                Log("Fin Respuesta - WS_Call " & sTipo, w)
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Imports prescriptions fetched from the web service. Each one is matched to a local client,
    ''' and an order is either inserted with its product, address, header, colour and tooth rows,
    ''' or, when one already exists for that prescription, updated. The same list is then returned
    ''' as JSON with Orden and estado filled in for the server. Any exception ends the batch and
    ''' returns Nothing.
    ''' </summary>
    Private Function ImportJson(sJson As String, slogfile As String) As String
        Dim json_convertido As String

        Dim sDir As String = My.Application.Info.DirectoryPath & "\Log\"
        ObjUtil.Carpeta_existe(sDir)

        Dim conf As New Xml_File.info.Util.ConfigXml("auxiliary.config")
        ' The configured Cod_Cli value is only a starting value: every item replaces it, either
        ' with the address code or with "no".
        Dim sCod_clre = conf.GetValue("Laboratorio", "Cod_Cli")
        Dim sFecha_mas As String = conf.GetValue("Laboratorio", "Fecha_mas")
        Dim sFecha_E_menos As String = conf.GetValue("Laboratorio", "Fecha_E_menos")
        Dim sOrden_Upd_Basic As String = conf.GetValue("Laboratorio", "Orden_Upd_Basic")
        Dim bAuto_Caja As String = conf.GetValue("Laboratorio", "Auto_Inc_Caja")
        Dim sUpd_Prod As String = conf.GetValue("Laboratorio", "Update_Product")


        Dim sCod_cliente As String = "no"
        Dim sColaborador, sPaciente As String
        Dim snumero_historial, sNumPres As String
        Dim stipo_Guia, sGuia As String

        Dim sColor_cuello As String
        Dim sColor_dentina As String
        Dim sColor_incisal As String
        Dim sColor_base As String
        Dim sColor_technique As String
        ''Datos albarán
        Dim sFecha_entrega As String
        Dim sHora_entrega As String
        ' The category starts as "A" but is overwritten by get_Db_Clientes_DatosConta for each
        ' client that is found.
        Dim sCategoria As String = "A"

        Dim sDir_num_ent As String
        Dim sDir_Cal_ent As String
        Dim sDir_cp_ent As String
        Dim sDir_pob_ent As String
        Dim sDir_Prov_ent As String
        Dim sDir_Serv_ent As String
        Dim sDir_Aux1_ent As String
        Dim sDir_Aux2_ent As String

        Dim sTipos_prod As String
        Dim observ_tot As String

        ' The service code starts as "001" and is only replaced for categories A, B and C, so an
        ' item with another category reuses the previous item's code.
        Dim sCod_Serv As String = "001"
        Dim bokinsert As Boolean = True

        'Datos contables del cliente
        Dim sNifCIF, sIVA, sNombre_fiscal, sDir_Serv, sKm, sKmPiezas, sSucursal, sIRPF As String
        Dim bRecargo_equiv, bIRPF As Boolean
        Dim nDescuento, nVal As Single
        Dim importeLin, nValor2, nValor3 As Double
        Dim sCod_Liv, scent_eti, scent_dec, scent_intruc, sFiscalID, sCod_Centro As String
        Dim snom_prot As String

        Try
            Dim Aux_caja As String

            ' The whole reply is read as a list; invalid JSON throws and the function returns
            ' Nothing without touching the database.
            Dim ldBejson = JsonConvert.DeserializeObject(Of List(Of Prescripcion))(sJson)
            Dim nserv_max As Integer
            For Each Item In (ldBejson)
                ' Per-item fields are reset at the top of each pass, so no value from the previous
                ' prescription leaks into this one.
                sTipos_prod = Nothing
                sColor_technique = "   "
                sColaborador = Nothing
                sPaciente = Nothing
                stipo_Guia = Nothing
                sGuia = Nothing
                sColor_cuello = Nothing
                sColor_dentina = Nothing
                sColor_incisal = Nothing
                sColor_base = Nothing
                observ_tot = Nothing

                sDir_cp_ent = Nothing
                sDir_Prov_ent = Nothing
                sDir_pob_ent = Nothing
                sDir_Cal_ent = Nothing
                sDir_num_ent = Nothing
                sDir_Serv_ent = Nothing
                sDir_Aux1_ent = Nothing
                sDir_Aux2_ent = Nothing

                snumero_historial = Item.ExternalID
                Aux_caja = Item.id
                sNumPres = Item.id
                sCod_cliente = Item.cod_Cliente

                ' A prescription without a client code is filed under "0000".
                If sCod_cliente = Nothing Then
                    sCod_cliente = "0000"
                End If

                ' A code starting with "D" is an address code. For "D125" the remainder "125" is
                ' kept for the address insert later, and the client code is looked up from that
                ' address.
                If Left(sCod_cliente, 1) = "D" Then
                    sCod_clre = Right(sCod_cliente, Len(sCod_cliente) - 1)
                    sCod_cliente = objdata.get_Db_StrField_0(objsql.GetSql_Clientes_Codigo_Direccion(sCod_clre)) ' Buscar centro del cliente
                Else
                    sCod_clre = "no"
                End If

                sColaborador = Item.colaborador

                ' Apostrophes become acute accents because the values are spliced into SQL text by
                ' objsql, where a bare quote would end the string literal.
                sPaciente = Item.paciente.Replace("'", "´")
                sFecha_entrega = Item.fecha_Entrega.ToShortDateString
                sHora_entrega = Item.fecha_Entrega.ToLongTimeString
                stipo_Guia = Item.Prueba 'guia mod
                sGuia = Item.guia

                ' The observations open with a stamp of the import time as day / month / year -
                ' hour : minute, without zero padding, followed by the remote observations.
                observ_tot = "" & vbCrLf & " -.-.- Comentarios - " & DateTime.Today.Day.ToString & " / " & DateTime.Today.Month.ToString & " / " & DateTime.Now.Year.ToString & " - " & DateTime.Now.Hour.ToString & " : " & DateTime.Now.Minute.ToString & " -.-.- "
                observ_tot &= vbCrLf
                observ_tot &= Item.observaciones

                sColor_cuello = Item.color_cuello
                sColor_dentina = Item.color_dentina
                sColor_incisal = Item.color_incisal
                ' The base colour is taken from the neck colour field.
                sColor_base = Item.color_cuello

                observ_tot = observ_tot.Replace("'", "´")

                ' Product types are joined as "A / B / ". The SQL later drops the slashes, giving
                ' "A  B  ". With no lines the text is "No seleccionado".
                If Item.Lineas.Length > 0 Then
                    For Each Itlin In Item.Lineas
                        sTipos_prod &= Itlin.tipo_protesis & " / "
                    Next
                Else
                    sTipos_prod &= "No seleccionado"
                End If

                sColor_technique = sColor_technique.Replace("'", "´")

                ' Fills the delivery address fields by reference from the client header; they are
                ' later used for the order's address row.
                objdata.get_Db_Clientes_Cabecera(sCod_cliente, sDir_cp_ent, sDir_Prov_ent, sDir_pob_ent, sDir_Cal_ent, sDir_num_ent, sDir_Serv_ent, sDir_Aux1_ent, sDir_Aux2_ent) 'searchdirec
                ' Loads the client's fiscal data and category. When the client is not found the
                ' item is skipped: nothing is written and the JSON entry comes back unchanged.
                If objdata.get_Db_Clientes_DatosConta(sCod_cliente, sDir_Cal_ent, sNifCIF, sIVA, sNombre_fiscal, bRecargo_equiv, nDescuento, sCategoria, sDir_Serv, nVal, importeLin, sKm, sKmPiezas, sSucursal, bIRPF, sIRPF, nValor2, nValor3,
                                 sCod_Liv, scent_eti, scent_dec, scent_intruc, sFiscalID, sCod_Centro) Then 'datosfiscales
                    ' The category picks which of the client's centre codes becomes the service
                    ' code.
                    Select Case sCategoria
                        Case "A"
                            sCod_Serv = sCod_Liv
                        Case "B"
                            sCod_Serv = scent_eti
                        Case "C"
                            sCod_Serv = scent_dec
                    End Select

                    ' Next order number for the category, read from the counter query; the counter
                    ' update is built from the same number further down.
                    nserv_max = objdata.get_NumOrden(objsql.GetSQL_Orden_MaxId(sCategoria))
                    bokinsert = True
                Else
                    bokinsert = False
                End If

                ' A zero order number counts as Nothing here, so an item whose counter lookup gave
                ' 0 is skipped.
                If bokinsert AndAlso nserv_max <> Nothing Then

                    Dim sFecha_actual As Date = Now.Date
                    observ_tot &= vbCrLf
                    ' When Fecha_mas is true the order is dated tomorrow instead of today.
                    If sFecha_mas Then sFecha_actual = DateAdd(DateInterval.Day, 1, sFecha_actual)

                    ' When Fecha_E_menos is true an internal delivery date one day earlier is
                    ' noted, and only if the remote date parses; otherwise the remote delivery
                    ' date is noted as given.
                    If sFecha_E_menos Then
                        If IsDate(sFecha_entrega) Then
                            Dim dtAux As Date = sFecha_entrega
                            dtAux = DateAdd(DateInterval.Day, -1, dtAux)

                            observ_tot &= " --- Fecha Entrega Interna " + dtAux.ToString + " - > " & stipo_Guia.ToString & vbCrLf
                            observ_tot &= vbCrLf
                        End If
                    Else
                        observ_tot &= " --- Fecha Entrega " + sFecha_entrega.ToString + " - > " & stipo_Guia.ToString & vbCrLf
                        observ_tot &= vbCrLf
                    End If


                    Dim sql_Update_NumOrden, sCod_Centro_Cli, sql_Insert_orden As String

                    ' The counter update is run together with the order insert by
                    ' DoInsert_Orden_Principal, so the number used and the stored counter move as
                    ' one step.
                    sql_Update_NumOrden = objsql.UpdateSql_NumOrden(sCategoria, nserv_max)

                    If snom_prot <> 0 Then
                        snom_prot = 1
                    End If


                    sCod_Centro_Cli = objdata.get_Db_StrField_0(objsql.GetSql_Clientes_Centro(sCod_cliente))
                    sql_Insert_orden = objsql.GetSql_Orden_Insert(CStr(nserv_max), CStr(sFecha_actual), sCategoria, sCod_cliente, sDir_Cal_ent, sDir_Serv, Nothing, sPaciente, sNifCIF, sNombre_fiscal, 0, 0, sIVA, nVal, importeLin, 0, 0, bRecargo_equiv, 0, 11, 0, 0, 0, 0, 0, sKm, sKmPiezas, sIRPF, sCod_Serv, sFecha_entrega, False, sNumPres, sTipos_prod.Replace("/", ""), sColaborador, sNumPres, Nothing, sNumPres, CInt(snom_prot), snumero_historial, sCod_Centro_Cli, sHora_entrega)

                    observ_tot &= " * " + sTipos_prod + " - "
                    observ_tot &= vbCrLf
                    observ_tot &= "   "
                    observ_tot &= " * Color   "
                    observ_tot &= "   "
                    observ_tot &= sGuia & " " & sColor_base & " / Cuello : " + sColor_cuello + " / Dentina : " + sColor_dentina + " / Incisal : " + sColor_incisal
                    observ_tot &= "   "
                    observ_tot &= vbCrLf
                    observ_tot &= sColor_technique

                    ' The prescription number decides the path: unknown means insert a new order,
                    ' known means update the existing one.
                    If objdata.get_Db_StrField_Exist(objsql.GetSql_Existe_Prescripcion(sNumPres)) = False Then
                        'on line ws
                        objdata.DoInsert_Orden_Principal(sql_Update_NumOrden, sql_Insert_orden)
                        ' The existence check is repeated after the insert, so the product,
                        ' address, header, colour and tooth rows are only added when the main
                        ' order row really exists.
                        If objdata.get_Db_StrField_Exist(objsql.GetSql_Existe_Prescripcion(sNumPres)) Then
                            ' Product lines are copied only when Update_Product is true; each
                            ' becomes one row with product code, quantity and affected teeth.
                            If sUpd_Prod Then
                                If Item.Lineas.Length > 0 Then
                                    Dim sname, spiezaAfect As String
                                    Dim prod_sql As String
                                    Dim nqty As Integer
                                    For Each Itlin In Item.Lineas
                                        nqty = Itlin.cantidad
                                        sname = Itlin.cod_tipo_protesis
                                        spiezaAfect = Itlin.piezasAfectadas
                                        prod_sql = objsql.GetSql_Orden_Insert_Productos(nserv_max, sname, nqty, spiezaAfect)
                                        objdata.DoInsert(prod_sql)

                                    Next
                                End If
                            End If


                            ' Tooth flags are combined over all tooth entries: a tooth is marked
                            ' when any entry marks it, and is never unmarked.
                            Dim piezas As New Pieza

                            For Each jsoPiez In Item.piezas
                                If jsoPiez.p11 Then piezas.p11 = True
                                If jsoPiez.p12 Then piezas.p12 = True
                                If jsoPiez.p13 Then piezas.p13 = True
                                If jsoPiez.p14 Then piezas.p14 = True
                                If jsoPiez.p15 Then piezas.p15 = True
                                If jsoPiez.p16 Then piezas.p16 = True
                                If jsoPiez.p17 Then piezas.p17 = True
                                If jsoPiez.p18 Then piezas.p18 = True
                                If jsoPiez.p21 Then piezas.p21 = True
                                If jsoPiez.p22 Then piezas.p22 = True
                                If jsoPiez.p23 Then piezas.p23 = True
                                If jsoPiez.p24 Then piezas.p24 = True
                                If jsoPiez.p25 Then piezas.p25 = True
                                If jsoPiez.p26 Then piezas.p26 = True
                                If jsoPiez.p27 Then piezas.p27 = True
                                If jsoPiez.p28 Then piezas.p28 = True
                                If jsoPiez.p31 Then piezas.p31 = True
                                If jsoPiez.p32 Then piezas.p32 = True
                                If jsoPiez.p33 Then piezas.p33 = True
                                If jsoPiez.p34 Then piezas.p34 = True
                                If jsoPiez.p35 Then piezas.p35 = True
                                If jsoPiez.p36 Then piezas.p36 = True
                                If jsoPiez.p37 Then piezas.p37 = True
                                If jsoPiez.p38 Then piezas.p38 = True
                                If jsoPiez.p41 Then piezas.p41 = True
                                If jsoPiez.p42 Then piezas.p42 = True
                                If jsoPiez.p43 Then piezas.p43 = True
                                If jsoPiez.p44 Then piezas.p44 = True
                                If jsoPiez.p45 Then piezas.p45 = True
                                If jsoPiez.p46 Then piezas.p46 = True
                                If jsoPiez.p47 Then piezas.p47 = True
                                If jsoPiez.p48 Then piezas.p48 = True
                            Next
                            Dim sql_insert_direc As String

                            ' With an address code the address row is keyed by that code;
                            ' otherwise by "@" followed by the client code.
                            If sCod_clre <> "no" Then
                                objdata.get_Db_Clientes_Direccion(sCod_clre, sDir_cp_ent, sDir_Prov_ent, sDir_pob_ent, sDir_Cal_ent, sDir_num_ent, sDir_Serv_ent, sDir_Aux1_ent, sDir_Aux2_ent)
                                sql_insert_direc = objsql.GetSql_Orden_Insert_Direccion(sCod_clre, nserv_max, sDir_Prov_ent, sDir_pob_ent, sDir_Cal_ent, sDir_num_ent, sDir_Serv_ent, sDir_Aux1_ent, sDir_Aux2_ent, sDir_cp_ent)
                            Else
                                sql_insert_direc = objsql.GetSql_Orden_Insert_Direccion("@" & sCod_cliente, nserv_max, sDir_Prov_ent, sDir_pob_ent, sDir_Cal_ent, sDir_num_ent, sDir_Serv_ent, sDir_Aux1_ent, sDir_Aux2_ent, sDir_cp_ent)
                            End If
                            objdata.DoInsert(sql_insert_direc)


                            Dim Coleccion_coment As String = Nothing
                            'cabecera
                            Dim sql_Insert_cab As String
                            sql_Insert_cab = objsql.GetSql_Orden_Cabecera_Insert(nserv_max, observ_tot, Coleccion_coment)
                            objdata.DoInsert(sql_Insert_cab)
                            'color
                            Dim sql_insert_Color, sql_Insert_Pzas As String
                            sql_insert_Color = objsql.GetSql_Orden_Color_Base_Insert(nserv_max, sGuia, sColor_base, sColor_incisal, sColor_dentina, sColor_cuello)
                            objdata.DoInsert(sql_insert_Color)

                            sql_Insert_Pzas = objsql.GetSql_Pzas_Insert(nserv_max, piezas.p11, piezas.p12, piezas.p13, piezas.p14, piezas.p15, piezas.p16, piezas.p17, piezas.p18, piezas.p21, piezas.p22, piezas.p23, piezas.p24, piezas.p25, piezas.p26, piezas.p27, piezas.p28, piezas.p31, piezas.p32, piezas.p33, piezas.p34, piezas.p35, piezas.p36, piezas.p37, piezas.p38, piezas.p41, piezas.p42, piezas.p43, piezas.p44, piezas.p45, piezas.p46, piezas.p47, piezas.p48)
                            objdata.DoInsert(sql_Insert_Pzas)

                            ' These two fields are what the server sees in the list posted back:
                            ' the local order number and the state "proceso".
                            Item.Orden = nserv_max.ToString
                            Item.estado = "proceso"
                        End If
                    Else

                        'update orden

                        Dim Aux_num_control, Aux_Caja_num, sql_update, sql_update_base, sql_update_cab As String
                        Dim sql_Insert_cab_coment_add As String

                        ' For an existing order the order number, control number and box number
                        ' are looked up by prescription; each lookup gives "error" when nothing
                        ' matches.
                        Aux_Caja_num = objdata.get_Db_StrField_0(objsql.GetSql_Orden_NumeroByPrescrip(sNumPres))
                        Aux_num_control = objdata.get_Db_StrField_0(objsql.GetSql_Orden_NumeroControlByPrescrip(Aux_Caja_num))
                        Aux_caja = objdata.get_Db_StrField_0(objsql.GetSql_Orden_NumeroCajaByPrescrip(Aux_Caja_num))

                        ' A missing box number is treated as "0" so the increment below can still
                        ' apply.
                        If Aux_caja = Nothing Then
                            Aux_caja = "0"
                        End If

                        ' When Auto_Inc_Caja is 1 the box number is raised by one, so box "4"
                        ' becomes 5.
                        If bAuto_Caja = 1 AndAlso IsNumeric(Aux_caja) Then
                            Aux_caja = CDbl(Aux_caja) + 1
                        End If

                        sql_Insert_cab_coment_add = Nothing


                        ' With Orden_Upd_Basic = 0 the order is set to "Prescripción Prueba" with
                        ' control and box "0", and the header gets the new observations. Otherwise
                        ' the state is "0", control and box keep their looked-up values, and the
                        ' header update stays Nothing.
                        If sOrden_Upd_Basic = 0 Then 'fecha modif
                            sql_update = objsql.GetSql_Orden_Update_estado(Aux_Caja_num, "Prescripción Prueba", sTipos_prod.Replace("/", ""), sColaborador, sFecha_actual, sFecha_entrega, "0", "0")
                        Else
                            sql_update = objsql.GetSql_Orden_Update_estado(Aux_Caja_num, "0", sTipos_prod.Replace("/", ""), sColaborador, sFecha_actual, sFecha_entrega, Aux_num_control, Aux_caja)
                        End If

                        observ_tot = vbCrLf & observ_tot

                        If sOrden_Upd_Basic = 0 Then 'fecha modif
                            sql_update_cab = objsql.GetSql_Orden_Cabecera_Update(Aux_Caja_num, observ_tot, sql_Insert_cab_coment_add)
                        End If

                        sql_update_base = objsql.GetSql_Orden_BaseColor_Update(Aux_Caja_num, sGuia, sColor_base, sColor_incisal, sColor_dentina, sColor_cuello)
                        Item.Orden = Aux_Caja_num.ToString
                        Item.estado = "proceso"

                        ' The update runs only when the order lookup found a row. The JSON item is
                        ' marked "proceso" before this check either way.
                        If Aux_Caja_num <> "error" Then
                            objdata.DoUpdate_Orden(sql_update, sql_update_cab, sql_update_base)
                        End If

                    End If
                End If

            Next
            ' The list, now carrying Orden and estado for each handled item, is the body WS_Call
            ' posts back.
            json_convertido = JsonConvert.SerializeObject(ldBejson)

        Catch ex As Exception
            Using w As StreamWriter = File.AppendText(sDir & CStr(DateTime.Now.Day) & "_" & DateTime.Now.Month & "_" & DateTime.Now.Year & ".txt")
                Log("Error - ImportJson ", w)
            End Using
        End Try
        Return json_convertido
    End Function

    ''' <summary>
    ''' Same import flow as ImportJson, for orders from the Daltarel source. The order id serves as
    ''' history and prescription number, colours and product come from the lines, the delivery date
    ''' comes from line annotations, the text is upper-cased, and teeth are parsed from text lists.
    ''' Results return in orden_magic and estado.
    ''' </summary>
    Private Function ImportJson_daltarel(sJson As String, slogfile As String) As String
        Dim json_convertido As String

        Dim sDir As String = My.Application.Info.DirectoryPath & "\Log\"
        ObjUtil.Carpeta_existe(sDir)

        Dim conf As New Xml_File.info.Util.ConfigXml("auxiliary.config")
        Dim sCod_clre = conf.GetValue("Laboratorio", "Cod_Cli")
        Dim sFecha_mas As String = conf.GetValue("Laboratorio", "Fecha_mas")
        Dim sFecha_E_menos As String = conf.GetValue("Laboratorio", "Fecha_E_menos")
        Dim sOrden_Upd_Basic As String = conf.GetValue("Laboratorio", "Orden_Upd_Basic")
        Dim bAuto_Caja As String = conf.GetValue("Laboratorio", "Auto_Inc_Caja")
        Dim sUpd_Prod As String = conf.GetValue("Laboratorio", "Update_Product")


        Dim sCod_cliente As String = "no"
        Dim sColaborador, sPaciente As String
        Dim snumero_historial, sNumPres As String
        Dim stipo_Guia As String

        Dim sColor_muñon As String
        Dim sColor_dentina As String
        Dim sColor_incisal As String
        Dim sColor_base As String
        Dim sColor_technique As String
        ''Datos albarán
        Dim sFecha_entrega As String
        Dim sestado As String
        Dim sCategoria As String = "A"

        Dim sDir_num_ent As String
        Dim sDir_Cal_ent As String
        Dim sDir_cp_ent As String
        Dim sDir_pob_ent As String
        Dim sDir_Prov_ent As String
        Dim sDir_Serv_ent As String
        Dim sDir_Aux1_ent As String
        Dim sDir_Aux2_ent As String

        Dim sTipos_prod As String
        Dim observ_tot As String

        Dim sCod_Serv As String = "001"
        Dim bokinsert As Boolean = True

        'Datos contables del cliente
        Dim sNifCIF, sIVA, sNombre_fiscal, sDir_Serv, sKm, sKmPiezas, sSucursal, sIRPF As String
        Dim bRecargo_equiv, bIRPF As Boolean
        Dim nDescuento, nVal As Single
        Dim importeLin, nValor2, nValor3 As Double
        Dim sCod_Liv, scent_eti, scent_dec, scent_intruc, sFiscalID, sCod_Centro As String
        Dim snom_prot As String

        Try
            Dim Aux_caja As String
            Dim sAnotacion As String = Nothing
            Dim pieza_det As String = Nothing

            ' The reply must deserialise as a list of Ord_daltarel; otherwise the Catch logs and
            ' Nothing is returned.
            Dim ldBejson = JsonConvert.DeserializeObject(Of List(Of Ord_daltarel))(sJson)
            Dim nserv_max As Integer
            For Each Item In (ldBejson)

                sTipos_prod = Nothing
                pieza_det = Nothing
                sFecha_entrega = Nothing
                sColor_technique = "   "
                sColaborador = Nothing
                sPaciente = Nothing
                sestado = Nothing
                stipo_Guia = Nothing
                sColor_muñon = Nothing
                sColor_dentina = Nothing
                sColor_incisal = Nothing
                sColor_base = Nothing
                observ_tot = Nothing

                sDir_cp_ent = Nothing
                sDir_Prov_ent = Nothing
                sDir_pob_ent = Nothing
                sDir_Cal_ent = Nothing
                sDir_num_ent = Nothing
                sDir_Serv_ent = Nothing
                sDir_Aux1_ent = Nothing
                sDir_Aux2_ent = Nothing

                ' The remote id fills the history number, the box seed and the prescription number
                ' alike, so existence checks below use it.
                snumero_historial = Item.id
                Aux_caja = Item.id
                sNumPres = Item.id
                sCod_cliente = Item.cod_cliente_magiclab

                If sCod_cliente = Nothing Then
                    sCod_cliente = "0000"
                End If

                If Left(sCod_cliente, 1) = "D" Then
                    sCod_clre = Right(sCod_cliente, Len(sCod_cliente) - 1)
                    sCod_cliente = objdata.get_Db_StrField_0(objsql.GetSql_Clientes_Codigo_Direccion(sCod_clre)) ' Buscar centro del cliente
                Else
                    sCod_clre = "no"
                End If

                sColaborador = Item.Doctor

                ' The history number is stored in the patient field, with apostrophes replaced for
                ' the SQL text.
                sPaciente = Item.numero_historial.Replace("'", "´")
                sestado = Item.estado

                observ_tot = "" & vbCrLf & " -.-.- Comentarios - " & DateTime.Today.Day.ToString & " / " & DateTime.Today.Month.ToString & " / " & DateTime.Now.Year.ToString & " - " & DateTime.Now.Hour.ToString & " : " & DateTime.Now.Minute.ToString & " -.-.- "
                observ_tot &= vbCrLf
                ' The observations record impression type, scanner, patient gender and age, and
                ' the remote state in one line.
                observ_tot = observ_tot & Item.tipo_impresion & " Esacner: " & Item.escaner & " Genero / Edad: " & Item.generopaciente & "/" & Item.edad & " Estado: " & Item.estado
                observ_tot = observ_tot.Replace("'", "´")
                If Item.Lineas.Length > 0 Then

                    ' Each line overwrites guide, colours and product, so the last line's values
                    ' win. Tooth details accumulate over all lines.
                    For Each Itlin In Item.Lineas
                        stipo_Guia = Itlin.tipoguia
                        sColor_muñon = Itlin.color_munon
                        sColor_dentina = Itlin.color
                        sColor_incisal = Itlin.color
                        sColor_base = Itlin.color
                        sTipos_prod = Itlin.nombre_producto
                        sTipos_prod &= " " & Itlin.piezas


                        pieza_det &= vbCrLf & " " & Itlin.piezas_detalle
                        sAnotacion = Nothing

                        ' Only the first annotation of each line is read. The delivery date and
                        ' note that survive are those of the last line that has annotations.
                        If Itlin.anotaciones.Length > 0 Then
                            sAnotacion = " - " & Itlin.anotaciones.First.fase & " - Fecha Entrega : " & Itlin.anotaciones.First.fecha_entrega
                            sAnotacion &= vbCrLf
                            sAnotacion &= Itlin.anotaciones.First.mensaje
                            sAnotacion &= "   "
                            sFecha_entrega = Itlin.anotaciones.First.fecha_entrega
                            sAnotacion &= vbCrLf
                            sAnotacion = sAnotacion.ToUpper
                        End If
                    Next

                    ' The product summary and tooth details go in front of the stamped
                    ' observations, and the whole text is upper-cased and trimmed.
                    observ_tot = " * " & sTipos_prod & " -    " & pieza_det & "   " & observ_tot
                    observ_tot &= vbCrLf
                    observ_tot &= sAnotacion
                    observ_tot = observ_tot.ToUpper.Trim
                Else
                    sTipos_prod &= "No seleccionado"
                End If

                sColor_technique = sColor_technique.Replace("'", "´")

                objdata.get_Db_Clientes_Cabecera(sCod_cliente, sDir_cp_ent, sDir_Prov_ent, sDir_pob_ent, sDir_Cal_ent, sDir_num_ent, sDir_Serv_ent, sDir_Aux1_ent, sDir_Aux2_ent) 'search direct
                If objdata.get_Db_Clientes_DatosConta(sCod_cliente, sDir_Cal_ent, sNifCIF, sIVA, sNombre_fiscal, bRecargo_equiv, nDescuento, sCategoria, sDir_Serv, nVal, importeLin, sKm, sKmPiezas, sSucursal, bIRPF, sIRPF, nValor2, nValor3,
                                 sCod_Liv, scent_eti, scent_dec, scent_intruc, sFiscalID, sCod_Centro) Then 'datosfiscales
                    Select Case sCategoria
                        Case "A"
                            sCod_Serv = sCod_Liv
                        Case "B"
                            sCod_Serv = scent_eti
                        Case "C"
                            sCod_Serv = scent_dec
                    End Select

                    nserv_max = objdata.get_NumOrden(objsql.GetSQL_Orden_MaxId(sCategoria))
                    bokinsert = True
                Else
                    bokinsert = False
                End If

                If bokinsert AndAlso nserv_max <> Nothing Then

                    Dim sFecha_actual As Date = Now.Date
                    observ_tot &= vbCrLf
                    If sFecha_mas Then sFecha_actual = DateAdd(DateInterval.Day, 1, sFecha_actual)

                    ' The delivery date can still be Nothing here when no line had annotations;
                    ' IsDate then fails and no internal date is noted.
                    If sFecha_E_menos Then
                        If IsDate(sFecha_entrega) Then
                            Dim dtAux As Date = sFecha_entrega
                            dtAux = DateAdd(DateInterval.Day, -1, dtAux)

                            observ_tot &= " --- Fecha Entrega Interna " + dtAux.ToString + " - > " & sestado.ToString & vbCrLf
                            observ_tot &= vbCrLf
                        End If
                    Else
                        observ_tot &= vbCrLf
                        ' Without Fecha_E_menos the remote state is noted instead of a delivery
                        ' date.
                        observ_tot &= " --- Estado  - > " & sestado.ToString & vbCrLf
                        observ_tot &= vbCrLf
                    End If


                    Dim sql_Update_NumOrden, sCod_Centro_Cli, sql_Insert_orden As String

                    sql_Update_NumOrden = objsql.UpdateSql_NumOrden(sCategoria, nserv_max)

                    If snom_prot <> 0 Then
                        snom_prot = 1
                    End If

                    sCod_Centro_Cli = objdata.get_Db_StrField_0(objsql.GetSql_Clientes_Centro(sCod_cliente))
                    ' The delivery time is passed as Nothing; the Daltarel data carries only a
                    ' date from the annotations.
                    sql_Insert_orden = objsql.GetSql_Orden_Insert(CStr(nserv_max), CStr(sFecha_actual), sCategoria, sCod_cliente, sDir_Cal_ent, sDir_Serv, Nothing, sPaciente, sNifCIF, sNombre_fiscal, 0, 0, sIVA, nVal, importeLin, 0, 0, bRecargo_equiv, 0, 11, 0, 0, 0, 0, 0, sKm, sKmPiezas, sIRPF, sCod_Serv, sFecha_entrega, False, sNumPres, sTipos_prod.Replace("/", ""), sColaborador, sNumPres, Nothing, sNumPres, CInt(snom_prot), snumero_historial, sCod_Centro_Cli, Nothing)
                    observ_tot &= vbCrLf
                    observ_tot &= "   "
                    observ_tot &= " * Color   "
                    observ_tot &= "   "
                    observ_tot &= stipo_Guia & " " & sColor_base & " / Muñón : " + sColor_muñon + " / Dentina : " + sColor_dentina + " / Incisal : " + sColor_incisal
                    observ_tot &= "   "
                    observ_tot &= vbCrLf
                    observ_tot &= sColor_technique

                    observ_tot = observ_tot.ToUpper.Trim

                    ' Existence is checked by the remote id, which is also stored as the
                    ' prescription number in the insert above.
                    If objdata.get_Db_StrField_Exist(objsql.GetSql_Existe_Prescripcion(snumero_historial)) = False Then
                        'on line ws
                        objdata.DoInsert_Orden_Principal(sql_Update_NumOrden, sql_Insert_orden)
                        If objdata.get_Db_StrField_Exist(objsql.GetSql_Existe_Prescripcion(snumero_historial)) Then
                            If sUpd_Prod Then
                                If Item.Lineas.Length > 0 Then
                                    Dim sname, spiezaAfect As String
                                    Dim prod_sql As String
                                    Dim nqty As Integer
                                    For Each Itlin In Item.Lineas
                                        nqty = Itlin.cantidad
                                        ' Product rows use the source's product code and its tooth
                                        ' text as the affected teeth.
                                        sname = Itlin.cod_producto_magiclab
                                        spiezaAfect = Itlin.piezas
                                        prod_sql = objsql.GetSql_Orden_Insert_Productos(nserv_max, sname, nqty, spiezaAfect)
                                        objdata.DoInsert(prod_sql)

                                    Next
                                End If
                            End If


                            Dim piezas As New Pieza

                            ' Length is used as a Boolean, so any nonzero line count enters the
                            ' loop.
                            If Item.Lineas.Length Then
                                For Each jsoPiez In Item.Lineas
                                    ' A whole-arch keyword is replaced by the list of that arch's
                                    ' teeth before matching, and the line item itself is changed,
                                    ' so the replaced text also appears in the JSON returned to
                                    ' the server.
                                    If jsoPiez.piezas.Contains("Superior") Then
                                        jsoPiez.piezas = "11,12,13,14,15,16,17,21,22,23,24.25.26.27"
                                    End If

                                    If jsoPiez.piezas.Contains("Inferior") Then
                                        jsoPiez.piezas = "31,32,33,34,35,36,37,41,42,43,44,45,46,47"
                                    End If

                                    ' The number is converted to text and matched as a substring
                                    ' of the tooth list, so "11,21" marks teeth 11 and 21.
                                    If jsoPiez.piezas.Contains(11) Then piezas.p11 = True
                                    If jsoPiez.piezas.Contains(12) Then piezas.p12 = True
                                    If jsoPiez.piezas.Contains(13) Then piezas.p13 = True
                                    If jsoPiez.piezas.Contains(14) Then piezas.p14 = True
                                    If jsoPiez.piezas.Contains(15) Then piezas.p15 = True
                                    If jsoPiez.piezas.Contains(16) Then piezas.p16 = True
                                    If jsoPiez.piezas.Contains(17) Then piezas.p17 = True
                                    If jsoPiez.piezas.Contains(18) Then piezas.p18 = True
                                    If jsoPiez.piezas.Contains(21) Then piezas.p21 = True
                                    If jsoPiez.piezas.Contains(22) Then piezas.p22 = True
                                    If jsoPiez.piezas.Contains(23) Then piezas.p23 = True
                                    If jsoPiez.piezas.Contains(24) Then piezas.p24 = True
                                    If jsoPiez.piezas.Contains(25) Then piezas.p25 = True
                                    If jsoPiez.piezas.Contains(26) Then piezas.p26 = True
                                    If jsoPiez.piezas.Contains(27) Then piezas.p27 = True
                                    If jsoPiez.piezas.Contains(28) Then piezas.p28 = True
                                    If jsoPiez.piezas.Contains(31) Then piezas.p31 = True
                                    If jsoPiez.piezas.Contains(32) Then piezas.p32 = True
                                    If jsoPiez.piezas.Contains(33) Then piezas.p33 = True
                                    If jsoPiez.piezas.Contains(34) Then piezas.p34 = True
                                    If jsoPiez.piezas.Contains(35) Then piezas.p35 = True
                                    If jsoPiez.piezas.Contains(36) Then piezas.p36 = True
                                    If jsoPiez.piezas.Contains(37) Then piezas.p37 = True
                                    If jsoPiez.piezas.Contains(38) Then piezas.p38 = True
                                    If jsoPiez.piezas.Contains(41) Then piezas.p41 = True
                                    If jsoPiez.piezas.Contains(42) Then piezas.p42 = True
                                    If jsoPiez.piezas.Contains(43) Then piezas.p43 = True
                                    If jsoPiez.piezas.Contains(44) Then piezas.p44 = True
                                    If jsoPiez.piezas.Contains(45) Then piezas.p45 = True
                                    If jsoPiez.piezas.Contains(46) Then piezas.p46 = True
                                    If jsoPiez.piezas.Contains(47) Then piezas.p47 = True
                                    If jsoPiez.piezas.Contains(48) Then piezas.p48 = True
                                Next
                            End If


                            Dim sql_insert_direc As String

                            If sCod_clre <> "no" Then
                                objdata.get_Db_Clientes_Direccion(sCod_clre, sDir_cp_ent, sDir_Prov_ent, sDir_pob_ent, sDir_Cal_ent, sDir_num_ent, sDir_Serv_ent, sDir_Aux1_ent, sDir_Aux2_ent)
                                sql_insert_direc = objsql.GetSql_Orden_Insert_Direccion(sCod_clre, nserv_max, sDir_Prov_ent, sDir_pob_ent, sDir_Cal_ent, sDir_num_ent, sDir_Serv_ent, sDir_Aux1_ent, sDir_Aux2_ent, sDir_cp_ent)
                            Else
                                sql_insert_direc = objsql.GetSql_Orden_Insert_Direccion("@" & sCod_cliente, nserv_max, sDir_Prov_ent, sDir_pob_ent, sDir_Cal_ent, sDir_num_ent, sDir_Serv_ent, sDir_Aux1_ent, sDir_Aux2_ent, sDir_cp_ent)
                            End If
                            objdata.DoInsert(sql_insert_direc)


                            Dim Coleccion_coment As String = Nothing
                            'cabecera
                            Dim sql_Insert_cab As String
                            sql_Insert_cab = objsql.GetSql_Orden_Cabecera_Insert(nserv_max, observ_tot, Coleccion_coment)
                            objdata.DoInsert(sql_Insert_cab)
                            'color
                            Dim sql_insert_Color, sql_Insert_Pzas As String
                            sql_insert_Color = objsql.GetSql_Orden_Color_Base_Insert(nserv_max, stipo_Guia, sColor_base, sColor_incisal, sColor_dentina, sColor_muñon)
                            objdata.DoInsert(sql_insert_Color)

                            sql_Insert_Pzas = objsql.GetSql_Pzas_Insert(nserv_max, piezas.p11, piezas.p12, piezas.p13, piezas.p14, piezas.p15, piezas.p16, piezas.p17, piezas.p18, piezas.p21, piezas.p22, piezas.p23, piezas.p24, piezas.p25, piezas.p26, piezas.p27, piezas.p28, piezas.p31, piezas.p32, piezas.p33, piezas.p34, piezas.p35, piezas.p36, piezas.p37, piezas.p38, piezas.p41, piezas.p42, piezas.p43, piezas.p44, piezas.p45, piezas.p46, piezas.p47, piezas.p48) 'Pzaas Sql In
                            objdata.DoInsert(sql_Insert_Pzas)

                            ' Result fields for the server: the local order number and the state
                            ' "proceso".
                            Item.orden_magic = nserv_max.ToString 'orden_magic
                            Item.estado = "proceso"
                        End If
                    Else

                        'update orden

                        Dim Aux_num_control, Aux_Caja_num, sql_update, sql_update_base, sql_update_cab As String
                        Dim sql_Insert_cab_coment_add As String

                        ' Looks up the existing order by the remote id, then its control and box
                        ' numbers, as in ImportJson.
                        Aux_Caja_num = objdata.get_Db_StrField_0(objsql.GetSql_Orden_NumeroByPrescrip(snumero_historial))
                        Aux_num_control = objdata.get_Db_StrField_0(objsql.GetSql_Orden_NumeroControlByPrescrip(Aux_Caja_num))
                        Aux_caja = objdata.get_Db_StrField_0(objsql.GetSql_Orden_NumeroCajaByPrescrip(Aux_Caja_num))

                        If Aux_caja = Nothing Then
                            Aux_caja = "0"
                        End If

                        If bAuto_Caja = 1 AndAlso IsNumeric(Aux_caja) Then
                            Aux_caja = CDbl(Aux_caja) + 1
                        End If


                        sql_Insert_cab_coment_add = Nothing


                        If sOrden_Upd_Basic = 0 Then 'fecha modif
                            sql_update = objsql.GetSql_Orden_Update_estado(Aux_Caja_num, "Prescripción Prueba", sTipos_prod.Replace("/", ""), sColaborador, sFecha_actual, sFecha_entrega, "0", "0")

                        Else
                            sql_update = objsql.GetSql_Orden_Update_estado(Aux_Caja_num, "0", sTipos_prod.Replace("/", ""), sColaborador, sFecha_actual, sFecha_entrega, Aux_num_control, Aux_caja)
                        End If

                        ' On update the header receives only the last annotation, not the stamped
                        ' observations built above.
                        observ_tot = sAnotacion & vbCrLf

                        If sOrden_Upd_Basic = 0 Then 'fecha modif
                            sql_update_cab = objsql.GetSql_Orden_Cabecera_Update(Aux_Caja_num, observ_tot, sql_Insert_cab_coment_add)

                        End If

                        sql_update_base = objsql.GetSql_Orden_BaseColor_Update(Aux_Caja_num, stipo_Guia, sColor_base, sColor_incisal, sColor_dentina, sColor_muñon)
                        Item.orden_magic = Aux_Caja_num.ToString
                        Item.estado = "proceso"

                        If Aux_Caja_num <> "error" Then
                            objdata.DoUpdate_Orden(sql_update, sql_update_cab, sql_update_base)
                        End If

                    End If
                End If

            Next
            ' Serialises the list with the result fields filled in, for WS_Call to post back to
            ' the import endpoint.
            json_convertido = JsonConvert.SerializeObject(ldBejson)

        Catch ex As Exception
            Using w As StreamWriter = File.AppendText(sDir & CStr(DateTime.Now.Day) & "_" & DateTime.Now.Month & "_" & DateTime.Now.Year & ".txt")
                Log("Error - ImportJson ", w)
            End Using
        End Try
        Return json_convertido
    End Function


    ''' <summary>
    ''' Stores a server-assigned prescription number on a local order. The update runs only when no
    ''' order already carries that number, so repeating it for the same number does nothing. Errors
    ''' are swallowed, so WS_Call never sees a failure from here.
    ''' </summary>
    Private Sub UpdateJson_NumPres(ByVal sNumPres As String, ByVal sNumOrd As String)
        Dim sql_Insert As String

        Try

            If objdata.get_Db_StrField_Exist(objsql.GetSql_Existe_Prescripcion(sNumPres)) = False Then
                sql_Insert = objsql.GetSql_Orden_Update_NumPres(sNumOrd, sNumPres)
                objdata.DoInsert(sql_Insert)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Applies remote comments to local orders. Each comment's codigo is looked up as a
    ''' prescription number; for a match a "Comunicados" block is appended to the order header and a
    ''' new-comment flag is set. Returns the list with pedido set to the order number, or with id 0
    ''' where no order matched.
    ''' </summary>
    Private Function ImportJson_Comentarios(sJson As String, slogfile As String) As String
        Dim ldBejson As List(Of Prescripcion_Comentario)
        Dim json_convertido As String

        Dim bokinsert As Boolean = True


        Try
            ' A reply that is not a comment list throws and is logged; the function then returns
            ' Nothing.
            ldBejson = JsonConvert.DeserializeObject(Of List(Of Prescripcion_Comentario))(sJson)
            For Each Item In ldBejson
                Dim sNum_pres, sNumOrden, sNumPedido, sfecha_alta As String

                sNum_pres = Item.id
                sNumOrden = Item.codigo
                ' pedido must be present, because ToString on a missing value throws and ends the
                ' batch.
                sNumPedido = Item.pedido.ToString
                sfecha_alta = Item.fecha
                Dim sComent As String = Item.Comentario

                ' The flag is never cleared, so every comment in the list is processed.
                If bokinsert Then
                    '   Comentario en cabecera ........
                    Dim observ_tot As String
                    Dim sCaja, snumpres, sNum_control As String


                    If objdata.get_Db_StrField_Exist(objsql.GetSql_Existe_Prescripcion(sNumOrden)) Then

                        snumpres = objdata.get_Db_StrField_0(objsql.GetSql_Orden_NumeroByPrescrip(sNumOrden))
                        sNum_control = objdata.get_Db_StrField_0(objsql.GetSql_Orden_NumeroControlByPrescrip(snumpres))
                        sCaja = objdata.get_Db_StrField_0(objsql.GetSql_Orden_NumeroCajaByPrescrip(snumpres))


                        ' The block is stamped with the import time, uses different markers from
                        ' the prescription stamp so comments stand out in the header, and has
                        ' apostrophes replaced for the SQL text.
                        observ_tot = "" & vbCrLf & " -#-#- Comunicados- " & DateTime.Today.Day.ToString & " / " & DateTime.Today.Month.ToString & " / " & DateTime.Now.Year.ToString & " - " & DateTime.Now.Hour.ToString & " : " & DateTime.Now.Minute.ToString & " -*-*- "
                        observ_tot &= vbCrLf
                        observ_tot &= sComent
                        observ_tot &= vbCrLf
                        observ_tot = observ_tot.Replace("'", "´")
                        Dim Coleccion_coment As String = Nothing
                        Dim sql_Insert_newcoment As String
                        Dim sql_insert_cabcoment As String
                        sql_Insert_newcoment = objsql.GetSql_Orden_Update_NewComent(snumpres)
                        sql_insert_cabcoment = objsql.GetSql_Orden_Cabecera_Update(snumpres, observ_tot, Coleccion_coment)


                        ' pedido is set even when the lookup gave "error", so that text goes back
                        ' to the server; the database is only changed when a real order number was
                        ' found.
                        Item.pedido = snumpres.ToString
                        If snumpres <> "error" Then
                            objdata.DoInsert(sql_Insert_newcoment)
                            objdata.DoInsert(sql_insert_cabcoment)
                        End If

                    Else ' sino no inserta el resto del json  .... solo la respuesta actualiza en magiclab 
                        ' Setting id to 0 is the signal in the reply that the comment was not
                        ' applied locally.
                        Item.id = 0
                    End If

                End If

            Next

            json_convertido = JsonConvert.SerializeObject(ldBejson)

        Catch ex As Exception
            ' Here the parameter is the log folder, and the daily file name is appended to it.
            Using w As StreamWriter = File.AppendText(slogfile & CStr(DateTime.Now.Day) & "_" & DateTime.Now.Month & "_" & DateTime.Now.Year & ".txt")
                Log("Error - ImportJson_Comentarios " & ex.Message, w)
            End Using
        End Try

        Return json_convertido

    End Function

    ''' <summary>
    ''' Inserts remote contacts that are not yet known, matched by ExternalID, giving each one the
    ''' next local code. One cliente object is reused for every item. The reply is the input list
    ''' unchanged; any exception, such as a missing name or address, which makes Replace throw, ends
    ''' the batch and returns Nothing.
    ''' </summary>
    Private Function ImportJson_Nuevos_Clientes(sJson As String, slogfile As String) As String
        Dim ldBejson As List(Of cliente)
        Dim json_convertido As String


        Dim scliente As New cliente
        Dim newcliente As Boolean
        Dim sCodigo, sql_ins_cli As String


        newcliente = True
        Try
            ldBejson = JsonConvert.DeserializeObject(Of List(Of cliente))(sJson)
            For Each Item In ldBejson
                scliente.Codigo = Item.Codigo
                scliente.Codigo_Postal = Item.Codigo_Postal
                scliente.Colegiado = Item.Colegiado
                ' Apostrophes in the text fields are replaced because the insert is built as SQL
                ' text.
                scliente.Direccion = Item.Direccion.Replace("'", "´")
                scliente.ExternalID = Item.ExternalID
                scliente.E_Mail = Item.E_Mail
                scliente.E_Mail_admin = Item.E_Mail_admin
                scliente.E_Mail_doc = Item.E_Mail_doc
                scliente.Movil = Item.Movil
                scliente.NIF = Item.NIF
                scliente.Nombre = Item.Nombre.Replace("'", "´")
                scliente.Poblacion = Item.Poblacion.Replace("'", "´")
                scliente.Provincia = Item.Provincia.Replace("'", "´")
                scliente.Razon_Social = Item.Razon_Social
                scliente.Telefono = Item.Telefono
                scliente.Transportista = Item.Transportista
                If newcliente Then
                    ' A contact whose ExternalID already exists is skipped, so re-importing the
                    ' same list adds no duplicates.
                    If Not objdata.get_Db_StrField_Exist(objsql.GetSql_Contactos_Existe(scliente.ExternalID)) Then
                        sCodigo = objdata.get_Db_StrField_0(objsql.GetSQL_Contactos_MaxId)

                        If sCodigo <> "error" Then
                            ' The highest existing code decides the next one: a code of three
                            ' characters or fewer gives 1000, so "999" becomes 1000, while "1041"
                            ' becomes 1042.
                            If Len(sCodigo) <= 3 Then
                                scliente.Codigo = 1000
                            Else
                                scliente.Codigo = CDbl(sCodigo) + 1
                            End If
                            sql_ins_cli = objsql.GetSql_Contactos_Insert(scliente)
                            objdata.DoInsert(sql_ins_cli)
                        End If

                    End If

                End If
            Next
            json_convertido = JsonConvert.SerializeObject(ldBejson)

        Catch ex As Exception
        End Try


        Return json_convertido
    End Function

    ''' <summary>
    ''' Builds the one-object JSON body that WS_Call wraps in brackets. The verb picks the shape: a
    ''' delivery-note object, a new-order object, a delivery object, or a plain state object for
    ''' everything else. Missing inputs are filled with defaults, and the result is Nothing when
    ''' building fails.
    ''' </summary>
    Private Function Serializejson_Resp(ByVal slogfile As String, ByVal sTipo As String, ByVal sId As String, Optional ByVal sPrescrip As String = Nothing, Optional ByVal sFchEntrega As String = Nothing, Optional ByVal sFchEstado As String = Nothing, Optional ByVal sNewEstado As String = Nothing, Optional ByVal sDocFact As String = Nothing, Optional ByVal stotalalb As String = Nothing, Optional ByVal scodigo As String = Nothing, Optional ByVal sClient As String = Nothing, Optional ByVal sDoctor As String = Nothing, Optional ByVal sPaciente As String = Nothing) As String
        ' Comprobar que el estado existe en la prescripción está activo,,

        Dim sRespuesta As String
        Try
            ' Underscores in the state become spaces, so "En_proceso" is sent as "En proceso". A
            ' missing state becomes "Error respuesta" before any per-verb default is considered.
            If IsNothing(sNewEstado) = True Then
                sNewEstado = "Error respuesta"
            Else
                sNewEstado = Replace(sNewEstado, "_", " ")
            End If

            Using w As StreamWriter = File.AppendText(slogfile)
                Log("Preparando Registro ", w)
            End Using
            Select Case sTipo
                Case "acepta_new_alb", "albaran"
                    Dim oAlbE As New Albaran_ent

                    If IsNothing(sPrescrip) = True Then sPrescrip = "0"
                    If IsNothing(sId) = True Then sId = "0"
                    If IsNothing(sNewEstado) = True Then sNewEstado = "Cerrada"
                    If IsNothing(sFchEntrega) = True Then
                        sFchEntrega = Now.ToShortDateString
                    End If
                    If IsNothing(sFchEstado) = True Then
                        sFchEstado = Now.ToShortDateString
                    End If

                    ' The delivery date sent is the state date, not the requested delivery date.
                    ' File names come from the inputs: document 1234, order 55 and prescription
                    ' 900 give "Alb.1234.pdf" and "Orden_DecyEti.55.900.pdf".
                    oAlbE.ID = sPrescrip
                    oAlbE.Orden = sId
                    oAlbE.Estado = sNewEstado
                    oAlbE.Fecha_Entrega = sFchEstado
                    oAlbE.Importe = stotalalb
                    oAlbE.Albaran = "Alb." + sDocFact + ".pdf"
                    oAlbE.Declaracion = "Orden_DecyEti." + sId + "." + sPrescrip + ".pdf"

                    Using w As StreamWriter = File.AppendText(slogfile)
                        Log("Serializar", w)
                        Log(sTipo & " " & sId & " " & sNewEstado & " " & sFchEntrega & " " & stotalalb & " " & oAlbE.Albaran, w)
                    End Using


                    sRespuesta = JsonConvert.SerializeObject(oAlbE)
                Case "new_ord"

                    Dim oOrd As New Data.Orden

                    ' A doctor given as "No" is sent as "?".
                    If sDoctor = "No" Then
                        sDoctor = "?"
                    End If
                    If IsNothing(sPrescrip) = True Then sPrescrip = "0"
                    If IsNothing(sId) = True Then sId = "0"
                    If IsNothing(sNewEstado) = True Then sNewEstado = "Fabricacion"
                    If IsNothing(sFchEntrega) = True Then
                        sFchEntrega = Now.ToShortDateString
                    End If
                    If IsNothing(sFchEstado) = True Then
                        sFchEstado = Now.ToShortDateString
                    End If

                    oOrd.Id_Orden = sId
                    oOrd.cod_Cliente = scodigo
                    ' Client, doctor and patient are read without a null check, so a missing one
                    ' makes Replace throw; the error is logged and the function returns Nothing.
                    oOrd.razon_social = sClient.Replace("{", " ")
                    oOrd.colaborador = sDoctor.Replace("{", " ")
                    oOrd.paciente = sPaciente.Replace("{", " ")
                    oOrd.fecha_Alta = Now.ToShortDateString
                    oOrd.fecha_Entrega = sFchEntrega
                    oOrd.estado = sNewEstado.Replace("{", " ")
                    ' The guide is always "Vita" for orders created this way, and the description
                    ' text is fixed.
                    oOrd.guia = "Vita"

                    oOrd.Descripcion = "Prescripción dada de alta en el sistema desde la Orden de trabajo recibida en M@giclab"

                    Using w As StreamWriter = File.AppendText(slogfile)
                        Log("Serializar", w)
                        Log(sTipo & " " & sId & " " & scodigo & " " & oOrd.fecha_Alta & " " & oOrd.estado & " " & oOrd.fecha_Entrega, w)
                    End Using

                    sRespuesta = JsonConvert.SerializeObject(oOrd)
                Case "entrega"

                    Dim oEnt As New Entrega

                    If IsNothing(sPrescrip) = True Then sPrescrip = "0"
                    If IsNothing(sId) = True Then sId = "0"
                    If IsNothing(sNewEstado) = True Then sNewEstado = "Cerrada"
                    If IsNothing(sFchEntrega) = True Then
                        sFchEntrega = Now.ToShortDateString
                    End If
                    If IsNothing(sFchEstado) = True Then
                        sFchEstado = Now.ToShortDateString
                    End If

                    ' scodigo must be present for a delivery body, because ToString on Nothing
                    ' throws and no body is built.
                    oEnt.Codigo = scodigo.ToString
                    oEnt.Orden = sId
                    oEnt.Estado = sNewEstado
                    oEnt.Fecha_Entrega = sFchEstado
                    oEnt.Importe = stotalalb
                    oEnt.Albaran = "Alb." + sDocFact + ".pdf"
                    oEnt.Declaracion = "Orden_DecyEti." + sId + "." + sPrescrip + ".pdf"

                    Using w As StreamWriter = File.AppendText(slogfile)
                        Log("Serializar", w)
                        Log(sTipo & " " & sId & " " & sNewEstado & " " & sFchEstado & " " & stotalalb & " " & oEnt.Albaran, w)
                    End Using

                    sRespuesta = JsonConvert.SerializeObject(oEnt)
                Case Else
                    Dim oPres As New Orden_Estado

                    If IsNothing(sPrescrip) = True Then sPrescrip = "0"
                    If IsNothing(sId) = True Then sId = "0"
                    If IsNothing(sNewEstado) = True Then sNewEstado = "Error respuesta"
                    ' The default state object falls back to a fixed delivery date when none is
                    ' given.
                    If IsNothing(sFchEntrega) = True Then sFchEntrega = "2020-07-14"

                    oPres.id = sPrescrip
                    oPres.Orden = sId
                    oPres.Estado = sNewEstado
                    oPres.fecha_Entrega = sFchEntrega

                    Using w As StreamWriter = File.AppendText(slogfile)
                        Log("Serializar " & sPrescrip, w)
                    End Using

                    sRespuesta = JsonConvert.SerializeObject(oPres)
            End Select

        Catch ex As Exception
            Using w As StreamWriter = File.AppendText(slogfile)
                Log("Error Serializando", w)
            End Using

        End Try
        ' On any exception this is still Nothing, and WS_Call posts "[" & Nothing & "]", that is
        ' "[]".
        Return sRespuesta
    End Function

    ''' <summary>
    ''' Appends one entry to an open writer: a "Log :" marker on a new line, then the time and long
    ''' date, then the message indented after a colon. Write errors are swallowed, so logging can
    ''' never stop the caller.
    ''' </summary>
    Public Sub Log(ByVal logMessage As String, ByVal w As TextWriter)
        Try
            w.Write(vbCrLf & "Log : ")
            w.WriteLine("{0} {1}", DateTime.Now.ToLongTimeString(), DateTime.Now.ToLongDateString())
            w.WriteLine("  :{0}", logMessage)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies every line of a reader to the console until the end of the stream.
    ''' </summary>
    Public Sub DumpLog(ByVal r As StreamReader)
        Dim line As String
        line = r.ReadLine()
        Do Until line Is Nothing
            Console.WriteLine(line)
            line = r.ReadLine()
        Loop
    End Sub
End Module
