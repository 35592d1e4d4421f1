' Bundles a company ID and token with the list of origins to import.
Namespace OrigenRequest
Public Class OrigenImportacionRequest
#Region "Propiedad"
    Public Property IDCompania As Integer
    Public Property Token As String
    Public Property OrigenLista As List(Of Origen)

#End Region
End Class
End Namespace
