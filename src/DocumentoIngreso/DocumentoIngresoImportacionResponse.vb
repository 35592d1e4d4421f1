' Reports an import's result: an overall status and message, document totals, and one entry per
' document, keyed by document ID, with its own status and message.
Namespace DocumentoIngreso
Public Class DocumentoIngresoImportacionResponse
    Public Property Status As Boolean
    Public Property Mensaje As String
    Public Property TotalDocumentos As Integer
    Public Property TotalCorrectos As Integer
    Public Property Detalles As List(Of DocumentoIngresoImportacionDetalleResponse)
End Class

Public Class DocumentoIngresoImportacionDetalleResponse
    Public Property IDDocumentoIngreso As String
    Public Property Status As Boolean
    Public Property Mensaje As String
End Class
End Namespace
