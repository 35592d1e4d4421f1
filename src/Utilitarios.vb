''' <summary>
''' Plain data holders: two same-shaped classes pair integer company and warehouse IDs with a string
''' set ID, and a third pairs branch and warehouse as strings.
''' </summary>
Public Class ConjuntosEstadoCalidad
    Public Property IDCompania As Integer
    Public Property IDBodega As Integer
    Public Property IDConjunto As String
End Class

Public Class ConjuntosAjustes
    Public Property IDCompania As Integer
    Public Property IDBodega As Integer
    Public Property IDConjunto As String
End Class
Public Class SucursalAlmacen
Public Property Sucursal As String
Public Property Almacen As String
End Class
