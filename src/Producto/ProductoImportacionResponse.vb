' Summarizes a product import with total and correct counts, plus per-product details giving the
' ID, IDMBA, a status flag and a message.
Namespace Producto
Public Class ProductoImportacionResponse
#Region "Propiedades"
    Public Property TotalProductos As Integer
    Public Property TotalCorrectos As Integer
    ''' <summary>
    ''' Detalles is Nothing until a list is assigned.
    ''' </summary>
    Public Property Detalles As List(Of ProductoImportacionRespuenseDetalle)
#End Region
End Class

Public Class ProductoImportacionRespuenseDetalle
#Region "Propiedades"
    Public Property IDProducto As String
    Public Property IDMBA As Long
    Public Property Status As Boolean
    Public Property Mensaje As String
#End Region
End Class
End Namespace
