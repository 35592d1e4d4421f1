' Holds one outgoing-document detail line as plain auto-implemented properties; every field,
' including the required quantity, is a String with no validation, so parsing is left to callers.
Namespace DocumentoSalida
Public Class Detalle

#Region "Propiedad"
    Property IDDocumentoSalida As String
    Property IDDetalleSalida As String
    Property IDSubDetalleSalida As String
    Property IDCompania As String
    Property IDBodega As String
    Property IDProducto As String
    Property IDEstadoSurtido As String
    Property IDProcedencia As String
    Property CantidadRequerida As String
    Property Nota1 As String
    Property Nota2 As String
    Property DocumentoAlternativo As String
#End Region

End Class
End Namespace
