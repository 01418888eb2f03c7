' Stand-in for System.Data.OleDb.OleDbConnection and OleDbTransaction with the Microsoft.Jet.OLEDB.4.0
' provider (the laboratory's Access database): the file that Data Source names is opened as a SQLite
' database through Mono.Data.Sqlite. Only the members that Data calls.
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Sqlite As SqliteConnection

        ''' <param name="connectionString">"Provider=...;Data Source=file"; the Windows path is read with '/' here.</param>
        Public Sub New(ByVal connectionString As String)
            Dim file As String = ""
            For Each part As String In connectionString.Split(";"c)
                Dim kv = part.Split(New Char() {"="c}, 2)
                If kv.Length = 2 AndAlso kv(0).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then file = kv(1).Trim()
            Next
            file = file.Replace("\"c, Path.DirectorySeparatorChar)
            ' Like Jet, a missing database file is an error, not a new empty database.
            Sqlite = New SqliteConnection("Data Source=" & file & ";FailIfMissing=True")
        End Sub

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub

        Public Function BeginTransaction(ByVal isolationLevel As IsolationLevel) As OleDbTransaction
            Return New OleDbTransaction(Sqlite.BeginTransaction())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Sqlite.Dispose()
        End Sub
    End Class

    Public Class OleDbTransaction
        Friend ReadOnly Sqlite As SqliteTransaction

        Friend Sub New(ByVal t As SqliteTransaction)
            Sqlite = t
        End Sub

        Public Sub Commit()
            Sqlite.Commit()
        End Sub

        Public Sub Rollback()
            Sqlite.Rollback()
        End Sub
    End Class
End Namespace
