''' <summary>
''' Acceso a la base del WMS (y a su base de interfaz) por System.Data.SqlClient.
''' Cada llamada deja en Err / ErrString el resultado de esa llamada.
''' </summary>
Public Class db_Class

    ''' <summary>
    ''' Every call opens its own connection with this string and closes it before returning.
    ''' </summary>
    Private ReadOnly lsCadenaConexion As String

    ''' <summary>
    ''' Comando clears both at the start of each command, and Falla sets them on an exception, so
    ''' they describe only the latest call; check them right after it.
    ''' </summary>
    Public Property Err As Boolean
    Public Property ErrString As String

    Public Sub New()
        Me.New(My.Settings.ConexionSQL)
    End Sub

    ''' <summary>
    ''' Lets a subclass such as dbMBA_Class point the same members at another database.
    ''' </summary>
    Protected Sub New(CadenaConexion As String)
        lsCadenaConexion = CadenaConexion
    End Sub

    ''' <summary>valores van como @p0, @p1...</summary>
    Private Function Comando(sql As String, loConexion As SqlConnection, ParamArray valores() As Object) As SqlCommand
        Err = False
        ErrString = Nothing
        ' The caller's Using owns the opened connection and closes it when the call ends.
        loConexion.Open()
        Dim loComando As New SqlCommand(sql, loConexion)
        For lonI As Integer = 0 To valores.Length - 1
            ' Parameters are positional: the first value is @p0 and the second @p1, so
            ' afectar("... Where A = @p0 And B = @p1", 5, "x") binds 5 and "x".
            loComando.Parameters.AddWithValue("@p" & lonI, valores(lonI))
        Next
        Return loComando
    End Function

    Private Sub Falla(ex As Exception)
        Err = True
        ErrString = ex.Message
    End Sub

    Public Function llenaDataset(sql As String) As DataSet
        Dim loDataSet As New DataSet

        Try
            Using loConexion As New SqlConnection(lsCadenaConexion)
                Using loAdaptador As New SqlDataAdapter(Comando(sql, loConexion))
                    loAdaptador.Fill(loDataSet)
                End Using
            End Using
        Catch ex As Exception
            Falla(ex)
            ' A failed fill yields a DataSet with no tables, so check Err before reading
            ' Tables(0).
            loDataSet = New DataSet
        End Try

        Return loDataSet
    End Function

    Public Sub afectar(sql As String, ParamArray valores() As Object)
        Try
            Using loConexion As New SqlConnection(lsCadenaConexion)
                Comando(sql, loConexion, valores).ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Falla(ex)
        End Try
    End Sub

    ''' <summary>Primera columna del primer renglón; sin renglón o con NULL, valor no cambia.</summary>
    Public Sub Seleccionar(sql As String, ByRef valor As Object)
        Dim loDato As Object = ObtieneDato(sql)

        ' ObtieneDato returns Nothing both when there is no row and when the call fails, so only
        ' Err tells them apart; in either case valor keeps its value.
        If loDato IsNot Nothing AndAlso Not IsDBNull(loDato) Then
            valor = loDato
        End If
    End Sub

    ''' <summary>La columna campo del primer renglón; sin renglón marca Err.</summary>
    Public Sub carga(sql As String, campo As String, ByRef valor As Object)
        Dim lotblDatos As DataSet = llenaDataset(sql)

        If Err Then Exit Sub

        ' Unlike Seleccionar, an empty result counts as an error here.
        If lotblDatos.Tables(0).Rows.Count = 0 Then
            Err = True
            ErrString = "No hay registros: " & sql
        ElseIf Not lotblDatos.Tables(0).Rows(0).IsNull(campo) Then
            valor = lotblDatos.Tables(0).Rows(0)(campo)
        End If
    End Sub

    Public Function ObtieneDato(sql As String) As Object
        Try
            Using loConexion As New SqlConnection(lsCadenaConexion)
                Return Comando(sql, loConexion).ExecuteScalar()
            End Using
        Catch ex As Exception
            Falla(ex)
        End Try

        Return Nothing
    End Function

End Class
