''' <summary>
''' Plain property holders for customers, carriers and prescribers, with no behaviour of their own.
''' In sqltxt, the column lists of GetSql_Clientes, GetSql_Transportistas and
''' GetSql_Clientes_Colaboradores use the same names as the properties of cliente, Transportista and
''' Prescriptor. GetSql_Contactos_Insert reads a cliente's fields to build its INSERT text.
''' </summary>
Public Class cliente
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property Razon_Social As String
    Public Property NIF As String
    Public Property Direccion As String
    Public Property Codigo_Postal As String
    Public Property Poblacion As String
    Public Property Provincia As String
    Public Property Telefono As String
    Public Property Movil As String
    Public Property E_Mail As String
    Public Property Transportista As String
    ''' <summary>
    ''' The customer queries in sqltxt keep a row only when activo &lt;&gt; 0, so any nonzero stored
    ''' value counts as active.
    ''' </summary>
    Public Property Activo As Boolean
    Public Property Colegiado As String
    Public Property E_Mail_admin As String
    Public Property E_Mail_doc As String
    ''' <summary>
    ''' GetSql_Contactos_Insert writes this value without quotes, so it has to hold numeric text for
    ''' the INSERT to parse.
    ''' </summary>
    Public Property ExternalID As String
End Class
Public Class Transportista
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property Razon_Social As String
    Public Property NIF As String
    Public Property Direccion As String
    Public Property Codigo_Postal As String
    Public Property Poblacion As String
    Public Property Provincia As String
    Public Property Telefono As String
    Public Property Movil As String
    Public Property E_Mail As String
End Class
Public Class Prescriptor
    ''' <summary>
    ''' Separate from Codigo. GetSql_Clientes_Colaboradores selects both columns, so a prescriber
    ''' row carries both keys.
    ''' </summary>
    Public Property Id As String
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property NIF As String
    Public Property Direccion As String
    Public Property Codigo_Postal As String
    Public Property Poblacion As String
    Public Property Provincia As String
    Public Property Telefono As String
    Public Property Movil As String
    Public Property E_Mail As String
    Public Property Activo As Boolean
    Public Property Colegiado As String
End Class
