Imports System.IO
Imports Newtonsoft.Json.Linq

''' <summary>
''' OwsSolrara's lab verbs, each run as a process against the LabWs stand-in (stubs/LabWs) and a
''' database made from the schema; the database and the stand-in's state file are read back.
''' </summary>
Public Class LabVerbTests

    ''' <summary>A copy of the program, its database and a running stand-in seeded from data/labws_estado.json.</summary>
    Private Class Lab
        Implements IDisposable
        ''' <summary>
        ''' Host holds the program copy. Its Dir holds the database and the Export folder, and Run
        ''' executes one verb there and returns its output.
        ''' </summary>
        Public ReadOnly Host As New OwsHost()
        ''' <summary>
        ''' Stub's Url is the base of every service address written to the config. Its StateFile is
        ''' the JSON the tests seed and read back.
        ''' </summary>
        Public ReadOnly Stub As New StubServer("LabWsStub.exe")
        Public ReadOnly Db As String

        Public Sub New(Optional ByVal daltarel As Boolean = False)
            ' The database is created inside the host directory before Config is written, because
            ' the "File" key must point at it.
            Db = TestDb.Create(Path.Combine(Host.Dir, "Psdb.db"))
            ' Both prescription addresses share one path, while "uristring_ws_lg" goes to
            ' "daltarel/". The daltarel flag is written as "1" or "0".
            Host.Config(New Dictionary(Of String, String) From {
                {"File", Db}, {"Cod", "LAB01"}, {"token", "token-lab"}, {"Daltarel", If(daltarel, "1", "0")},
                {"uristring_ws", Stub.Url & "api/prescriptions/"}, {"uristring_ws_r", Stub.Url & "api/prescriptions/"},
                {"uristring_ws_lg", Stub.Url & "daltarel/"}, {"Update_Product", "1"}})
            ' File.Copy without overwrite throws if the target already exists, so this relies on
            ' Dispose having deleted the previous state file.
            File.Copy(TestData.DataFile("labws_estado.json"), Stub.StateFile)
            ' Orden_a starts at 41 for the current year. The first order any verb creates is
            ' therefore number 42, and a second one gets 43.
            Exec("INSERT INTO Numeradores (Periodo, Orden_a, Orden_b, Orden_c) VALUES (?, 41, 0, 0)", CStr(Now.Year))
            ' Customer 0001 always exists. The prescription for an unknown customer, 502, is the
            ' one that stays unimported.
            Cliente("0001", "Clinica Sol SL")
        End Sub

        Public Sub Cliente(ByVal codigo As String, ByVal razon As String)
            ' Address, postal code and contact data are fixed. Only the code and the business name
            ' vary, so a second customer only needs a distinct code.
            Exec("INSERT INTO Clientes (Codigo, Nombre, Razon_Social, NIF, Direccion, Codigo_Postal, Poblacion, Provincia, Telefono, " &
                 "E_Mail, Activo, Serie, Tipo_Factura_A, Centro) VALUES (?, 'Sol', ?, 'B999', 'Av. Sol 1', '41001', 'Sevilla', 'Sevilla', " &
                 "'954000000', 'sol@example.com', 1, 'A', '001', 'C1')", codigo, razon)
        End Sub

        ''' <summary>An order of the lab for prescription docE, closed today, with its colour and comments rows.</summary>
        Public Sub Orden(ByVal numero As Integer, ByVal docE As Integer, Optional ByVal estado As Integer = 11)
            ' The order is closed today and due in five days. Doc_E and Prescripcion are both set
            ' from docE, and estado defaults to 11.
            Exec("INSERT INTO Ordenes (Numero, Fecha, Codigo, Razon_Social, Referencia, Colaborador, Doc_E, Prescripcion, Estado, " &
                 "Cerrada, Fecha_Cierre, Fecha_Entrega, Descripcion) VALUES (?, ?, '0001', 'Clinica Sol SL', 'Juan', 'Dra. Ruiz', ?, ?, ?, " &
                 "'Prescripción', ?, ?, 'Corona')", numero, Fecha(Now.Date), docE, CStr(docE), estado, Fecha(Now.Date), Fecha(Now.Date.AddDays(5)))
            ' Colour and comment rows are keyed by the order number as text ('42'), not by Doc_E.
            ' The comment "previo" is the text that new comments are expected to go in front of.
            Exec("INSERT INTO Ordenes_Color (Id, Codigo, Guia, Color) VALUES (1, ?, 'Vita', 'A2')", CStr(numero))
            Exec("INSERT INTO Ordenes_Comentarios (Id, Codigo, Comentarios, Descripcion) VALUES (1, ?, 'previo', '')", CStr(numero))
        End Sub

        ''' <summary>
        ''' The values bind in order to the ? placeholders of sql.
        ''' </summary>
        Public Sub Exec(ByVal sql As String, ParamArray values As Object())
            TestDb.Exec(Db, sql, values)
        End Sub

        Public Function Rows(ByVal sql As String, ParamArray values As Object()) As DataTable
            Return TestDb.Query(Db, sql, values)
        End Function

        Public Function Run(ParamArray args As String()) As String
            Return Host.Run(args)
        End Function

        Public Function State() As JObject
            Return JObject.Parse(File.ReadAllText(Stub.StateFile))
        End Function

        ''' <summary>
        ''' This is a read-modify-write of the state file: edit changes the parsed JObject, and the
        ''' whole document is written back. Edits therefore only affect Runs that come after them.
        ''' </summary>
        Public Sub Seed(ByVal edit As Action(Of JObject))
            Dim s = State()
            edit(s)
            File.WriteAllText(Stub.StateFile, s.ToString())
        End Sub

        ''' <summary>
        ''' The state file is deleted last, after the server is disposed, so the next Lab's
        ''' File.Copy finds no file in the way.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Stub.Dispose()
            Host.Dispose()
            File.Delete(Stub.StateFile)
        End Sub
    End Class

    ''' <summary>A date as the OleDb stand-in keeps it.</summary>
    Private Shared Function Fecha(ByVal d As Date) As String
        ' Dates are stored as text in this layout, so a Now.Date value always gives a time part of
        ' 00:00:00.
        Return d.ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    Private Shared Function Ids(ByVal a As JToken) As String
        ' Joins the "id" of each element with commas. Ids 31 and 32 give "31,32", and an empty
        ' array gives an empty string.
        Return String.Join(",", a.Select(Function(x) CStr(x("id"))))
    End Function

    <Fact>
    Public Sub GetPrescripciones_NuevaSeVuelveOrdenYVuelveConOrden()
        Using lab As New Lab()
            ' One get run turns prescription 501 into order 42. It is left in tomadas with that
            ' order number and estado "proceso".
            lab.Run("get", "prescripciones")

            Dim o = lab.Rows("SELECT Numero, Codigo, Referencia, Estado, Colaborador FROM Ordenes WHERE Doc_E = 501")
            Assert.Equal(1, o.Rows.Count)
            Assert.Equal(42, CInt(o.Rows(0)("Numero")))
            Assert.Equal("0001", o.Rows(0)("Codigo"))
            ' The patient reference keeps the ´ character exactly as it arrived.
            Assert.Equal("Juan O´Neil", o.Rows(0)("Referencia"))
            Assert.Equal("Dra. Ruiz", o.Rows(0)("Colaborador"))
            ' The counter moves from 41 to 42, which shows the order number was taken from
            ' Numeradores.
            Assert.Equal(42, CInt(lab.Rows("SELECT Orden_a FROM Numeradores").Rows(0)(0)))
            Dim p = lab.Rows("SELECT Codigo, Cantidad FROM Ordenes_Productos WHERE Numero = 42")
            Assert.Equal("7", CStr(p.Rows(0)("Codigo")))
            Assert.Equal(2, CInt(p.Rows(0)("Cantidad")))
            ' The header row is keyed by order number plus the customer code with an "@" prefix,
            ' and it copies customer 0001's address.
            Assert.Equal("Av. Sol 1", lab.Rows("SELECT Direccion FROM Ordenes_Cabecera WHERE Numero = 42 AND Codigo = '@0001'").Rows(0)(0))
            Assert.Contains("Corona sobre munon", CStr(lab.Rows("SELECT Comentarios FROM Ordenes_Comentarios WHERE Codigo = '42'").Rows(0)(0)))
            ' Guia, I2, D2 and C2 receive the shade guide and the three colours of the
            ' prescription.
            Dim c = lab.Rows("SELECT Guia, I2, D2, C2 FROM Ordenes_Color WHERE Codigo = '42'").Rows(0)
            Assert.Equal({"Vita", "A1", "A3", "A2"}, {c("Guia"), c("I2"), c("D2"), c("C2")})
            ' Odontograma is matched on a numeric Codigo, unlike the text '42' used for the colour
            ' and comment rows.
            Dim od = lab.Rows("SELECT p11, p12, p21 FROM Ordenes_Odontograma WHERE Codigo = 42").Rows(0)
            Assert.Equal({True, False, True}, {CBool(od("p11")), CBool(od("p12")), CBool(od("p21"))})

            Dim s = lab.State()
            Assert.Equal("501", Ids(s("tomadas")))
            Assert.Equal("42", CStr(s("tomadas")(0)("Orden")))
            Assert.Equal("proceso", CStr(s("tomadas")(0)("estado")))
        End Using
    End Sub

    <Fact>
    Public Sub GetPrescripciones_DoctorYProtesisConApostrofo()
        Using lab As New Lab()
            ' Apostrophes are placed in the doctor and in the first line's prosthesis type. Both
            ' values must arrive unchanged, and the order must still be reported back as 42.
            lab.Seed(Sub(s)
                         s("prescripciones")(0)("colaborador") = "Dra. D'Ors"
                         s("prescripciones")(0)("Lineas")(0)("tipo_protesis") = "Corona d'zirconio"
                     End Sub)
            lab.Run("get", "prescripciones")

            Dim o = lab.Rows("SELECT Colaborador, Descripcion FROM Ordenes WHERE Doc_E = 501").Rows(0)
            Assert.Equal("Dra. D'Ors", o("Colaborador"))
            Assert.StartsWith("Corona d'zirconio", CStr(o("Descripcion")))
            Assert.Contains("Corona d'zirconio", CStr(lab.Rows("SELECT Comentarios FROM Ordenes_Comentarios WHERE Codigo = '42'").Rows(0)(0)))
            Assert.Equal("42", CStr(lab.State()("tomadas")(0)("Orden")))
        End Using
    End Sub

    <Fact>
    Public Sub GetPrescripciones_ClienteDesconocido_NoDejaOrdenYSigue()
        Using lab As New Lab()
            lab.Run("get", "prescripciones")

            ' Prescription 502 creates no order, yet the run still takes 501 and leaves only 502
            ' pending.
            Assert.Equal(0, lab.Rows("SELECT * FROM Ordenes WHERE Doc_E = 502").Rows.Count)
            Assert.Equal("502", Ids(lab.State()("prescripciones")))
        End Using
    End Sub

    <Fact>
    Public Sub GetPrescripciones_SegundaImportacion_ActualizaLaOrden()
        Using lab As New Lab()
            lab.Run("get", "prescripciones")
            ' A copy of the taken prescription, with Orden cleared, a new neck colour and new
            ' observations, is queued as the same prescription sent a second time.
            lab.Seed(Sub(s)
                         Dim again = CType(s("tomadas")(0).DeepClone(), JObject)
                         again("Orden") = Nothing
                         again("color_cuello") = "C3"
                         again("observaciones") = "Repetir prueba"
                         CType(s("prescripciones"), JArray).Add(again)
                     End Sub)
            lab.Run("get", "prescripciones")

            ' There is still one order for 501 and the counter is still 42. The second import
            ' therefore updated order 42 instead of numbering a new one.
            Dim o = lab.Rows("SELECT Numero, Cerrada FROM Ordenes WHERE Doc_E = 501")
            Assert.Equal(1, o.Rows.Count)
            Assert.Equal("Prescripción Prueba", o.Rows(0)("Cerrada"))
            Assert.Equal(42, CInt(lab.Rows("SELECT Orden_a FROM Numeradores").Rows(0)(0)))
            ' color_cuello lands in C2, replacing the A2 from the first import.
            Assert.Equal("C3", lab.Rows("SELECT C2 FROM Ordenes_Color WHERE Codigo = '42'").Rows(0)(0))
            Dim com = CStr(lab.Rows("SELECT Comentarios FROM Ordenes_Comentarios WHERE Codigo = '42'").Rows(0)(0))
            ' The new observations are placed in front of the earlier comment text.
            Assert.True(com.IndexOf("Repetir prueba") < com.IndexOf("Corona sobre munon"), com)
            ' The repeated prescription is reported back with the existing order number.
            Assert.Equal("42", CStr(lab.State()("tomadas")(1)("Orden")))
        End Using
    End Sub

    <Fact>
    Public Sub GetComentarios_AnadeYMarca_LaDeOrdenDesconocidaVuelveConId0()
        Using lab As New Lab()
            ' Order 42 for prescription 501 must exist before the run, so that comment 31 has an
            ' order to land on.
            lab.Orden(42, 501)
            lab.Run("get", "comentarios")

            Dim com = CStr(lab.Rows("SELECT Comentarios FROM Ordenes_Comentarios WHERE Codigo = '42'").Rows(0)(0))
            Assert.Contains("Adelantar la entrega", com)
            ' The new comment text goes in front, and the "previo" already in the row stays at the
            ' end.
            Assert.EndsWith("previo", com)
            ' Taking a comment sets ExternalCom on the order to a non-zero value.
            Assert.NotEqual(0L, CLng(lab.Rows("SELECT ExternalCom FROM Ordenes WHERE Numero = 42").Rows(0)(0)))
            Dim s = lab.State()
            Assert.Equal("31", Ids(s("comentariosEntregados")))
            Assert.Equal("42", CStr(s("comentariosEntregados")(0)("pedido")))
            ' 32's order is unknown: it comes back with id 0 and stays pending.
            Assert.Equal("32", Ids(s("comentarios")))
        End Using
    End Sub

    <Fact>
    Public Sub GetComentariosTest_AnadePeroNoDevuelveNada()
        Using lab As New Lab()
            lab.Orden(42, 501)
            ' This verb writes the comment into the row like "comentarios" does, but reports
            ' nothing back, so both comments stay pending.
            lab.Run("get", "comentariostest")

            Assert.Contains("Adelantar la entrega", CStr(lab.Rows("SELECT Comentarios FROM Ordenes_Comentarios WHERE Codigo = '42'").Rows(0)(0)))
            Assert.Equal("31,32", Ids(lab.State()("comentarios")))
        End Using
    End Sub

    <Fact>
    Public Sub GetNuevosClientes_ContactoConSiguienteCodigoYConfirmado()
        Using lab As New Lab()
            ' An existing contact with code 1041 makes the imported client take the next code,
            ' 1042.
            lab.Exec("INSERT INTO Contactos (Codigo, ExternalId, Nombre) VALUES ('1041', 4000, 'Previo')")
            lab.Run("get", "nuevos_clientes")

            Dim c = lab.Rows("SELECT Codigo, Nombre, Razon_Social, Poblacion FROM Contactos WHERE ExternalId = 4401")
            Assert.Equal(1, c.Rows.Count)
            Assert.Equal({"1042", "Clinica Luna", "Luna SL", "Madrid"}, {CStr(c.Rows(0)(0)), c.Rows(0)(1), c.Rows(0)(2), c.Rows(0)(3)})
            Dim s = lab.State()
            ' The imported client leaves nuevosClientes and is confirmed under its ExternalID.
            Assert.Empty(s("nuevosClientes"))
            Assert.Equal("4401", CStr(s("clientesConfirmados")(0)("ExternalID")))
        End Using
    End Sub

    <Fact>
    Public Sub GetTodos_LasTresImportaciones()
        Using lab As New Lab()
            lab.Run("get", "todos")

            Assert.Equal(1, lab.Rows("SELECT * FROM Ordenes WHERE Doc_E = 501").Rows.Count)
            Assert.Equal(1, lab.Rows("SELECT * FROM Contactos WHERE ExternalId = 4401").Rows.Count)
            Dim s = lab.State()
            Assert.Equal("501", Ids(s("tomadas")))
            ' The new order takes comment 31 in the same run.
            Assert.Equal("31", Ids(s("comentariosEntregados")))
            Assert.Empty(s("nuevosClientes"))
            ' Without the daltarel flag, pedidos is left untouched and still holds its one entry.
            Assert.Single(s("pedidos"))
        End Using
    End Sub

    <Fact>
    Public Sub GetTodos_Daltarel_ImportaLosPedidos()
        Using lab As New Lab(daltarel:=True)
            ' A second pedido, 802, is cloned from the first, with its own pieces text "solo 21"
            ' and no anotaciones.
            lab.Seed(Sub(st)
                         Dim otro = CType(st("pedidos")(0).DeepClone(), JObject)
                         otro("id") = 802
                         otro("Lineas")(0)("piezas_detalle") = "solo 21"
                         otro("Lineas")(0)("anotaciones") = New JArray()
                         CType(st("pedidos"), JArray).Add(otro)
                     End Sub)
            lab.Run("get", "todos")

            ' With the flag on, pedido 801 takes order number 42, the first number from the
            ' counter.
            Dim o = lab.Rows("SELECT Numero, Colaborador, Referencia FROM Ordenes WHERE Doc_E = 801")
            Assert.Equal(1, o.Rows.Count)
            Assert.Equal(42, CInt(o.Rows(0)("Numero")))
            Assert.Equal({"Dr. Gil", "HC-12"}, {o.Rows(0)("Colaborador"), o.Rows(0)("Referencia")})
            Dim od = lab.Rows("SELECT p14, p15, p16 FROM Ordenes_Odontograma WHERE Codigo = 42").Rows(0)
            ' Pieces 14 and 15 are marked in the odontogram, and 16 is not.
            Assert.Equal({True, True, False}, {CBool(od("p14")), CBool(od("p15")), CBool(od("p16"))})
            Dim s = lab.State()
            ' Both pedidos are taken, and the first is reported back in pedidosTomados with
            ' orden_magic 42.
            Assert.Empty(s("pedidos"))
            Assert.Equal("42", CStr(s("pedidosTomados")(0)("orden_magic")))
            ' Both prescriptions are still in the list, so this run took none of them.
            Assert.Equal(2, s("prescripciones").Count())
            ' The second order holds its own pieces only, and no delivery date of the first.
            Dim com = CStr(lab.Rows("SELECT Comentarios FROM Ordenes_Comentarios WHERE Codigo = '43'").Rows(0)(0))
            ' The pieces text is stored in upper case, so "solo 21" appears as "SOLO 21".
            Assert.Contains("SOLO 21", com)
            Assert.DoesNotContain("14 Y 15", com)
            Assert.IsType(Of DBNull)(lab.Rows("SELECT Fecha_Entrega FROM Ordenes WHERE Numero = 43").Rows(0)(0))
        End Using
    End Sub

    <Fact>
    Public Sub SendAll_ClientesDireccionesTransportistasYColaboradores()
        Using lab As New Lab()
            ' One extra address, courier and collaborator are added so that each gets its own
            ' entry in the state.
            lab.Exec("INSERT INTO Clientes_Direcciones (Id, Codigo, Nombre, Razon_Social, Direccion, Poblacion, E_Mail) VALUES (5, '0001', 'Sucursal', 'Sol Norte', 'C/ Norte 2', 'Sevilla', 'n@example.com')")
            lab.Exec("INSERT INTO Transportistas (Codigo, Nombre, Razon_Social) VALUES ('T1', 'Rapido', 'Rapido SA')")
            lab.Exec("INSERT INTO Clientes_Colaboradores (Id, Codigo, Nombre, Activo, Colegiado) VALUES (3, '0001', 'Dra. Ruiz', 1, 'COL-9')")
            lab.Run("send", "all")

            Dim s = lab.State()
            ' Partners are keyed by customer code and addresses by "D" plus their Id, so address 5
            ' becomes "D5". Couriers are keyed by code and prescribers by Id.
            Assert.Equal("Clinica Sol SL", CStr(s("partners")("0001")("Razon_Social")))
            Assert.Equal("C/ Norte 2", CStr(s("partners")("D5")("Direccion")))
            Assert.Equal("Rapido SA", CStr(s("couriers")("T1")("Razon_Social")))
            Assert.Equal("COL-9", CStr(s("prescribers")("3")("Colegiado")))
        End Using
    End Sub

    <Fact>
    Public Sub SendCliente_SoloEseCliente()
        Using lab As New Lab()
            ' A second customer is added to show that only the one named on the command line,
            ' 0002, is sent.
            lab.Cliente("0002", "Clinica Mar")
            lab.Run("send", "cliente", "0002")

            Dim partners = CType(lab.State()("partners"), JObject)
            Assert.Equal({"0002"}, partners.Properties().Select(Function(x) x.Name).ToArray())
            Assert.Equal("Clinica Mar", CStr(partners("0002")("Razon_Social")))
        End Using
    End Sub

    <Fact>
    Public Sub SendOrdenes_LasOrdenesConSuColor()
        Using lab As New Lab()
            lab.Orden(42, 501)
            ' Each sent order carries its number, its customer code, the guide from Ordenes_Color,
            ' and its Doc_E as the prescription id.
            lab.Run("send", "ordenes")

            Dim o = lab.State()("ordenes")(0)
            Assert.Equal({"42", "0001", "Vita", "501"}, {CStr(o("Id_Orden")), CStr(o("cod_Cliente")), CStr(o("guia")), CStr(o("Id_Prescripcion"))})
        End Using
    End Sub

    <Fact>
    Public Sub SendOrdenesEstado_LasCerradasHoy()
        Using lab As New Lab()
            lab.Orden(42, 501)
            ' Order 42 is closed today with Cerrada set to 'Terminada'.
            lab.Exec("UPDATE Ordenes SET Cerrada = 'Terminada' WHERE Numero = 42")
            lab.Orden(43, 502)
            ' Order 43's closing date is moved three days back, which keeps it out of the send.
            lab.Exec("UPDATE Ordenes SET Fecha_Cierre = ? WHERE Numero = 43", Fecha(Now.Date.AddDays(-3)))
            lab.Run("send", "ordenes_estado")

            Dim e = CType(lab.State()("estadosprescripciones"), JObject)
            ' Only order 42 is sent, keyed by order number, with its Doc_E as ID and the Cerrada
            ' text as Estado.
            Assert.Equal({"42"}, e.Properties().Select(Function(x) x.Name).ToArray())
            Assert.Equal({"501", "Terminada"}, {CStr(e("42")("ID")), CStr(e("42")("Estado"))})
        End Using
    End Sub

    ''' <summary>Delivery note 7 of today for order 42 (prescription 501), with a line and both PDFs in Export.</summary>
    Private Shared Sub Albaran(ByVal lab As Lab, ByVal decl As String)
        ' The note's Doc_E holds order number 42, not the prescription. Its total of 121 is the
        ' line's 100 plus 21% IVA.
        lab.Orden(42, 501)
        lab.Exec("INSERT INTO Albaranes (Numero, Fecha, Codigo, Razon_Social, Serie, Referencia, Descuento, Descuento_PP, Gastos, Total, Doc_E, Estado) " &
                 "VALUES (7, ?, '0001', 'Clinica Sol SL', 'A', 'Juan', 0, 0, 0, 121, 42, 10)", Fecha(Now.Date))
        lab.Exec("INSERT INTO Albaranes_Lineas (ID, Numero, Codigo, Descripcion, Cantidad, Precio, DTO, IVA, Importe, Lote) " &
                 "VALUES (1, 7, 'P1', 'Corona', 1, 100, 0, 21, 100, 'L1')")
        Dim export = Path.Combine(lab.Host.Dir, "Export")
        Directory.CreateDirectory(export)
        ' Both PDFs are written to Export under the host directory, and their text is later
        ' checked in Base64.
        File.WriteAllText(Path.Combine(export, "Alb.7.pdf"), "%PDF-alb")
        File.WriteAllText(Path.Combine(export, decl), "%PDF-decl")
    End Sub

    Private Shared Function B64(ByVal s As String) As String
        ' Converts ASCII bytes to Base64, the form in which Fichero_1 and Fichero_2 carry the
        ' PDFs.
        Return Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(s))
    End Function

    <Theory, InlineData("albarandaltarel"), InlineData("albaran")>
    Public Sub SendAlbaranDaltarel_ElAlbaranConLineasYPdfs(ByVal verbo As String)
        Using lab As New Lab(daltarel:=True)
            ' Here the declaration file name puts the customer code, 0001, after the order number.
            Albaran(lab, "Orden_DecyEti.42.0001.pdf")
            lab.Run("send", verbo, "42")

            ' Both verbs post the note under its number, "7", with its total, lines and two files.
            Dim a = lab.State()("magicimportarpedido")("7")
            Assert.Equal(121.0, CDbl(a("Total")))
            Assert.Equal("Corona", CStr(a("Linea_alb")(0)("Descripcion")))
            Assert.Equal({B64("%PDF-alb"), B64("%PDF-decl")}, {CStr(a("Fichero_1")), CStr(a("Fichero_2"))})
        End Using
    End Sub

    <Theory, InlineData(True, "magicimportardocs"), InlineData(False, "deliveries")>
    Public Sub SendAlbaranDocumentos_LosAlbaranesDeHoy(ByVal daltarel As Boolean, ByVal destino As String)
        Using lab As New Lab(daltarel)
            ' Here the declaration file name puts the prescription, 501, after the order number.
            Albaran(lab, "Orden_DecyEti.42.501.pdf")
            lab.Run("send", "albarandocumentos")

            ' The daltarel flag picks the target, magicimportardocs or deliveries. Single also
            ' checks that exactly one of today's notes is sent.
            Dim a = lab.State()(destino).Values().Single()
            Assert.Equal("7", CStr(a("Numero")))
            Assert.Equal("42", CStr(a("Doc_E")))
            Assert.Equal({B64("%PDF-alb"), B64("%PDF-decl")}, {CStr(a("Fichero_1")), CStr(a("Fichero_2"))})
        End Using
    End Sub

    <Fact>
    Public Sub WsdirAceptar_EstadoDeLaOrden()
        Using lab As New Lab()
            ' The arguments are order, prescription, two dates, the state text and two zeros. The
            ' "{" in "En{curso" arrives as a space.
            lab.Run("wsdir", "aceptar", "42", "501", "2026-12-20", "2026-12-10", "En{curso", "0", "0")

            Dim e = lab.State()("estados")(0)
            Assert.Equal({"501", "42", "En curso"}, {CStr(e("id")), CStr(e("Orden")), CStr(e("Estado"))})
            ' fecha_Entrega takes the first date argument.
            Assert.Equal(New Date(2026, 12, 20), CDate(e("fecha_Entrega")))
        End Using
    End Sub

    <Fact>
    Public Sub WsdirNewOrd_ElNumeroDePrescripcionVaALaOrden()
        Using lab As New Lab()
            ' Order 43 starts with no prescription (Doc_E 0) and estado 0.
            lab.Orden(43, 0, estado:=0)
            lab.Run("wsdir", "new_ord", "43", "0", "2026-12-20", "2026-12-10", "Fabricacion", "0", "0", "0001", "Clinica{Sol", "Dr{Gil", "Juan{Perez")

            Dim o = lab.State()("ordenes")(0)
            ' The "{" in client, doctor and patient arrive as spaces, and the order is posted with
            ' prescription 1001.
            Assert.Equal({"43", "0001", "Clinica Sol", "Dr Gil", "Juan Perez", "1001"},
                         {CStr(o("Id_Orden")), CStr(o("cod_Cliente")), CStr(o("razon_social")), CStr(o("colaborador")), CStr(o("paciente")), CStr(o("Id_Prescripcion"))})
            Dim r = lab.Rows("SELECT Doc_E, Prescripcion, Estado FROM Ordenes WHERE Numero = 43").Rows(0)
            ' After the run, the row holds that same 1001 in both Doc_E and Prescripcion, and its
            ' estado has gone from 0 to 11.
            Assert.Equal({"1001", "1001", "11"}, {CStr(r(0)), CStr(r(1)), CStr(r(2))})
        End Using
    End Sub

    <Fact>
    Public Sub WsdirAlbaran_EntregaConAlbaranYDeclaracion()
        Using lab As New Lab()
            ' After the state come the note number 7, the amount and the customer code.
            lab.Run("wsdir", "albaran", "42", "501", "2026-12-20", "2026-12-19", "Cerrada", "7", "121.5", "0001")

            Dim d = lab.State()("deliveries")("42")
            ' The delivery is keyed by order number and names its files Alb.<note>.pdf and
            ' Orden_DecyEti.<order>.<prescription>.pdf.
            Assert.Equal({"501", "Cerrada", "Alb.7.pdf", "Orden_DecyEti.42.501.pdf"}, {CStr(d("ID")), CStr(d("Estado")), CStr(d("Albaran")), CStr(d("Declaracion"))})
            ' The amount text "121.5" arrives as the number 121.5.
            Assert.Equal(121.5, CDbl(d("Importe")))
        End Using
    End Sub

    <Fact>
    Public Sub WsdirEntrega_EntregaDelCliente()
        Using lab As New Lab()
            lab.Run("wsdir", "entrega", "43", "0", "2026-12-20", "2026-12-19", "Entregada", "8", "60", "0002")

            Dim d = lab.State()("deliveries")("43")
            Assert.Equal({"0002", "Entregada", "Alb.8.pdf"}, {CStr(d("Codigo")), CStr(d("Estado")), CStr(d("Albaran"))})
            ' Unlike aceptar, Fecha_Entrega here takes the second date argument.
            Assert.Equal(New Date(2026, 12, 19), CDate(d("Fecha_Entrega")))
        End Using
    End Sub

    <Fact>
    Public Sub WsdirAceptaNewAlb_AlbaranDelProveedor()
        Using lab As New Lab()
            ' The arguments have the same shape as for albaran, and the delivery again names
            ' Alb.7.pdf.
            lab.Run("wsdir", "acepta_new_alb", "42", "501", "2026-12-20", "2026-12-19", "Cerrada", "7", "121", "0001")

            Dim d = lab.State()("deliveries")("42")
            Assert.Equal({"501", "Cerrada", "Alb.7.pdf"}, {CStr(d("ID")), CStr(d("Estado")), CStr(d("Albaran"))})
        End Using
    End Sub

    <Fact>
    Public Sub WsdirAceptaNew_EstadoDeLaOrden()
        Using lab As New Lab()
            ' acepta_new posts to estados in the same shape as aceptar.
            lab.Run("wsdir", "acepta_new", "42", "501", "2026-12-20", "2026-12-19", "Aceptada", "0", "0", "0001")

            Dim e = lab.State()("estados")(0)
            Assert.Equal({"501", "42", "Aceptada"}, {CStr(e("id")), CStr(e("Orden")), CStr(e("Estado"))})
        End Using
    End Sub
End Class
