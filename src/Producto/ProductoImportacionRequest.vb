' Defines a product import batch: a request carrying a company ID, a token and a product list, and
' a product record holding catalogue IDs, a name, notes and physical measurements.
Namespace Producto
Public Class ProductoImportacionRequest

#Region "Propiedades"
    ''' <summary>
    ''' IDCompania is a String here, while each product carries its own Integer IDCompania.
    ''' </summary>
    Public Property IDCompania As String
    Public Property Token As String
    Public Property miListaProducto As List(Of ProductoImportacion_Class)
#End Region

End Class

Public Class ProductoImportacion_Class
#Region "Propiedades"


    Public Property IDMBA As Long
    Public Property IDProducto As String
    Public Property IDCompania As Integer
    Public Property IDLineaVenta As Integer
    Public Property IDUnidadProducto As Integer
    Public Property IDDefinicionAlmacenaje As Integer
    Public Property IDCaducidad As Integer
    Public Property IDRotacionABC As Integer
    Public Property IDUnidadCubicacion As Integer
    Public Property IDTipoProducto As Integer
    Public Property Nombre As String
    Public Property IDTipoAfectacion As String
    Public Property Peso As Double
    Public Property Largo As Double
    Public Property Ancho As Double
    Public Property Alto As Double
    ''' <summary>
    ''' Volumen is stored on its own; nothing here derives it from Largo, Ancho and Alto.
    ''' </summary>
    Public Property Volumen As Double
    Public Property Nota1 As String
    Public Property Nota2 As String
#End Region
End Class
End Namespace
