' Carries a single import outcome: a success flag, a message and an IDMBA value.
Namespace OrigenRequest
Public Class OrigenImportacionResponse
#Region "Propiedades"
    Public Property Status As Boolean
    Public Property Mensaje As String
    Public Property IDMBA As Long
#End Region
End Class
End Namespace
