''' <summary>
''' Behaviour-free data holder with an integer ID, one date and three string fields.
''' </summary>
Public Class Estado_Orden
    Public Sub New()

    End Sub

    Public Property ID As Integer
    Public Property Fecha_Estado As Date
    Public Property Orden As String
    Public Property Estado As String
    Public Property Albaran As String
End Class
