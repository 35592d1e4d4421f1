' Carries the data for an outbound-document import: a company ID and token around a list of
' headers, each with its line items. Beyond the inbound fields, each header adds destination,
' recipient, client, reference and back-order fields plus three free-text notes, and it holds data
' only.
Namespace DocumentoSalida
Public Class DocumentoSalidaImportacionRequest
    Public Property IDCompania As String
    Public Property Token As String
    Public Property miListaDocumentoSalida As List(Of Cabecero)

End Class
Public Class Cabecero
    Public Property IDDocumentoSalida As String
    Public Property IDBodega As String
    Public Property IDCompania As String
    Public Property IDTipoBackOrder As String
    Public Property IDTipoSalida As String
    Public Property IDDestino As String
    Public Property IDDestinatario As String
    Public Property ClienteDestino As String
    Public Property IDClienteDestino As String
    Public Property DocumentoReferencia As String
    Public Property DocumentoAlternativo As String
    ''' <summary>
    ''' Dates stay as unvalidated text, and the list below starts as Nothing until assigned.
    ''' </summary>
    Public Property FechaDocumento As String
    Public Property FechaInicio As String
    Public Property FechaFin As String
    Public Property Nota1 As String
    Public Property Nota2 As String
    Public Property Nota3 As String
    Public Property DetalleSalidaImportacion As List(Of Detalle)
End Class

End Namespace
