''' <summary>
''' Acceso a la base del ERP (tabla SIST_API) con su propia cadena de conexión; los mismos miembros que db_Class.
''' </summary>
Public Class dbMBA_Class
    Inherits db_Class

    Public Sub New()
        MyBase.New(My.Settings.ConexionMBA)
    End Sub

End Class
