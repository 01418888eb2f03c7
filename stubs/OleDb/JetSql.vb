' Stand-in for the Jet SQL dialect of Microsoft.Jet.OLEDB.4.0: carries the Jet SQL that Data's given
' SQL uses over to SQLite, and stores parameter values the way the schema (Psdb.sql) keeps them.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb
    Friend Module JetSql
        ''' <summary>How dates are kept in the SQLite file: Mono.Data.Sqlite reads this back as DateTime,
        ''' and it sorts and compares as text in date order.</summary>
        Friend Const FormatoFecha As String = "yyyy-MM-dd HH:mm:ss"

        ''' <summary>
        ''' Jet to SQLite: "Delete * From" is "DELETE FROM"; DateAdd('d', n, Date()) is today's midnight
        ''' plus n days; outside quotes, #y/m/d# and #h:m:s# literals become dates in FormatoFecha (a time
        ''' alone on Jet's day 0, 1899-12-30) and the &amp; concatenation is ||.
        ''' </summary>
        Friend Function ToSqlite(ByVal sql As String) As String
            sql = Regex.Replace(sql, "\bDelete\s+\*\s+From\b", "DELETE FROM", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "DateAdd\s*\(\s*'d'\s*,\s*(-?\d+)\s*,\s*Date\s*\(\s*\)\s*\)",
                                "datetime('now', 'localtime', 'start of day', '$1 days')", RegexOptions.IgnoreCase)
            Dim sb As New StringBuilder()
            Dim i As Integer = 0
            While i < sql.Length
                Dim c As Char = sql(i)
                If c = "'"c OrElse c = """"c Then
                    ' A quoted literal is copied as it is (a doubled quote closes and reopens it).
                    Dim j As Integer = sql.IndexOf(c, i + 1)
                    If j < 0 Then j = sql.Length - 1
                    sb.Append(sql, i, j - i + 1)
                    i = j + 1
                ElseIf c = "#"c Then
                    Dim j As Integer = sql.IndexOf("#"c, i + 1)
                    Dim d As DateTime
                    If j > 0 AndAlso DateTime.TryParseExact(sql.Substring(i + 1, j - i - 1), {"yyyy/M/d", "yyyy/M/d H:m:s", "H:m:s", "H:m"},
                                                            CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, d) Then
                        If d.Year = 1 Then d = New DateTime(1899, 12, 30).Add(d.TimeOfDay)
                        sb.Append("'").Append(d.ToString(FormatoFecha, CultureInfo.InvariantCulture)).Append("'")
                        i = j + 1
                    Else
                        sb.Append(c)
                        i += 1
                    End If
                ElseIf c = "&"c Then
                    sb.Append("||")
                    i += 1
                Else
                    sb.Append(c)
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function

        ''' <summary>A parameter value as SQLite keeps it: dates as text in FormatoFecha, Nothing as NULL.</summary>
        Friend Function ToSqliteValue(ByVal value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is DateTime Then Return CDate(value).ToString(FormatoFecha, CultureInfo.InvariantCulture)
            Return value
        End Function
    End Module
End Namespace
