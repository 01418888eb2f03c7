' Stand-in for System.Data.OleDb.OleDbCommand, OleDbParameter, OleDbParameterCollection, OleDbType and
' OleDbDataReader on the Jet provider: the command's Jet SQL is carried over to SQLite (JetSql) and run
' through Mono.Data.Sqlite, its ? parameters bound in the order they were added. Only what Data calls.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    ''' <summary>
    ''' Jet SQL given to a command is rewritten by JetSql and run through Mono.Data.Sqlite, with
    ''' each parameter's value bound by its position and its name and OleDbType ignored.
    ''' </summary>
    Public Enum OleDbType
        [Date] = 7
        [Double] = 5
        VarBinary = 204
        VarChar = 200
    End Enum

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property OleDbType As OleDbType
        Public Property Value As Object

        Public Sub New(ByVal name As String, ByVal dataType As OleDbType)
            ParameterName = name
            OleDbType = dataType
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Items As New List(Of OleDbParameter)

        Public Function Add(ByVal value As OleDbParameter) As OleDbParameter
            Items.Add(value)
            Return value
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public Property Transaction As OleDbTransaction
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String)
            CommandText = cmdText
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal cn As OleDbConnection)
            CommandText = cmdText
            Connection = cn
        End Sub

        ''' <summary>The SQLite command for the Jet SQL, with the parameters by position.</summary>
        Friend Function ToSqlite() As SqliteCommand
            Dim cmd As New SqliteCommand(JetSql.ToSqlite(CommandText), Connection.Sqlite)
            If Transaction IsNot Nothing Then cmd.Transaction = Transaction.Sqlite
            For Each p In Parameters.Items
                cmd.Parameters.Add(New SqliteParameter() With {.Value = JetSql.ToSqliteValue(p.Value)})
            Next
            Return cmd
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd = ToSqlite()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using cmd = ToSqlite()
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Dim cmd = ToSqlite()
            Return New OleDbDataReader(cmd, cmd.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly cmd As SqliteCommand
        Private ReadOnly reader As SqliteDataReader

        Friend Sub New(ByVal c As SqliteCommand, ByVal r As SqliteDataReader)
            cmd = c
            reader = r
        End Sub

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return reader(name)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            reader.Dispose()
            ' Disposing this reader also disposes its command, unlike the real OleDbDataReader,
            ' which leaves the command to its owner.
            cmd.Dispose()
        End Sub
    End Class
End Namespace
