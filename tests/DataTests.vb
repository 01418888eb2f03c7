Imports System.IO
Imports Data

''' <summary>
''' Db_Class's jobs on a database made from the schema (Psdb.sql) through the Jet stand-in (stubs/OleDb),
''' with the SQL that sqltxt writes.
''' </summary>
Public Class DataTests
    Implements IDisposable

    ''' <summary>
    ''' Path of the auxiliary.config beside the test assembly; NuevaDb points it at each new
    ''' database and Dispose puts the earlier text back.
    ''' </summary>
    Private Shared ReadOnly Config As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "auxiliary.config")
    ''' <summary>
    ''' Field initializers run in declaration order, so this reads the config before the db
    ''' initializer below rewrites it; it is Nothing when no config existed, and then Dispose leaves
    ''' the written one in place.
    ''' </summary>
    Private ReadOnly configPrevio As String = If(File.Exists(Config), File.ReadAllText(Config), Nothing)
    Private ReadOnly sql As New sqltxt
    Private ReadOnly datos As New Db_Class
    ''' <summary>
    ''' xUnit builds a new DataTests for every test, so each test gets its own empty database, which
    ''' Db_Class finds through the config rewritten in NuevaDb.
    ''' </summary>
    Private ReadOnly db As String = NuevaDb()
    ''' <summary>
    ''' Folders made by Carpeta; Dispose deletes each one with its contents.
    ''' </summary>
    Private ReadOnly temporales As New List(Of String)

    ''' <summary>A new database from the schema, named as Laboratorio/File in the auxiliary.config beside
    ''' the test assembly, where Db_Class reads it.</summary>
    Public Shared Function NuevaDb() As String
        Dim db = TestDb.Create(Path.Combine(Path.GetTempPath(), "psdb_" & Guid.NewGuid().ToString("N") & ".mdb"))
        ' With no config a minimal configuration/Laboratorio skeleton is built so SetElementValue
        ' has a parent; an existing file keeps its other settings.
        Dim doc = If(File.Exists(Config), XDocument.Load(Config), New XDocument(New XElement("configuration", New XElement("Laboratorio"))))
        ' SetElementValue adds File when it is missing or replaces its value, so repeated calls
        ' leave exactly one File element.
        doc.Root.Element("Laboratorio").SetElementValue("File", db)
        doc.Save(Config)
        Return db
    End Function

    ''' <summary>Puts back the shipped auxiliary.config, which other tests copy.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Restores only when a config existed before the test; the text is written back as it was
        ' read.
        If configPrevio IsNot Nothing Then File.WriteAllText(Config, configPrevio)
        File.Delete(db)
        For Each d In temporales
            Directory.Delete(d, True)
        Next
    End Sub

    ''' <summary>A day from today, as the schema keeps dates.</summary>
    Private Shared Function Dia(ByVal dias As Integer) As String
        ' Today is midnight, so the time part is always 00:00:00; Dia(0) is today and Dia(-3)
        ' three days back, both in the text form the schema stores.
        Return DateTime.Today.AddDays(dias).ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    Private Function Valor(ByVal sSql As String, ParamArray values As Object()) As Object
        ' Returns the first column of the first row; a query with no rows throws on Rows(0)
        ' instead of giving Nothing.
        Return TestDb.Query(db, sSql, values).Rows(0)(0)
    End Function

    Private Function Cuenta(ByVal tabla As String) As Long
        ' COUNT(*) comes back as a 64-bit integer; the table name is pasted into the SQL, so only
        ' fixed names are passed.
        Return CLng(Valor("SELECT COUNT(*) FROM " & tabla))
    End Function

    Private Sub Cliente(ByVal codigo As String, ByVal activo As Boolean)
        ' Every client gets fixed values, and three derive from the code: Nombre "Nombre " &
        ' codigo, Razon_Social "Clinica " & codigo and ExternalID "x" & codigo (C2 gives "xC2");
        ' tests assert these forms.
        TestDb.Exec(db, "INSERT INTO Clientes (Codigo, Nombre, Razon_Social, NIF, Direccion, Codigo_Postal, Poblacion, Provincia, Telefono, Activo, ExternalID, Forma_Pago, IRPF, Serie, Recargo, Tipo_Factura_A) VALUES (?, ?, ?, 'B12', 'Mayor 1', '46001', 'Valencia', 'Valencia', '960', ?, ?, 'Giro', 15, 'A', 1, 'FA')",
                    codigo, "Nombre " & codigo, "Clinica " & codigo, activo, "x" & codigo)
    End Sub

    Private Sub Orden(ByVal numero As Integer, ByVal cierre As String, Optional ByVal paciente As String = "P")
        ' Orden(9, …) writes Referencia "Ref9", Prescripcion and Doc_E both 709 (700 + 9), Doc_F
        ' 44, Estado 11, Cerrada "Terminada", Fecha three days back, Fecha_Entrega two days ahead
        ' and the given closing date.
        TestDb.Exec(db, "INSERT INTO Ordenes (Numero, Codigo, Razon_Social, Colaborador, Referencia, Paciente, Fecha, Fecha_Entrega, Fecha_Cierre, Cerrada, Descripcion, Prescripcion, Doc_F, Doc_E, Estado) VALUES (?, 'C1', 'Clinica', 'Dr. Ruiz', ?, ?, ?, ?, ?, 'Terminada', 'Corona', ?, 44, ?, 11)",
                    numero, "Ref" & numero, paciente, Dia(-3), Dia(2), cierre, 700 + numero, 700 + numero)
        ' One colour row per order, keyed by the order number in Codigo, always guide Vita and
        ' colour A2.
        TestDb.Exec(db, "INSERT INTO Ordenes_Color (Id, Codigo, Guia, Color) VALUES (1, ?, 'Vita', 'A2')", numero)
    End Sub

    ' ---- lists that OwsSolrara sends ----

    <Fact>
    Public Sub Clientes_ListaOrdenadaConActivo()
        ' C2 goes in before C1, so the C1, C2 result shows get_Db_Clientes sorts by code, not by
        ' insertion.
        Cliente("C2", False)
        Cliente("C1", True)
        Dim lista = datos.get_Db_Clientes()
        Assert.Equal({"C1", "C2"}, lista.Select(Function(c) c.Codigo))
        Assert.True(lista(0).Activo)
        Assert.False(lista(1).Activo)
        Assert.Equal("Clinica C1", lista(0).Razon_Social)
        Assert.Equal("xC2", lista(1).ExternalID)
    End Sub

    <Fact>
    Public Sub Cliente_PorCodigo()
        Cliente("C1", True)
        Cliente("C2", True)
        ' get_Db_Cliente returns a collection; Assert.Single checks that the code filter leaves
        ' exactly one client.
        Dim c = Assert.Single(datos.get_Db_Cliente("C2"))
        Assert.Equal("Nombre C2", c.Nombre)
        Assert.Equal("46001", c.Codigo_Postal)
    End Sub

    <Fact>
    Public Sub ClientesDirecciones_CodigoConD_YDatosDelCliente()
        Cliente("C1", True)
        TestDb.Exec(db, "UPDATE Clientes SET E_Mail = 'c1@lab.es'")
        ' From address Id '7' the test expects Codigo "D7", E_Mail taken from client C1 and the
        ' address's own e-mail as E_Mail_doc.
        TestDb.Exec(db, "INSERT INTO Clientes_Direcciones (Id, Codigo, Nombre, Direccion, Transportista, E_Mail) VALUES ('7', 'C1', 'Sede Norte', 'Norte 3', 'T1', 'norte@lab.es')")
        Dim d = Assert.Single(datos.get_Db_Clientes_direcciones())
        Assert.Equal("D7", d.Codigo)
        Assert.Equal("Sede Norte", d.Nombre)
        Assert.Equal("c1@lab.es", d.E_Mail)
        Assert.Equal("norte@lab.es", d.E_Mail_doc)
        Assert.True(d.Activo)
    End Sub

    <Fact>
    Public Sub Transportistas_Lista()
        ' T2 is inserted first, so the expected T1, T2 order checks sorting; lista(1) is then T2
        ' with its e-mail.
        TestDb.Exec(db, "INSERT INTO Transportistas (Codigo, Nombre, NIF, E_Mail) VALUES ('T2', 'Rapido', 'B2', 'r@t.es'), ('T1', 'Lento', 'B1', 'l@t.es')")
        Dim lista = datos.get_Db_Transportistas()
        Assert.Equal({"T1", "T2"}, lista.Select(Function(t) t.Codigo))
        Assert.Equal("r@t.es", lista(1).E_Mail)
    End Sub

    <Fact>
    Public Sub Colaboradores_Lista()
        TestDb.Exec(db, "INSERT INTO Clientes_Colaboradores (Id, Codigo, Nombre, Activo, Colegiado) VALUES (3, 'C1', 'Dra. Gil', 1, '4601')")
        Dim p = Assert.Single(datos.get_Db_Clientes_Colaboradores())
        ' The numeric Id 3 is expected back as the string "3".
        Assert.Equal("3", p.Id)
        Assert.Equal("Dra. Gil", p.Nombre)
        Assert.True(p.Activo)
        Assert.Equal("4601", p.Colegiado)
    End Sub

    <Fact>
    Public Sub OrdenesWs_OrdenesConSuColor()
        Orden(9, Dia(0))
        Dim o = Assert.Single(datos.get_Db_Ordenes_ws())
        Assert.Equal(9, o.Id_Orden)
        ' The ws field paciente carries the order's Referencia ("Ref9"), not the Paciente column.
        Assert.Equal("Ref9", o.paciente)
        Assert.Equal(DateTime.Today.AddDays(-3), o.fecha_Alta)
        Assert.Equal(DateTime.Today.AddDays(2), o.fecha_Entrega)
        Assert.Equal("Vita", o.guia)
        Assert.Equal("A2", o.color_cuello)
        ' 709 is Orden's Prescripcion value (700 + 9), returned as text.
        Assert.Equal("709", o.Id_Prescripcion)
    End Sub

    <Fact>
    Public Sub EstadoOrdenes_SoloLasCerradasHoy()
        ' Orders closed today, yesterday and tomorrow; only order 9 may come back, so the query
        ' matches the closing day exactly.
        Orden(9, Dia(0))
        Orden(8, Dia(-1))
        Orden(7, Dia(1))
        Dim e = Assert.Single(datos.get_Db_Estado_Ordenes())
        Assert.Equal("9", e.Orden)
        ' ID is the prescription 709 as a number, while Albaran is Doc_F 44 as text.
        Assert.Equal(709, e.ID)
        Assert.Equal("Terminada", e.Estado)
        Assert.Equal(DateTime.Today, e.Fecha_Estado)
        Assert.Equal("44", e.Albaran)
    End Sub

    <Fact>
    Public Sub EstadoOrdenes_Mes_DesdeElDiaUno()
        Orden(9, Dia(0))
        ' Dia(1 - Today.Day) is the first of this month and Dia(-Today.Day) the last day of the
        ' previous one; on the 15th these are Dia(-14) and Dia(-15), so "mes" must keep order 8
        ' and drop 7.
        Orden(8, Dia(1 - DateTime.Today.Day))
        Orden(7, Dia(-DateTime.Today.Day))
        Dim t = datos.doRecordsetToDataset(sql.getSQL_Ordenes_Estado("mes")).Tables(0)
        ' Rows are sorted before comparing because the query's row order is not part of the check.
        Assert.Equal({"8", "9"}, t.Rows.Cast(Of DataRow).Select(Function(r) r("Numero").ToString()).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub OrdenesPaciente_DeLaOrden()
        Orden(9, Dia(0), "Ana Gil")
        ' Unlike the ws list, get_Db_Ordenes_Paciente returns the Paciente column itself.
        Assert.Equal("Ana Gil", datos.get_Db_Ordenes_Paciente("9"))
    End Sub

    ' ---- client lookups by ByRef ----

    <Fact>
    Public Sub ClientesCabecera_SoloActivo()
        Cliente("C1", True)
        Cliente("C2", False)
        ' Unassigned locals passed ByRef; the call fills them when it finds the client.
        Dim tel, nif, nombre, empresa, dir, cp, pob, prov As String
        Assert.True(datos.get_Db_Clientes_Cabecera("C1", tel, nif, nombre, empresa, dir, cp, pob, prov))
        Assert.Equal({"960", "B12", "Nombre C1", "Clinica C1", "Mayor 1", "46001", "Valencia"}, {tel, nif, nombre, empresa, dir, cp, pob})
        ' C2 exists but is inactive, and the lookup then returns False.
        Assert.False(datos.get_Db_Clientes_Cabecera("C2", tel, nif, nombre, empresa, dir, cp, pob, prov))
    End Sub

    <Fact>
    Public Sub ClientesDireccion_PorId()
        TestDb.Exec(db, "INSERT INTO Clientes_Direcciones (Id, Codigo, Nombre, Razon_Social, Direccion, Telefono) VALUES ('7', 'C1', 'Sede Norte', 'Clinica Norte', 'Norte 3', '961')")
        Dim tel, nif, nombre, empresa, dir, cp, pob, prov As String
        Assert.True(datos.get_Db_Clientes_Direccion("7", tel, nif, nombre, empresa, dir, cp, pob, prov))
        Assert.Equal({"961", "Sede Norte", "Clinica Norte", "Norte 3"}, {tel, nombre, empresa, dir})
        ' The address row has no NIF, and the test expects Nothing rather than an empty string.
        Assert.Null(nif)
    End Sub

    ''' <summary>
    ''' Wraps the 24-argument get_Db_Clientes_DatosConta and exposes only the five outputs the tests
    ''' check; the rest go to throwaway locals.
    ''' </summary>
    Private Function DatosConta(ByVal codigo As String, ByRef empresa As String, ByRef pago As String, ByRef irpf As Single, ByRef recargo As Boolean, ByRef facturaA As String) As Boolean
        Dim tr, div, serie, tarifa, cta, ctac, banco, concepto, fb, fc, dp, da, df As String
        Dim imp As Boolean
        Dim dto, dtopp, bon, impb As Single
        Return datos.get_Db_Clientes_DatosConta(codigo, empresa, tr, pago, div, imp, irpf, serie, tarifa, dto, dtopp, cta, ctac, banco, recargo, concepto, bon, impb, facturaA, fb, fc, dp, da, df)
    End Function

    <Fact>
    Public Sub ClientesDatosConta_ActivoSi_InactivoODesconocidoNo()
        Cliente("C1", True)
        Cliente("C2", False)
        Dim empresa, pago, fa As String
        Dim irpf As Single
        Dim recargo As Boolean
        Assert.True(DatosConta("C1", empresa, pago, irpf, recargo, fa))
        Assert.Equal({"Clinica C1", "Giro", "FA"}, {empresa, pago, fa})
        Assert.Equal(15.0F, irpf)
        Assert.True(recargo)
        ' An inactive client (C2) and an unknown code (C9) both return False.
        Assert.False(DatosConta("C2", empresa, pago, irpf, recargo, fa))
        Assert.False(DatosConta("C9", empresa, pago, irpf, recargo, fa))
    End Sub

    ' ---- delivery notes ----

    Private Sub Albaran(ByVal numero As Integer, ByVal fecha As String, ByVal docE As Integer, ByVal estado As Integer)
        ' Each delivery note has fixed amounts (Base 100, Gastos 5, Total 125.5) and two lines, P1
        ' worth 120 and P2 worth 0.5.
        TestDb.Exec(db, "INSERT INTO Albaranes (Numero, Fecha, Codigo, Razon_Social, Serie, Base, Gastos, Total, Doc_E, Estado) VALUES (?, ?, 'C1', 'Clinica', 'A', 100, 5, 125.5, ?, ?)", numero, fecha, docE, estado)
        TestDb.Exec(db, "INSERT INTO Albaranes_Lineas (ID, Numero, Codigo, Descripcion, Cantidad, Precio, DTO, IVA, Importe, Lote) VALUES (1, ?, 'P1', 'Corona', 2, 60, 0, 21, 120, 'L1'), (2, ?, 'P2', 'Perno', 1, 0.5, 0, 21, 0.5, 'L2')", numero, numero)
    End Sub

    Private Function Carpeta(ParamArray ficheros As String()) As String
        ' Unique folder per call; it is listed in temporales so Dispose removes it with its files.
        Dim dir = Path.Combine(Path.GetTempPath(), "pdf_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        temporales.Add(dir)
        For Each f In ficheros
            ' Each file holds "pdf " & its name, which Base64 rebuilds to compute the expected
            ' encoding.
            File.WriteAllText(Path.Combine(dir, f), "pdf " & f)
        Next
        Return dir
    End Function

    Private Shared Function Base64(ByVal f As String) As String
        ' The same UTF-8 bytes Carpeta wrote, Base64-encoded, as Fichero_1 and Fichero_2 are
        ' expected to hold them.
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("pdf " & f))
    End Function

    <Fact>
    Public Sub AlbLag_AlbaranesDelDocumentoConLineasYPdfs()
        ' Note 51 differs from 50 only in Estado and 52 only in Doc_E, so the single result shows
        ' both are filtered out.
        Albaran(50, Dia(-5), 700, 10)
        Albaran(51, Dia(-5), 700, 3)
        Albaran(52, Dia(-5), 701, 10)
        ' Files named after note 50 and document 700 with client C1; the test expects them as
        ' Fichero_1 and Fichero_2.
        Dim pdf = Carpeta("Alb.50.pdf", "Orden_DecyEti.700.C1.pdf")
        Dim a = Assert.Single(datos.get_Db_Alb_lag_ws("700", pdf))
        Assert.Equal("50", a.Numero)
        Assert.Equal(DateTime.Today.AddDays(-5), a.Fecha)
        ' Exact Double comparisons hold because 125.5, 5, 100 and 0.5 are exactly representable.
        Assert.Equal(125.5, a.Total)
        Assert.Equal(5.0, a.Gastos)
        Assert.Equal(100.0, a.Base)
        Assert.Equal({"P1", "P2"}, a.Linea_alb.Select(Function(l) l.Codigo))
        Assert.Equal(0.5, a.Linea_alb(1).Importe)
        Assert.Equal(Base64("Alb.50.pdf"), a.Fichero_1)
        Assert.Equal(Base64("Orden_DecyEti.700.C1.pdf"), a.Fichero_2)
    End Sub

    <Fact>
    Public Sub AlbDoc_AlbaranesDeHoyConPdfsDeLaOrden()
        ' Both notes point at document 9; "dia" must keep only today's note 60.
        Albaran(60, Dia(0), 9, 10)
        Albaran(61, Dia(-1), 9, 10)
        Orden(9, Dia(0))
        ' The order PDF name joins order 9 with its prescription 709, and the note PDF uses
        ' document 9, not note number 60.
        Dim pdf = Carpeta("Alb.9.pdf", "Orden_DecyEti.9.709.pdf")
        Dim a = Assert.Single(datos.get_Db_Alb_doc_ws("dia", pdf))
        Assert.Equal("60", a.Numero)
        Assert.Equal(2, a.Linea_alb.Count)
        Assert.Equal(100.0, a.Base)
        Assert.Equal(Base64("Alb.9.pdf"), a.Fichero_1)
        Assert.Equal(Base64("Orden_DecyEti.9.709.pdf"), a.Fichero_2)
    End Sub

    <Fact>
    Public Sub GetAlb_FechaYTotal()
        Albaran(50, "2025-03-04 00:00:00", 700, 10)
        Dim fch, total As String
        ' The first argument is passed as Nothing; date and total come back as strings.
        Assert.True(datos.get_Db_GetAlb_ws(Nothing, fch, total, "50"))
        ' Dashes become slashes before CDate parses the returned date.
        Assert.Equal(New Date(2025, 3, 4), CDate(fch.Replace("-", "/")))
        Assert.Equal(125.5, CDbl(total))
    End Sub

    <Fact>
    Public Sub GetOrden_DatosYLog()
        Orden(9, "2025-03-04 00:00:00")
        TestDb.Exec(db, "UPDATE Ordenes SET Incidencia = 'Falta color'")
        ' A temporary log file; passing True with the writer has get_Db_GetOrden_ws log its
        ' outcome there.
        Dim logFile = Path.GetTempFileName()
        Dim fEnt, cerrada, fCie, docE, docF, motivo As String
        ' Ending the Using flushes and closes the writer before the log is read back.
        Using w As New StreamWriter(logFile)
            Assert.True(datos.get_Db_GetOrden_ws("9", fEnt, cerrada, fCie, docE, docF, motivo, True, w))
        End Using
        Assert.Equal(New Date(2025, 3, 4), CDate(fCie.Replace("-", "/")))
        Assert.Equal(DateTime.Today.AddDays(2), CDate(fEnt.Replace("-", "/")))
        ' motivo is expected to carry the Incidencia set just above.
        Assert.Equal({"Terminada", "709", "44", "Falta color"}, {cerrada, docE, docF, motivo})
        Assert.Contains("Orden recuperada Ok", File.ReadAllText(logFile))
    End Sub

    ' ---- counters and single values ----

    <Fact>
    Public Sub NumOrden_SiguienteDelAnio_O1SinNumerador()
        ' With no Numeradores row, the next order number is 1.
        Assert.Equal(1, datos.get_NumOrden(sql.GetSQL_Orden_MaxId("A")))
        ' The current year's row has 41 and 7 and another period holds 99s, so 42 for series A and
        ' 8 for B show that only the current period is read and one is added.
        TestDb.Exec(db, "INSERT INTO Numeradores (Periodo, Orden_a, Orden_b) VALUES (?, 41, 7), ('2000', 99, 99)", CStr(Year(Now)))
        Assert.Equal(42, datos.get_NumOrden(sql.GetSQL_Orden_MaxId("A")))
        Assert.Equal(8, datos.get_NumOrden(sql.GetSQL_Orden_MaxId("B")))
    End Sub

    <Fact>
    Public Sub StrField0_ValorOErrorSinFila()
        Cliente("C1", True)
        TestDb.Exec(db, "UPDATE Clientes SET Centro = 'Centro 2'")
        Assert.Equal("Centro 2", datos.get_Db_StrField_0(sql.GetSql_Clientes_Centro("C1")))
        ' When no row matches, get_Db_StrField_0 returns the string "error" instead of throwing.
        Assert.Equal("error", datos.get_Db_StrField_0(sql.GetSql_Clientes_Centro("C9")))
    End Sub

    <Fact>
    Public Sub StrFieldExist_SiHayFila()
        Orden(9, Dia(0))
        ' Order 9 carries prescription 709; no order has 710.
        Assert.True(datos.get_Db_StrField_Exist(sql.GetSql_Existe_Prescripcion("709")))
        Assert.False(datos.get_Db_StrField_Exist(sql.GetSql_Existe_Prescripcion("710")))
    End Sub

    ' ---- writes ----

    <Fact>
    Public Sub DoInsert_Producto()
        datos.DoInsert(sql.GetSql_Orden_Insert_Productos("9", "P1", 3, "Corona 11"))
        Dim r = TestDb.Query(db, "SELECT Numero, Codigo, Descripcion, Cantidad FROM Ordenes_Productos").Rows(0)
        ' ItemArray follows the SELECT's column order; the numeric quantity 3 compares through
        ' ToString.
        Assert.Equal({"9", "P1", "Corona 11", "3"}, r.ItemArray.Select(Function(v) v.ToString()))
    End Sub

    <Fact>
    Public Sub DoInsert_ErrorLlegaAlLlamador()
        ' ThrowsAny accepts any exception type; the unknown column must surface to the caller.
        Assert.ThrowsAny(Of Exception)(Sub() datos.DoInsert("INSERT INTO Ordenes_Cabecera (NoHay) VALUES (1)"))
    End Sub

    Private Function InsertOrden(ByVal numero As String, ByVal prescripcion As String) As String
        Return sql.GetSql_Orden_Insert(numero, "2025-03-04", "A", "C1", "Clinica O'Neil", "T1", Nothing, "Paciente X", "", "EUR", 0, 0, "", 0, 0, 0, 0, 0, 0, 11, 0, 0, 0, 0, 0, "", "", "", "", "2025-03-10", False, "1", "Corona", "Dr. Ruiz", prescripcion, Nothing, prescripcion, 2, "H1", "", "10:30")
    End Function

    <Fact>
    Public Sub DoInsertOrdenPrincipal_NumeradorYOrden()
        ' The counter starts at 5 so the numerator update to 6 can be seen.
        TestDb.Exec(db, "INSERT INTO Numeradores (Periodo, Orden_a) VALUES (?, 5)", CStr(Year(Now)))
        datos.DoInsert_Orden_Principal(sql.UpdateSql_NumOrden("A", 6), InsertOrden("6", "777"))
        ' SQLite integers come back as Int64, hence 6L.
        Assert.Equal(6L, Valor("SELECT Orden_a FROM Numeradores"))
        Assert.True(datos.get_Db_StrField_Exist(sql.GetSql_Existe_Prescripcion("777")))
        Dim r = TestDb.Query(db, "SELECT Fecha, Fecha_Entrega, Hora_Entrega, Razon_Social, Cerrada FROM Ordenes WHERE Numero = 6").Rows(0)
        Assert.Equal(New Date(2025, 3, 4), r("Fecha"))
        Assert.Equal(New Date(2025, 3, 10), r("Fecha_Entrega"))
        ' The "10:30" hour is expected as a time on the OLE Automation base day, the form Access
        ' uses for a time without a date.
        Assert.Equal(New Date(1899, 12, 30, 10, 30, 0), r("Hora_Entrega"))
        ' On this insert the apostrophe is expected to be stored as a middle dot, while other
        ' statements keep it (see Textos_ConApostrofo).
        Assert.Equal("Clinica O·Neil", r("Razon_Social"))
        ' A new order is expected to get "Prescripción" in Cerrada.
        Assert.Equal("Prescripción", r("Cerrada"))
    End Sub

    Private Sub InsertOrdenCompleta(ByVal ultima As String)
        ' Six statements: numerator update, order, comments, colour, tooth chart and the given
        ' last statement, all run by DoInsert_Order in one call.
        datos.DoInsert_Orden(sql.UpdateSql_NumOrden("A", 6), InsertOrden("6", "777"),
                             sql.GetSql_Orden_Cabecera_Insert("6", "Urgente", "Pieza 11"),
                             sql.GetSql_Orden_Color_Insert("6", "Vita", "A2"),
                             sql.GetSql_Pzas_Insert("6", True, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, False, True),
                             ultima)
    End Sub

    <Fact>
    Public Sub DoInsertOrden_SeisSentencias()
        TestDb.Exec(db, "INSERT INTO Numeradores (Periodo, Orden_a) VALUES (?, 5)", CStr(Year(Now)))
        ' The last statement adds the order's address to Ordenes_Cabecera.
        InsertOrdenCompleta(sql.GetSql_Orden_Insert_Direccion("C1", "6", "B12", "Sede", "Clinica", "Mayor 1", "46001", "Valencia", "Valencia", "960"))
        Assert.Equal(6L, Valor("SELECT Orden_a FROM Numeradores"))
        Assert.Equal("Urgente", Valor("SELECT Comentarios FROM Ordenes_Comentarios WHERE Codigo = 6"))
        Assert.Equal("A2", Valor("SELECT Color FROM Ordenes_Color WHERE Codigo = 6"))
        Dim p = TestDb.Query(db, "SELECT p11, p12, p48 FROM Ordenes_Odontograma WHERE Codigo = 6").Rows(0)
        ' The 32 tooth flags have only the first and last set; the test reads them as p11 and p48,
        ' with p12 false.
        Assert.Equal({True, False, True}, p.ItemArray.Select(Function(v) CBool(v)))
        Assert.Equal("Mayor 1", Valor("SELECT Direccion FROM Ordenes_Cabecera WHERE Numero = 6"))
    End Sub

    <Fact>
    Public Sub DoInsertOrden_UnaQueFallaDeshaceTodas()
        TestDb.Exec(db, "INSERT INTO Numeradores (Periodo, Orden_a) VALUES (?, 5)", CStr(Year(Now)))
        ' Only the sixth statement fails, since it names a column that does not exist.
        Assert.ThrowsAny(Of Exception)(Sub() InsertOrdenCompleta("INSERT INTO Ordenes_Cabecera (NoHay) VALUES (1)"))
        ' The counter is still 5 and all five tables are empty, so the five statements that had
        ' run are undone as well.
        Assert.Equal(5L, Valor("SELECT Orden_a FROM Numeradores"))
        For Each t In {"Ordenes", "Ordenes_Comentarios", "Ordenes_Color", "Ordenes_Odontograma", "Ordenes_Cabecera"}
            Assert.Equal(0L, Cuenta(t))
        Next
    End Sub

    <Fact>
    Public Sub DoUpdateOrden_SinComentarioDeCabecera()
        Orden(9, Dia(-1))
        TestDb.Exec(db, "INSERT INTO Ordenes_Comentarios (Id, Codigo, Comentarios) VALUES (1, 9, 'previo')")
        ' The comment statement is Nothing; the test expects it skipped while the other two run.
        datos.DoUpdate_Orden(sql.GetSql_Orden_Update_estado("9", "Prescripción Prueba", "Puente", "Dra. Gil", "2025-03-04", "2025-03-12"),
                             Nothing, sql.GetSql_Orden_BaseColor_Update("9", "3D", "B1", "I1", "D1", "C1"))
        Dim r = TestDb.Query(db, "SELECT Cerrada, Descripcion, Colaborador, Fecha_Cierre, Fecha_Entrega FROM Ordenes").Rows(0)
        Assert.Equal({"Prescripción Prueba", "Puente", "Dra. Gil"}, {r(0), r(1), r(2)})
        Assert.Equal(New Date(2025, 3, 4), r(3))
        Assert.Equal(New Date(2025, 3, 12), r(4))
        ' Color and C2 receive the second and fifth colour arguments.
        Assert.Equal("B1|C1", Valor("SELECT Color || '|' || C2 FROM Ordenes_Color"))
        ' The earlier comment stays, since no comment statement ran.
        Assert.Equal("previo", Valor("SELECT Comentarios FROM Ordenes_Comentarios"))
    End Sub

    <Fact>
    Public Sub DoUpdateOrden_ComentariosSeAnteponenConAmpersand_NullComoVacio()
        Orden(9, Dia(-1))
        ' Order 8 has its own comment row, which must stay untouched by order 9's update.
        TestDb.Exec(db, "INSERT INTO Ordenes_Comentarios (Id, Codigo, Comentarios, Descripcion) VALUES (1, 9, 'previo', NULL), (1, 8, 'otra', 'P21')")
        datos.DoUpdate_Orden(sql.GetSql_Orden_Update_estado("9", "0", "", "Dra. Gil", "", ""),
                             sql.GetSql_Orden_Cabecera_Update("9", "nuevo & más; ", "P12 "),
                             sql.GetSql_Orden_Color_Update("9", "Vita", "A3"))
        ' The new text goes before the old ("nuevo & más; " then "previo"), and "P12 " joined to a
        ' NULL description gives just "P12 ".
        Assert.Equal("nuevo & más; previo|P12 ", Valor("SELECT Comentarios || '|' || Descripcion FROM Ordenes_Comentarios WHERE Codigo = 9"))
        Assert.Equal("otra", Valor("SELECT Comentarios FROM Ordenes_Comentarios WHERE Codigo = 8"))
        Assert.Equal("A3", Valor("SELECT Color FROM Ordenes_Color"))
    End Sub

    <Fact>
    Public Sub Textos_ConApostrofo_SeGuardanTalCual()
        Orden(9, Dia(-1))
        TestDb.Exec(db, "INSERT INTO Ordenes_Comentarios (Id, Codigo, Comentarios, Descripcion) VALUES (1, 9, 'previo', 'P11')")
        datos.DoUpdate_Orden(sql.GetSql_Orden_Update_estado("9", "Terminada", "Corona d'or", "Dr. O'Brien", "2025-03-04", ""),
                             sql.GetSql_Orden_Cabecera_Update("9", "Color d'A3; ", "P'12 "), sql.GetSql_Orden_Color_Update("9", "Vita", "A3"))
        Assert.Equal("Corona d'or|Dr. O'Brien", Valor("SELECT Descripcion || '|' || Colaborador FROM Ordenes"))
        ' Apostrophes stay in comments and descriptions: "P'12 " before "P11" gives "P'12 P11".
        Assert.Equal("Color d'A3; previo|P'12 P11", Valor("SELECT Comentarios || '|' || Descripcion FROM Ordenes_Comentarios"))
        ' Contact insert built from a cliente object with apostrophes in three fields.
        datos.DoInsert(sql.GetSql_Contactos_Insert(New cliente With {.Codigo = "1000", .ExternalID = "4401", .Nombre = "Clinica L'Aurora", .Razon_Social = "D'Ors SL", .Direccion = "Pl. de l'Om 2"}))
        Assert.Equal("Clinica L'Aurora|D'Ors SL|Pl. de l'Om 2", Valor("SELECT Nombre || '|' || Razon_Social || '|' || Direccion FROM Contactos WHERE ExternalId = 4401"))
    End Sub

    <Fact>
    Public Sub DoDeleteOrden_BorraLaOrdenDeCadaTabla()
        For Each n In {8, 9}
            Orden(n, Dia(0))
            ' Orders 8 and 9 each get a row in every table Orden does not fill.
            TestDb.Exec(db, "INSERT INTO Ordenes_Comentarios (Id, Codigo) VALUES (1, ?)", n)
            TestDb.Exec(db, "INSERT INTO Ordenes_Odontograma (Id, Codigo) VALUES (1, ?)", n)
            TestDb.Exec(db, "INSERT INTO Ordenes_Cabecera (id, Numero) VALUES (1, ?)", n)
        Next
        datos.DoDelete_Orden(sql.GetSql_Orden_Delete("9"), sql.GetSql_Orden_Comentarios_Delete("9"), sql.GetSql_Orden_Color_Delete("9"),
                             sql.GetSql_Orden_Odontograma_Delete("9"), sql.GetSql_Orden_Direccion_Delete("9"))
        ' Only order 9 is deleted; each of the five tables keeps order 8's single row.
        Assert.Equal(8L, Valor("SELECT Numero FROM Ordenes"))
        For Each t In {"Ordenes", "Ordenes_Comentarios", "Ordenes_Color", "Ordenes_Odontograma", "Ordenes_Cabecera"}
            Assert.Equal(1L, Cuenta(t))
        Next
    End Sub

    ' ---- export ----

    <Fact>
    Public Sub RecordsetToDataset_FechasBetweenInclusivas()
        ' Dates on both ends of the range and just outside it test that the range includes its
        ' first and last days.
        Orden(1, "2025-02-28 00:00:00")
        Orden(2, "2025-03-01 00:00:00")
        Orden(3, "2025-03-31 00:00:00")
        Orden(4, "2025-04-01 00:00:00")
        Dim t = datos.doRecordsetToDataset(sql.getSQL_Ordenes_Nuevas_Estado("L1", 11, "2025-03-01", "2025-03-31", "Terminada")).Tables(0)
        ' The result's Numero column is expected to hold 700 + n, the value Orden stores in
        ' Prescripcion and Doc_E, so orders 2 and 3 give 702 and 703.
        Assert.Equal({"702", "703"}, t.Rows.Cast(Of DataRow).Select(Function(r) r("Numero").ToString()))
        ' The test expects Estado "30", not the 11 that Orden stored.
        Assert.Equal("30", t.Rows(0)("Estado"))
    End Sub

    <Fact>
    Public Sub RecordsetToXml_EscribeLasFilas()
        Cliente("C1", True)
        ' An empty folder from Carpeta, passed with a trailing separator.
        Dim dir = Carpeta() & Path.DirectorySeparatorChar
        Dim f = "clientes.xml"
        datos.doRecorsetToXml(dir, sql.GetSql_Clientes(), f)
        Dim x = XDocument.Load(Path.Combine(dir, f))
        ' A DataAdapter names the first filled table "Table", so each row is a Table element under
        ' the root.
        Assert.Equal("Clinica C1", x.Root.Element("Table").Element("Razon_Social").Value)
    End Sub

    ' ---- Verifactu records ----

    Private Sub Factura(ByVal numero As Double, ByVal fecha As String, ByVal facturado As Integer, ByVal idFiskaly As String)
        TestDb.Exec(db, "INSERT INTO Facturas (Numero, Fecha, Facturado) VALUES (?, ?, ?)", numero, fecha, facturado)
        ' A Verifactu record is added only when an id is given; otherwise the invoice has none.
        If idFiskaly IsNot Nothing Then Db_Class.Insertar_Verifactu(numero, idFiskaly, "u", Nothing, "t", db)
    End Sub

    <Fact>
    Public Sub FacturasPendientes_EstadoOchoDentroDeLaVentanaYConId()
        ' Window -5 keeps 1 and 5 (day -5 is included) and drops 2 (too old), 3 (no id) and 4
        ' (Facturado 11, not 8).
        Factura(1, Dia(-3), 8, "fk-1")
        Factura(2, Dia(-10), 8, "fk-2")
        Factura(3, Dia(-1), 8, Nothing)
        Factura(4, Dia(-1), 11, "fk-4")
        Factura(5, Dia(-5), 8, "fk-5")
        Dim p = datos.Get_Facturas_Pendientes_AEAT(db, -5)
        Assert.Equal({1.0, 5.0}, p.Select(Function(f) f.Codigo))
        Assert.Equal({"fk-1", "fk-5"}, p.Select(Function(f) f.IdFiskaly))
        ' Widening the window to -10 adds invoice 2, for 3 in all.
        Assert.Equal(3, datos.Get_Facturas_Pendientes_AEAT(db, -10).Count)
    End Sub

    <Fact>
    Public Sub MarcarFactura_ValidadaRechazadaError()
        For n = 1 To 4
            Factura(n, Dia(0), 8, Nothing)
        Next
        Db_Class.MarcarFacturaValidada(1, "fk-1", "CSV1", db)
        Db_Class.MarcarFacturaRechazada(2, "fk-2", "rechazo", db)
        ' A 300-character message is expected stored as its first 255 characters.
        Db_Class.MarcarFacturaError(3, "fk-3", New String("e"c, 300), db)
        Dim t = TestDb.Query(db, "SELECT Facturado, registrationCsv, invoiceId FROM Facturas ORDER BY Numero")
        ' Validated gives 11, rejected 9 and error 10; untouched invoice 4 keeps 8, and its DBNull
        ' fields join as empty text.
        Assert.Equal({"11|CSV1|fk-1", "9|rechazo|fk-2", "10|" & New String("e"c, 255) & "|fk-3", "8||"},
                     t.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Sub

    <Fact>
    Public Sub Verifactu_InsertarYLeer()
        ' Arbitrary bytes, including 0 and 255, to check the blob round-trips unchanged.
        Dim qr As Byte() = {137, 80, 78, 71, 0, 255}
        Db_Class.Insertar_Verifactu(12, "fk-12", "https://aeat/qr?12", qr, "QR 12", db)
        Dim v = Db_Class.Leer_Verifactu(12, db)
        Assert.Equal(qr, v.ByteQr)
        Assert.Equal({"QR 12", "https://aeat/qr?12", "fk-12"}, {v.sqrtexto, v.doc_url, v.idFiskaly})
        ' An unknown code returns a record whose idFiskaly is Nothing, not Nothing itself.
        Assert.Null(Db_Class.Leer_Verifactu(13, db).idFiskaly)
    End Sub

    <Fact>
    Public Sub VerifactuInsertSql_GuardaLaFila()
        datos.DoInsert(sql.GetSql_Facturas_Verifactu_Insert(12, "fk-12", "https://aeat/qr?12", "qr", "QR d'12"))
        ' The SQL builder path must also keep the apostrophe in the QR text.
        Assert.Equal("fk-12|https://aeat/qr?12|qr|QR d'12", Valor("SELECT Id_fiskaly || '|' || url || '|' || Qr || '|' || Textoqr FROM Facturas_Verifactu WHERE Codigo = 12"))
    End Sub

    <Fact>
    Public Sub ActualizarFiskalyFecha_NifCifYOtro()
        TestDb.Exec(db, "INSERT INTO Empresas (Codigo) VALUES ('E1'), ('E2'), ('E3')")
        Db_Class.Actualizar_Fiskaly_Fecha("NIF", "E1", db)
        Db_Class.Actualizar_Fiskaly_Fecha("cif", "E2", db)
        ' "NIF" and "cif" match regardless of case and set different fixed dates; any other type
        ' leaves Fecha_VF NULL.
        Db_Class.Actualizar_Fiskaly_Fecha("otro", "E3", db)
        Dim t = TestDb.Query(db, "SELECT Fecha_VF FROM Empresas ORDER BY Codigo")
        Assert.Equal(New Date(2027, 6, 30), t.Rows(0)(0))
        Assert.Equal(New Date(2027, 1, 1), t.Rows(1)(0))
        Assert.IsType(Of DBNull)(t.Rows(2)(0))
    End Sub
End Class
