''' <summary>
''' Holds a type code and name, a quantity, an affected-pieces string, and three untyped Object
''' values that accept anything.
''' </summary>
Public Class Linea

    Public Property cod_tipo_protesis As Integer
    Public Property tipo_protesis As String
    Public Property cantidad As Integer
    Public Property piezasAfectadas As String
    Public Property marca As Object
    Public Property plataforma As Object
    Public Property conexion As Object

End Class
