' Reports the result of an outgoing-document import: an overall status and message, the total and
' correct document counts, and a per-document list pairing each document ID with its reply text.
Namespace DocumentoSalida
Public Class DocumentoSalidaImportacionResponse
#Region "Propiedad"
    Property Mensaje As String
    Property Status As Boolean
    Property TotalDocumentos As Integer
    Property TotalDocumentosCorrectos As Integer

    ''' <summary>
    ''' Detalles is Nothing until a list is assigned.
    ''' </summary>
    Property Detalles As List(Of DocumentoSalidaImportacionDetalleResponse)
#End Region
End Class

Public Class DocumentoSalidaImportacionDetalleResponse
#Region "Propiedad"
    Property IDDocumentoSalida As String
    Property Respuesta As String

#End Region
End Class
End Namespace
