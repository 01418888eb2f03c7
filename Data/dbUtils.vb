''' <summary>
''' Builds the literal text used to put dates, times and numbers into query strings. The time and
''' date formatters join the parts without zero padding and wrap them in # when IsdbFile is true, or
''' in single quotes otherwise. The hyphen formatter only swaps slashes for hyphens. The number
''' formatter rounds a value and then pads it to a fixed count of decimals with a dot as the decimal
''' mark. Every method sends any runtime error back to its caller with the same number, source and
''' description.
''' </summary>
Public Class dbUtils
    Public Function FmtHora(ByVal IsdbFile As Boolean, MyFecha As Date) As String
        On Error GoTo Err_Handler
        Dim MyH As String
        If IsNothing(MyFecha) = False Then
            If IsdbFile Then
                ' Parts are not padded, so hour 9, minute 5 and second 3 give 9:5:3.
                MyH = MyFecha.Hour & ":" & MyFecha.Minute & ":" & MyFecha.Second
                Return "#" & MyH.ToString & "#"
            Else
                MyH = MyFecha.Hour & ":" & MyFecha.Minute & ":" & MyFecha.Second
                Return "'" & MyH.ToString & "'"
            End If


        Else
            Return Now.Date.ToShortDateString
        End If
Exit Function
Err_Handler:
    Err.Raise(Err.Number, Err.Source, Err.Description)
    Exit Function
    End Function
    Public Function FmtFecha(ByVal IsdbFile As Boolean, ByVal MyFecha As Date) As String
        Dim MyD As String
        On Error GoTo Err_Handler
        If IsNothing(MyFecha) = False Then
            If IsdbFile Then
                ' Month 3 and day 7 come out as /3/7, with no leading zeros.
                MyD = MyFecha.Year & "/" & MyFecha.Month & "/" & MyFecha.Day
                Return "#" & MyD.ToString & "#"
            Else
                MyD = MyFecha.Year & "/" & MyFecha.Month & "/" & MyFecha.Day
                Return "'" & MyD.ToString & "'"
            End If

        Else
            Return Now.Date.ToShortDateString
        End If
        Exit Function
Err_Handler:
        Err.Raise(Err.Number, Err.Source, Err.Description)
        Exit Function
    End Function
    Public Function FmtFechaGuion(ByVal IsdbFile As Boolean, ByVal MyFecha As String) As String
        On Error GoTo Err_Handler
        ' Every slash is replaced, so 1/2/3 becomes 1-2-3.
        If IsNothing(MyFecha) = False Then MyFecha = MyFecha.Replace("/", "-")
        If IsNothing(MyFecha) = False Then
            If IsdbFile Then
                Return MyFecha
            Else
                Return MyFecha
            End If

        Else
            Return Now.Date.ToShortDateString
        End If
        Exit Function
Err_Handler:
        Err.Raise(Err.Number, Err.Source, Err.Description)
        Exit Function
    End Function
    Public Function FmtNumero(ByVal numero As Object, ByVal n_decimales As Integer) As String
        On Error GoTo Err_Handler
        Dim i As Integer
        Dim v As Double
        Dim r As String
        Dim cadena As String
        ' A missing or zero value gives "0", which is then padded below.
        If numero = Nothing Or numero = 0 Then
            r = "0"

        Else
            v = numero
            For i = 1 To n_decimales
                cadena = cadena & "0"
            Next i
            ' The rounded text goes back into a Double, so trailing zeros are lost, and the
            ' padding below adds them again.
            v = Format(v, "#0." & cadena)
            r = v
        End If

        If n_decimales = 0 Then
            FmtNumero = CLng(r)
        Else
            ' Finds the first dot or comma. If there is none, i ends at Len(r) + 1.
            For i = 1 To Len(r)
                If Mid(r, i, 1) = "." Or Mid(r, i, 1) = "," Or i > Len(r) Then Exit For
            Next i
            If Mid(r, i, 1) = "." Or Mid(r, i, 1) = "," Then
                If n_decimales = 0 Then
                    r = Mid(r, 1, i)
                Else
                    ' For "2.5" with 2 decimals, i is 2, so the loop runs from 2 to 2 and gives
                    ' "2.50".
                    For i = Len(r) - i + 1 To n_decimales
                        r = r & "0"
                    Next i
                End If
            Else
                r = r & "."
                For i = 1 To n_decimales
                    r = r & "0"
                Next i
            End If
            ' A comma just before the last n_decimales digits is the decimal mark. For example,
            ' "1,5" with 1 decimal becomes "1.5". Otherwise, any commas are taken as grouping
            ' marks and removed.
            If Mid(r, Len(r) - n_decimales, 1) = "," Then
                numero = Replace(r, ".", "")
                r = Replace(numero, ",", ".")
            Else
                r = Replace(r, ",", "")
            End If
            Return r
        End If

        Exit Function
Err_Handler:
        Err.Raise(Err.Number, Err.Source, Err.Description)
        Exit Function

    End Function

End Class
