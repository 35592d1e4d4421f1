' Carries the data for an inbound-document import: a company ID and token around a list of
' headers, each holding its own line items. Company, warehouse and document IDs repeat at every
' level, and nothing here keeps them consistent.
Namespace DocumentoIngreso
Public Class DocumentoIngresoImportacionRequest
    Public Property IDCompania As String
    Public Property Token As String
    ''' <summary>
    ''' Not initialized, so it stays Nothing until a caller assigns a list.
    ''' </summary>
    Public Property miListaDocumentoIngreso As List(Of Cabecero)

End Class
Public Class Cabecero
    Public Property IDDocumentoIngreso As String
    Public Property IDBodega As String
    Public Property IDCompania As String
    Public Property IDTipoIngreso As String
    Public Property IDProcedencia As String
    Public Property IDOrigen As String
    ''' <summary>
    ''' Dates are kept as text; no format is checked here.
    ''' </summary>
    Public Property FechaDocumento As String
    Public Property FechaInicio As String
    Public Property FechaFin As String
    Public Property Nota2 As String
    Public Property DetalleIngresoImportacion As List(Of Detalle)
End Class
Public Class Detalle
    Public Property IDDocumentoIngreso As String
    Public Property DocumentoAlternativo As String

    Public Property IDDetalleIngreso As String
    Public Property IDCompania As String
    Public Property IDProducto As String
    Public Property CantidadPedida As Integer
    Public Property IDBodega As String
    Public Property LoteFabricante As String
End Class
End Namespace
