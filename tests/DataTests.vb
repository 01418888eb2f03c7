Imports System.IO
Imports Data

''' <summary>
''' Db_Class's jobs on a database made from the schema (Psdb.sql) through the Jet stand-in (stubs/OleDb).
''' </summary>
Public Class DataTests
    ''' <summary>A new database from the schema, named as Laboratorio/File in the auxiliary.config beside
    ''' the test assembly, where Db_Class reads it.</summary>
    Private Shared Function NuevaDb() As String
        Dim db = TestDb.Create(Path.Combine(Path.GetTempPath(), "psdb_" & Guid.NewGuid().ToString("N") & ".mdb"))
        Dim cfg = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "auxiliary.config")
        Dim doc = If(File.Exists(cfg), XDocument.Load(cfg), New XDocument(New XElement("configuration", New XElement("Laboratorio"))))
        doc.Root.Element("Laboratorio").SetElementValue("File", db)
        doc.Save(cfg)
        Return db
    End Function

    <Fact>
    Public Sub Clientes_ListaLosClientesConSuEstado()
        Dim db = NuevaDb()
        TestDb.Exec(db, "INSERT INTO Clientes (Codigo, Nombre, Razon_Social, NIF, Activo, ExternalID) VALUES ('C2', 'Beta', 'Beta SL', 'B2', 0, '22'), ('C1', 'Alfa', 'Alfa SL', 'A1', 1, '11')")
        Dim lista = New Db_Class().get_Db_Clientes()
        Assert.Equal({"C1", "C2"}, lista.Select(Function(c) c.Codigo))
        Assert.True(lista(0).Activo)
        Assert.False(lista(1).Activo)
        Assert.Equal("Alfa SL", lista(0).Razon_Social)
        Assert.Equal("22", lista(1).ExternalID)
    End Sub
End Class
