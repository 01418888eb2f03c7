' Stand-in for the Jet SQL dialect of Microsoft.Jet.OLEDB.4.0: carries the Jet SQL that Data's given
' SQL uses over to SQLite, and stores parameter values the way the schema (Psdb.sql) keeps them.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb
    Friend Module JetSql
        ''' <summary>How dates are kept in the SQLite file: Mono.Data.Sqlite reads this back as DateTime,
        ''' and it sorts and compares as text in date order.</summary>
        Friend Const FormatoFecha As String = "yyyy-MM-dd HH:mm:ss"

        ''' <summary>A column as Jet SQL names it: [Campo], Campo or Tabla.Campo.</summary>
        Private Const Columna As String = "(\[[^\]]+\]|\b[A-Za-z_]\w*(?:\.\w+)?)"

        ''' <summary>
        ''' Jet to SQLite: "Delete * From" is "DELETE FROM"; DateAdd('d', n, Date()) is today's midnight
        ''' plus n days; outside quoted literals, #y/m/d# and #h:m:s# literals become dates in FormatoFecha
        ''' (a time alone on Jet's day 0, 1899-12-30), the &amp; concatenation is || with a column that is
        ''' Null taken as '' (as Jet's &amp; does), and in an UPDATE the
        ''' columns named with their table (SET Tabla.Campo = ...) lose the table's name, which SQLite refuses.
        ''' </summary>
        Friend Function ToSqlite(ByVal sql As String) As String
            sql = Regex.Replace(sql, "\bDelete\s+\*\s+From\b", "DELETE FROM", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "DateAdd\s*\(\s*'d'\s*,\s*(-?\d+)\s*,\s*Date\s*\(\s*\)\s*\)",
                                "datetime('now', 'localtime', 'start of day', '$1 days')", RegexOptions.IgnoreCase)
            Dim update As Match = Regex.Match(sql, "^\s*UPDATE\s+(\w+)", RegexOptions.IgnoreCase)
            ' The odd pieces are the quoted literals, kept as they are.
            Dim piezas As String() = Regex.Split(sql, "('[^']*'|""[^""]*"")")
            For k As Integer = 0 To piezas.Length - 1 Step 2
                Dim p As String = Regex.Replace(piezas(k), "#([^#]+)#", AddressOf Fecha)
                p = Regex.Replace(p, Columna & "(\s*)&", "ifnull($1, '')$2&")
                p = Regex.Replace(p, "&(\s*)" & Columna, "||$1ifnull($2, '')")
                p = p.Replace("&", "||")
                If update.Success Then p = Regex.Replace(p, "\b" & update.Groups(1).Value & "\.(?=\w)", "", RegexOptions.IgnoreCase)
                piezas(k) = p
            Next
            Return String.Concat(piezas)
        End Function

        Private Function Fecha(ByVal m As Match) As String
            Dim d As DateTime
            If Not DateTime.TryParseExact(m.Groups(1).Value.Trim(), {"yyyy/M/d", "yyyy/M/d H:m:s", "H:m:s", "H:m"},
                                          CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, d) Then Return m.Value
            If d.Year = 1 Then d = New DateTime(1899, 12, 30).Add(d.TimeOfDay)
            Return "'" & d.ToString(FormatoFecha, CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>A parameter value as SQLite keeps it: dates as text in FormatoFecha, Nothing as NULL.</summary>
        Friend Function ToSqliteValue(ByVal value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is DateTime Then Return CDate(value).ToString(FormatoFecha, CultureInfo.InvariantCulture)
            Return value
        End Function
    End Module
End Namespace
