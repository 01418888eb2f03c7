''' <summary>
''' One comment entry: an integer id and codigo, a pedido string, a date, emisor and text, and an
''' Auto flag.
''' </summary>
Public Class Prescripcion_Comentario

    Public Property id As Integer
    Public Property codigo As Integer
    Public Property pedido As String
    Public Property fecha As Date
    Public Property emisor As String
    Public Property Comentario As String
    Public Property Auto As Boolean

End Class
