''' <summary>
''' Holds a product code string, an integer quantity and an sPza string.
''' </summary>
Public Class Producto

    Public Property sCod_Producto As String
    Public Property iCantidad As Integer
    Public Property sPza As String

End Class
