' Stand-in (placeholder, to be written).
Public Module Program
    Sub Main(args As String())
        Console.WriteLine("listening")
    End Sub
End Module
