' Stand-in for the WMS JSON import API: an HttpListener on 127.0.0.1 answering POST ProductoImportacion,
' DocumentoIngresoImportacion and DocumentoSalidaImportacion with TORLATOR's own request and response
' classes. It checks the Token, refuses an item without its key or whose key is already stored, and
' stores what it accepts in the WMS tables of the SQLite file.

Public Module ApiImportacion

    Private Const TokenInvalido As String = "Token inválido"
    Private lsToken As String

    Public Sub Inicia(url As String, token As String)
        lsToken = token
        Dim loEscucha As New HttpListener
        loEscucha.Prefixes.Add(url)
        loEscucha.Start()

        Dim loHilo As New Threading.Thread(Sub()
                                               Do
                                                   Atiende(loEscucha.GetContext())
                                               Loop
                                           End Sub)
        loHilo.IsBackground = True
        loHilo.Start()
    End Sub

    Private Sub Atiende(loContexto As HttpListenerContext)
        Dim lsPeticion As String
        Using loLector As New StreamReader(loContexto.Request.InputStream, Encoding.UTF8)
            lsPeticion = loLector.ReadToEnd()
        End Using

        Dim lsRespuesta As String = Nothing
        Try
            Select Case loContexto.Request.Url.Segments.Last()
                Case "ProductoImportacion"
                    lsRespuesta = JsonHelper.Serialize(Productos(JsonHelper.Deserialize(Of Producto.ProductoImportacionRequest)(lsPeticion)))
                Case "DocumentoIngresoImportacion"
                    lsRespuesta = JsonHelper.Serialize(Ingresos(JsonHelper.Deserialize(Of DocumentoIngreso.DocumentoIngresoImportacionRequest)(lsPeticion)))
                Case "DocumentoSalidaImportacion"
                    lsRespuesta = JsonHelper.Serialize(Salidas(JsonHelper.Deserialize(Of DocumentoSalida.DocumentoSalidaImportacionRequest)(lsPeticion)))
                Case Else
                    loContexto.Response.StatusCode = 404
            End Select
        Catch ex As Exception
            loContexto.Response.StatusCode = 400
            lsRespuesta = ex.Message
        End Try

        Dim loBytes() As Byte = Encoding.UTF8.GetBytes(If(lsRespuesta, ""))
        loContexto.Response.ContentType = "application/json"
        loContexto.Response.OutputStream.Write(loBytes, 0, loBytes.Length)
        loContexto.Response.Close()
    End Sub

    ''' <summary>Why an item with key clave is refused, or Nothing when it may be stored.</summary>
    Private Function Rechazo(token As String, clave As String, nombreClave As String, sqlExiste As String, ParamArray valores() As Object) As String
        If token <> lsToken Then Return TokenInvalido
        If String.IsNullOrEmpty(clave) Then Return "Falta " & nombreClave
        If BaseSqlite.Valor(sqlExiste, valores) IsNot Nothing Then Return nombreClave & " " & clave & " ya existe"
        Return Nothing
    End Function

    Private Function Productos(loPeticion As Producto.ProductoImportacionRequest) As Producto.ProductoImportacionResponse
        Dim loRespuesta As New Producto.ProductoImportacionResponse With {.Detalles = New List(Of Producto.ProductoImportacionRespuenseDetalle)}

        For Each loProducto As Producto.ProductoImportacion_Class In If(loPeticion.miListaProducto, New List(Of Producto.ProductoImportacion_Class))
            Dim lsRechazo As String = Rechazo(loPeticion.Token, loProducto.IDProducto, "IDProducto",
                                              "Select 1 From Producto Where IDProducto = @p0 and IDCompania = @p1", loProducto.IDProducto, loProducto.IDCompania)
            If lsRechazo Is Nothing Then
                BaseSqlite.Ejecuta("Insert Into Producto (IDProducto, IDCompania, Nombre, Nota1, Nota2) Values (@p0, @p1, @p2, @p3, @p4)",
                                   loProducto.IDProducto, loProducto.IDCompania, loProducto.Nombre, loProducto.Nota1, loProducto.Nota2)
                loRespuesta.TotalCorrectos += 1
            End If
            loRespuesta.Detalles.Add(New Producto.ProductoImportacionRespuenseDetalle With {
                .IDProducto = loProducto.IDProducto, .IDMBA = loProducto.IDMBA, .Status = lsRechazo Is Nothing, .Mensaje = If(lsRechazo, "Producto registrado")})
        Next

        loRespuesta.TotalProductos = loRespuesta.Detalles.Count
        Return loRespuesta
    End Function

    Private Function Ingresos(loPeticion As DocumentoIngreso.DocumentoIngresoImportacionRequest) As DocumentoIngreso.DocumentoIngresoImportacionResponse
        Dim loRespuesta As New DocumentoIngreso.DocumentoIngresoImportacionResponse With {
            .Status = loPeticion.Token = lsToken, .Mensaje = "Documentos registrados", .Detalles = New List(Of DocumentoIngreso.DocumentoIngresoImportacionDetalleResponse)}

        For Each loDocumento As DocumentoIngreso.Cabecero In If(loPeticion.miListaDocumentoIngreso, New List(Of DocumentoIngreso.Cabecero))
            Dim lsRechazo As String = Rechazo(loPeticion.Token, loDocumento.IDDocumentoIngreso, "IDDocumentoIngreso",
                                              "Select 1 From DocumentoIngreso Where IDDocumentoIngreso = @p0 and IDCompania = @p1", loDocumento.IDDocumentoIngreso, loDocumento.IDCompania)
            If lsRechazo Is Nothing Then
                BaseSqlite.Ejecuta("Insert Into DocumentoIngreso (IDDocumentoIngreso, IDCompania, IDBodega, IDTipoIngreso, IDOrigen, Nota2) Values (@p0, @p1, @p2, @p3, @p4, @p5)",
                                   loDocumento.IDDocumentoIngreso, loDocumento.IDCompania, loDocumento.IDBodega, loDocumento.IDTipoIngreso, loDocumento.IDOrigen, loDocumento.Nota2)
                For Each loDetalle As DocumentoIngreso.Detalle In If(loDocumento.DetalleIngresoImportacion, New List(Of DocumentoIngreso.Detalle))
                    BaseSqlite.Ejecuta("Insert Into DetalleIngreso (IDDocumentoIngreso, IDDetalleIngreso, IDCompania, IDBodega, IDProducto, CantidadPedida, LoteFabricante) Values (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                                       loDocumento.IDDocumentoIngreso, loDetalle.IDDetalleIngreso, loDocumento.IDCompania, loDetalle.IDBodega, loDetalle.IDProducto, loDetalle.CantidadPedida, loDetalle.LoteFabricante)
                Next
                loRespuesta.TotalCorrectos += 1
            Else
                loRespuesta.Mensaje = lsRechazo
            End If
            loRespuesta.Detalles.Add(New DocumentoIngreso.DocumentoIngresoImportacionDetalleResponse With {
                .IDDocumentoIngreso = loDocumento.IDDocumentoIngreso, .Status = lsRechazo Is Nothing, .Mensaje = If(lsRechazo, "Documento registrado")})
        Next

        loRespuesta.TotalDocumentos = loRespuesta.Detalles.Count
        Return loRespuesta
    End Function

    Private Function Salidas(loPeticion As DocumentoSalida.DocumentoSalidaImportacionRequest) As DocumentoSalida.DocumentoSalidaImportacionResponse
        Dim loRespuesta As New DocumentoSalida.DocumentoSalidaImportacionResponse With {
            .Status = loPeticion.Token = lsToken, .Mensaje = "Documentos registrados", .Detalles = New List(Of DocumentoSalida.DocumentoSalidaImportacionDetalleResponse)}

        For Each loDocumento As DocumentoSalida.Cabecero In If(loPeticion.miListaDocumentoSalida, New List(Of DocumentoSalida.Cabecero))
            Dim lsRechazo As String = Rechazo(loPeticion.Token, loDocumento.IDDocumentoSalida, "IDDocumentoSalida",
                                              "Select 1 From DocumentoSalida Where IDDocumentoSalida = @p0 and IDCompania = @p1", loDocumento.IDDocumentoSalida, loDocumento.IDCompania)
            If lsRechazo Is Nothing Then
                BaseSqlite.Ejecuta("Insert Into DocumentoSalida (IDDocumentoSalida, IDCompania, IDBodega, IDTipoSalida, IDDestino, Nota1, Nota2, Nota3) Values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                                   loDocumento.IDDocumentoSalida, loDocumento.IDCompania, loDocumento.IDBodega, loDocumento.IDTipoSalida, loDocumento.IDDestino, loDocumento.Nota1, loDocumento.Nota2, loDocumento.Nota3)
                For Each loDetalle As DocumentoSalida.Detalle In If(loDocumento.DetalleSalidaImportacion, New List(Of DocumentoSalida.Detalle))
                    BaseSqlite.Ejecuta("Insert Into DetalleSalida (IDDocumentoSalida, IDDetalleSalida, IDCompania, IDBodega, IDProducto, CantidadRequerida, Nota1, Nota2, DocumentoAlternativo) Values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                                       loDocumento.IDDocumentoSalida, loDetalle.IDDetalleSalida, loDocumento.IDCompania, loDetalle.IDBodega, loDetalle.IDProducto, loDetalle.CantidadRequerida, loDetalle.Nota1, loDetalle.Nota2, loDetalle.DocumentoAlternativo)
                Next
                loRespuesta.TotalDocumentosCorrectos += 1
            Else
                loRespuesta.Mensaje = lsRechazo
            End If
            loRespuesta.Detalles.Add(New DocumentoSalida.DocumentoSalidaImportacionDetalleResponse With {
                .IDDocumentoSalida = loDocumento.IDDocumentoSalida, .Respuesta = If(lsRechazo Is Nothing, "1:Documento registrado", "0:" & lsRechazo)})
        Next

        loRespuesta.TotalDocumentos = loRespuesta.Detalles.Count
        Return loRespuesta
    End Function

End Module
