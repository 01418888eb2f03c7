Imports System.Data.OleDb
Imports System.IO
Imports System.Reflection
Imports Xml_File.info.Util
Public Class Db_Class
    ''' <summary>
    ''' Supplies the SQL text for every query in this class. Rows are later read by column position,
    ''' so each row-reading method depends on the column order of the SELECT this object returns.
    ''' </summary>
    Private objsql As New sqltxt
    ''' <summary>
    ''' Used only to format the date columns returned by the albarán and orden lookups, through
    ''' FmtFechaGuion.
    ''' </summary>
    Private objutil As New dbUtils
    ''' <summary>
    ''' File helper for the albarán methods. It checks whether a PDF exists, reads its bytes and
    ''' turns them into a Base64 string that is stored on the returned object.
    ''' </summary>
    Private ObjUtiles As New Utils_vb.Utiles.Utils
    ''' <summary>
    ''' Runs sSql and returns the first cell of the first row plus one. A cell holding 41 gives 42.
    ''' A null cell, an empty result or any failure gives 1, because the result starts at 1 and the
    ''' Catch leaves it there.
    ''' </summary>
    Public Function get_NumOrden(ByVal sSql As String) As Integer
        Dim dbCn As OleDbConnection
        Dim dscount As DataSet
        Dim dta As OleDbDataAdapter
        Dim dtt As DataTable
        dbCn = dbConection()
        ' This default is what the caller gets when the query returns no rows. Rows(0) then
        ' throws, and control jumps to the Catch without changing the value.
        get_NumOrden = 1
        Try
            dbCn.Open()
            dta = New OleDbDataAdapter(sSql, dbCn)
            dscount = New DataSet("Rs")
            dta.Fill(dscount)
            dtt = dscount.Tables(0)
            If Not dtt Is Nothing Then
                ' A query such as a MAX over an empty table returns one row holding null. The
                ' IsDBNull test keeps that case at 1 instead of failing on the addition.
                If IsDBNull(dtt.Rows(0)(0)) = False Then
                    get_NumOrden = CInt(dtt.Rows(0)(0) + 1)
                End If
            Else
                get_NumOrden = 1
            End If
            dbCn.Close()
        Catch
            ' The null-conditional close covers a failure at any point after the connection object
            ' was built, including a failure of Open itself.
            dbCn?.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads every carrier row into Transportista objects by column position 0 to 10. There is no
    ''' Try here, so if doRecordsetToDataset returns Nothing, the NullReferenceException from
    ''' .Tables(0) reaches the caller.
    ''' </summary>
    Public Function get_Db_Transportistas() As List(Of Transportista)
        ' doRecordsetToDataset opens and closes its own connection, so the table is already
        ' detached when the loop runs.
        Dim dt As DataTable = doRecordsetToDataset(objsql.GetSql_Transportistas()).Tables(0)
        Dim list As New List(Of Transportista)
        For Each dr As DataRow In dt.Rows
            Dim t As New Transportista
            ' ToString turns a DBNull cell into an empty string, so missing text columns become ""
            ' rather than Nothing.
            t.Codigo = dr(0).ToString
            t.Nombre = dr(1).ToString
            t.Razon_Social = dr(2).ToString
            t.NIF = dr(3).ToString
            t.Direccion = dr(4).ToString
            t.Codigo_Postal = dr(5).ToString
            t.Poblacion = dr(6).ToString
            t.Provincia = dr(7).ToString
            t.Telefono = dr(8).ToString
            t.Movil = dr(9).ToString
            t.E_Mail = dr(10).ToString
            list.Add(t)
        Next
        Return list
    End Function
    ''' <summary>
    ''' Builds the full customer list from columns 0 to 16 of the clientes query. Any exception,
    ''' from the query or from a single bad row, ends in the empty Catch, and the function returns
    ''' Nothing instead of a partial list.
    ''' </summary>
    Public Function get_Db_Clientes() As List(Of cliente)
        Dim dt As DataTable
        Dim t As cliente
        Dim list As List(Of cliente)
        Try
            ' If the query fails, doRecordsetToDataset returns Nothing. The .Tables(0) call then
            ' throws into this method's Catch, so the caller sees Nothing.
            dt = doRecordsetToDataset(objsql.GetSql_Clientes()).Tables(0)
            list = New List(Of cliente)
            For Each dr As DataRow In dt.Rows
                t = New cliente
                t.Codigo = dr(0).ToString
                t.Nombre = dr(1).ToString
                t.Razon_Social = dr(2).ToString
                t.NIF = dr(3).ToString
                t.Direccion = dr(4).ToString
                t.Codigo_Postal = dr(5).ToString
                t.Poblacion = dr(6).ToString
                t.Provincia = dr(7).ToString
                t.Telefono = dr(8).ToString
                t.Movil = dr(9).ToString
                t.E_Mail = dr(10).ToString
                t.Transportista = dr(11).ToString
                ' Activo goes through a string before CBool. A null cell becomes "", which CBool
                ' cannot convert, so one customer with no Activo value makes the whole method
                ' return Nothing.
                t.Activo = CBool(dr(12).ToString)
                t.Colegiado = dr(13).ToString
                t.E_Mail_admin = dr(14).ToString
                t.E_Mail_doc = dr(15).ToString
                t.ExternalID = dr(16).ToString
                list.Add(t)
            Next
            Return list
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Same column mapping as get_Db_Clientes, but the query is filtered by sId. The result is
    ''' still a list: it is empty when no customer matches, and Nothing on any failure.
    ''' </summary>
    Public Function get_Db_Cliente(ByVal sId As String) As List(Of cliente)
        Dim dt As DataTable
        Dim t As cliente
        Dim list As List(Of cliente)
        Try
            dt = doRecordsetToDataset(objsql.GetSql_Cliente(sId)).Tables(0)
            list = New List(Of cliente)
            For Each dr As DataRow In dt.Rows
                t = New cliente
                t.Codigo = dr(0).ToString
                t.Nombre = dr(1).ToString
                t.Razon_Social = dr(2).ToString
                t.NIF = dr(3).ToString
                t.Direccion = dr(4).ToString
                t.Codigo_Postal = dr(5).ToString
                t.Poblacion = dr(6).ToString
                t.Provincia = dr(7).ToString
                t.Telefono = dr(8).ToString
                t.Movil = dr(9).ToString
                t.E_Mail = dr(10).ToString
                t.Transportista = dr(11).ToString
                t.Activo = CBool(dr(12).ToString)
                t.Colegiado = dr(13).ToString
                t.E_Mail_admin = dr(14).ToString
                t.E_Mail_doc = dr(15).ToString
                t.ExternalID = dr(16).ToString
                list.Add(t)
            Next
            Return list
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Maps the colaborador query into Prescriptor objects. Column 0 here is an Id and Codigo is
    ''' column 1, so the positions are shifted compared with the cliente mappings. Any failure
    ''' returns Nothing.
    ''' </summary>
    Public Function get_Db_Clientes_Colaboradores() As List(Of Prescriptor)
        Dim dt As DataTable
        Dim t As Prescriptor
        Dim list As List(Of Prescriptor)
        Try
            dt = doRecordsetToDataset(objsql.GetSql_Clientes_Colaboradores()).Tables(0)
            list = New List(Of Prescriptor)
            For Each dr As DataRow In dt.Rows
                t = New Prescriptor
                t.Id = dr(0).ToString
                t.Codigo = dr(1).ToString
                t.Nombre = dr(2).ToString
                t.NIF = dr(3).ToString
                t.Direccion = dr(4).ToString
                t.Codigo_Postal = dr(5).ToString
                t.Poblacion = dr(6).ToString
                t.Provincia = dr(7).ToString
                t.Telefono = dr(8).ToString
                t.Movil = dr(9).ToString
                t.E_Mail = dr(10).ToString
                ' As in the cliente loaders, a null Activo cell becomes "" and fails the CBool
                ' conversion, which ends the method in the Catch.
                t.Activo = CBool(dr(11).ToString)
                t.Colegiado = dr(12).ToString
                list.Add(t)
            Next
            Return list
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Loads the customer address rows into cliente objects so they can be listed beside real
    ''' customers. Only columns 0 to 15 are read, so ExternalID stays unset on these entries.
    ''' </summary>
    Public Function get_Db_Clientes_direcciones() As List(Of cliente)
        Dim dt As DataTable
        Dim t As cliente
        Dim list As List(Of cliente)
        Try
            dt = doRecordsetToDataset(objsql.GetSql_Clientes_Direcciones()).Tables(0)
            list = New List(Of cliente)
            For Each dr As DataRow In dt.Rows
                t = New cliente
                ' The "D" prefix marks address rows apart from customer codes: a row whose first
                ' column is 123 becomes Codigo "D123".
                t.Codigo = "D" + dr(0).ToString
                t.Nombre = dr(1).ToString
                t.Razon_Social = dr(2).ToString
                t.NIF = dr(3).ToString
                t.Direccion = dr(4).ToString
                t.Codigo_Postal = dr(5).ToString
                t.Poblacion = dr(6).ToString
                t.Provincia = dr(7).ToString
                t.Telefono = dr(8).ToString
                t.Movil = dr(9).ToString
                t.E_Mail = dr(10).ToString
                t.Transportista = dr(11).ToString
                t.Activo = CBool(dr(12).ToString)
                t.Colegiado = dr(13).ToString
                t.E_Mail_admin = dr(14).ToString
                t.E_Mail_doc = dr(15).ToString
                list.Add(t)
            Next
            Return list
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Reads one customer header row by column name into the ByRef arguments and returns True when
    ''' a row was read. Each null column sets its argument to Nothing. An empty result throws on
    ''' Rows(0), and the Catch returns False with every argument left as the caller passed it.
    ''' </summary>
    Public Function get_Db_Clientes_Cabecera(ByRef sid As String, ByRef sTel As String, ByRef sNif As String, ByRef sNombre As String,
                                             ByRef sEmpresa As String, ByRef sDireccion As String, _
                                             ByRef sCp As String, ByRef sPoblacion As String, ByRef sProvincia As String) As Boolean
        Dim dbCn As OleDbConnection
        Dim dscount As DataSet
        Dim dta As OleDbDataAdapter
        Dim dtt As DataTable
        dbCn = dbConection()
        ' Set before the Try so that every exception path returns False.
        get_Db_Clientes_Cabecera = False
        Try
            dbCn.Open()
            dta = New OleDbDataAdapter(objsql.GetSql_Clientes_Cabecera_Direccion(sid), dbCn)
            dscount = New DataSet("Rs")
            dta.Fill(dscount)
            dtt = dscount.Tables(0)
            If Not dtt Is Nothing Then
                ' The names in Item must match the column aliases of the Cabecera query exactly.
                ' An unknown name throws, and the method returns False after some arguments may
                ' already have been filled.
                If IsDBNull(dtt.Rows(0).Item("Telefono")) = False Then
                    sTel = CStr(dtt.Rows(0).Item("Telefono"))
                Else
                    sTel = Nothing
                End If
                If IsDBNull(dtt.Rows(0).Item("NIF")) = False Then
                    sNif = CStr(dtt.Rows(0).Item("NIF"))
                Else
                    sNif = Nothing
                End If
                If IsDBNull(dtt.Rows(0).Item("Nombre")) = False Then
                    sNombre = CStr(dtt.Rows(0).Item("Nombre"))
                Else
                    sNombre = Nothing
                End If
                If IsDBNull(dtt.Rows(0).Item("Empresa")) = False Then
                    sEmpresa = CStr(dtt.Rows(0).Item("Empresa"))
                Else
                    sEmpresa = Nothing
                End If
                If IsDBNull(dtt.Rows(0).Item("Direccion")) = False Then
                    sDireccion = CStr(dtt.Rows(0).Item("Direccion"))
                Else
                    sDireccion = Nothing
                End If
                If IsDBNull(dtt.Rows(0).Item("Codigo_Postal")) = False Then
                    sCp = CStr(dtt.Rows(0).Item("Codigo_Postal"))
                Else
                    sCp = Nothing
                End If
                If IsDBNull(dtt.Rows(0).Item("Poblacion")) = False Then
                    sPoblacion = CStr(dtt.Rows(0).Item("Poblacion"))
                Else
                    sPoblacion = Nothing
                End If
                If IsDBNull(dtt.Rows(0).Item("Provincia")) = False Then
                    sProvincia = CStr(dtt.Rows(0).Item("Provincia"))
                Else
                    sProvincia = Nothing
                End If
                get_Db_Clientes_Cabecera = True
            Else
                ' Clears every output when no table comes back. Tables(0) throws rather than
                ' returning Nothing, so a missing table in practice reaches the Catch, not this
                ' branch.
                sTel = Nothing
                sNif = Nothing
                sNombre = Nothing
                sEmpresa = Nothing
                sDireccion = Nothing
                sCp = Nothing
                sPoblacion = Nothing
                sProvincia = Nothing
                get_Db_Clientes_Cabecera = False
            End If

            dbCn.Close()
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Same shape as get_Db_Clientes_Cabecera, but for the commercial address query. A null column
    ''' leaves the caller's existing value in place instead of clearing it, so callers can pre-fill
    ''' defaults that only non-null data overrides.
    ''' </summary>
    Public Function get_Db_Clientes_Direccion(ByRef sid As String, ByRef sTel As String, ByRef sNif As String, ByRef sNombre As String,
                                             ByRef sEmpresa As String, ByRef sDireccion As String, _
                                             ByRef sCp As String, ByRef sPoblacion As String, ByRef sProvincia As String) As Boolean
        Dim dbCn As OleDbConnection
        Dim dscount As DataSet
        Dim dta As OleDbDataAdapter
        Dim dtt As DataTable
        dbCn = dbConection()
        get_Db_Clientes_Direccion = False
        Try
            dbCn.Open()
            dta = New OleDbDataAdapter(objsql.GetSql_Clientes_Direccion_comercial(sid), dbCn)
            dscount = New DataSet("Rs")
            dta.Fill(dscount)
            dtt = dscount.Tables(0)
            If Not dtt Is Nothing Then
                ' There is no Else that sets Nothing here. This is the difference from the
                ' Cabecera version that lets earlier values survive.
                If IsDBNull(dtt.Rows(0).Item("Telefono")) = False Then
                    sTel = CStr(dtt.Rows(0).Item("Telefono"))
                End If
                If IsDBNull(dtt.Rows(0).Item("NIF")) = False Then
                    sNif = CStr(dtt.Rows(0).Item("NIF"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Nombre")) = False Then
                    sNombre = CStr(dtt.Rows(0).Item("Nombre"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Empresa")) = False Then
                    sEmpresa = CStr(dtt.Rows(0).Item("Empresa"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Direccion")) = False Then
                    sDireccion = CStr(dtt.Rows(0).Item("Direccion"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Codigo_Postal")) = False Then
                    sCp = CStr(dtt.Rows(0).Item("Codigo_Postal"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Poblacion")) = False Then
                    sPoblacion = CStr(dtt.Rows(0).Item("Poblacion"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Provincia")) = False Then
                    sProvincia = CStr(dtt.Rows(0).Item("Provincia"))
                End If
                get_Db_Clientes_Direccion = True
            Else

                get_Db_Clientes_Direccion = False
            End If

            dbCn.Close()
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Fills the customer's accounting settings into the ByRef arguments, one column per argument.
    ''' A null column leaves the caller's value unchanged, and True means one row was read. No rows,
    ''' a missing column name or a failed conversion ends in the Catch with False, possibly after
    ''' some arguments were already written.
    ''' </summary>
    Public Function get_Db_Clientes_DatosConta(ByRef sid As String, ByRef sEmpresa As String, ByRef sTransportista As String,
                                               ByRef sPago As String, ByRef sDivisa As String,
                                               ByRef bImpuesto As Boolean, ByRef dIrpf As Single, ByRef sSerie As String,
                                               ByRef sTarifa As String, ByRef dDtoLinea As Single, ByRef dDto As Single, _
                                               ByRef sCta As String, ByRef sCtaC As String, ByRef sBanco As String, _
                                               ByRef bRecargo As Boolean, ByRef sConcepto As String, ByRef dBonificacion As Single, _
                                               ByRef dImpBonif As Single, ByRef sFactura_A As String, ByRef sFactura_B As String, _
                                               ByRef sFactura_C As String, ByRef sDocumento_P As String, ByRef sDocumento_A As String, _
                                               ByRef sDocumento_F As String) As Boolean
        Dim dbCn As OleDbConnection
        Dim dscount As DataSet
        Dim dta As OleDbDataAdapter
        Dim dtt As DataTable
        dbCn = dbConection()
        get_Db_Clientes_DatosConta = False
        Try
            dbCn.Open()
            dta = New OleDbDataAdapter(objsql.GetSql_Clientes_DatosConta(sid), dbCn)
            dscount = New DataSet("Rs")
            dta.Fill(dscount)
            dtt = dscount.Tables(0)
            If Not dtt Is Nothing Then
                ' The argument names do not always match the columns. sEmpresa comes from
                ' Razon_Social, and the two discounts below read Dto into dDtoLinea and Dto_PP
                ' into dDto.
                If IsDBNull(dtt.Rows(0).Item("Razon_Social")) = False Then
                    sEmpresa = CStr(dtt.Rows(0).Item("Razon_Social"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Transportista")) = False Then
                    sTransportista = CStr(dtt.Rows(0).Item("Transportista"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Pago")) = False Then
                    sPago = CStr(dtt.Rows(0).Item("Pago"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Divisa")) = False Then
                    sDivisa = CStr(dtt.Rows(0).Item("Divisa"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Impuesto")) = False Then
                    ' CBool on the raw column value, not on its string, so a numeric or boolean
                    ' database value converts directly.
                    bImpuesto = CBool(dtt.Rows(0).Item("Impuesto"))
                End If
                If IsDBNull(dtt.Rows(0).Item("IRPF")) = False Then
                    ' CSng narrows the stored number to Single precision before it is returned.
                    dIrpf = CSng(dtt.Rows(0).Item("IRPF"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Serie")) = False Then
                    sSerie = CStr(dtt.Rows(0).Item("Serie"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Tarifa")) = False Then
                    sTarifa = CStr(dtt.Rows(0).Item("Tarifa"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Dto")) = False Then
                    dDtoLinea = CSng(dtt.Rows(0).Item("Dto"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Dto_PP")) = False Then
                    dDto = CSng(dtt.Rows(0).Item("Dto_PP"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Cta_Contable")) = False Then
                    sCta = CStr(dtt.Rows(0).Item("Cta_Contable"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Cta_Contrapartida")) = False Then
                    sCtaC = CStr(dtt.Rows(0).Item("Cta_Contrapartida"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Banco")) = False Then
                    sBanco = CStr(dtt.Rows(0).Item("Banco"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Recargo")) = False Then
                    bRecargo = CBool(dtt.Rows(0).Item("Recargo"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Concepto")) = False Then
                    sConcepto = CStr(dtt.Rows(0).Item("Concepto"))
                End If
                ' This column name carries an accented letter and must match the database spelling
                ' exactly, or Item throws and the method returns False.
                If IsDBNull(dtt.Rows(0).Item("Bonificación")) = False Then
                    dBonificacion = CSng(dtt.Rows(0).Item("Bonificación"))
                End If
                If IsDBNull(dtt.Rows(0).Item("ImpBonif")) = False Then
                    dImpBonif = CSng(dtt.Rows(0).Item("ImpBonif"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Factura_A")) = False Then
                    sFactura_A = CStr(dtt.Rows(0).Item("Factura_A"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Factura_B")) = False Then
                    sFactura_B = CStr(dtt.Rows(0).Item("Factura_B"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Factura_C")) = False Then
                    sFactura_C = CStr(dtt.Rows(0).Item("Factura_C"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Documento_P")) = False Then
                    sDocumento_P = CStr(dtt.Rows(0).Item("Documento_P"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Documento_A")) = False Then
                    sDocumento_A = CStr(dtt.Rows(0).Item("Documento_A"))
                End If
                If IsDBNull(dtt.Rows(0).Item("Documento_F")) = False Then
                    sDocumento_F = CStr(dtt.Rows(0).Item("Documento_F"))
                End If
                get_Db_Clientes_DatosConta = True
            Else
                get_Db_Clientes_DatosConta = False
            End If

            dbCn.Close()
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Looks up one albarán and returns its formatted date and total through the ByRef arguments.
    ''' The query is keyed by sNum; sid is passed through untouched. True means a row was read, and
    ''' an empty result or failure gives False.
    ''' </summary>
    Public Function get_Db_GetAlb_ws(ByRef sid As String, ByRef sFch As String, ByRef stotal As String, ByRef sNum As String) As Boolean
        Dim dbCn As OleDbConnection
        Dim dscount As DataSet
        Dim dta As OleDbDataAdapter
        Dim dtt As DataTable
        dbCn = dbConection()
        get_Db_GetAlb_ws = False
        Try
            dbCn.Open()
            dta = New OleDbDataAdapter(objsql.GetSql_Alb_Ws(sNum), dbCn)
            dscount = New DataSet("Rs")
            dta.Fill(dscount)
            dtt = dscount.Tables(0)
            If Not dtt Is Nothing Then
                If IsDBNull(dtt.Rows(0).Item("Fecha")) = False Then
                    ' Non-null dates go through FmtFechaGuion with True as its first argument, so
                    ' the caller gets that helper's format.
                    sFch = objutil.FmtFechaGuion(True, CStr(dtt.Rows(0).Item("Fecha")))
                Else
                    ' A null date falls back to today's date from ToShortDateString. This fallback
                    ' uses the current culture's short format, not the FmtFechaGuion format.
                    sFch = Date.Now.ToShortDateString
                End If
                If IsDBNull(dtt.Rows(0).Item("Total")) = False Then
                    stotal = CStr(dtt.Rows(0).Item("Total"))
                Else
                    stotal = Nothing
                End If
                get_Db_GetAlb_ws = True
            Else
                sFch = Nothing
                stotal = Nothing
                sNum = Nothing
                get_Db_GetAlb_ws = False
            End If

            dbCn.Close()
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Builds a list of albaranes for sId, each with its detail lines and up to two PDFs embedded
    ''' as Base64. Each header row runs a second query for its lines, and every query opens its own
    ''' connection. Any exception, such as a bad number or date, returns Nothing for the whole list.
    ''' </summary>
    Public Function get_Db_Alb_lag_ws(ByVal sId As String, ByVal pdfFilePath As String) As List(Of alb_Daltarel)
        Dim dt As DataTable
        Dim t As alb_Daltarel
        Dim list As List(Of alb_Daltarel)
        Dim ldt As DataTable
        Dim lstL As List(Of Alb_Lin_daltarel)
        Dim bytes As Byte(), Binput As String
        Dim sfIn As String
        Dim sf As String
        Try
            dt = doRecordsetToDataset(objsql.GetSql_AlbDaltarel_ws(sId)).Tables(0)
            list = New List(Of alb_Daltarel)
            For Each dr As DataRow In dt.Rows
                t = New alb_Daltarel
                t.Numero = dr(0).ToString
                ' CDate and CDbl convert from the cell's text, so a null cell, which becomes "",
                ' throws and aborts the whole load.
                t.Fecha = CDate(dr(1).ToString)
                t.Cod_cliente = dr(2).ToString
                t.Razon_Social = dr(3).ToString
                t.Serie = dr(4).ToString
                t.Referencia = dr(5).ToString
                t.Descuento = dr(6).ToString
                t.Descuento_PP = dr(7).ToString
                ' Base comes from column 11 while Gastos and Total come from 8 and 9. The
                ' positions must follow the column order of GetSql_AlbDaltarel_ws, not the order
                ' of these assignments.
                t.Base = CDbl(dr(11).ToString)
                t.Gastos = CDbl(dr(8).ToString)
                t.Total = CDbl(dr(9).ToString)
                t.Doc_E = dr(10).ToString
                ' The lines are looked up by the albarán's own Numero, so every header gets only
                ' its own lines.
                ldt = doRecordsetToDataset(objsql.GetSql_AlbLinDaltarel_ws(t.Numero)).Tables(0)
                lstL = New List(Of Alb_Lin_daltarel)
                For Each lr As DataRow In ldt.Rows
                    Dim lf As New Alb_Lin_daltarel
                    lf.ID = lr(0).ToString
                    lf.Numero = lr(1).ToString
                    lf.Codigo = lr(2).ToString
                    lf.Descripcion = lr(3).ToString
                    lf.Cant = CDbl(lr(4).ToString)
                    lf.Precio = CDbl(lr(5).ToString)
                    lf.DTO = lr(6).ToString
                    lf.IVA = lr(7).ToString
                    lf.Importe = CDbl(lr(8).ToString)
                    lf.Lote = lr(9).ToString
                    lstL.Add(lf)
                Next
                t.Linea_alb = lstL
                ' The albarán PDF is expected as <pdfFilePath>\Alb.<Numero>.pdf: Numero 123 looks
                ' for "Alb.123.pdf". pdfFilePath should not end in a backslash, since one is added
                ' here.
                sfIn = pdfFilePath + "\" + "Alb." + t.Numero + ".pdf"
                If ObjUtiles.Fichero_existe(sfIn) Then
                    bytes = ObjUtiles.ReadFileAsBytes(sfIn)
                    Binput = ObjUtiles.ConvertToBase64String(bytes)
                    t.Fichero_1 = Binput
                End If
                ' Both variables are cleared so the next file check starts empty. A missing file
                ' leaves Fichero_1 or Fichero_2 unset rather than copying the previous albarán's
                ' data.
                bytes = Nothing
                Binput = Nothing

                ' The second PDF name joins Doc_E and the customer code: Doc_E "55" with
                ' Cod_cliente "C1" gives "Orden_DecyEti.55.C1.pdf".
                sf = pdfFilePath + "\" + "Orden_DecyEti." + t.Doc_E + "." + t.Cod_cliente + ".pdf"


                If ObjUtiles.Fichero_existe(sf) Then
                    bytes = ObjUtiles.ReadFileAsBytes(sf)
                    Binput = ObjUtiles.ConvertToBase64String(bytes)
                    t.Fichero_2 = Binput
                End If
                bytes = Nothing
                Binput = Nothing
                list.Add(t)
            Next
            Return list
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Same header and line mapping as get_Db_Alb_lag_ws, but the headers come from
    ''' getSQL_Albaranes_num_fecha(sId). The second PDF name is built from an order value fetched
    ''' per albarán instead of the customer code. Any failure returns Nothing.
    ''' </summary>
    Public Function get_Db_Alb_doc_ws(ByVal sId As String, ByVal pdfFilePath As String) As List(Of alb_Daltarel)
        Dim dt As DataTable
        Dim t As alb_Daltarel
        Dim list As List(Of alb_Daltarel)
        Dim ldt As DataTable
        Dim lstL As List(Of Alb_Lin_daltarel)
        Dim bytes As Byte(), Binput As String
        Dim sorden As String
        Dim sfIn As String
        Dim sf As String
        Dim sf2 As String
        Try
            dt = doRecordsetToDataset(objsql.getSQL_Albaranes_num_fecha(sId)).Tables(0)
            list = New List(Of alb_Daltarel)

            For Each dr As DataRow In dt.Rows
                t = New alb_Daltarel
                t.Numero = dr(0).ToString
                t.Fecha = CDate(dr(1).ToString)
                t.Cod_cliente = dr(2).ToString
                t.Razon_Social = dr(3).ToString
                t.Serie = dr(4).ToString
                t.Referencia = dr(5).ToString
                t.Descuento = dr(6).ToString
                t.Descuento_PP = dr(7).ToString
                t.Base = CDbl(dr(11).ToString)
                t.Gastos = CDbl(dr(8).ToString)
                t.Total = CDbl(dr(9).ToString)
                t.Doc_E = dr(10).ToString
                ldt = doRecordsetToDataset(objsql.GetSql_AlbLinDaltarel_ws(t.Numero)).Tables(0)
                lstL = New List(Of Alb_Lin_daltarel)
                For Each lr As DataRow In ldt.Rows
                    Dim lf As New Alb_Lin_daltarel
                    lf.ID = lr(0).ToString
                    lf.Numero = lr(1).ToString
                    lf.Codigo = lr(2).ToString
                    lf.Descripcion = lr(3).ToString
                    lf.Cant = CDbl(lr(4).ToString)
                    lf.Precio = CDbl(lr(5).ToString)
                    lf.DTO = lr(6).ToString
                    lf.IVA = lr(7).ToString
                    lf.Importe = CDbl(lr(8).ToString)
                    lf.Lote = lr(9).ToString
                    lstL.Add(lf)
                Next
                t.Linea_alb = lstL

                ' get_Db_StrField_0 returns "0" for a null value and "error" on failure. Either
                ' string then becomes part of the file name below, for example
                ' "Orden_DecyEti.55.0.pdf".
                sorden = get_Db_StrField_0(objsql.GetSql_Orden_Prescrip(t.Doc_E))

                sfIn = pdfFilePath + "\" + "Alb." + t.Numero + ".pdf"
                If ObjUtiles.Fichero_existe(sfIn) Then
                    bytes = ObjUtiles.ReadFileAsBytes(sfIn)
                    Binput = ObjUtiles.ConvertToBase64String(bytes)
                    t.Fichero_1 = Binput
                End If
                bytes = Nothing
                Binput = Nothing

                ' Both this check and the one above write Fichero_1. When Alb.<Doc_E>.pdf exists,
                ' its content replaces the file found by albarán number.
                sf2 = pdfFilePath + "\" + "Alb." + t.Doc_E + ".pdf"
                If ObjUtiles.Fichero_existe(sf2) Then
                    bytes = ObjUtiles.ReadFileAsBytes(sf2)
                    Binput = ObjUtiles.ConvertToBase64String(bytes)
                    t.Fichero_1 = Binput
                End If
                bytes = Nothing
                Binput = Nothing

                ' Doc_E "55" and sorden "7" give "Orden_DecyEti.55.7.pdf". The file is attached as
                ' Fichero_2 only when it exists.
                sf = pdfFilePath + "\" + "Orden_DecyEti." + t.Doc_E + "." + sorden + ".pdf"
                If ObjUtiles.Fichero_existe(sf) Then
                    bytes = ObjUtiles.ReadFileAsBytes(sf)
                    Binput = ObjUtiles.ConvertToBase64String(bytes)
                    t.Fichero_2 = Binput
                End If
                bytes = Nothing
                Binput = Nothing

                list.Add(t)
            Next
            Return list
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Returns the single value from the orden-paciente query as a string. It inherits
    ''' get_Db_StrField_0's results: "0" for a null value and "error" for no rows or a failure.
    ''' </summary>
    Public Function get_Db_Ordenes_Paciente(ByVal sId As String) As String
        get_Db_Ordenes_Paciente = get_Db_StrField_0(objsql.GetSql_Orden_Paciente(sId))
    End Function
    ''' <summary>
    ''' Maps every row of the orders query into Orden objects. Id_Orden needs an integer in column
    ''' 0, and both dates must parse with CDate, or the whole method returns Nothing.
    ''' </summary>
    Public Function get_Db_Ordenes_ws() As List(Of Orden)
        Dim dt As DataTable
        Dim t As Orden
        Dim list As List(Of Orden)
        Try
            dt = doRecordsetToDataset(objsql.GetSql_Ordenes_ws()).Tables(0)
            list = New List(Of Orden)
            For Each dr As DataRow In dt.Rows
                t = New Orden
                t.Id_Orden = CInt(dr(0).ToString)
                t.cod_Cliente = dr(1).ToString
                t.razon_social = dr(2).ToString
                t.colaborador = dr(3).ToString
                t.paciente = dr(4).ToString
                ' Both dates are converted from text, so an order with no delivery date, which
                ' becomes "", fails the conversion and the list is lost.
                t.fecha_Alta = CDate(dr(5).ToString)
                t.fecha_Entrega = CDate(dr(6).ToString)
                t.estado = dr(7).ToString
                t.Descripcion = dr(8).ToString
                t.guia = dr(9).ToString
                t.color_cuello = dr(10).ToString
                t.Id_Prescripcion = dr(11).ToString
                list.Add(t)
            Next
            Return list
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Returns the status history of the orders. Nothing is passed to getSQL_Ordenes_Estado, and
    ''' the rows are mapped by position, with an integer ID in column 1 and a date in column 3. Any
    ''' failure returns Nothing.
    ''' </summary>
    Public Function get_Db_Estado_Ordenes() As List(Of Estado_Orden)
        Dim dt As DataTable
        Dim t As Estado_Orden
        Dim list As List(Of Estado_Orden)
        Try
            dt = doRecordsetToDataset(objsql.getSQL_Ordenes_Estado(Nothing)).Tables(0)
            list = New List(Of Estado_Orden)
            For Each dr As DataRow In dt.Rows
                t = New Estado_Orden
                t.Orden = dr(0).ToString
                t.ID = CInt(dr(1).ToString)
                t.Estado = dr(2).ToString
                t.Fecha_Estado = CDate(dr(3).ToString)
                t.Albaran = dr(4).ToString
                list.Add(t)
            Next
            Return list
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Runs the six statements of a new order, starting with the counter update, inside one
    ''' transaction on one connection. Either all of them commit or, on the first failure, all are
    ''' rolled back and the exception is passed on to the caller.
    ''' </summary>
    Public Sub DoInsert_Orden(ByVal UpdateSQL_Num As String, ByVal insertSQL_Ord As String, ByVal insertSQL_Ord_cab As String, _
                              ByVal insertSQL_Ord_col As String, ByVal insertSQL_Ord_odont As String, ByVal insertSql_Orden_Dir As String)

        Using dbCn As OleDbConnection = dbConection()
            Dim dbCm As New OleDbCommand
            Dim trans As OleDbTransaction

            dbCm.Connection = dbCn

            Try
                dbCn.Open()
                ' ReadCommitted is requested explicitly. Every command below must carry this
                ' transaction, because a command on a connection with an open transaction but no
                ' Transaction set is rejected by the provider.
                trans = dbCn.BeginTransaction(IsolationLevel.ReadCommitted)
                dbCm.Connection = dbCn
                dbCm.Transaction = trans
                ' The counter update runs first, so the number it reserves is rolled back together
                ' with the inserts if any later insert fails.
                dbCm.CommandText = UpdateSQL_Num
                dbCm.ExecuteNonQuery()

                dbCm.CommandText = insertSQL_Ord
                dbCm.ExecuteNonQuery()

                dbCm.CommandText = insertSQL_Ord_cab
                dbCm.ExecuteNonQuery()

                dbCm.CommandText = insertSQL_Ord_col
                dbCm.ExecuteNonQuery()

                dbCm.CommandText = insertSQL_Ord_odont
                dbCm.ExecuteNonQuery()

                dbCm.CommandText = insertSql_Orden_Dir
                dbCm.ExecuteNonQuery()

                ' Nothing is visible to other connections until this commit. If the Using block
                ' exits without it, the open transaction is discarded when the connection is
                ' disposed.
                trans.Commit()
            Catch ex As Exception
                Try
                    ' If Open or BeginTransaction failed, trans is still Nothing. The inner Try
                    ' absorbs the exception from Rollback, so the original error is the one
                    ' rethrown.
                    trans.Rollback()
                Catch

                End Try
                ' Rethrown, unlike the update and delete methods, so callers of this method learn
                ' that the order was not saved.
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Two-statement version of DoInsert_Orden: the counter update and then the main order insert,
    ''' in one transaction. A failure rolls both back, but the exception is not passed on, so the
    ''' caller cannot tell that nothing was saved.
    ''' </summary>
    Public Sub DoInsert_Orden_Principal(ByVal UpdateSQL_Num As String, ByVal insertSQL_Ord As String)

        Using dbCn As OleDbConnection = dbConection()
            Dim dbCm As New OleDbCommand
            Dim trans As OleDbTransaction

            dbCm.Connection = dbCn

            Try
                dbCn.Open()
                trans = dbCn.BeginTransaction(IsolationLevel.ReadCommitted)
                dbCm.Connection = dbCn
                dbCm.Transaction = trans
                dbCm.CommandText = UpdateSQL_Num
                dbCm.ExecuteNonQuery()

                dbCm.CommandText = insertSQL_Ord
                dbCm.ExecuteNonQuery()

                trans.Commit()
            Catch ex As Exception
                Try
                    trans.Rollback()
                Catch

                End Try
                ' Exit Sub ends the method quietly. The Using block still disposes the connection
                ' on the way out.
                Exit Sub
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Updates an order's three parts in one transaction. The cab statement is optional: passing
    ''' Nothing skips it. The other two are always run. Failures roll back and are not reported to
    ''' the caller.
    ''' </summary>
    Public Sub DoUpdate_Orden(ByVal UpdateSQL_Ord As String, ByVal UpdateSQL_Ord_cab As String, ByVal updateSQL_Ord_col As String)
        Using dbCn As OleDbConnection = dbConection()
            Dim dbCm As New OleDbCommand
            Dim trans As OleDbTransaction

            dbCm.Connection = dbCn

            Try
                dbCn.Open()
                trans = dbCn.BeginTransaction(IsolationLevel.ReadCommitted)
                dbCm.Connection = dbCn
                dbCm.Transaction = trans
                dbCm.CommandText = UpdateSQL_Ord
                dbCm.ExecuteNonQuery()

                ' CommandText is assigned before the check. When the statement is Nothing the
                ' command is simply not executed, and the next assignment replaces the text.
                dbCm.CommandText = UpdateSQL_Ord_cab
                If Not IsNothing(UpdateSQL_Ord_cab) Then
                    dbCm.ExecuteNonQuery()
                End If

                dbCm.CommandText = updateSQL_Ord_col
                dbCm.ExecuteNonQuery()

                trans.Commit()
            Catch ex As Exception
                Try
                    trans.Rollback()
                Catch

                End Try
                Exit Sub
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Deletes an order's five parts in one transaction, in the order given. On any failure all
    ''' deletes are rolled back and the method returns without raising, so a partial delete is never
    ''' kept.
    ''' </summary>
    Public Sub DoDelete_Orden(ByVal delSQL_Ord As String, ByVal delSQL_Ord_cab As String, ByVal delSql_Ord_col As String,
                              ByVal delSql_Ord_odont As String, ByVal delSql_Orden_Dir As String)

        Using dbCn As OleDbConnection = dbConection()
            Dim dbCm As New OleDbCommand
            Dim trans As OleDbTransaction
            dbCm.Connection = dbCn

            Try
                dbCn.Open()
                trans = dbCn.BeginTransaction(IsolationLevel.ReadCommitted)
                dbCm.Connection = dbCn
                dbCm.Transaction = trans
                dbCm.CommandText = delSQL_Ord
                dbCm.ExecuteNonQuery()

                dbCm.CommandText = delSQL_Ord_cab
                dbCm.ExecuteNonQuery()

                dbCm.CommandText = delSql_Ord_col
                dbCm.ExecuteNonQuery()

                dbCm.CommandText = delSql_Ord_odont
                dbCm.ExecuteNonQuery()

                dbCm.CommandText = delSql_Orden_Dir
                dbCm.ExecuteNonQuery()

                trans.Commit()
            Catch ex As Exception
                Try
                    trans.Rollback()
                Catch

                End Try
                Exit Sub
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Reads one order's status fields into the ByRef arguments and returns True when a row was
    ''' read. Null dates fall back to today or Nothing, and null document numbers become "0". When
    ''' blog is True, a line is appended to w after a successful read. An empty result or failure
    ''' returns False and writes no log line.
    ''' </summary>
    Public Function get_Db_GetOrden_ws(ByRef sid As String, ByRef sFchEnt As String, ByRef sCerrada As String, _
                                       ByRef sFchCie As String, ByRef sDocE As String, ByRef sDocF As String, _
                                       ByRef sMotivo As String, ByVal blog As Boolean, ByVal w As StreamWriter) As Boolean
        Dim dbCn As OleDbConnection
        Dim dscount As DataSet
        Dim dta As OleDbDataAdapter
        Dim dtt As DataTable
        dbCn = dbConection()
        get_Db_GetOrden_ws = False
        Try
            dbCn.Open()
            dta = New OleDbDataAdapter(objsql.GetSql_Orden_Ws(sid), dbCn)
            dscount = New DataSet("Rs")
            dta.Fill(dscount)
            dtt = dscount.Tables(0)
            If Not dtt Is Nothing Then
                If IsDBNull(dtt.Rows(0).Item("Fecha_Entrega")) = False Then
                    ' Non-null dates go through FmtFechaGuion, while a null delivery date uses
                    ' today's ToShortDateString in the current culture format.
                    sFchEnt = objutil.FmtFechaGuion(True, CStr(dtt.Rows(0).Item("Fecha_Entrega")))
                Else
                    sFchEnt = Date.Now.ToShortDateString
                End If
                If IsDBNull(dtt.Rows(0).Item("Cerrada")) = False Then
                    sCerrada = CStr(dtt.Rows(0).Item("Cerrada"))
                Else
                    sCerrada = Nothing
                End If
                If IsDBNull(dtt.Rows(0).Item("Fecha_Cierre")) = False Then
                    sFchCie = objutil.FmtFechaGuion(True, CStr(dtt.Rows(0).Item("Fecha_Cierre")))
                Else
                    sFchCie = Nothing
                End If
                ' A missing document number becomes the string "0", not Nothing, so callers can
                ' compare against "0".
                If IsDBNull(dtt.Rows(0).Item("Doc_E")) = False Then
                    sDocE = CStr(dtt.Rows(0).Item("Doc_E"))
                Else
                    sDocE = CStr(0)
                End If
                If IsDBNull(dtt.Rows(0).Item("Doc_F")) = False Then
                    sDocF = CStr(dtt.Rows(0).Item("Doc_F"))
                Else
                    sDocF = CStr(0)
                End If
                If IsDBNull(dtt.Rows(0).Item("Incidencia")) = False Then
                    sMotivo = CStr(dtt.Rows(0).Item("Incidencia"))
                Else
                    sMotivo = Nothing
                End If

                get_Db_GetOrden_ws = True
            Else
                sFchEnt = Nothing
                sCerrada = Nothing
                sFchCie = Nothing
                sDocE = Nothing
                sDocE = Nothing
                sDocF = Nothing
                sMotivo = Nothing
                get_Db_GetOrden_ws = False
            End If
            dbCn.Close()
            ' This runs only after the read and close succeeded. w is only used when blog is True,
            ' so it may be Nothing otherwise.
            If blog = True Then Log("acceso db : Orden recuperada Ok", w)
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Lists the invoices from the pending query (with dias passed in, -15 by default) that already
    ''' have a non-blank Id_fiskaly in Facturas_Verifactu. For each row of the main reader, a second
    ''' parameterised lookup runs on the same connection. Rows without an id are skipped. On any
    ''' exception the invoices collected so far are returned.
    ''' </summary>
    Public Function Get_Facturas_Pendientes_AEAT(ByVal sDbFile As String, Optional ByVal dias As Integer = -15) As List(Of FacturaPendiente)
        Dim Result As New List(Of FacturaPendiente)
        Try
            Dim dbCn As OleDbConnection = dbConection_Ini(sDbFile)
            ' dbConection_Ini returns Nothing only when building the connection failed, and the
            ' caller then gets an empty list.
            If dbCn Is Nothing Then Return Result

            Dim sSql As String = objsql.GetSql_Facturas_Pendientes_AEAT(dias)
            Using dbCn

                dbCn.Open()
                Using dbCm As New OleDbCommand(sSql, dbCn)
                    Using reader As OleDbDataReader = dbCm.ExecuteReader()
                        While reader.Read()
                            ' A null Numero becomes 0 and is still looked up, so it only appears
                            ' in the result if Facturas_Verifactu has a row with Codigo 0.
                            Dim numero As Double = If(IsDBNull(reader("Numero")), 0, CDbl(reader("Numero")))
                            Dim idFiskaly As String = Nothing

                            ' Si existe en Facturas_Verifactu, consulta Id_fiskaly
                            Dim sSql2 As String = "SELECT Id_fiskaly FROM Facturas_Verifactu WHERE Codigo = ?"
                            ' OleDb binds ? placeholders by position, not by name, so the single
                            ' parameter added below fills the one ? in the WHERE clause.
                            Using dbCm2 As New OleDbCommand(sSql2, dbCn)
                                dbCm2.Parameters.Add(New OleDbParameter("Codigo", OleDbType.Double)).Value = numero
                                Dim result2 = dbCm2.ExecuteScalar()
                                If result2 IsNot Nothing AndAlso Not IsDBNull(result2) Then
                                    idFiskaly = result2.ToString()
                                End If
                            End Using

                            ' IsNullOrWhiteSpace drops both missing and blank ids, so a Verifactu
                            ' row whose Id_fiskaly is "  " does not count as pending.
                            If Not String.IsNullOrWhiteSpace(idFiskaly) Then
                                Result.Add(New FacturaPendiente With {
                                .Codigo = numero,
                                .IdFiskaly = idFiskaly
                            })
                            End If
                        End While
                    End Using
                End Using
            End Using

            Return Result
        Catch ex As Exception
            ' Result may already hold entries added before the failure, so a partial list comes
            ' back instead of an exception.
            Return Result
        End Try
    End Function

    ''' <summary>
    ''' Sets Facturado to 11 and stores the registration CSV and the fiskaly invoice id on the
    ''' Facturas row whose Numero equals dCodigo. It opens its own connection to sDbFile. Errors are
    ''' swallowed, so the caller cannot tell whether the row was updated.
    ''' </summary>
    Public Shared Sub MarcarFacturaValidada(ByVal dCodigo As Double, ByVal sIdFiskaly As String, ByVal sRegistrationCsv As String, ByVal sDbFile As String)
        Try
            Dim dbCn As OleDbConnection = dbConection_Ini(sDbFile)
            If dbCn Is Nothing Then Exit Sub

            dbCn.Open()

            Dim sSql As String = "UPDATE Facturas " &
                             "SET Facturado = 11, " &
                             "    registrationCsv = ?, " &
                             "    invoiceId = ? " &
                             "WHERE Numero = ?"

            Using dbCm As New OleDbCommand(sSql, dbCn)
                ' Parameters must be added in the same order as the ? marks: registrationCsv,
                ' invoiceId, then Numero. The names given here are ignored by OleDb.
                dbCm.Parameters.Add(New OleDbParameter("registrationCsv", OleDbType.VarChar)).Value = sRegistrationCsv
                dbCm.Parameters.Add(New OleDbParameter("invoiceId", OleDbType.VarChar)).Value = sIdFiskaly
                dbCm.Parameters.Add(New OleDbParameter("Codigo", OleDbType.Double)).Value = dCodigo
                dbCm.ExecuteNonQuery()
            End Using

            dbCn.Close()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same statement as MarcarFacturaValidada, but it writes Facturado 9 and stores sErrores in
    ''' the registrationCsv column. Failures are silent.
    ''' </summary>
    Public Shared Sub MarcarFacturaRechazada(ByVal dCodigo As Double, ByVal sIdFiskaly As String, ByVal sErrores As String, ByVal sDbFile As String)
        Try
            Dim dbCn As OleDbConnection = dbConection_Ini(sDbFile)
            If dbCn Is Nothing Then Exit Sub

            dbCn.Open()

            Dim sSql As String = "UPDATE Facturas " &
                             "SET Facturado = 9, " &
                             "    registrationCsv = ?, " &
                             "    invoiceId = ? " &
                             "WHERE Numero = ?"

            Using dbCm As New OleDbCommand(sSql, dbCn)
                dbCm.Parameters.Add(New OleDbParameter("registrationCsv", OleDbType.VarChar)).Value = sErrores
                dbCm.Parameters.Add(New OleDbParameter("invoiceId", OleDbType.VarChar)).Value = sIdFiskaly
                dbCm.Parameters.Add(New OleDbParameter("Numero", OleDbType.Double)).Value = dCodigo
                dbCm.ExecuteNonQuery()
            End Using

            dbCn.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes Facturado 10 and stores the error text in registrationCsv, trimmed to 255 characters.
    ''' Failures, including a Nothing sError, are swallowed.
    ''' </summary>
    Public Shared Sub MarcarFacturaError(ByVal dCodigo As Double, ByVal sIdFiskaly As String, ByVal sError As String, ByVal sDbFile As String)
        Try
            Dim dbCn As OleDbConnection = dbConection_Ini(sDbFile)
            If dbCn Is Nothing Then Exit Sub

            dbCn.Open()

            Dim sSql As String = "UPDATE Facturas " &
                             "SET Facturado = 10, " &
                             "    registrationCsv = ?, " &
                             "    invoiceId = ? " &
                             "WHERE Numero = ?"

            Using dbCm As New OleDbCommand(sSql, dbCn)
                ' Long messages are cut to their first 255 characters, so a 300-character error
                ' stores characters 0 to 254. A message of 255 characters or fewer is stored
                ' whole.
                dbCm.Parameters.Add(New OleDbParameter("registrationCsv", OleDbType.VarChar)).Value = If(sError.Length > 255, sError.Substring(0, 255), sError)
                dbCm.Parameters.Add(New OleDbParameter("invoiceId", OleDbType.VarChar)).Value = sIdFiskaly
                dbCm.Parameters.Add(New OleDbParameter("Numero", OleDbType.Double)).Value = dCodigo
                dbCm.ExecuteNonQuery()
            End Using

            dbCn.Close()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Inserts one Facturas_Verifactu row linking invoice dCodigo to its fiskaly id, url, QR image
    ''' bytes and QR text. This is the table that Get_Facturas_Pendientes_AEAT and Leer_Verifactu
    ''' read. Failures, such as a duplicate key or a missing file, are swallowed.
    ''' </summary>
    Public Shared Sub Insertar_Verifactu(ByVal dCodigo As Double, ByVal sId_fiskaly As String, ByVal surl As String,
                                         ByVal sQr As Byte(), ByVal stextoqr As String, ByVal sDbFile As String)
        Try
            Dim dbCn As OleDbConnection = dbConection_Ini(sDbFile)
            If dbCn Is Nothing Then Exit Sub

            dbCn.Open()

            Dim sSql As String = "INSERT INTO Facturas_Verifactu (Codigo, Id_fiskaly, url, Qr, Texto_qr) " &
                             "VALUES (?, ?, ?, ?, ?)"

            Using dbCm As New OleDbCommand(sSql, dbCn)
                dbCm.Parameters.Add(New OleDbParameter("Codigo", OleDbType.Double)).Value = dCodigo
                dbCm.Parameters.Add(New OleDbParameter("Id_fiskaly", OleDbType.VarChar)).Value = sId_fiskaly
                dbCm.Parameters.Add(New OleDbParameter("url", OleDbType.VarChar)).Value = surl
                ' VarBinary carries the raw QR bytes unchanged. A Nothing array is passed through
                ' as the parameter value as given.
                dbCm.Parameters.Add(New OleDbParameter("Qr", OleDbType.VarBinary)).Value = sQr
                dbCm.Parameters.Add(New OleDbParameter("Texto_qr", OleDbType.VarChar)).Value = stextoqr
                dbCm.ExecuteNonQuery()
            End Using

            dbCn.Close()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reads the Verifactu row for invoice dCodigo and returns the QR bytes, QR text, url and
    ''' fiskaly id as a named tuple. The tuple order differs from the SELECT column order. When no
    ''' row matches, the connection cannot be built or any error occurs, all four elements are
    ''' Nothing.
    ''' </summary>
    Public Shared Function Leer_Verifactu(ByVal dCodigo As Double, ByVal sDbFile As String) _
    As (ByteQr As Byte(), sqrtexto As String, doc_url As String, idFiskaly As String)
        Try
            Dim dbCn As OleDbConnection = dbConection_Ini(sDbFile)
            If dbCn Is Nothing Then Return (Nothing, Nothing, Nothing, Nothing)

            Dim sSql As String = "SELECT Id_fiskaly, url, Qr, Texto_qr FROM Facturas_Verifactu WHERE Codigo = ?"
            Using dbCn
                dbCn.Open()
                Using dbCm As New OleDbCommand(sSql, dbCn)
                    dbCm.Parameters.Add(New OleDbParameter("Codigo", OleDbType.Double)).Value = dCodigo
                    Using reader = dbCm.ExecuteReader()
                        If reader.Read() Then
                            ' ToString on a DBNull gives "", so a stored null text column comes
                            ' back as an empty string. Only the QR bytes can come back as Nothing
                            ' from a found row.
                            Dim idFiskaly = reader("Id_fiskaly").ToString()
                            Dim url = reader("url").ToString()
                            Dim textoQr = reader("Texto_qr").ToString()
                            Dim qr As Byte() = Nothing
                            If Not IsDBNull(reader("Qr")) Then
                                qr = CType(reader("Qr"), Byte())
                            End If

                            ' Returning from inside the Using blocks still disposes the reader,
                            ' command and connection.
                            Return (qr, textoQr, url, idFiskaly)
                        End If
                    End Using
                End Using
            End Using
            Return (Nothing, Nothing, Nothing, Nothing)
        Catch ex As Exception
            Return (Nothing, Nothing, Nothing, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Writes a fixed date into Empresas.Fecha_VF for company sEmp. The date depends only on sTipo,
    ''' compared case-insensitively: "NIF" and "nif" both pick the first constant. Any other sTipo
    ''' returns before opening a connection. Errors are swallowed.
    ''' </summary>
    Public Shared Sub Actualizar_Fiskaly_Fecha(ByVal sTipo As String, sEmp As String, ByVal sDbFile As String)
        Try
            ' Define la fecha según el tipo
            Dim fecha As DateTime
            ' The two dates are fixed tick counts built with the DateTime(Long) constructor, so
            ' the value written never depends on the current clock.
            If LCase(sTipo) = "nif" Then
                fecha = New DateTime(639499104000000000)
            ElseIf LCase(sTipo) = "cif" Then
                fecha = New DateTime(639343584000000000)
            Else
                Exit Sub
            End If

            ' The connection is opened only after a valid sTipo was found, so an unknown type
            ' never touches the database.
            Dim dbCn As OleDbConnection = dbConection_Ini(sDbFile)
            If dbCn Is Nothing Then Exit Sub

            dbCn.Open()

            Dim sSql As String = "UPDATE Empresas SET Fecha_VF = ? WHERE Codigo = ?"
            Using dbCm As New OleDbCommand(sSql, dbCn)
                dbCm.Parameters.Add(New OleDbParameter("Fecha_VF", OleDbType.Date)).Value = fecha
                dbCm.Parameters.Add(New OleDbParameter("Codigo", OleDbType.VarChar)).Value = sEmp
                dbCm.ExecuteNonQuery()
            End Using

            dbCn.Close()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Fills a DataSet from sSql on its own connection and returns the first table, or Nothing on
    ''' any failure, including when the connection was never built.
    ''' </summary>
    Private Function doRecordsetToDataTable(ByVal sSql As String) As DataTable
        Dim dbCn As OleDbConnection
        Dim dscount As DataSet
        Dim dta As OleDbDataAdapter
        Dim dtt As DataTable
        Dim Result As DataTable
        Result = Nothing
        dbCn = dbConection()
        Try
            dbCn.Open()
            dta = New OleDbDataAdapter(sSql, dbCn)
            dscount = New DataSet("Rs")
            dta.Fill(dscount)
            dtt = dscount.Tables(0)
            If Not dtt Is Nothing Then
                Result = dtt
            End If

            dbCn.Close()
        Catch
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Shared loader behind the list methods. It returns the filled DataSet, whose tables are
    ''' detached from the database once the connection is closed, or Nothing on any failure. Callers
    ''' that index .Tables(0) turn that Nothing into a NullReferenceException handled, or not, by
    ''' their own Try.
    ''' </summary>
    Public Function doRecordsetToDataset(ByVal sSql As String) As DataSet
        Dim dbCn As OleDbConnection
        Dim dscount As DataSet
        Dim dta As OleDbDataAdapter
        Dim Result As DataSet

        Result = Nothing
        dbCn = dbConection()
        Try
            dbCn.Open()
            dta = New OleDbDataAdapter(sSql, dbCn)
            dscount = New DataSet("Rs")
            dta.Fill(dscount)
            Result = dscount

            dbCn.Close()
        Catch
            ' The connection may be unopened or already open here; the null-conditional call
            ' covers the case where dbConection returned Nothing.
            dbCn?.Close()
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Runs sSql and writes the result as XML to sExpPath + sXmlFile. Nothing is inserted between
    ''' the two, so sExpPath must end with a path separator: "exp\" and "a.xml" give "exp\a.xml".
    ''' Failures, including a failed write, are swallowed.
    ''' </summary>
    Public Sub doRecorsetToXml(ByVal sExpPath As String, ByVal sSql As String, ByVal sXmlFile As String)
        Dim dbCn As OleDbConnection
        Dim dscount As DataSet
        Dim dta As OleDbDataAdapter

        dbCn = dbConection()
        Try
            dbCn.Open()
            dta = New OleDbDataAdapter(sSql, dbCn)
            dscount = New DataSet("Rs")
            dta.Fill(dscount)
            ' WriteXml uses the DataSet name "Rs" as the root element, with one child element per
            ' row of the filled table.
            dscount.WriteXml(sExpPath + sXmlFile)

            dbCn.Close()
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Builds, but does not open, an OleDb Jet 4.0 connection to the file named under Laboratorio /
    ''' File in auxiliary.config. If the constructor throws, a line is appended to the daily log
    ''' under the application's Log folder and Nothing is returned. Every instance method here calls
    ''' this anew, so each query uses a fresh connection.
    ''' </summary>
    Private Function dbConection() As OleDbConnection
        ' The config file is read again on every call, so a change to the database path takes
        ' effect on the next query without a restart.
        Dim sFilePathIn As String = New ConfigXml("auxiliary.config").GetValue("Laboratorio", "File")
        Dim appPath = My.Application.Info.DirectoryPath
        Dim sFilePathLogFile As String
        sFilePathLogFile = appPath + "\Log\"
        dbConection = Nothing
        Try
            dbConection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + sFilePathIn)
        Catch
            ' The log file is named day_month_year.txt with no zero-padding, so the day and month
            ' parts take one or two digits. File.AppendText creates the file when it is absent.
            Using w As StreamWriter = File.AppendText(sFilePathLogFile & DateTime.Now.Day & "_" & DateTime.Now.Month & "_" & DateTime.Now.Year & ".txt")
                Log("Data error open con : " + sFilePathIn, w)
            End Using
        End Try

    End Function
    ''' <summary>
    ''' Shared twin of dbConection for the Shared invoice methods. The database file comes from the
    ''' caller, not from the config file. On a failure it only opens and closes the daily log file
    ''' without writing to it, then returns Nothing.
    ''' </summary>
    Private Shared Function dbConection_Ini(ByVal sDbfile As String) As OleDbConnection
        Dim appPath = My.Application.Info.DirectoryPath
        Dim sFilePathLogFile As String
        sFilePathLogFile = appPath + "\Log\"
        dbConection_Ini = Nothing
        Try
            dbConection_Ini = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + sDbfile)
        Catch
            Using w As StreamWriter = File.AppendText(sFilePathLogFile & DateTime.Now.Day & "_" & DateTime.Now.Month & "_" & DateTime.Now.Year & ".txt")
            End Using
        End Try

    End Function
    ''' <summary>
    ''' Executes one non-query statement on a fresh connection with no transaction. Errors are
    ''' passed back to the caller, and Using closes the connection either way.
    ''' </summary>
    Public Sub DoInsert(ByVal insertSQL As String)
        Using dbCn As OleDbConnection = dbConection()
            Dim dbCm As New OleDbCommand(insertSQL)
            dbCm.Connection = dbCn
            Try
                dbCn.Open()
                dbCm.ExecuteNonQuery()
            Catch ex As Exception
                Throw
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Returns the first cell of the first row as a string. The result is "0" when that cell is
    ''' null, and "error" when the query fails or returns no rows, because Rows(0) then throws.
    ''' Callers such as get_Db_Alb_doc_ws use the result directly, so "0" and "error" can flow into
    ''' file names.
    ''' </summary>
    Public Function get_Db_StrField_0(ByVal sSql As String) As String
        Dim dbCn As OleDbConnection
        Dim dscount As DataSet
        Dim dta As OleDbDataAdapter
        Dim dtt As DataTable
        dbCn = dbConection()
        get_Db_StrField_0 = "0"
        Try
            dbCn.Open()
            dta = New OleDbDataAdapter(sSql, dbCn)
            dscount = New DataSet("Rs")
            dta.Fill(dscount)
            dtt = dscount.Tables(0)
            If Not dtt Is Nothing Then
                ' Only a non-null cell replaces the "0" default, so a row with a null value and a
                ' row holding 0 look the same to the caller.
                If IsDBNull(dtt.Rows(0)(0)) = False Then
                    get_Db_StrField_0 = CStr(dtt.Rows(0)(0))
                End If
            Else
                get_Db_StrField_0 = "0"
            End If
            dbCn.Close()
        Catch
            ' The connection is not closed on this path. The caller only sees the string "error".
            get_Db_StrField_0 = "error"
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when the query yields at least one row and the first cell of that row is
    ''' non-null. No rows makes Rows(0) throw, so a missing record, a null value and a failed query
    ''' all give False.
    ''' </summary>
    Public Function get_Db_StrField_Exist(ByVal sSql As String) As Boolean
        Dim dbCn As OleDbConnection
        Dim dscount As DataSet
        Dim dta As OleDbDataAdapter
        Dim dtt As DataTable
        dbCn = dbConection()
        get_Db_StrField_Exist = False
        Try
            dbCn.Open()
            dta = New OleDbDataAdapter(sSql, dbCn)
            dscount = New DataSet("Rs")
            dta.Fill(dscount)
            dtt = dscount.Tables(0)
            If Not dtt Is Nothing Then
                If IsDBNull(dtt.Rows(0)(0)) = False Then
                    get_Db_StrField_Exist = True
                End If
            Else
                get_Db_StrField_Exist = False
            End If
            dbCn.Close()
        Catch
            get_Db_StrField_Exist = False
        End Try
    End Function
    ''' <summary>
    ''' Appends a three-part entry to w: a blank line with the "Log :" marker, the long time and
    ''' date, then the indented message. Write errors are ignored, so logging never stops the
    ''' caller, and the caller owns and closes w.
    ''' </summary>
    Public Sub Log(ByVal logMessage As String, ByVal w As TextWriter)
        Try
            ' Starting with CrLf keeps each entry on new lines even when the previous write did
            ' not end with a line break.
            w.Write(ControlChars.CrLf + "Log : ")
            w.WriteLine("{0} {1}", DateTime.Now.ToLongTimeString, DateTime.Now.ToLongDateString())
            w.WriteLine("  :{0}", logMessage)
        Catch
        End Try
    End Sub
End Class
