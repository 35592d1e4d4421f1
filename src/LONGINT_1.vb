''' <summary>
''' Wraps a single Long value in a property so it can travel as an object.
''' </summary>
Public Class LONGINT_1
    Public Property _LONGINT_1 As Long

End Class
