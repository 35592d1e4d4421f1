' Describes one origin record to import, mixing string identifiers with an Integer company ID and
' a Long IDMBA value.
Namespace OrigenRequest
Public Class Origen

#Region "Propiedades"
    Public Property IDOrigen As String
    Public Property Nombre As String
    Public Property RazonSocial As String
    Public Property IDTipoAfectacion As String
    Public Property IDCompania As Integer
    Public Property IDTipoOrigen As String
    Public Property IDMBA As Long
    Public Property Nota1 As String
#End Region

End Class
End Namespace
