''' <summary>
''' Groups price, tax and discount, each kept as text with no numeric parsing.
''' </summary>
Public Class PrecioProducto
    Public Property Precio As String
    Public Property Impuesto As String
    Public Property Descuento As String
End Class
