' Holds a per-origin result: the origin ID, IDMBA, a status flag and reply text.
Namespace OrigenRequest
Public Class Respuesta

#Region "Propiedades"
    Public Property Status As Boolean
    Public Property IDOrigen As String
    Public Property IDMBA As Long
    Public Property Respuesta As String

#End Region

End Class
End Namespace
