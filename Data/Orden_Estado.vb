''' <summary>
''' Data holder with an integer id, one date and two strings.
''' </summary>
Public Class Orden_Estado

    Public Sub New()

    End Sub

    Public Property id As Integer
    Public Property fecha_Entrega As Date
    Public Property Orden As String
    Public Property Estado As String

End Class
