Imports System.IO
Imports System.Text.RegularExpressions

Namespace Global.Utils_vb.Utiles
    ''' <summary>
    ''' File and folder helpers shared by Data and OwsSolrara.
    ''' </summary>
    Public Class Utils
        ''' <summary>
        ''' Creates the folder when it is missing, so callers can write their log into it next.
        ''' </summary>
        Public Function Carpeta_existe(ByVal sDir As String) As Boolean
            If Not Directory.Exists(sDir) Then Directory.CreateDirectory(sDir)
            Return Directory.Exists(sDir)
        End Function

        Public Function Fichero_existe(ByVal sFile As String) As Boolean
            Return File.Exists(sFile)
        End Function

        Public Function ReadFileAsBytes(ByVal sFile As String) As Byte()
            Return File.ReadAllBytes(sFile)
        End Function

        Public Function ConvertToBase64String(ByVal bytes As Byte()) As String
            Return Convert.ToBase64String(bytes)
        End Function

        ''' <summary>
        ''' Splits "Calle Mayor, 12" into ("Calle Mayor", "12"); without a trailing number the
        ''' number is empty.
        ''' </summary>
        Public Function SepararDireccionYNumero(ByVal sDireccion As String) As Tuple(Of String, String)
            Dim m As Match = Regex.Match(If(sDireccion, "").Trim(), "^(.*?)[\s,]*(?:n[º°o]\.?\s*)?(\d+\s*[A-Za-z]?)$")
            If Not m.Success OrElse m.Groups(1).Value = "" Then Return Tuple.Create(If(sDireccion, "").Trim(), "")
            Return Tuple.Create(m.Groups(1).Value.Trim(), m.Groups(2).Value.Trim())
        End Function

        ''' <summary>
        ''' Deletes the files of the folder last written more than dias days ago.
        ''' </summary>
        Public Shared Sub LimpiarCarpetaPorFecha(ByVal sDir As String, ByVal dias As Integer)
            If Not Directory.Exists(sDir) Then Exit Sub
            For Each f As String In Directory.GetFiles(sDir)
                If File.GetLastWriteTime(f) < DateTime.Now.AddDays(-dias) Then File.Delete(f)
            Next
        End Sub
    End Class
End Namespace
