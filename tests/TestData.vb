Imports System.IO

''' <summary>
''' Paths of the files under tests/data, copied beside the test assembly.
''' </summary>
Public Module TestData
    Public Function DataFile(ByVal name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name)
    End Function
End Module
