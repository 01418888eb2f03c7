' Plain data holders with no behaviour of their own. An order (Ord_daltarel) nests an array of
' lines, each line nests an array of annotations, and a delivery note (alb_Daltarel) nests a list
' of lines. Nothing here fills, validates or links these objects, so auto-properties start as
' Nothing, zero or the default date until a caller sets them.
#Region " Sage Connect "
Public Class Ord_daltarel
    Public Property id As Integer
    Public Property cod_cliente_magiclab As String
    Public Property numero_historial As String
    Public Property Razon_Social As String
    Public Property Doctor As String
    Public Property tipo_impresion As String
    ''' <summary>
    ''' Typed as Object, so any value can be stored here and readers must cast it themselves.
    ''' </summary>
    Public Property escaner As Object
    Public Property generopaciente As String
    Public Property edad As Integer
    Public Property fecha_creacion_pedido As Date
    Public Property estado As String
    Public Property orden_magic As String
    ''' <summary>
    ''' The array starts as Nothing rather than empty, so code that loops over the lines must check
    ''' for Nothing first.
    ''' </summary>
    Public Property Lineas() As Ord_lin_daltarel()
End Class
Public Class Anotacione
    Public Property fase As String
    ''' <summary>
    ''' Kept as text, unlike the Date-typed delivery dates in Albaran_ent and Entrega, so no date
    ''' parsing or checking happens on this class.
    ''' </summary>
    Public Property fecha_entrega As String
    Public Property mensaje As String
    Public Property escrito_por As String
End Class
Public Class Ord_lin_daltarel
    Public Property cod_producto_magiclab As String 'OC_codigo
    Public Property nombre_producto As String
    Public Property piezas As String 'OC_diente1,2
    Public Property piezas_detalle As String 'OC_diente1,2
    Public Property tipoguia As String
    Public Property color As String
    Public Property color_munon As String
    Public Property cantidad As Integer
    Public Property anotaciones() As Anotacione()
End Class
Public Class alb_Daltarel
    Public Property Numero As String
    Public Property Fecha As DateTime
    Public Property Cod_cliente As String
    Public Property Razon_Social As String
    Public Property Serie As String
    Public Property Referencia As String
    ''' <summary>
    ''' Discount fields are strings while Base, Gastos and Total are Double, so any arithmetic
    ''' combining them needs a conversion by the caller.
    ''' </summary>
    Public Property Descuento As String
    Public Property Descuento_PP As String
    Public Property Base As Double
    Public Property Gastos As Double
    Public Property Total As Double
    Public Property Doc_E As String
    ''' <summary>
    ''' Starts as Nothing until a caller assigns a list, so adding a line before that throws.
    ''' </summary>
    Public Property Linea_alb As List(Of Alb_Lin_daltarel)
    Public Property Fichero_1 As String
    Public Property Fichero_2 As String
End Class
Public Class Alb_Lin_daltarel
    Public Property ID As String
    Public Property Numero As String
    Public Property Codigo As String
    Public Property Descripcion As String
    Public Property Cant As Double
    Public Property Precio As Double
    Public Property DTO As String
    Public Property IVA As String
    Public Property Importe As Double
    Public Property Lote As String
End Class
''' <summary>
''' Same fields as Entrega, except that it is keyed by an Integer ID where Entrega uses a string
''' Codigo and also carries the patient.
''' </summary>
Public Class Albaran_ent
    Public Property ID As Integer
    Public Property Fecha_Entrega As Date
    Public Property Orden As String
    Public Property Estado As String
    Public Property Declaracion As String
    Public Property Albaran As String
    Public Property Importe As Double
End Class
Public Class Entrega
    Public Property Codigo As String
    Public Property Fecha_Entrega As Date
    Public Property Orden As String
    Public Property Estado As String
    Public Property Declaracion As String
    Public Property Albaran As String
    Public Property Importe As Double
    Public Property Paciente As String
End Class
#End Region

''' <summary>
''' Pairs a numeric code with a string identifier, and neither is checked here or tied to the
''' classes above.
''' </summary>
Public Class FacturaPendiente
    Public Property Codigo As Double
    Public Property IdFiskaly As String
End Class
