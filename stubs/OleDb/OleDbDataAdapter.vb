' Stand-in for System.Data.OleDb.OleDbDataAdapter on the Jet provider: Fill runs the Jet SQL, carried
' over to SQLite, through Mono.Data.Sqlite's SqliteDataAdapter. Only what Data calls.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbDataAdapter
        Private ReadOnly command As OleDbCommand

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            command = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Using cmd = command.ToSqlite()
                Using da As New SqliteDataAdapter(cmd)
                    Return da.Fill(dataSet)
                End Using
            End Using
        End Function
    End Class
End Namespace
