''' <summary>
''' Mutable record with no logic: an integer Id_Orden, client fields, two dates and three colour
''' strings. Its empty constructor leaves every property at its type default, and Id_Prescripcion is
''' a String here.
''' </summary>
Public Class Orden

    Public Sub New()
    End Sub

    Public Property Id_Orden As Integer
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
    Public Property Descripcion As String
    Public Property Id_Prescripcion As String

End Class
