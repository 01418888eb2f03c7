Imports System
Imports System.Data.OleDb
Imports System.Data.ODBC
Imports Xml_File
Imports Utils_vb

''' <summary>
''' Builds SQL statements as plain strings in the Access/Jet dialect, with #…# date literals, Delete
''' *, DateAdd and Date(). Nothing is executed here: each method only returns text for a caller to
''' run. Values are pasted straight into the text. Some text values have single quotes doubled and
''' some do not, and numeric ids go in unquoted, so callers must pass digits for them.
''' </summary>
Public Class sqltxt
       ''' <summary>
       ''' Shared formatter for date literals and numbers. FmtFecha(True, d) yields #year/month/day#
       ''' with unpadded parts, and FmtNumero(x, 6) yields a point-separated value with six
       ''' decimals.
       ''' </summary>
       Private objutil As dbUtils = New dbUtils
       Public Sub New()
       End Sub

       ''' <summary>
       ''' Selects the highest counter of one series in the Numeradores row for the current year.
       ''' Only "A", "B" and "C" add a column to the select list.
       ''' </summary>
       Public Function GetSQL_Orden_MaxId(ByVal sSerie As String) As String
           ' The current year becomes text and is compared as a quoted string with Periodo.
           Dim sAhora As String = Year(Now)
           Dim sSql As String
           sSql = "SELECT"

           Select Case sSerie
               Case "A"
                   sSql = sSql & "  Max(Numeradores.Orden_a) AS MáxDeOrden"
               Case "B"
                   sSql = sSql & "  Max(Numeradores.Orden_b) AS MáxDeOrden"
               Case "C"
                   sSql = sSql & "  Max(Numeradores.Orden_c) AS MáxDeOrden"
           End Select

           sSql = sSql & " FROM Numeradores"
           ' Grouping by Periodo and then filtering with HAVING leaves at most one row per
           ' matching period. The result is empty when no row exists for the current year.
           sSql = sSql & " GROUP BY Numeradores.Periodo"
           sSql = sSql & " HAVING (((Numeradores.Periodo)='" & sAhora & "'));"

           GetSQL_Orden_MaxId = sSql

       End Function

       ''' <summary>
       ''' Writes iNum into the same series column and the same current-year row that
       ''' GetSQL_Orden_MaxId reads. The series letters map to columns in the same way in both
       ''' methods.
       ''' </summary>
       Public Function UpdateSql_NumOrden(ByVal sSerie As String, iNum As Integer)
           Dim sAhora As String = Year(Now)
           Dim sSql As String
           sSql = "UPDATE"

           Select Case sSerie
               Case "A"
                   sSql = sSql & " Numeradores SET Numeradores.Orden_a = " & iNum
               Case "B"
                   sSql = sSql & " Numeradores SET Numeradores.Orden_b = " & iNum
               Case "C"
                   sSql = sSql & " Numeradores SET Numeradores.Orden_c = " & iNum
           End Select

           ' Only the current year's row is updated. If that row does not exist, the statement
           ' changes nothing.
           sSql = sSql & " WHERE (((Numeradores.Periodo)='" & sAhora & "'));"

           UpdateSql_NumOrden = sSql

       End Function

       ''' <summary>
       ''' The selected columns carry the same names as the Transportista properties. Rows are
       ''' ordered by carrier code.
       ''' </summary>
       Public Function GetSql_Transportistas() As String
           Dim vTabla As String = "Transportistas"

           Dim sSql As String
           sSql = "SELECT"
           sSql = sSql & " Codigo,"
           sSql = sSql & " Nombre, Razon_Social, NIF, Direccion, Codigo_Postal, Poblacion, " & _
                         " Provincia, Telefono, Movil, E_Mail "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " Order By Codigo"

           GetSql_Transportistas = sSql
       End Function

       ''' <summary>
       ''' Returns a row only when a contact with that external id exists, so an empty result means
       ''' "not found". Here the id is compared as quoted text.
       ''' </summary>
       Public Function GetSql_Contactos_Existe(sId As String) As String
           Dim vTabla As String = "Contactos"

           Dim sSql As String
           sSql = "Select"
           sSql = sSql & " ExternalId "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " ( ExternalId = " & " '" & sId & "')"

           GetSql_Contactos_Existe = sSql
       End Function

       ''' <summary>
       ''' Returns one row with column Nuevo_Codigo. On an empty table, MAX yields Null rather than
       ''' a number.
       ''' </summary>
       Public Function GetSQL_Contactos_MaxId() As String
           Dim sSql As String
           Dim vTabla As String = "Contactos"
           sSql = "SELECT MAX(Codigo) AS Nuevo_Codigo FROM " & vTabla

           GetSQL_Contactos_MaxId = sSql

       End Function
       ''' <summary>
       ''' Text fields have each single quote doubled, so a'b is stored as 'a''b'. Codigo is quoted
       ''' but not escaped. ExternalID goes in unquoted. Movil, Transportista and the other cliente
       ''' fields are not inserted.
       ''' </summary>
       Public Function GetSql_Contactos_Insert(ByVal myCT As cliente) As String
           Dim sSql As String
           Dim vTabla As String = "Contactos"

           sSql = "INSERT INTO " & vTabla
           sSql = sSql & " ( Codigo, Externalid, Nombre, Razon_Social,"
           sSql = sSql & " NIF,  Direccion,"
           sSql = sSql & " Codigo_Postal, Poblacion, Provincia, Telefono, E_Mail"
           sSql = sSql & " ) Values ( '"
           ' The values follow the order of the column list above: Codigo, then Externalid, then
           ' Nombre and the rest.
           sSql = sSql & myCT.Codigo & "'," & myCT.ExternalID & ",'" & Replace(myCT.Nombre, "'", "''") & "','" & Replace(myCT.Razon_Social, "'", "''") & "','" & Replace(myCT.NIF, "'", "''")
           sSql = sSql & "','" & Replace(myCT.Direccion, "'", "''") & "','" & Replace(myCT.Codigo_Postal, "'", "''") & "','" & Replace(myCT.Poblacion, "'", "''") & "','" & Replace(myCT.Provincia, "'", "''")
           sSql = sSql & "','" & Replace(myCT.Telefono, "'", "''") & "','" & Replace(myCT.E_Mail, "'", "''") & "')"

           GetSql_Contactos_Insert = sSql
       End Function

       ''' <summary>
       ''' Unlike the contacts check, the external id is compared unquoted, as a number.
       ''' </summary>
       Public Function GetSql_Existe_Cliente(sId As String) As String
           Dim vTabla As String = "Clientes"

           Dim sSql As String
           sSql = "Select"
           sSql = sSql & " ExternalId "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " ( ExternalId =  " & sId & ")"

           GetSql_Existe_Cliente = sSql
       End Function
       ''' <summary>
       ''' Joins each delivery address to its customer. An address whose Codigo matches no customer
       ''' is dropped by the INNER JOIN. Id is aliased to Codigo, and the address's own E_Mail
       ''' becomes e_mail_doc. E_Mail, Activo, Colegiado and E_Mail_admin come from the customer.
       ''' The row therefore has the same columns as GetSql_Clientes, except ExternalID.
       ''' </summary>
       Public Function GetSql_Clientes_Direcciones() As String
           Dim sSql As String

           sSql = "Select"
           sSql = sSql & " Clientes_Direcciones.Id as Codigo, Clientes_Direcciones.Nombre, Clientes_Direcciones.Razon_Social, Clientes_Direcciones.NIF, Clientes_Direcciones.Direccion, Clientes_Direcciones.Codigo_Postal, Clientes_Direcciones.Poblacion, Clientes_Direcciones.Provincia, Clientes_Direcciones.Telefono, Clientes_Direcciones.Movil, Clientes.E_Mail, Clientes_Direcciones.Transportista, Clientes.Activo, Clientes.Colegiado, Clientes.E_Mail_admin, Clientes_Direcciones.E_Mail As e_mail_doc"
           sSql = sSql & " From Clientes_Direcciones INNER Join Clientes On Clientes_Direcciones.Codigo = Clientes.Codigo"
           sSql = sSql & " Order By Clientes_Direcciones.Codigo"

           GetSql_Clientes_Direcciones = sSql
       End Function

       ''' <summary>
       ''' Column order follows the cliente properties, from Codigo through ExternalID.
       ''' </summary>
       Public Function GetSql_Clientes() As String
           Dim vTabla As String = "Clientes"

           Dim sSql As String
           sSql = "Select"
           sSql = sSql & " Codigo, Nombre, Razon_Social, NIF, Direccion, Codigo_Postal, Poblacion," & _
                         " Provincia, Telefono, Movil, E_Mail, Transportista, Activo, Colegiado, E_Mail_admin, E_Mail_doc, ExternalID"
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " Order By Codigo"

           GetSql_Clientes = sSql
       End Function

       ''' <summary>
       ''' Same columns as GetSql_Clientes, restricted to one quoted customer code. No activo filter
       ''' is applied.
       ''' </summary>
       Public Function GetSql_Cliente(sId As String) As String
           Dim vTabla As String = "Clientes"

           Dim sSql As String
           sSql = "Select"
           sSql = sSql & " Codigo, Nombre, Razon_Social, NIF, Direccion, Codigo_Postal, Poblacion," & _
                         " Provincia, Telefono, Movil, E_Mail, Transportista, Activo, Colegiado, E_Mail_admin, E_Mail_doc, ExternalID"
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " Where (Codigo = '" & sId & "')"
           sSql = sSql & " Order By Codigo"

           GetSql_Cliente = sSql
       End Function

       ''' <summary>
       ''' Columns match the Prescriptor properties, Id included.
       ''' </summary>
       Public Function GetSql_Clientes_Colaboradores() As String
           Dim vTabla As String = "Clientes_Colaboradores"

           Dim sSql As String
           sSql = "Select"
           sSql = sSql & " Id, Codigo, Nombre, NIF, Direccion, Codigo_Postal, Poblacion," & _
                         " Provincia, Telefono, Movil, E_Mail,  Activo, Colegiado"
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " Order By Codigo"

           GetSql_Clientes_Colaboradores = sSql
       End Function

       ''' <summary>
       ''' Finds active customer codes by accounting account. More than one row comes back if
       ''' several active customers share the account.
       ''' </summary>
       Public Function GetSql_Clientes_Codigo(sId As String) As String
           Dim vTabla As String = "Clientes"

           Dim sSql As String
           sSql = "Select"
           sSql = sSql & " Codigo "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " ( Cta_Contable = " & " '" & sId & "' and activo <> 0 )"

           GetSql_Clientes_Codigo = sSql
       End Function

       ''' <summary>
       ''' Maps an address ID to the customer code that owns it.
       ''' </summary>
       Public Function GetSql_Clientes_Codigo_Direccion(sId As String) As String
           Dim vTabla As String = "Clientes_Direcciones"

           Dim sSql As String
           sSql = "SELECT"
           sSql = sSql & " Codigo "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " ( ID = " & " '" & sId & "' )"

           GetSql_Clientes_Codigo_Direccion = sSql
       End Function

       ''' <summary>
       ''' Returns billing and accounting settings for one customer. Aliases rename several columns,
       ''' for example Forma_Pago to Pago and Condicion_1 to ImpBonif. An inactive customer yields
       ''' no row.
       ''' </summary>
       Public Function GetSql_Clientes_DatosConta(sId As String) As String
           Dim vTabla As String = "Clientes"

           Dim sSql As String
           sSql = "SELECT"
           sSql = sSql & " Codigo, Razon_Social "
           sSql = sSql & " , Transportista"
           sSql = sSql & " , Forma_Pago as Pago, Divisa, Impuesto, IRPF, Serie, Tarifa"
           sSql = sSql & " , Descuento as Dto, Descuento_pp as Dto_PP"
           sSql = sSql & " , Cta_Contable, Cta_Contrapartida, Banco, Recargo"
           sSql = sSql & " , Concepto, Bonificacion_1 as Bonificación, Condicion_1 as ImpBonif"
           sSql = sSql & " , Tipo_Factura_A as Factura_A, Tipo_Factura_B as Factura_B, Tipo_Factura_C as Factura_C"
           sSql = sSql & " , Documento_P, Documento_A, Documento_F, Aviso, Incorporar, Texto_Aviso"
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " ( Codigo = " & " '" & sId & "' and activo <> 0 )"

           GetSql_Clientes_DatosConta = sSql
       End Function

       ''' <summary>
       ''' Returns the address block with Razon_Social aliased to Empresa.
       ''' GetSql_Clientes_Direccion_comercial returns the same shape, so either result can be read
       ''' the same way.
       ''' </summary>
       Public Function GetSql_Clientes_Cabecera_Direccion(sId As String) As String
           Dim vTabla As String = "Clientes"

           Dim sSql As String
           sSql = "SELECT"
           sSql = sSql & " Nombre, Razon_Social as Empresa,"
           sSql = sSql & " NIF,  Direccion,"
           sSql = sSql & " Codigo_Postal, Poblacion, Provincia, Telefono"
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " ( Codigo = " & " '" & sId & "' and activo <> 0 )"

           GetSql_Clientes_Cabecera_Direccion = sSql
       End Function

       ''' <summary>
       ''' Same column shape as the customer header query, but read from an address row by its ID
       ''' and without an activo filter.
       ''' </summary>
       Public Function GetSql_Clientes_Direccion_comercial(sId As String) As String
           Dim vTabla As String = "Clientes_Direcciones"

           Dim sSql As String
           sSql = "SELECT"
           sSql = sSql & " Nombre, Razon_Social as Empresa,"
           sSql = sSql & " NIF,  Direccion,"
           sSql = sSql & " Codigo_Postal, Poblacion, Provincia, Telefono"
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " ( ID = " & " '" & sId & "')"

           GetSql_Clientes_Direccion_comercial = sSql
       End Function

       Public Function GetSql_Clientes_Centro(sId As String) As String
           Dim vTabla As String = "Clientes"

           Dim sSql As String
           sSql = "SELECT"
           sSql = sSql & " Centro "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " ( Codigo = " & " '" & sId & "' )"

           GetSql_Clientes_Centro = sSql
       End Function

       ''' <summary>
       ''' Both bounds are today's date whatever sId holds, since the "dia" case assigns the same
       ''' values. Each date makes a round trip through ToShortDateString and CDate in the current
       ''' culture before FmtFecha formats it.
       ''' </summary>
       Public Function getSQL_Albaranes_num_fecha(Optional sId As String = Nothing) As String
           Dim vTabla As String = "Albaranes"
           Dim d1 As String = System.DateTime.Today.ToShortDateString
           Dim d2 As String = System.DateTime.Today.ToShortDateString

           Select Case sId
               Case "dia"
                   d1 = System.DateTime.Today.ToShortDateString
                   d2 = System.DateTime.Today.ToShortDateString
           End Select

           Dim sSql As String
           sSql = "Select"
           sSql = sSql & " Albaranes.Numero, Albaranes.Fecha, Albaranes.Codigo As Cod_Cliente, Albaranes.Razon_Social, Albaranes.Serie, Albaranes.Referencia, Albaranes.Descuento, Albaranes.Descuento_PP, Albaranes.Gastos, Albaranes.Total, Albaranes.Doc_E, Albaranes.Base"
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE (((Albaranes.Fecha) BETWEEN " & objutil.FmtFecha(True, CDate(d1)) & " AND " & objutil.FmtFecha(True, CDate(d2)) & " ));"


           getSQL_Albaranes_num_fecha = sSql
       End Function

       ''' <summary>
       ''' Numero is compared unquoted, so sId must be numeric text.
       ''' </summary>
       Public Function GetSql_Alb_Ws(sId As String) As String
           Dim vTabla As String = "Albaranes"

           Dim sSql As String
           sSql = "SELECT"
           sSql = sSql & " Fecha, Total "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " (((Numero)=" & sId & "));"

           GetSql_Alb_Ws = sSql
       End Function
       ''' <summary>
       ''' Returns every line of one delivery note, matched by its Numero.
       ''' </summary>
       Public Function GetSql_AlbLinDaltarel_ws(sId As String) As String
           Dim vTabla As String = "Albaranes_Lineas"

           Dim sSql As String
           sSql = "SELECT"
           sSql = sSql & " Albaranes_Lineas.ID, Albaranes_Lineas.Numero, Albaranes_Lineas.Codigo, Albaranes_Lineas.Descripcion, Albaranes_Lineas.Cantidad, Albaranes_Lineas.Precio, Albaranes_Lineas.DTO, Albaranes_Lineas.IVA, Albaranes_Lineas.Importe, Albaranes_Lineas.Lote"
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " (((Numero)=" & sId & "));"

           GetSql_AlbLinDaltarel_ws = sSql
       End Function
       ''' <summary>
       ''' Returns delivery notes whose Doc_E equals the given number, and only those with Estado
       ''' 10.
       ''' </summary>
       Public Function GetSql_AlbDaltarel_ws(sId As String) As String
           Dim vTabla As String = "Albaranes"

           Dim sSql As String
           sSql = "Select"
           sSql = sSql & " Albaranes.Numero, Albaranes.Fecha, Albaranes.Codigo As Cod_Cliente, Albaranes.Razon_Social, Albaranes.Serie, Albaranes.Referencia, Albaranes.Descuento, Albaranes.Descuento_PP, Albaranes.Gastos, Albaranes.Total, Albaranes.Doc_E, Albaranes.Base"
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " (((Doc_E)=" & sId & ") AND ((Estado)= 10));"

           GetSql_AlbDaltarel_ws = sSql
       End Function

       ''' <summary>
       ''' The INNER JOIN drops orders that have no Ordenes_Color row. An order with several colour
       ''' rows appears once per row.
       ''' </summary>
       Public Function GetSql_Ordenes_ws() As String
           Dim sSql As String
           sSql = "Select"
           sSql = sSql & " Ordenes.Numero, Ordenes.Codigo, Ordenes.Razon_Social, Ordenes.Colaborador, Ordenes.Referencia, Ordenes.Fecha, Ordenes.Fecha_Entrega, Ordenes.Cerrada, Ordenes.Descripcion, Ordenes_Color.Guia, Ordenes_Color.Color, Ordenes.Prescripcion"
           sSql = sSql & " From Ordenes INNER Join Ordenes_Color On Ordenes.Numero = Ordenes_Color.Codigo;"
           GetSql_Ordenes_ws = sSql
       End Function

       ''' <summary>
       ''' Filters on the Orden column rather than Numero, and only where Facturado is 3. Doc_F is
       ''' returned under the name Numero.
       ''' </summary>
       Public Function GetSql_Orden_Doc_F(sId As String) As String
           Dim vTabla As String = "Ordenes"

           Dim sSql As String


           sSql = "Select"
           sSql = sSql & " Doc_F As Numero "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " ( Orden =  " & sId & ") And ((Facturado)=3)"

           GetSql_Orden_Doc_F = sSql
       End Function

       ''' <summary>
       ''' Tests existence through the Orden column. An empty result means no such order.
       ''' </summary>
       Public Function GetSql_Existe_Orden(sId As String) As String
           Dim vTabla As String = "Ordenes"

           Dim sSql As String


           sSql = "Select"
           sSql = sSql & " Orden "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " ( Orden =  " & sId & ")"

           GetSql_Existe_Orden = sSql
       End Function

       Public Function GetSql_Orden_Ws(sId As String) As String
           Dim vTabla As String = "Ordenes"

           Dim sSql As String

           sSql = "Select"
           sSql = sSql & " Numero, Fecha_Entrega, Cerrada, Fecha_Cierre, Doc_E, Doc_F, Incidencia "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " ( Numero =  " & sId & ")"

           GetSql_Orden_Ws = sSql
       End Function
       ''' <summary>
       ''' Returns the Paciente field of the order with this Numero.
       ''' </summary>
       Public Function GetSql_Orden_Paciente(sId As String) As String
           Dim vTabla As String = "Ordenes"

           Dim sSql As String

           sSql = "Select"
           sSql = sSql & " Paciente "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " ( Numero =  " & sId & ")"

           GetSql_Orden_Paciente = sSql
       End Function

       ''' <summary>
       ''' Matches external prescription numbers on orders in Estado 11 or 0.
       ''' GetSql_Orden_Update_NumPres sets Estado 11 when it links a prescription to an order.
       ''' </summary>
       Public Function GetSql_Existe_Prescripcion(sId As String) As String
           Dim vTabla As String = "Ordenes"

           Dim sSql As String


           sSql = "Select"
           sSql = sSql & " Doc_E "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " ( Doc_E =  " & sId & " And (Estado = 11 Or Estado = 0))"

           GetSql_Existe_Prescripcion = sSql
       End Function

       ''' <summary>
       ''' Narrower than GetSql_Existe_Prescripcion: requires Estado 11 and Cerrada equal to
       ''' 'Rechazada'.
       ''' </summary>
       Public Function GetSql_Existe_Prescripcion_Rechazada(sId As String) As String
           Dim vTabla As String = "Ordenes"

           Dim sSql As String


           sSql = "Select"
           sSql = sSql & " Doc_E "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & " ( Doc_E =  " & sId & " And Estado = 11 And Cerrada =" & "'Rechazada')"

           GetSql_Existe_Prescripcion_Rechazada = sSql
       End Function


       ''' <summary>
       ''' By default the range is today to today. With "mes" the range starts on the first of the
       ''' current month, so on the 17th it covers days 1 to 17. Orders are filtered by
       ''' Fecha_Cierre.
       ''' </summary>
       Public Function getSQL_Ordenes_Estado(Optional sId As String = Nothing) As String
           Dim d1 As String = System.DateTime.Today.ToShortDateString
           Dim d2 As String = System.DateTime.Today.ToShortDateString

           Select Case sId
               Case "mes"
                   d1 = New Date(System.DateTime.Today.Year, System.DateTime.Today.Month, 1).ToShortDateString
                   d2 = System.DateTime.Today.ToShortDateString
           End Select

           Dim sSql As String
           sSql = "SELECT Numero, Prescripcion, Cerrada, Fecha_Cierre, Ordenes.Doc_F"
           sSql = sSql & " FROM Ordenes"
           sSql = sSql & " WHERE (((Ordenes.Fecha_Cierre) BETWEEN " & objutil.FmtFecha(True, CDate(d1)) & " AND " & objutil.FmtFecha(True, CDate(d2)) & " ));"


           getSQL_Ordenes_Estado = sSql

       End Function

       ''' <summary>
       ''' sId is echoed back as a constant ID column, and every row carries the fixed Estado '30'.
       ''' Cerrada may equal sEstado or sEstado followed by " Prueba", so "X" matches both "X" and
       ''' "X Prueba". The date strings are parsed by CDate in the current culture.
       ''' </summary>
       Public Function getSQL_Ordenes_Nuevas_Estado(sId As String, iOrigen As Integer, sFecha_ini As String, sFecha_Fin As String, sEstado As String) As String
           Dim sSql As String
           sSql = "SELECT '" & sId & "' AS ID, Ordenes.Doc_e AS Numero, '30' AS Estado"
           sSql = sSql & " FROM Ordenes"
           sSql = sSql & " WHERE (((Ordenes.Doc_e)>0) AND ((Ordenes.Cerrada) ='" & sEstado & "' OR (Ordenes.Cerrada) ='" & sEstado & " Prueba' ) AND ((Ordenes.Estado)= " & iOrigen & " ) AND ((Ordenes.Fecha_Cierre) BETWEEN " & objutil.FmtFecha(True, CDate(sFecha_ini)) & " AND " & objutil.FmtFecha(True, CDate(sFecha_Fin)) & " ));"


           getSQL_Ordenes_Nuevas_Estado = sSql
       End Function

       ''' <summary>
       ''' Same filter as getSQL_Ordenes_Nuevas_Estado, but returns the prescription and the
       ''' internal order number instead of a fixed state.
       ''' </summary>
       Public Function getSQL_Ordenes_Nuevas_Fotos_Estado(sId As String, iOrigen As Integer, sFecha_ini As String, sFecha_Fin As String, sEstado As String) As String
           Dim sSql As String
           sSql = "SELECT '" & sId & "' AS ID, Ordenes.Doc_e AS prescripcion, Ordenes.numero"
           sSql = sSql & " FROM Ordenes"
           sSql = sSql & " WHERE (((Ordenes.Doc_e)>0) AND ((Ordenes.Cerrada) ='" & sEstado & "' OR (Ordenes.Cerrada) ='" & sEstado & " Prueba' ) AND ((Ordenes.Estado)= " & iOrigen & " ) AND ((Ordenes.Fecha_Cierre) BETWEEN " & objutil.FmtFecha(True, CDate(sFecha_ini)) & " AND " & objutil.FmtFecha(True, CDate(sFecha_Fin)) & " ));"

           getSQL_Ordenes_Nuevas_Fotos_Estado = sSql
       End Function
       ''' <summary>
       ''' Like getSQL_Ordenes_Nuevas_Fotos_Estado, but without any Cerrada condition, so every
       ''' closing state in the range matches.
       ''' </summary>
       Public Function getSQL_Ordenes_Nuevas_Fotos(sId As String, iOrigen As Integer, sFecha_ini As String, sFecha_Fin As String, sEstado As String) As String
           Dim sSql As String
           sSql = "SELECT '" & sId & "' AS ID, Ordenes.Doc_e AS prescripcion, Ordenes.numero"
           sSql = sSql & " FROM Ordenes"
           sSql = sSql & " WHERE (((Ordenes.Doc_e)>0) AND ((Ordenes.Estado)= " & iOrigen & " ) AND ((Ordenes.Fecha_Cierre) BETWEEN " & objutil.FmtFecha(True, CDate(sFecha_ini)) & " AND " & objutil.FmtFecha(True, CDate(sFecha_Fin)) & " ));"

           getSQL_Ordenes_Nuevas_Fotos = sSql
       End Function


       ''' <summary>
       ''' Fixed Estado '60'. Cerrada must match exactly, with no " Prueba" variant. The range
       ''' applies to the order's Fecha, not to Fecha_Cierre.
       ''' </summary>
       Public Function getSQL_Ordenes_Rechazo_Estado(sId As String, iOrigen As Integer, sFecha_ini As String, sFecha_Fin As String, sEstado As String) As String
           Dim sSql As String
           sSql = "SELECT '" & sId & "' AS ID, Ordenes.Doc_e AS Numero, '60' AS Estado"
           sSql = sSql & " FROM Ordenes"
           sSql = sSql & " WHERE (((Ordenes.Doc_e)>0) AND ((Ordenes.Cerrada)='" & sEstado & "' ) AND ((Ordenes.Estado)= " & iOrigen & " ) AND ((Ordenes.Fecha) BETWEEN " & objutil.FmtFecha(True, CDate(sFecha_ini)) & " AND " & objutil.FmtFecha(True, CDate(sFecha_Fin)) & " ));"


           getSQL_Ordenes_Rechazo_Estado = sSql
       End Function

       ''' <summary>
       ''' Fixed Estado '40'. Cerrada must match exactly, and the range applies to Fecha_Cierre.
       ''' </summary>
       Public Function getSQL_Ordenes_Cerradas_Estado(sId As String, iOrigen As Integer, sFecha_ini As String, sFecha_Fin As String, sEstado As String) As String
           Dim sSql As String
           sSql = "SELECT '" & sId & "' AS ID, Ordenes.Doc_e AS Numero, '40' AS Estado"
           sSql = sSql & " FROM Ordenes"
           sSql = sSql & " WHERE (((Ordenes.Doc_e)>0) AND ((Ordenes.Cerrada)='" & sEstado & "' ) AND ((Ordenes.Estado)= " & iOrigen & " ) AND ((Ordenes.Fecha_Cierre) BETWEEN " & objutil.FmtFecha(True, CDate(sFecha_ini)) & " AND " & objutil.FmtFecha(True, CDate(sFecha_Fin)) & " ));"

           getSQL_Ordenes_Cerradas_Estado = sSql
       End Function

       ''' <summary>
       ''' Uses the same Doc_e and Estado 11-or-0 condition as GetSql_Existe_Prescripcion, but
       ''' returns the internal Numero.
       ''' </summary>
       Public Function GetSql_Orden_NumeroByPrescrip(sId As String) As String
           Dim vTabla As String = "Ordenes"

           Dim sSql As String


           sSql = "SELECT"
           sSql = sSql & " Numero "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & "(((Ordenes.Doc_e)=" & sId & " ) AND ((Ordenes.Estado)= 11 or (Ordenes.Estado)= 0 ));"

           GetSql_Orden_NumeroByPrescrip = sSql
       End Function
       ''' <summary>
       ''' Filters on the order's Numero, not on Doc_e, with the same Estado 11-or-0 condition.
       ''' </summary>
       Public Function GetSql_Orden_NumeroControlByPrescrip(sId As String) As String
           Dim vTabla As String = "Ordenes"

           Dim sSql As String


           sSql = "SELECT"
           sSql = sSql & " Numero_Control "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & "(((Ordenes.Numero)=" & sId & " ) AND ((Ordenes.Estado)= 11 or (Ordenes.Estado)= 0 ));"

           GetSql_Orden_NumeroControlByPrescrip = sSql
       End Function
       ''' <summary>
       ''' Filters like GetSql_Orden_NumeroControlByPrescrip, on Numero, but returns Caja.
       ''' </summary>
       Public Function GetSql_Orden_NumeroCajaByPrescrip(sId As String) As String
           Dim vTabla As String = "Ordenes"

           Dim sSql As String


           sSql = "SELECT"
           sSql = sSql & " Caja "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & "(((Ordenes.Numero)=" & sId & " ) AND ((Ordenes.Estado)= 11 or (Ordenes.Estado)= 0 ));"

           GetSql_Orden_NumeroCajaByPrescrip = sSql
       End Function

       Public Function GetSql_Orden_Prescrip(sId As String) As String
           Dim sSql As String
           Dim vTabla As String = "Ordenes"

           sSql = "SELECT"
           sSql = sSql & " Prescripcion "
           sSql = sSql & " FROM " & vTabla
           sSql = sSql & " WHERE"
           sSql = sSql & "(((Ordenes.Numero)=" & sId & " ));"

           GetSql_Orden_Prescrip = sSql
       End Function
       ''' <summary>
       ''' Always rewrites Colaborador. The value "0" means "leave unchanged" for sEstado,
       ''' sNumControl and sNumCaja. A non-"0" sEstado sets Cerrada, Descripcion and Fecha_Cierre
       ''' together.
       ''' </summary>
       Public Function GetSql_Orden_Update_estado(sId As String, sEstado As String, sDescripcion As String, sDoctor As String, dtFechacierre As String, dtFechaEnt As String, Optional sNumControl As String = "0", Optional sNumCaja As String = "0") As String
           Dim vTabla As String = "Ordenes"
           Dim bFecha As Boolean = False
           If IsDate(dtFechaEnt) Then
               bFecha = True
               ' Formats the date as dd/MM/yyyy and parses it back, which drops any time of day.
               ' The Date is then stored back into the String parameter, so CDate below reads it
               ' again in the current culture.
               dtFechaEnt = Date.ParseExact(CDate(dtFechaEnt).ToString("dd/MM/yyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo), "dd/MM/yyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo)
           End If

           Dim sSql As String
           sSql = "UPDATE "
           sSql = sSql & vTabla & " "
           sSql = sSql & "SET "
           sSql = sSql & " Ordenes.Colaborador = '" & Replace(sDoctor, "'", "''") & "' "
           If sEstado <> "0" Then
               sSql = sSql & ", Ordenes.Cerrada = '" & Replace(sEstado, "'", "''") & "' "
           End If
           If sEstado <> "0" Then
               sSql = sSql & ", Ordenes.Descripcion = '" & Replace(sDescripcion, "'", "''") & "' "
           End If
           If sNumControl <> "0" Then
               ' Numero_Control and Caja are written unquoted, so these arguments must be numeric
               ' text.
               sSql = sSql & ", Ordenes.Numero_Control = " & sNumControl & " "
           End If
           If sNumCaja <> "0" Then
               sSql = sSql & ", Ordenes.Caja = " & sNumCaja & " "
           End If
           If bFecha = True Then
               sSql = sSql & " , Fecha_Entrega = " & objutil.FmtFecha(True, CDate(dtFechaEnt))
           End If
           If sEstado <> "0" Then
               ' When sEstado is not "0", dtFechacierre must parse as a date, because CDate throws
               ' otherwise.
               sSql = sSql & " , Fecha_Cierre = " & objutil.FmtFecha(True, CDate(dtFechacierre))
           End If

           sSql = sSql & " WHERE ("
           sSql = sSql & "((Ordenes.Numero)=" & sId & ")"
           sSql = sSql & ");"

           GetSql_Orden_Update_estado = sSql
       End Function

       ''' <summary>
       ''' Writes -1 into ExternalCom, which is Access's value for True.
       ''' </summary>
       Public Function GetSql_Orden_Update_NewComent(sId As String) As String
           Dim vTabla As String = "Ordenes"
           Dim sSql As String
           sSql = "UPDATE " & vTabla & " "
           sSql = sSql & "SET "
           sSql = sSql & " Ordenes.ExternalCom = -1 "
           sSql = sSql & " WHERE ("
           sSql = sSql & "((Ordenes.Numero)=" & sId & ")"
           sSql = sSql & ");"

           GetSql_Orden_Update_NewComent = sSql
       End Function

       ''' <summary>
       ''' Puts the order into Estado 11 and copies the same number into both Doc_E and
       ''' Prescripcion. This is the state that the prescription lookup queries search for.
       ''' </summary>
       Public Function GetSql_Orden_Update_NumPres(sNumOrd As String, sNumPres As String) As String
           Dim vTabla As String = "Ordenes"

           Dim sSql As String
           sSql = "UPDATE "
           sSql = sSql & vTabla & " "
           sSql = sSql & "SET "
           sSql = sSql & " Ordenes.Estado = 11, Ordenes.Doc_E = " & sNumPres & ", Ordenes.Prescripcion = " & sNumPres
           sSql = sSql & " WHERE ("
           sSql = sSql & "((Ordenes.Numero)=" & sNumOrd & ")"
           sSql = sSql & ");"

           GetSql_Orden_Update_NumPres = sSql
       End Function

       ''' <summary>
       ''' Builds the order INSERT. The column list and the value list must stay in the same order.
       ''' Fecha_Entrega and Hora_Entrega are added to both lists under the same flags, so the two
       ''' counts always match. Fecha_Cierre reuses dtFecha, Cerrada is fixed to 'Prescripción',
       ''' Numero_control to 0 and Caja to '1'.
       ''' </summary>
       Public Function GetSql_Orden_Insert(sId As String, dtFecha As String, sSerie As String,
                                              sCod As String, sEmpresa As String, sTarifa As String, sAlmacen As String,
                                              sRef As String, sTransportista As String, sDivisa As String,
                                              dCambio As Double, dTotaldivisa As Double, sFPago As String,
                                              dDto As Double, dDtoPp As Double, dBase As Double,
                                              dPortes As Double, iImpuesto As Integer, dTotal As Double,
                                              iEstado As Integer, dImpImp As Double, bRecargo As Double, dImpRec As Double,
                                              dIrpf As Double, dImpIrpf As Double, sCtaContable As String,
                                              sCtaContrapartida As String, sConcepto As String, sTipoFactura As String,
                                              dtFechaEnt As String, bRepeticion As Boolean, sCaja As String, sDescripcion As String,
                                              sDoctor As String, sPrescripcion As String, sTipo As String, sDoc_E As String, iFotos As Integer,
                                              sExternalId As String, sCentro As String, dtHoraEnt As String) As String
           Dim sSql As String
           Dim bFecha As Boolean = False
           Dim bhora As Boolean = False
           Dim sNumControl As String = "0"
           Dim sHora As String

           ' Same date-only normalisation as in GetSql_Orden_Update_estado. A value that does not
           ' parse leaves the delivery date out of both lists.
           If IsDate(dtFechaEnt) Then
               bFecha = True
               dtFechaEnt = Date.ParseExact(CDate(dtFechaEnt).ToString("dd/MM/yyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo), "dd/MM/yyyy", System.Globalization.DateTimeFormatInfo.InvariantInfo)
           End If
           ' The time column is included only when dtHoraEnt parses. FmtHora then writes unpadded
           ' parts, so 9:05 becomes #9:5:0#.
           If IsDate(dtHoraEnt) Then
               bhora = True
               sHora = CDate(dtHoraEnt).ToShortTimeString
           End If
           ' Turns a missing product type into '0', so Tipo_Producto never gets empty text from
           ' Nothing.
           If IsNothing(sTipo) Then
               sTipo = "0"
           End If


           sSql = "INSERT INTO " & "Ordenes" & " ("
           sSql = sSql & " Numero, Fecha, Codigo, Razon_Social, Tarifa, Serie, Almacen,"
           sSql = sSql & " Referencia, Transportista, Divisa, Valor_Divisa, Total_Divisa,"
           sSql = sSql & " Forma_Pago, Descuento, Descuento_PP, Base, Gastos, Impuesto,"
           sSql = sSql & " Importe_Impuestos, Recargo, Importe_recargo, IRPF, Importe_IRPF,"
           sSql = sSql & " Total, Doc_E, CTA_Contable, CTA_Contrapartida, Concepto,"
           sSql = sSql & " Documento_P, Estado, Numero_control, Fecha_Cierre, Cerrada,"
           sSql = sSql & " Repeticion, Caja, Descripcion, Colaborador, Prescripcion, Tipo_Producto, Imagenes, ExternalID, Centro"
           If bFecha = True Then
               sSql = sSql & " , Fecha_Entrega"
           End If
           If bhora = True Then
               sSql = sSql & " , Hora_Entrega"
           End If
           sSql = sSql & " )"
           ' sId goes in unquoted as the order number. The order date becomes a #year/month/day#
           ' literal, and sCod is quoted without escaping.
           sSql = sSql & " values (" & sId & ", " & objutil.FmtFecha(True, CDate(dtFecha)) & ", '" & sCod & "',"
           ' Razon_Social has apostrophes replaced by a middle dot instead of doubled, so the
           ' stored name differs from the input.
           sSql = sSql & " '" & Replace(sEmpresa, "'", "·") & "', '" & sTarifa & "', '" & sSerie & "',"
           sSql = sSql & " '" & sAlmacen & "', '" & sRef & "',"
           ' Each decimal passes through FmtNumero with six places, giving a point separator
           ' whatever the culture. For example, 2.5 becomes 2.500000 and 0 becomes 0.000000.
           sSql = sSql & " '" & sTransportista & "', '" & sDivisa & "', " & objutil.FmtNumero(dCambio, 6) & ","
           sSql = sSql & " " & objutil.FmtNumero(dTotaldivisa, 6) & ", '" & sFPago & "', " & objutil.FmtNumero(dDto, 6) & ","
           sSql = sSql & " " & objutil.FmtNumero(dDtoPp, 6) & ", " & objutil.FmtNumero(dBase, 6) & ", " & objutil.FmtNumero(dPortes, 6) & ", " & iImpuesto & ","
           sSql = sSql & " " & objutil.FmtNumero(dImpImp, 6) & ", " & bRecargo & ", " & objutil.FmtNumero(dImpRec, 6) & ","
           sSql = sSql & " " & objutil.FmtNumero(dIrpf, 6) & ", " & objutil.FmtNumero(dImpIrpf, 6) & ", " & objutil.FmtNumero(dTotal, 6) & ","
           ' Doc_E is written unquoted, so sDoc_E must be numeric text.
           sSql = sSql & " " & sDoc_E & ", '" & sCtaContable & "',"
           sSql = sSql & " '" & sCtaContrapartida & "', '" & sConcepto & "','" & sTipoFactura & "',"
           sSql = sSql & " " & iEstado & "," & sNumControl & "," & objutil.FmtFecha(True, CDate(dtFecha)) & ", 'Prescripción',"
           ' CInt of a Boolean gives -1 for True and 0 for False, and that number is written as
           ' quoted text.
           sSql = sSql & " '" & CInt(bRepeticion) & "',"
           sSql = sSql & " '" & "1" & "',"
           sSql = sSql & " '" & Replace(sDescripcion, "'", "''") & "',"
           sSql = sSql & " '" & Replace(sDoctor, "'", "''") & "',"
           sSql = sSql & " '" & Replace(sPrescripcion, "'", "''") & "',"
           sSql = sSql & " '" & sTipo & "',"
           sSql = sSql & " '" & iFotos & "',"
           sSql = sSql & " '" & Replace(sExternalId, "'", "''") & "',"
           sSql = sSql & " '" & Replace(sCentro, "'", "''") & "'"
           If bFecha = True Then
               sSql = sSql & ", " & objutil.FmtFecha(True, CDate(dtFechaEnt)) & ""
           End If
           If bhora = True Then
               sSql = sSql & ", " & objutil.FmtHora(True, CDate(dtHoraEnt)) & ""
           End If
           sSql = sSql & " )"

           GetSql_Orden_Insert = sSql
       End Function

       ''' <summary>
       ''' sOrden is written unquoted. Codigo and Descripcion have single quotes doubled.
       ''' </summary>
       Public Function GetSql_Orden_Insert_Productos(sOrden As String, sCodigo As String, Icant As Integer, Sdescrip As String) As String
           Dim sSql As String
           Dim vTabla As String = "Ordenes_Productos"

           sSql = "INSERT INTO " & vTabla
           sSql = sSql & " ( Numero, Codigo, Descripcion, Cantidad"
           sSql = sSql & " ) Values ( "
           sSql = sSql & sOrden & ",'" & Replace(sCodigo, "'", "''") & "','" & Replace(Sdescrip, "'", "''") & "'," & Icant
           sSql = sSql & ")"

           GetSql_Orden_Insert_Productos = sSql

       End Function

       ''' <summary>
       ''' Writes the delivery address of an order. The id column is fixed to 1, and sOrden goes in
       ''' unquoted as the order number.
       ''' </summary>
       Public Function GetSql_Orden_Insert_Direccion(sCodigo As String, sOrden As String, sNif As String,
                                                  sNombre As String, sEmpresa As String, sDireccion As String,
                                                  sCp As String, sPoblacion As String, sProvincia As String, sTel As String) As String
           Dim sSql As String
           Dim vTabla As String = "Ordenes_Cabecera"

           sSql = "INSERT INTO " & vTabla
           sSql = sSql & " ( Codigo, Numero, Nombre, Razon_Social,"
           sSql = sSql & " NIF,  Direccion,"
           sSql = sSql & " Codigo_Postal, Poblacion, Provincia, Telefono, id"
           sSql = sSql & " ) Values ( '"
           sSql = sSql & sCodigo & "'," & sOrden & ",'" & Replace(sNombre, "'", "''") & "','" & Replace(sEmpresa, "'", "''") & "','" & Replace(sNif, "'", "''")
           sSql = sSql & "','" & Replace(sDireccion, "'", "''") & "','" & Replace(sCp, "'", "''") & "','" & Replace(sPoblacion, "'", "''") & "','" & Replace(sProvincia, "'", "''")
           sSql = sSql & "','" & Replace(sTel, "'", "''") & "', 1 )"

           GetSql_Orden_Insert_Direccion = sSql

       End Function
       ''' <summary>
       ''' Creates the comments row with Id fixed to 1, keyed by the quoted order id.
       ''' GetSql_Orden_Cabecera_Update later prepends text to this row.
       ''' </summary>
       Public Function GetSql_Orden_Cabecera_Insert(sId As String, sComentario As String, sComentarioLab As String) As String
           Dim sSql As String
           Dim vTabla As String = "Ordenes_Comentarios"

           sSql = "INSERT INTO " & vTabla & " ("
           sSql = sSql & " Id, Codigo, Comentarios, Descripcion)"
           sSql = sSql & " Values ( " & 1 & " , '" & sId & "', '" & Replace(sComentario, "'", "''") & "',"
           sSql = sSql & " '" & Replace(sComentarioLab, "'", "''") & "' "
           sSql = sSql & " )"

           GetSql_Orden_Cabecera_Insert = sSql

       End Function
       ''' <summary>
       ''' Id is fixed to 1. The guide and colour values are quoted but not escaped, unlike in
       ''' GetSql_Orden_Color_Base_Insert.
       ''' </summary>
       Public Function GetSql_Orden_Color_Insert(sId As String, sGuia As String, sColor As String) As String
           Dim sSql As String
           Dim vTabla As String = "Ordenes_Color"

           sSql = "INSERT INTO " & vTabla & " ("
           sSql = sSql & " Id, Codigo, Guia, Color )"
           sSql = sSql & " Values ( " & 1 & " , '" & sId & "', '" & sGuia & "',"
           sSql = sSql & " '" & sColor & "' "
           sSql = sSql & " )"

           GetSql_Orden_Color_Insert = sSql

       End Function
       ''' <summary>
       ''' Adds the three extra shade columns I2, D2 and C2, and doubles single quotes in every text
       ''' value.
       ''' </summary>
       Public Function GetSql_Orden_Color_Base_Insert(sId As String, sGuia As String, sColor As String, sIncisal As String, sDentina As String, sCuello As String) As String
           Dim sSql As String
           Dim vTabla As String = "Ordenes_Color"

           sSql = "INSERT INTO " & vTabla & " ("
           sSql = sSql & " Id, Codigo, Guia, Color, I2, D2, C2 )"
           sSql = sSql & " Values ( " & 1 & " , '" & sId & "', '" & Replace(sGuia, "'", "''") & "',"
           sSql = sSql & " '" & Replace(sColor, "'", "''") & "', "
           sSql = sSql & " '" & Replace(sIncisal, "'", "''") & "', "
           sSql = sSql & " '" & Replace(sDentina, "'", "''") & "', "
           sSql = sSql & " '" & Replace(sCuello, "'", "''") & "' "
           sSql = sSql & " )"

           GetSql_Orden_Color_Base_Insert = sSql

       End Function
       ''' <summary>
       ''' Selects the colour row through its Codigo, compared unquoted, and overwrites only Guia
       ''' and Color.
       ''' </summary>
       Public Function GetSql_Orden_Color_Update(sId As String, sGuia As String, sColor As String) As String
           Dim vTabla As String = "Ordenes_Color"

           Dim sSql As String
           sSql = "UPDATE " & vTabla & " "
           sSql = sSql & "SET "
           sSql = sSql & "Guia= '" & sGuia & "' "
           sSql = sSql & ", Color = '" & sColor & "' "
           sSql = sSql & " WHERE ("
           sSql = sSql & "((Codigo)=" & sId & ")"
           sSql = sSql & ");"

           GetSql_Orden_Color_Update = sSql

       End Function

       Public Function GetSql_Orden_BaseColor_Update(sId As String, sGuia As String, sColor As String, sIncisal As String, sDentina As String, sCuello As String) As String
           Dim vTabla As String = "Ordenes_Color"

           Dim sSql As String
           sSql = "UPDATE " & vTabla & " "
           sSql = sSql & "SET "
           sSql = sSql & "Guia= '" & Replace(sGuia, "'", "''") & "' "
           sSql = sSql & ", Color = '" & Replace(sColor, "'", "''") & "' "
           sSql = sSql & ", I2 = '" & Replace(sIncisal, "'", "''") & "' "
           sSql = sSql & ", D2 = '" & Replace(sDentina, "'", "''") & "' "
           sSql = sSql & ", C2 = '" & Replace(sCuello, "'", "''") & "' "
           sSql = sSql & " WHERE ("
           sSql = sSql & "((Codigo)=" & sId & ")"
           sSql = sSql & ");"

           GetSql_Orden_BaseColor_Update = sSql

       End Function

       ''' <summary>
       ''' Each nonzero item of cColPzas adds a column P plus its value, and a matching True is
       ''' added later in the same order. For example, items 11, 0 and 21 add P11 and P21 and two
       ''' True values. The impression values follow the column order (yeso, silicona, alginato,
       ''' ceras, cubetas), not the parameter order.
       ''' </summary>
       Public Function GetSql_Piezas_Insert(sId As String, cColPzas As Collection, ipres_yesos_sup As Integer, ipres_yesos_inf As Integer, ipres_alginato_sup As Integer, ipres_alginato_inf As Integer, ipres_silicona_sup As Integer, ipres_silicona_inf As Integer, ipres_ceras_sup As Integer, ipres_ceras_inf As Integer, ipres_cubetas_sup As Integer, ipres_cubetas_inf As Integer, spres_otros As String, iArticulador As Integer) As String
           Dim sSql As String
           Dim vTabla As String = "Ordenes_Odontograma"
           Dim pza As Object

           sSql = "INSERT INTO " & vTabla & " ("
           sSql = sSql & " Id"
           sSql = sSql & " , Codigo, Yeso_sup, Yeso_Inf, Silicona_Sup, Silicona_Inf"
           sSql = sSql & " , Alginato_Sup, Alginato_Inf, Ceras_Sup, Ceras_Inf, Cubetas_Sup"
           sSql = sSql & " , Cubetas_Inf, Otros, Articulador"
           For Each pza In cColPzas
               If Not pza = 0 Then
                   sSql = sSql & " , P" & pza
               End If
           Next
           sSql = sSql & " ) Values ( "
           sSql = sSql & " 1 ," & sId
           ' The integer counts are written as quoted text.
           sSql = sSql & ", '" & ipres_yesos_sup & "'"
           sSql = sSql & ", '" & ipres_yesos_inf & "'"
           sSql = sSql & ", '" & ipres_silicona_sup & "'"
           sSql = sSql & ", '" & ipres_silicona_inf & "'"
           sSql = sSql & ", '" & ipres_alginato_sup & "'"
           sSql = sSql & ", '" & ipres_alginato_inf & "'"
           sSql = sSql & ", '" & ipres_ceras_sup & "'"
           sSql = sSql & ", '" & ipres_ceras_inf & "'"
           sSql = sSql & ", '" & ipres_cubetas_sup & "'"
           sSql = sSql & ", '" & ipres_cubetas_inf & "'"
           sSql = sSql & ", '" & spres_otros & "'"
           sSql = sSql & ", '" & iArticulador & "'"

           For Each pza In cColPzas
               If Not pza = 0 Then
                   sSql = sSql & " , True"
               End If
           Next
           sSql = sSql & " );"

           GetSql_Piezas_Insert = sSql
       End Function

       ''' <summary>
       ''' Writes one Boolean per tooth column in four groups of eight. VB concatenation turns each
       ''' Boolean into the text True or False, which the SQL reads as a literal.
       ''' </summary>
       Public Function GetSql_Pzas_Insert(sId As String, p11 As Boolean, p12 As Boolean, p13 As Boolean, p14 As Boolean, p15 As Boolean, p16 As Boolean, p17 As Boolean, p18 As Boolean, p21 As Boolean, p22 As Boolean, p23 As Boolean, p24 As Boolean, p25 As Boolean, p26 As Boolean, p27 As Boolean, p28 As Boolean, p31 As Boolean, p32 As Boolean, p33 As Boolean, p34 As Boolean, p35 As Boolean, p36 As Boolean, p37 As Boolean, p38 As Boolean, p41 As Boolean, p42 As Boolean, p43 As Boolean, p44 As Boolean, p45 As Boolean, p46 As Boolean, p47 As Boolean, p48 As Boolean) As String
           Dim sSql As String
           Dim vTabla As String = "Ordenes_Odontograma"

           sSql = "INSERT INTO " & vTabla & " ("
           sSql = sSql & " Id"
           sSql = sSql & " , Codigo, p11, p12, p13, p14, p15, p16, p17, p18"
           sSql = sSql & " , p21, p22, p23, p24, p25, p26, p27, p28"
           sSql = sSql & " , p31, p32, p33, p34, p35, p36, p37, p38"
           sSql = sSql & " , p41, p42, p43, p44, p45, p46, p47, p48"
           sSql = sSql & " ) Values ( "
           sSql = sSql & " 1 ," & sId
           sSql = sSql & ", " & p11
           sSql = sSql & ", " & p12
           sSql = sSql & ", " & p13
           sSql = sSql & ", " & p14
           sSql = sSql & ", " & p15
           sSql = sSql & ", " & p16
           sSql = sSql & ", " & p17
           sSql = sSql & ", " & p18
           sSql = sSql & ", " & p21
           sSql = sSql & ", " & p22
           sSql = sSql & ", " & p23
           sSql = sSql & ", " & p24
           sSql = sSql & ", " & p25
           sSql = sSql & ", " & p26
           sSql = sSql & ", " & p27
           sSql = sSql & ", " & p28
           sSql = sSql & ", " & p31
           sSql = sSql & ", " & p32
           sSql = sSql & ", " & p33
           sSql = sSql & ", " & p34
           sSql = sSql & ", " & p35
           sSql = sSql & ", " & p36
           sSql = sSql & ", " & p37
           sSql = sSql & ", " & p38
           sSql = sSql & ", " & p41
           sSql = sSql & ", " & p42
           sSql = sSql & ", " & p43
           sSql = sSql & ", " & p44
           sSql = sSql & ", " & p45
           sSql = sSql & ", " & p46
           sSql = sSql & ", " & p47
           sSql = sSql & ", " & p48
           sSql = sSql & " );"

           GetSql_Pzas_Insert = sSql

       End Function

       ''' <summary>
       ''' Prepends the new text to the stored value through Access's &amp; operator, with no
       ''' separator. Existing "b" plus new "a" becomes "ab".
       ''' </summary>
       Public Function GetSql_Orden_Cabecera_Update(sId As String, sComentario As String, sComentPzas As String) As String
           Dim vTabla As String = "Ordenes_Comentarios"

           Dim sSql As String
           sSql = "UPDATE " & vTabla & " "
           sSql = sSql & "SET "
           sSql = sSql & "Ordenes_Comentarios.Comentarios = " & "'" & Replace(sComentario, "'", "''") & "'" & "& [Comentarios] "
           sSql = sSql & ", Ordenes_Comentarios.Descripcion = " & "'" & Replace(sComentPzas, "'", "''") & "'" & "& [Descripcion] "
           sSql = sSql & "WHERE ("
           sSql = sSql & "((Ordenes_Comentarios.Codigo)=" & sId & ")"
           sSql = sSql & ");"

           GetSql_Orden_Cabecera_Update = sSql

       End Function

       ''' <summary>
       ''' Deletes one order by Numero. Its comment, colour and odontogram rows are keyed by Codigo
       ''' and its address rows by Numero, and each has its own delete statement below.
       ''' </summary>
       Public Function GetSql_Orden_Delete(sId As String) As String
           Dim vTabla As String = "Ordenes"

           Dim sSql As String
           sSql = "Delete * From " & vTabla
           sSql = sSql & " WHERE ("
           sSql = sSql & "((Ordenes.Numero)=" & sId & ")"
           sSql = sSql & ");"

           GetSql_Orden_Delete = sSql

       End Function

       Public Function GetSql_Orden_Comentarios_Delete(sId As String) As String
           Dim vTabla As String = "Ordenes_Comentarios"

           Dim sSql As String
           sSql = "Delete * From " & vTabla
           sSql = sSql & " WHERE ("
           sSql = sSql & "((Codigo)=" & sId & ")"
           sSql = sSql & ");"

           GetSql_Orden_Comentarios_Delete = sSql

       End Function

       Public Function GetSql_Orden_Direccion_Delete(sId As String) As String
           Dim vTabla As String = "Ordenes_Cabecera"

           Dim sSql As String
           sSql = "Delete * From " & vTabla
           sSql = sSql & " WHERE ("
           sSql = sSql & "((Numero)=" & sId & ")"
           sSql = sSql & ");"

           GetSql_Orden_Direccion_Delete = sSql

       End Function

       Public Function GetSql_Orden_Color_Delete(sId As String) As String
           Dim vTabla As String = "Ordenes_Color"

           Dim sSql As String
           sSql = "Delete * From " & vTabla
           sSql = sSql & " WHERE ("
           sSql = sSql & "((Codigo)=" & sId & ")"
           sSql = sSql & ");"

           GetSql_Orden_Color_Delete = sSql

       End Function

       Public Function GetSql_Orden_Odontograma_Delete(sId As String) As String
           Dim vTabla As String = "Ordenes_Odontograma"

           Dim sSql As String
           sSql = "Delete * From " & vTabla
           sSql = sSql & " WHERE ("
           sSql = sSql & "((Codigo)=" & sId & ")"
           sSql = sSql & ");"

           GetSql_Orden_Odontograma_Delete = sSql

       End Function

       ''' <summary>
       ''' dCodigo goes in unquoted. Every text field has its single quotes doubled before quoting.
       ''' </summary>
       Public Function GetSql_Facturas_Verifactu_Insert(dCodigo As Double, sId_fiskaly As String, surl As String, sQr As String, stextoqr As String) As String
           Dim sSql As String
           Dim vTabla As String = "Facturas_Verifactu"

           sSql = "INSERT INTO "
           sSql += vTabla
           sSql += " (Codigo, Id_fiskaly, url, Qr, Textoqr) VALUES (" & dCodigo & ", '" & Replace(sId_fiskaly, "'", "''") & "', '" & Replace(surl, "'", "''") & "', '" & Replace(sQr, "'", "''") & "', '" & Replace(stextoqr, "'", "''") & "')"


           GetSql_Facturas_Verifactu_Insert = sSql
       End Function
       ''' <summary>
       ''' dias is an offset from today: -15 keeps invoices dated within the last fifteen days. A
       ''' zero argument is turned back into -15, and a positive value moves the cutoff into the
       ''' future.
       ''' </summary>
       Public Function GetSql_Facturas_Pendientes_AEAT(Optional ByVal dias As Integer = -15) As String
           Dim vTabla As String = "Facturas"

           If dias = 0 Then
               dias = -15
           End If

           Return "SELECT Numero FROM " & vTabla & " WHERE Facturado = 8 AND Facturado <> 11 AND Facturado <> 12 AND Fecha >= DateAdd('d', " & dias & ", Date())"
       End Function

   End Class
