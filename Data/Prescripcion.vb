''' <summary>
''' Mutable record repeating Orden's client, date and colour fields, with observaciones where Orden
''' has Descripcion. It adds Linea and Pieza arrays and Orden, Prueba and ExternalID strings. Both
''' arrays start as Nothing until assigned.
''' </summary>
Public Class Prescripcion

    Public Property id As Integer
    Public Property cod_Cliente As String
    Public Property razon_social As String
    Public Property colaborador As String
    Public Property paciente As String
    Public Property fecha_Alta As Date
    Public Property fecha_Entrega As Date
    Public Property estado As String
    Public Property guia As String
    Public Property color_cuello As String
    Public Property color_incisal As String
    Public Property color_dentina As String
    Public Property observaciones As String
    Public Property Lineas As Linea()
    Public Property piezas As Pieza()
    Public Property Orden As String
    Public Property Prueba As String
    Public Property ExternalID As String

End Class
