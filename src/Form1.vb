''' <summary>
''' Runs a polling integration between two databases and a REST service. Each timer tick starts a
''' BackgroundWorker that runs a fixed sequence of import and export steps, and the timer stays
''' stopped until the sequence finishes, so two runs never overlap. Import steps read SIST_API rows
''' whose INTEGER_1 is 1, parse their pipe-delimited text, post JSON to the service and rewrite
''' INTEGER_1 to 0 or 3. Export steps read warehouse rows whose IDEstadoInterfaz is 1, insert
''' pipe-delimited records into SIST_API and move the source rows to a new status. Small lookup
''' functions supply lot flags, prices, folios and locations, and Msg logs each outcome to ListBox1.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    ''' <summary>
    ''' Fires on the UI thread. The IsBusy test prevents a second RunWorkerAsync while a run is
    ''' still active, because that call would throw InvalidOperationException. DoWork stops the
    ''' timer and RunWorkerCompleted restarts it, so the interval is measured from the end of one
    ''' run to the start of the next rather than from tick to tick.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If BackgroundWorker1.IsBusy <> True Then
            ' Start the asynchronous operation.
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread and calls the steps strictly one after another in this fixed
    ''' order. Each called method wraps its body in Try/Catch and reports through Msg, so an
    ''' exception in one step is logged and the following steps still run. Several steps block the
    ''' thread while they wait for database answers, which delays every later step in the same run.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        ' Timer1 belongs to the form, so it is stopped through Invoke on the UI thread. Invoke
        ' waits until the stop has run, which ensures no further tick arrives while the steps
        ' below execute.
        Invoke(New MethodInvoker(AddressOf Timer1.Stop))
        ObtieneProductos()
        ObtieneIngresos()
        ' Called once per receipt type, first 1 and then 2. The type selects which interface rows
        ' are read and whether the pedimento block of each line is filled.
        IngresoExportacion(1)
        IngresoExportacion(2)
        ObtienePedidoCliente()
        ' 51 is the same IDTipoSalida that ObtienePedidoCliente assigns to every order it sends.
        ' Only documents of that type are checked for finished picking.
        ExportaSurtidoPedidoCliente(51)
        ReportaCambioCalidad()
        ' Each call handles at most one pending transaction of the given IDTipoTransaccion.
        ' AjustesInventario reports types 9 and 17 as a "+" movement and types 10 and 8 as a "-"
        ' movement.
        AjustesInventario(9)
        AjustesInventario(10)
        AjustesInventario(17)
        AjustesInventario(8)
    End Sub

    ''' <summary>
    ''' Raised on the thread that called RunWorkerAsync, which is the UI thread because the timer
    ''' tick starts the worker, so Timer1 can be restarted directly. The event is also raised when
    ''' DoWork throws, so polling resumes after a failed run.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        'The work is done.
        Timer1.Start()
    End Sub

    Public Sub BuscaRegistros()
        Dim lsSQL As String = Nothing
        Dim loDB_MBA As New dbMBA_Class
        Dim lotblCONTROL As New DataSet

        Try

            lsSQL = "Select * " &
                    "From SIST_API " &
                    "Where Opcion_i = 0 " &
                    "and GROUP_CATEGORY_s = 'APIOT' " &
                    "and INTEGER_1 = 1 " &
                    "and CODE_s = '122'"

            lotblCONTROL = loDB_MBA.llenaDataset(lsSQL)

            If lotblCONTROL.Tables(0).Rows.Count > 0 Then


            End If

        Catch ex As Exception
        Finally

            lotblCONTROL = Nothing
            loDB_MBA = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Sends up to ten pending product rows (CODE_s '116') to the ProductoImportacion endpoint in
    ''' one request, then updates each row from its own result. The row's LONGINT_1 goes to the
    ''' service as IDMBA and comes back in every response detail, which is how each result is
    ''' matched to its SIST_API row. Rows that succeed are set to 0 and rejected rows to 3, so
    ''' neither is selected again. Rows that were not sent keep INTEGER_1 = 1 and are read on a
    ''' later tick.
    ''' </summary>
    Private Sub ObtieneProductos()
        'Intercambio de Productos
        Dim lsSQL As String = Nothing
        Dim loDB_SQL As New db_Class
        Dim loDB_MBA As New dbMBA_Class
        Dim lotblCONTROL As New DataSet
        Dim lonLongint_1 As Int64 = 0
        Dim lsTextoX As String = Nothing
        Dim loTextoX As Object
        Dim lonIDCompaniaProducto As Integer = 0
        Dim loServicioRest As New ServicioRest
        Dim loRequest As New Producto.ProductoImportacionRequest
        Dim loResponse As New Producto.ProductoImportacionResponse
        Dim loDetalles As Producto.ProductoImportacion_Class
        Dim loListaProducto As New List(Of Producto.ProductoImportacion_Class)
        Dim lonContador_Registros_Procesados As Integer


        Try
            'Obtiene todos los registros pendientes por Procesar
            lsSQL = "Select * " &
                    "From SIST_API " &
                    "Where GROUP_CATEGORY_s = 'APIOT' " &
                    "AND INTEGER_1 = 1 " &
                    "and CODE_s = '116'"
            lotblCONTROL = loDB_MBA.llenaDataset(lsSQL)

            If lotblCONTROL.Tables(0).Rows.Count > 0 Then

                lonContador_Registros_Procesados = 0

                'Se procesan solo los primeros 10 registros
                For lon_idx As Integer = 0 To lotblCONTROL.Tables(0).Rows.Count - 1

                    ' LONGINT_1 is read as text and converted implicitly to Int64. A non-numeric
                    ' value throws, and the outer Catch then abandons the whole batch before
                    ' anything is posted.
                    lonLongint_1 = lotblCONTROL.Tables(0).Rows(lon_idx)("LONGINT_1").ToString
                    lsTextoX = lotblCONTROL.Tables(0).Rows(lon_idx)("TEXTO2_x").ToString
                    ' Every product is sent under company 101, and the same variable later fills
                    ' the request's IDCompania.
                    lonIDCompaniaProducto = 101
                    ' The counter grows for every row read, so the limit of ten counts rows
                    ' examined, not products added to the list.
                    lonContador_Registros_Procesados = lonContador_Registros_Procesados + 1

                    ' TEXTO2_x is pipe-delimited. Only fields 0 (IDProducto), 1 (Nombre), 3 and 14
                    ' are used, so a record needs at least 15 fields. A shorter record raises
                    ' IndexOutOfRangeException, which reaches the outer Catch and stops the batch
                    ' with no row updated.
                    loTextoX = lsTextoX.Split("|")

                    If Not IsNothing(loTextoX) Then

                        loDetalles = New Producto.ProductoImportacion_Class

                        loDetalles.IDProducto = loTextoX(0).ToString
                        loDetalles.Nombre = loTextoX(1).ToString
                        loDetalles.IDCompania = lonIDCompaniaProducto
                        ' The catalogue IDs below are fixed at 1 for every product. Only the
                        ' identity, the name, the two Nota values and IDMBA come from the record.
                        loDetalles.IDLineaVenta = 1
                        loDetalles.IDUnidadProducto = 1
                        loDetalles.IDDefinicionAlmacenaje = 1
                        loDetalles.IDCaducidad = 1
                        loDetalles.IDRotacionABC = 1
                        loDetalles.IDUnidadCubicacion = 1
                        loDetalles.IDTipoProducto = 1
                        loDetalles.IDMBA = lonLongint_1
                        loDetalles.Nota2 = "Regular"

                        ' Field 3 decides the product kind: "SER" gives Nota2 "Servicio" and any
                        ' other value gives "Regular". ExportaSurtidoPedidoCliente compares
                        ' Producto.Nota2 with the same "Servicio" text to report a line without
                        ' looking up lots.
                        If loTextoX(3).ToString = "SER" Then
                            loDetalles.Nota2 = "Servicio"
                        Else
                            loDetalles.Nota2 = "Regular"
                        End If

                        ' CInt on field 14 must succeed. A value of 1 gives "ConLote", any other
                        ' number gives "SinLote", and non-numeric text throws. For example, a
                        ' record with "SER" in field 3 and "1" in field 14 produces Nota2
                        ' "Servicio" and Nota1 "ConLote". ValidaProductoLotes and
                        ' ValidaReportaLote test Producto.Nota1 against the same "ConLote" text.
                        If CInt(loTextoX(14)) = 1 Then
                            loDetalles.Nota1 = "ConLote"
                        Else
                            loDetalles.Nota1 = "SinLote"
                        End If

                        loDetalles.IDTipoAfectacion = "R"

                        loListaProducto.Add(loDetalles)

                    End If

                    ' Example: with 25 pending rows the loop stops after index 9 and sends ten
                    ' products. The other 15 keep INTEGER_1 = 1. Once the ten sent rows have been
                    ' updated, the pending query on the next tick no longer returns them, so it
                    ' reaches the remaining rows.
                    If lonContador_Registros_Procesados >= 10 Then
                        Exit For
                    End If

                Next

                ' When no row produced a product, nothing is posted and no SIST_API row changes.
                If loListaProducto.Count > 0 Then
                    'Se procesan los que se seleccionaron para procesar
                    loRequest.IDCompania = lonIDCompaniaProducto
                    loRequest.Token = My.Settings.tokenAPI
                    loRequest.miListaProducto = loListaProducto

                    ' The operation name is appended directly to URLBase, so the setting must
                    ' already end with whatever separator the service path needs.
                    loServicioRest.URLServicio = My.Settings.URLBase & "ProductoImportacion"
                    loServicioRest.JsonRequest = JsonHelper.Serialize(loRequest)

                    loServicioRest.Execute()

                    ' A failure reported by ServicioRest is only logged. The rows keep INTEGER_1 =
                    ' 1 and are sent again on the next run.
                    If loServicioRest.Err Then

                        Msg("ObtieneProductos", False, loServicioRest.ErrString)

                    Else

                        loResponse = JsonHelper.Deserialize(Of Producto.ProductoImportacionResponse)(loServicioRest.JsonResponse)

                        ' An empty detail list leaves every row at 1, so the same batch is retried
                        ' on the next tick.
                        If loResponse.Detalles.Count = 0 Then

                            Msg("ObtieneProductos", False, "ProductoImportacion ERROR: No hay detalles de respuesta.")

                        Else

                            For lonI As Integer = 0 To loResponse.Detalles.Count - 1

                                If loResponse.Detalles(lonI).Status Then

                                    ' Status true sets INTEGER_1 to 0 on every SIST_API row with
                                    ' that LONGINT_1, which removes it from the pending query.
                                    lsSQL = "Update sist_api Set INTEGER_1 = 0 Where LONGINT_1 = " & loResponse.Detalles(lonI).IDMBA

                                    loDB_MBA.afectar(lsSQL)

                                    Msg("ObtieneProductos", True, "ProductoImportacion: CORRECTO: " & loResponse.Detalles(lonI).IDProducto)
                                Else

                                    ' A rejected product gets INTEGER_1 = 3, so it is not retried
                                    ' automatically. The service's Mensaje is logged together with
                                    ' the product ID.
                                    lsSQL = "Update sist_api Set INTEGER_1 = 3 Where LONGINT_1 = " & loResponse.Detalles(lonI).IDMBA

                                    loDB_MBA.afectar(lsSQL)

                                    Msg("ObtieneProductos", False, "ProductoImportacion: ERROR: " & loResponse.Detalles(lonI).IDProducto & ": " & loResponse.Detalles(lonI).Mensaje)
                                End If
                            Next
                        End If

                    End If

                End If
            End If
            '**********************************************************************************************************************

        Catch ex As Exception

            ' Parse, conversion and deserialization errors land here. Rows already updated in the
            ' result loop keep their new status, and all other rows stay at 1.
            Msg("ObtieneProductos", False, "ProductoImportacion: ERROR: ??: " & ex.Message)

        Finally

            lotblCONTROL = Nothing
            loDB_MBA = Nothing
            GC.Collect()

        End Try
    End Sub
    ''' <summary>
    ''' Imports one pending receipt (CODE_s '118') per call. The header comes from TEXTO2_x and the
    ''' lines from TEXTO3_x, and the document is posted to DocumentoIngresoImportacion. Only Rows(0)
    ''' is read, so further pending receipts wait for later ticks. The row ends with INTEGER_1 = 0
    ''' when both the response and its first detail report success, and with 3 otherwise. A
    ''' rejection at detail level is also recorded through GuardaRegistro.
    ''' </summary>
    Sub ObtieneIngresos()
        'Recepción de Productos
        Dim lsSQL As String = Nothing
        Dim loDB_SQL As New db_Class
        Dim loDB_MBA As New dbMBA_Class
        Dim lotblCONTROL As New DataSet
        Dim lonLongint_1 As Int64 = 0
        Dim lsTextoX As String = Nothing
        Dim loTextoX As Object
        Dim lsTextoX3 As String = Nothing
        Dim loTextoX3 As Object
        Dim loServicioRest As New ServicioRest
        Dim loRequest As New DocumentoIngreso.DocumentoIngresoImportacionRequest
        Dim loResponse As New DocumentoIngreso.DocumentoIngresoImportacionResponse
        Dim loCabecero As DocumentoIngreso.Cabecero
        Dim loListaCabecero As New List(Of DocumentoIngreso.Cabecero)
        Dim loDetalle As DocumentoIngreso.Detalle
        Dim loListaDetalle As New List(Of DocumentoIngreso.Detalle)
        Dim lsIDDocumentoIngreso As String = Nothing
        Dim IDCompaniaIngreso As Integer = 101

        Try

            lsSQL = "Select * " &
                    "From SIST_API " &
                    "Where GROUP_CATEGORY_s = 'APIOT' " &
                               "and INTEGER_1 = 1 " &
                               "and CODE_s = '118'" & vbCrLf


            'Identifica Código de Producto
            lotblCONTROL = loDB_MBA.llenaDataset(lsSQL)

            If lotblCONTROL.Tables(0).Rows.Count > 0 Then

                loCabecero = New DocumentoIngreso.Cabecero
                loListaDetalle = New List(Of DocumentoIngreso.Detalle)

                lonLongint_1 = lotblCONTROL.Tables(0).Rows(0)("LONGINT_1").ToString
                lsTextoX = lotblCONTROL.Tables(0).Rows(0)("TEXTO2_x").ToString
                ' Header fields used are 0 (IDOrigen), 1 (IDDocumentoIngreso) and 5 (Nota2).
                ' TEXTO2_x therefore needs at least six fields; otherwise the outer Catch logs the
                ' error and the row stays pending.
                loTextoX = lsTextoX.Split("|")

                lsIDDocumentoIngreso = loTextoX(1).ToString
                loCabecero.IDDocumentoIngreso = lsIDDocumentoIngreso
                ' Warehouse and company are fixed values. IDTipoIngreso is set to 1 here instead
                ' of being read from the record.
                loCabecero.IDBodega = "101"
                loCabecero.IDCompania = IDCompaniaIngreso
                loCabecero.Nota2 = loTextoX(5).ToString
                loCabecero.IDOrigen = loTextoX(0).ToString
                loCabecero.IDTipoIngreso = 1

                If CDbl(loCabecero.IDTipoIngreso) = 0 Then

                    Msg("ObtieneIngresos", False, " No existe el IDTipoIngreso 0, valide la existencia del IDOrigen " & loCabecero.IDOrigen)

                    lsSQL = "Update sist_api Set INTEGER_1 = 3 Where LONGINT_1 = " & lonLongint_1

                    loDB_MBA.afectar(lsSQL)

                    Exit Sub

                End If

                ' Dates are sent as day-month-year text. FechaFin adds seven days through AddDays,
                ' which handles month ends: the 28th of a 30-day month gives the 5th of the next
                ' month.
                loCabecero.FechaDocumento = Date.Today.ToString("dd-MM-yyyy")
                loCabecero.FechaInicio = Date.Today.ToString("dd-MM-yyyy")
                loCabecero.FechaFin = Date.Today.AddDays(7).ToString("dd-MM-yyyy")

                lsTextoX3 = lotblCONTROL.Tables(0).Rows(0)("TEXTO3_x").ToString
                Dim lsAgregar As Boolean = True

                ' TEXTO3_x holds the lines as consecutive groups of eight fields. Within a group,
                ' field 0 is IDProducto and field 2 is CantidadPedida; the other six fields are
                ' ignored.
                loTextoX3 = lsTextoX3.Split("|")

                Dim lonTotalCampos As Integer = loTextoX3.Length
                Dim x As Integer = 0
                Dim lonIDDetalleIngreso As Integer = 1

                Do While x < lonTotalCampos
                    loDetalle = New DocumentoIngreso.Detalle
                    loDetalle.IDDocumentoIngreso = loCabecero.IDDocumentoIngreso
                    loDetalle.IDDetalleIngreso = lonIDDetalleIngreso
                    loDetalle.IDCompania = IDCompaniaIngreso
                    loDetalle.IDBodega = "101"
                    loDetalle.IDProducto = loTextoX3(x)
                    loDetalle.CantidadPedida = loTextoX3(x + 2)
                    loListaDetalle.Add(loDetalle)
                    x += 8
                    lonIDDetalleIngreso += 1
                Loop

                loCabecero.DetalleIngresoImportacion = loListaDetalle
                loListaCabecero.Add(loCabecero)

                If loListaCabecero.Count > 0 Then


                    loRequest.IDCompania = IDCompaniaIngreso
                    loRequest.Token = My.Settings.tokenAPI
                    loRequest.miListaDocumentoIngreso = loListaCabecero

                    loServicioRest = New ServicioRest


                    loServicioRest.URLServicio = My.Settings.URLBase & "DocumentoIngresoImportacion"
                    loServicioRest.JsonRequest = JsonHelper.Serialize(loRequest)

                    loServicioRest.Execute()

                    If loServicioRest.Err Then

                        Msg("ObtieneIngresos", False, loServicioRest.ErrString)

                    Else
                        loResponse = New DocumentoIngreso.DocumentoIngresoImportacionResponse

                        loResponse = JsonHelper.Deserialize(Of DocumentoIngreso.DocumentoIngresoImportacionResponse)(loServicioRest.JsonResponse)

                        ' A false top-level Status sets the row to 3 and logs the service message.
                        ' No GuardaRegistro entry is written in this branch.
                        If Not loResponse.Status Then

                            lsSQL = "Update sist_api Set INTEGER_1 = 3 Where LONGINT_1 = " & lonLongint_1
                            loDB_MBA.afectar(lsSQL)

                            Msg("ObtieneIngresos", False, "DocumentoIngresoImportacion ERROR: " & loCabecero.IDDocumentoIngreso & ": " & loResponse.Mensaje)

                        Else

                            ' Only the first detail is checked, which matches the single header in
                            ' the request.
                            If loResponse.Detalles(0).Status Then

                                lsSQL = "Update sist_api Set INTEGER_1 = 0 Where LONGINT_1 = " & lonLongint_1

                                loDB_MBA.afectar(lsSQL)

                                Msg("ObtieneIngresos", True, "DocumentoIngresoImportacion: CORRECTO: " & loCabecero.IDDocumentoIngreso)

                            Else

                                lsSQL = "Update sist_api Set INTEGER_1 = 3 Where LONGINT_1 = " & lonLongint_1

                                loDB_MBA.afectar(lsSQL)

                                ' GuardaRegistro stores LONGINT_1, the process name and the
                                ' document ID in InterfazMBA, keeping a record of receipts the
                                ' service rejected at detail level.
                                GuardaRegistro(lonLongint_1, "IngresoImportacion", loCabecero.IDDocumentoIngreso)

                                Msg("ObtieneIngresos", False, "DocumentoIngresoImportacion: ERROR: " & loCabecero.IDDocumentoIngreso & ": " & loResponse.Mensaje)


                            End If
                        End If
                    End If
                End If
            End If

            '**********************************************************************************************************************


        Catch ex As Exception

            Msg("ObtieneIngresos", False, "DocumentoIngresoImportacion: ERROR: " & ex.Message)

        Finally

            lotblCONTROL = Nothing
            loDB_MBA = Nothing

            GC.Collect()

        End Try
    End Sub

    ''' <summary>
    ''' Exports one finished receipt of the given IDTipoIngreso from DocumentoIngresoExportacion
    ''' into SIST_API as a CODE_s '20' record. The query takes Top 1, so the For Each runs at most
    ''' once per call and uses the document and transport IDs read before the loop. The record's
    ''' lines are the summed positive type-2 quantities per product and lot from TransConjunto and
    ''' HistTransConjunto. Afterwards the header and both detail interface tables are set to
    ''' IDEstadoInterfaz 2 on success or 4 on any failure, so the document is not picked again.
    ''' </summary>
    Public Sub IngresoExportacion(_IDTipoIngreso As Integer)
        Dim lsSQL As String = Nothing
        Dim loDB_SQL As New db_Class
        Dim loDB_MBA As New dbMBA_Class
        Dim lotblIngresoExportacion As DataSet
        Dim lotblDocumentoIngresoExportacion As DataSet
        Dim lsIDDocumentoIngreso As String = Nothing
        Dim lsIDRecepcionTransporte As String = Nothing
        Dim lonIDCompaniaIngreso As Integer = 101
        Dim lsCabecero As String = Nothing
        Dim loSucursalAlmacen As SucursalAlmacen
        Dim lsDetalles As String = ""
        Dim lsEndate As String = Nothing
        Dim lsCodigoEmpresa As String = Nothing
        Dim lsIDOrigen As String
        Dim lonRegistroActualizo As Integer = 0
        Dim lsPedimento1, lsPedimento2 As String

        Try

            'identifica el Docto_Ingreso
            lsSQL = "Select Top 1 * From " & My.Settings.dbInterfazName & "..DocumentoIngresoExportacion (NOLOCK) where IDCompania = 101 and IDEstadoInterfaz = 1"
            lsSQL &= " and IDTipoIngreso = " & _IDTipoIngreso

            lotblIngresoExportacion = loDB_SQL.llenaDataset(lsSQL)

            If lotblIngresoExportacion.Tables(0).Rows.Count > 0 Then

                lsIDDocumentoIngreso = lotblIngresoExportacion.Tables(0).Rows(0)("IDDocumentoIngreso").ToString
                lsIDRecepcionTransporte = lotblIngresoExportacion.Tables(0).Rows(0)("IDRecepcionTransporte").ToString

                For Each rowDocto As DataRow In lotblIngresoExportacion.Tables(0).Rows

                    Try

                        ' Declares T-SQL variables so each ID is set once and reused by the
                        ' subqueries below.
                        lsSQL = "Declare @IDCompania int,@IDDocumentoIngreso varchar(50),@IDTipoIngreso int,@IDRecepcionTransporte varchar(50)" & vbCrLf
                        lsSQL &= "Set @IDCompania = 101" & vbCrLf
                        lsSQL &= "Set @IDDocumentoIngreso = '" & lsIDDocumentoIngreso & "'" & vbCrLf
                        lsSQL &= "Set @IDTipoIngreso = " & _IDTipoIngreso & vbCrLf
                        lsSQL &= "Set @IDRecepcionTransporte = '" & lsIDRecepcionTransporte & "'" & vbCrLf
                        ' Grouping by product, lot, transport and Nota2 sums all matching
                        ' transactions. For example, two type-2 rows of 3 and 4 units for the same
                        ' product and lot become one line of 7.
                        lsSQL &= "Select c.IDDocumentoIngreso,di.IDTipoIngreso,c.IDProducto,sum(c.Cantidad) 'Cantidad'," & vbCrLf
                        lsSQL &= "c.LoteProveedor, c.IDRecepcionTransporte,DI.Nota2," & vbCrLf
                        ' IDOrigen and Endate are scalar subqueries repeated on every row. Endate
                        ' uses SQL Server convert style 3, which is dd/mm/yy.
                        lsSQL &= "(Select IDOrigen From DocumentoIngreso Where IDDocumentoIngreso = @IDDocumentoIngreso and IDCompania = @IDCompania) 'IDOrigen'," & vbCrLf
                        lsSQL &= "(Select convert(varchar, DateTime, 3) From " & My.Settings.dbInterfazName & "..DocumentoIngresoExportacion (NOLOCK) Where IDDocumentoIngreso = @IDDocumentoIngreso and IDEstadoInterfaz = 1 and IDCompania = @IDCompania) 'Endate'" & vbCrLf
                        lsSQL &= "From" & vbCrLf
                        ' Current and historical transaction tables are combined with UNION ALL,
                        ' so matching rows count whichever table holds them.
                        lsSQL &= "(Select * From TransConjunto (NOLOCK) Where IDTipoTransaccion = 2 And Cantidad > 0 and IDCompania = @IDCompania" & vbCrLf
                        lsSQL &= "Union All" & vbCrLf
                        lsSQL &= "Select * From HistTransConjunto (NOLOCK) Where IDTipoTransaccion = 2 And Cantidad > 0 and IDCompania = @IDCompania) C" & vbCrLf
                        lsSQL &= "Left Join DocumentoIngreso DI (NOLOCK) On DI.IDDocumentoIngreso = C.IDDocumentoIngreso And DI.IDCompania = C.IDCompania" & vbCrLf
                        ' Only documents still listed with IDEstadoInterfaz 1 in
                        ' DetalleIngresoExportacion for the same transport are included.
                        lsSQL &= "Where c.IDCompania = @IDCompania and c.IDDocumentoIngreso " & vbCrLf
                        lsSQL &= "In(Select IDDocumentoIngreso From " & My.Settings.dbInterfazName & "..DetalleIngresoExportacion (NOLOCK) " & vbCrLf
                        lsSQL &= vbTab & "Where IDCompania = @IDCompania and IDRecepcionTransporte = c.IDRecepcionTransporte And IDEstadoInterfaz = 1 And IDDocumentoIngreso = @IDDocumentoIngreso)" & vbCrLf
                        lsSQL &= "  And c.IDDocumentoIngreso = @IDDocumentoIngreso" & vbCrLf
                        lsSQL &= "Group By c.IDDocumentoIngreso, di.IDTipoIngreso, c.IDProducto, c.LoteProveedor, c.IDRecepcionTransporte,DI.Nota2" & vbCrLf

                        lotblDocumentoIngresoExportacion = loDB_SQL.llenaDataset(lsSQL)

                        If lotblDocumentoIngresoExportacion.Tables(0).Rows.Count > 0 Then

                            lsCodigoEmpresa = "TELTATOR"
                            lsEndate = lotblDocumentoIngresoExportacion.Tables(0).Rows(0)("Endate").ToString
                            loSucursalAlmacen = New SucursalAlmacen
                            loSucursalAlmacen.Sucursal = "PRI"
                            ' The almacen is taken from the receipt's Nota2 column, while the
                            ' sucursal is a fixed code.
                            loSucursalAlmacen.Almacen = lotblDocumentoIngresoExportacion.Tables(0).Rows(0)("Nota2")
                            lsIDOrigen = lotblDocumentoIngresoExportacion.Tables(0).Rows(0)("IDOrigen").ToString

                            ' Header layout: document|origin|date|sucursal|almacen|"RECEPCION "
                            ' plus document, followed by ten empty fields. Example with document
                            ' D1, origin O1, date E, sucursal S and almacen A:
                            ' "D1|O1|E|S|A|RECEPCION D1||||||||||".
                            lsCabecero = lsIDDocumentoIngreso & "|" & lsIDOrigen & "|" & lsEndate & "|" & loSucursalAlmacen.Sucursal & "|" & loSucursalAlmacen.Almacen & "|RECEPCION " & lsIDDocumentoIngreso & "||||||||||"

                            lsPedimento1 = ""
                            lsPedimento2 = ""

                            For Each rowDetalle As DataRow In lotblDocumentoIngresoExportacion.Tables(0).Rows

                                'Para registrar el pedimento, si existe

                                    Dim lsParte1 As String = ""
                                    Dim lsParte2 As String = ""
                                    Dim lsParte3 As String = ""
                                    Dim lsParte4 As String = ""

                                    ' Only type 1 receipts carry a pedimento. For type 2 both
                                    ' parts stay empty, and the pedimento block becomes ";;;;".
                                    If _IDTipoIngreso = 1 Then

                                        lsPedimento1 = "228138659001441"
                                        lsPedimento2 = "20221220"

                                        ' The 15-character pedimento is cut into 2, 2, 4 and 7
                                        ' characters and rejoined with two spaces:
                                        ' "AABBCCCCDDDDDDD" becomes "AA  BB  CCCC  DDDDDDD".
                                        ' ObtienePedimentoAjuste uses the same layout.
                                        lsParte1 = lsPedimento1.Substring(0, 2)
                                        lsParte2 = lsPedimento1.Substring(2, 2)
                                        lsParte3 = lsPedimento1.Substring(4, 4)
                                        lsParte4 = lsPedimento1.Substring(8, 7)

                                        lsPedimento1 = lsParte1 & "  " & lsParte2 & "  " & lsParte3 & "  " & lsParte4

                                    End If

                                ' The pedimento block is number;date;;; and the lot block is
                                ' lot;;N/U;quantity. CInt rounds half to even, so a summed
                                ' quantity of 2.5 is written as 2 and 3.5 as 4.
                                Dim lsPedimento As String = lsPedimento1 & ";" & lsPedimento2 & ";;;"
                                Dim lsLoteProveedor As String = rowDetalle("LoteProveedor") & ";;N/U;" & CInt(rowDetalle("Cantidad"))
                                ' Each line starts and ends with "|":
                                ' product|qty||lot-block|pedimento-block|DISPO;;|. For a type 2
                                ' line with product A, 5 units and lot L1 the piece is
                                ' "|A|5||L1;;N/U;5|;;;;|DISPO;;|". Consecutive pieces therefore
                                ' meet as "...DISPO;;||B|...".
                                lsDetalles += "|" & rowDetalle("IDProducto") & "|" & CInt(rowDetalle("Cantidad")) & "||" & lsLoteProveedor & "|" & lsPedimento & "|DISPO;;|"
                            Next

                            If lsDetalles <> "" Then
                                ' Removing the first character drops the leading "|" of the first
                                ' line. The emptiness check avoids calling Remove on an empty
                                ' string, which would throw.
                                lsDetalles = lsDetalles.Remove(0, 1)
                            End If

                            ' The record is inserted with INTEGER_1 = 1 and Opcion_i = 1.
                            ' TEXTO1_24 carries the IP_MBA setting, and all three location columns
                            ' receive the same sucursal.
                            lsSQL = "INSERT INTO SIST_API(CODE_s, CORP_s, GROUP_CATEGORY_s, INTEGER_1, TEXTO1_10, TEXTO1_24, TEXTO2_X, TEXTO3_X, NumDoc_s, IDConsulta_s, Local_origen, Local_destino, ORIGIN, Opcion_i)"
                            lsSQL &= " VALUES('20',"
                            lsSQL &= "'TELTATOR',"
                            lsSQL &= "'API',"
                            lsSQL &= "1,"
                            lsSQL &= "'1',"
                            lsSQL &= "'" & My.Settings.IP_MBA & "',"
                            lsSQL &= "'" & lsCabecero & "','" & lsDetalles & "',"
                            lsSQL &= "'" & lsIDDocumentoIngreso & "',"
                            lsSQL &= "'" & lsIDRecepcionTransporte & "',"
                            lsSQL &= "'" & loSucursalAlmacen.Sucursal & "',"
                            lsSQL &= "'" & loSucursalAlmacen.Sucursal & "',"
                            lsSQL &= "'" & loSucursalAlmacen.Sucursal & "',"
                            lsSQL &= "1)"

                            loDB_MBA.afectar(lsSQL)

                            ' dbMBA_Class reports an insert failure through Err instead of
                            ' throwing. The three interface tables are then set to 4, so the
                            ' receipt is not retried.
                            If loDB_MBA.Err Then

                                'Invalida la transferencia cuando hay error
                                lsSQL = "Update  " & My.Settings.dbInterfazName & "..DocumentoIngresoExportacion Set IDEstadoInterfaz = 4 Where IDCompania = 101 And IDDocumentoIngreso = '" & lsIDDocumentoIngreso & "' and IDRecepcionTransporte = '" & lsIDRecepcionTransporte & "'"
                                lsSQL += "Update  " & My.Settings.dbInterfazName & "..DetalleIngresoExportacion Set IDEstadoInterfaz = 4 Where IDCompania = 101 And IDDocumentoIngreso = '" & lsIDDocumentoIngreso & "' and IDRecepcionTransporte = '" & lsIDRecepcionTransporte & "'"
                                lsSQL += "Update  " & My.Settings.dbInterfazName & "..DetalleRecepcionExportacion Set IDEstadoInterfaz = 4 Where IDCompania = 101 And IDDocumentoIngreso = '" & lsIDDocumentoIngreso & "' and IDRecepcionTransporte = '" & lsIDRecepcionTransporte & "'"

                                loDB_SQL.afectar(lsSQL)

                                Msg("IngresoExportacion", False, "ERROR: IngresoExportacion: IDDocumentoIngreso: " & lsIDDocumentoIngreso & " - IDRecepcionTransporte: " & lsIDRecepcionTransporte & " " & loDB_MBA.ErrString)

                                loDB_SQL.afectar(lsSQL)

                            Else

                                ' The success updates take the document ID from the loop row and
                                ' the transport ID read before the loop. Because of Top 1, both
                                ' come from the same record.
                                lsSQL = "Update  " & My.Settings.dbInterfazName & "..DocumentoIngresoExportacion Set IDEstadoInterfaz = 2 Where IDCompania = 101 And IDDocumentoIngreso = '" & rowDocto("IDDocumentoIngreso") & "' and IDRecepcionTransporte = '" & lsIDRecepcionTransporte & "'"
                                lsSQL += "Update  " & My.Settings.dbInterfazName & "..DetalleIngresoExportacion Set IDEstadoInterfaz = 2 Where IDCompania = 101 And IDDocumentoIngreso = '" & rowDocto("IDDocumentoIngreso") & "' and IDRecepcionTransporte = '" & lsIDRecepcionTransporte & "'"
                                lsSQL += "Update  " & My.Settings.dbInterfazName & "..DetalleRecepcionExportacion Set IDEstadoInterfaz = 2 Where IDCompania = 101 And IDDocumentoIngreso = '" & rowDocto("IDDocumentoIngreso") & "' and IDRecepcionTransporte = '" & lsIDRecepcionTransporte & "'"

                                Msg("IngresoExportacion", True, "CORRECTO: IngresoExportacion: IDDocumentoIngreso: " & lsIDDocumentoIngreso & " - IDRecepcionTransporte: " & lsIDRecepcionTransporte)

                                loDB_SQL.afectar(lsSQL)

                            End If

                        Else

                            'Invalida la transferencia cuando no hay detalles
                            lsSQL = "Update  " & My.Settings.dbInterfazName & "..DocumentoIngresoExportacion Set IDEstadoInterfaz = 4 Where IDCompania = 101 And IDDocumentoIngreso = '" & lsIDDocumentoIngreso & "' and IDRecepcionTransporte = '" & lsIDRecepcionTransporte & "'"
                            lsSQL += "Update  " & My.Settings.dbInterfazName & "..DetalleIngresoExportacion Set IDEstadoInterfaz = 4 Where IDCompania = 101 And IDDocumentoIngreso = '" & lsIDDocumentoIngreso & "' and IDRecepcionTransporte = '" & lsIDRecepcionTransporte & "'"
                            lsSQL += "Update  " & My.Settings.dbInterfazName & "..DetalleRecepcionExportacion Set IDEstadoInterfaz = 4 Where IDCompania = 101 And IDDocumentoIngreso = '" & lsIDDocumentoIngreso & "' and IDRecepcionTransporte = '" & lsIDRecepcionTransporte & "'"

                            loDB_SQL.afectar(lsSQL)

                            Msg("IngresoExportacion", False, "ERROR: IngresoExportacion: IDDocumentoIngreso: " & lsIDDocumentoIngreso & " - IDRecepcionTransporte: " & lsIDRecepcionTransporte & ": NO HAY DETALLES DE RECEPCION")

                        End If

                    Catch ex As Exception

                        'Invalida la transferencia cuando hay error
                        lsSQL = "Update  " & My.Settings.dbInterfazName & "..DocumentoIngresoExportacion Set IDEstadoInterfaz = 4 Where IDCompania = 101 And IDDocumentoIngreso = '" & lsIDDocumentoIngreso & "' and IDRecepcionTransporte = '" & lsIDRecepcionTransporte & "'"
                        lsSQL += "Update  " & My.Settings.dbInterfazName & "..DetalleIngresoExportacion Set IDEstadoInterfaz = 4 Where IDCompania = 101 And IDDocumentoIngreso = '" & lsIDDocumentoIngreso & "' and IDRecepcionTransporte = '" & lsIDRecepcionTransporte & "'"
                        lsSQL += "Update  " & My.Settings.dbInterfazName & "..DetalleRecepcionExportacion Set IDEstadoInterfaz = 4 Where IDCompania = 101 And IDDocumentoIngreso = '" & lsIDDocumentoIngreso & "' and IDRecepcionTransporte = '" & lsIDRecepcionTransporte & "'"

                        loDB_SQL.afectar(lsSQL)

                        Msg("IngresoExportacion", False, "ERROR: IngresoExportacion: IDDocumentoIngreso: " & lsIDDocumentoIngreso & " - IDRecepcionTransporte: " & lsIDRecepcionTransporte & ": " & ex.Message)

                    End Try

                Next

            End If

        Catch ex As Exception

            Msg("IngresoExportacion", False, "ERROR: IngresoExportacion: " & ex.Message)

        Finally

            lotblIngresoExportacion = Nothing
            lotblDocumentoIngresoExportacion = Nothing
            loDB_SQL = Nothing

            GC.Collect()

        End Try
    End Sub
    ''' <summary>
    ''' Imports one pending customer order (CODE_s '101', Opcion_i 0) per call and posts it to
    ''' DocumentoSalidaImportacion as type 51 for company 101. The header comes from TEXTO2_x and
    ''' the lines from TEXTO3_x. The row is set to 0 when the first detail's Respuesta begins with
    ''' "1" and to 3 otherwise. If Status was true but the detail answer was not "1", the rejection
    ''' is also stored through GuardaRegistro.
    ''' </summary>
    Sub ObtienePedidoCliente()
        'Exportación de Pedidos a Clientes

        Dim lsSQL As String = Nothing
        Dim loDB_SQL As New db_Class
        Dim loDB_MBA As New dbMBA_Class
        Dim lotblCONTROL As New DataSet
        Dim lonLongint_1 As Int64 = 0
        Dim lsTextoX As String = Nothing
        Dim loTextoX As Object
        Dim lsTextoX3 As String = Nothing
        Dim loServicioRest As New ServicioRest
        Dim loRequest As New DocumentoSalida.DocumentoSalidaImportacionRequest
        Dim loResponse As New DocumentoSalida.DocumentoSalidaImportacionResponse
        Dim loListaCabecero As New List(Of DocumentoSalida.Cabecero)
        Dim loCabecero As New DocumentoSalida.Cabecero
        Dim loDetalle As DocumentoSalida.Detalle
        Dim loListaDetalle As New List(Of DocumentoSalida.Detalle)

        Dim lsSucursalOrigen As String = Nothing
        Dim lsSucursalDestino As String = Nothing

        Dim lsIDDocumentoSalida As String = Nothing
        Dim lonIDTipoSalida As Integer = 0
        Dim lsPrefijoClaveCliente As String = Nothing
        Dim lonIDCompaniaSalida As Integer = 0
        Dim lsClaveMaestroCliente As String = Nothing
        Dim lbProcesar As Boolean = True
        Dim lsNota1 As String = Nothing

        Try

            lsSQL = "Select * " &
                    "From SIST_API " &
                    "Where Opcion_i = 0 " &
                    "and GROUP_CATEGORY_s = 'APIOT' " &
                    "and INTEGER_1 = 1 " &
                    "and CODE_s = '101'"


            'Identifica el Pedido a Cliente
            lotblCONTROL = loDB_MBA.llenaDataset(lsSQL)

            If lotblCONTROL.Tables(0).Rows.Count > 0 Then

                lonLongint_1 = lotblCONTROL.Tables(0).Rows(0)("LONGINT_1").ToString
                lsTextoX = lotblCONTROL.Tables(0).Rows(0)("TEXTO2_x").ToString

                ' TEXTO2_x fields used are 0 (document ID), 1 (IDDestino), 4 (Nota1), 5 (Nota3)
                ' and 6 (Nota2). A record needs seven fields, because reading field 5 or 6 on a
                ' shorter one throws to the outer Catch and leaves the row pending.
                loTextoX = lsTextoX.Split("|")

                lsSucursalOrigen = lotblCONTROL.Tables(0).Rows(0)("Local_Origen").ToString
                lsSucursalDestino = lotblCONTROL.Tables(0).Rows(0)("Local_Destino").ToString

                lonIDCompaniaSalida = 101
                lsIDDocumentoSalida = loTextoX(0).ToString

                ' Only the read of field 4 is guarded. If that read fails, Nota1 stays unset and
                ' processing continues.
                Try

                    lsNota1 = loTextoX(4).ToString
                    loCabecero.Nota1 = lsNota1

                Catch ex As Exception

                End Try

                loCabecero.Nota3 = loTextoX(5).ToString

                loCabecero.IDDocumentoSalida = lsIDDocumentoSalida
                loCabecero.IDTipoBackOrder = "2"
                loCabecero.IDBodega = "101"
                loCabecero.IDCompania = lonIDCompaniaSalida
                loCabecero.IDTipoSalida = 51
                loCabecero.IDDestino = loTextoX(1).ToString
                loCabecero.Nota2 = loTextoX(6).ToString

                ' Unlike in ObtieneIngresos, these dates are written year-month-day.
                loCabecero.FechaDocumento = Date.Today.ToString("yyyy-MM-dd")
                loCabecero.FechaInicio = Date.Today.ToString("yyyy-MM-dd")
                loCabecero.FechaFin = Date.Today.AddDays(7).ToString("yyyy-MM-dd")

                lsTextoX3 = lotblCONTROL.Tables(0).Rows(0)("TEXTO3_x").ToString

                'Agrega el parametro # a todos
                Dim lsDatosConParametro As String = lsTextoX3.Replace(lsIDDocumentoSalida, "#")

                ' Every occurrence of the document ID in TEXTO3_x is replaced with "#" and the
                ' text is split on it, so each line record must begin with the document ID.
                ' Example with ID D7: "D7|P1|3|a|b|c|D7|P2|4|d|e|f" becomes
                ' "#|P1|3|a|b|c|#|P2|4|d|e|f" and splits into "", "|P1|3|a|b|c|" and
                ' "|P2|4|d|e|f". The loop skips element 0.
                Dim lsDatos() As String = lsDatosConParametro.Split("#")
                Dim lonIDDetalleSalida As Integer = 1

                For x = 1 To lsDatos.Length - 1

                    ' Each segment starts with "|", so field 0 is empty and fields 1 to 5 are
                    ' product, quantity, Nota1, DocumentoAlternativo and Nota2. For example,
                    ' "|P1|3|a|b|c|" gives P1, 3, a, b and c. A segment with fewer than six fields
                    ' throws. If the ID also appears inside some field, that field is split as
                    ' well and the columns shift.
                    Dim loCampos() As String = lsDatos(x).Split("|")

                    loDetalle = New DocumentoSalida.Detalle

                    loDetalle.IDDocumentoSalida = loCabecero.IDDocumentoSalida
                    ' Line numbers restart at 1 for every order.
                    loDetalle.IDDetalleSalida = lonIDDetalleSalida
                    loDetalle.IDCompania = lonIDCompaniaSalida
                    loDetalle.IDBodega = "101"

                    loDetalle.IDProducto = loCampos(1).ToString
                    loDetalle.CantidadRequerida = loCampos(2).ToString
                    loDetalle.Nota1 = loCampos(3).ToString
                    loDetalle.DocumentoAlternativo = loCampos(4).ToString
                    loDetalle.Nota2 = loCampos(5).ToString

                    loListaDetalle.Add(loDetalle)

                    lonIDDetalleSalida += 1
                Next

                loCabecero.DetalleSalidaImportacion = loListaDetalle
                loListaCabecero.Add(loCabecero)

                ' With no "#" segment the list is empty and nothing is posted. The row keeps
                ' INTEGER_1 = 1, so it is read again on the next tick.
                If loListaDetalle.Count > 0 Then

                    loRequest.IDCompania = lonIDCompaniaSalida
                    loRequest.Token = My.Settings.tokenAPI
                    loRequest.miListaDocumentoSalida = loListaCabecero

                    loServicioRest.URLServicio = My.Settings.URLBase & "DocumentoSalidaImportacion"
                    loServicioRest.JsonRequest = JsonHelper.Serialize(loRequest)

                    loServicioRest.Execute()

                    If loServicioRest.Err Then

                        Msg("ObtienePedidoCliente", False, loServicioRest.ErrString)

                    Else

                        loResponse = JsonHelper.Deserialize(Of DocumentoSalida.DocumentoSalidaImportacionResponse)(loServicioRest.JsonResponse)

                        If Not loResponse.Status Then

                            lsSQL = "Update sist_api Set INTEGER_1 = 3 Where LONGINT_1 = " & lonLongint_1
                            loDB_MBA.afectar(lsSQL)

                            ' When Status is false, the row is set to 3 and the first detail's
                            ' Respuesta is logged.
                            Msg("ObtienePedidoCliente", False, "DocumentoSalidaImportacion ERROR: " & lsIDDocumentoSalida & ": " & loResponse.Detalles(0).Respuesta)

                        Else

                            ' Respuesta is split on ":". Part 0 equal to "1" means success, and
                            ' part 1 is the text logged on failure. For example, "0:texto" sets
                            ' INTEGER_1 = 3 and logs "texto". An answer without ":" has no part 1,
                            ' so the failure message throws after the row has already been set to
                            ' 3, and the outer Catch logs the exception.
                            Dim lsResultado As Object = loResponse.Detalles(0).Respuesta.Split(":")

                            If lsResultado(0).ToString = "1" Then

                                lsSQL = "Update sist_api Set INTEGER_1 = 0 Where LONGINT_1 = " & lonLongint_1
                                loDB_MBA.afectar(lsSQL)

                                Msg("ObtienePedidoCliente", True, "DocumentoSalidaImportacion: CORRECTO: " & lsIDDocumentoSalida)

                            Else

                                lsSQL = "Update sist_api Set INTEGER_1 = 3 Where LONGINT_1 = " & lonLongint_1
                                loDB_MBA.afectar(lsSQL)

                                GuardaRegistro(lonLongint_1, "SalidaImportacion", lsIDDocumentoSalida)

                                Msg("ObtienePedidoCliente", False, "DocumentoSalidaImportacion: ERROR: " & lsIDDocumentoSalida & ": " & lsResultado(1).ToString)

                            End If
                        End If
                    End If
                End If
            End If

            '**********************************************************************************************************************


        Catch ex As Exception

            Msg("ObtienePedidoCliente", False, ex.Message)

        Finally

            loDB_SQL = Nothing
            loDB_MBA = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Exports the picking result of one document and shipment pair of the given IDTipoSalida, once
    ''' every picked record has its type-7 transaction in HistTransConjunto. The result goes to
    ''' SIST_API as a CODE_s '22' record: TEXTO2_x holds the header and TEXTO3_x the lines, priced
    ''' through ObtienePrecio. The three interface tables then get IDEstadoInterfaz 2 on success or
    ''' 4 on failure. A pair that is not ready keeps status 1 and is checked again on later ticks.
    ''' </summary>
    Sub ExportaSurtidoPedidoCliente(IDTipoSalida As Integer)
        'Cuando el pedido ha finalizado, se exporta el resultado del surtido

        Dim lsSQL As String = Nothing
        Dim loDB_SQL As New db_Class
        Dim loDB_MBA As New dbMBA_Class
        Dim lotblSurtidoExportacion As DataSet
        Dim lotblCONTROL As DataSet
        Dim lonTotalRegistroMovidos As Integer = 0
        Dim lonTotalTransaccionEnviada As Integer = 0
        Dim lsEmbarque As String = Nothing
        Dim lsIDDocumentoSalida As String = Nothing
        Dim lonIDCompania As Integer = 0
        Dim lsCodigoEmpresa As String = Nothing
        Dim lsSucursalDestino As String
        Dim loSucursalAlmacen As New SucursalAlmacen
        Dim lsFechaParaContabilizar As String = Nothing
        Dim lsEndate As String = Nothing
        Dim lsTextoX As String = Nothing
        Dim lsNota3 As String = Nothing
        Dim lsDetallesTextoX As String = ""
        Dim lsNota2 As String

        Try

            ' Top 1 with Group By returns at most one pair, so the loop below runs at most once.
            ' Inside the loop, Rows(0) and the loop row refer to the same record.
            lsSQL = "Select top 1 IDDocumentoSalida,IDEmbarque From " & My.Settings.dbInterfazName & "..DetalleSurtidoExportacion(NOLOCK) "
            lsSQL &= "Where IDCompania = 101 and IDEstadoInterfaz = 1 "
            lsSQL &= "and IDDocumentoSalida In(Select IDDocumentoSalida From DocumentoSalida Where IDTipoSalida = " & IDTipoSalida & ") "
            lsSQL &= "Group By IDDocumentoSalida,IDEmbarque "

            lotblSurtidoExportacion = loDB_SQL.llenaDataset(lsSQL)

            If lotblSurtidoExportacion.Tables(0).Rows.Count > 0 Then

                For Each row As DataRow In lotblSurtidoExportacion.Tables(0).Rows

                    Try

                        ' Readiness test: the count of HistRegistroSurtido rows for the pair must
                        ' equal the count of type-7 HistTransConjunto rows for those IDConjunto
                        ' values and the same document. For example, 5 picked records with only 3
                        ' transactions leave the pair at status 1 with a "not ready" log; once all
                        ' 5 transactions exist, the export goes ahead. Zero on both sides also
                        ' counts as equal.
                        lsSQL = "Select Count(*) From HistRegistroSurtido (NOLOCK) Where IDCompania = 101 and IDEmbarque = '" & lotblSurtidoExportacion.Tables(0).Rows(0)("IDEmbarque").ToString & "' " & vbCrLf
                        lsSQL &= " and IDDocumentoSalida = '" & lotblSurtidoExportacion.Tables(0).Rows(0)("IDDocumentoSalida").ToString & "'"

                        lonTotalRegistroMovidos = loDB_SQL.ObtieneDato(lsSQL)

                        'Ya se hizo el traslado de todos los registros movidos en HistTransConjunto
                        lsSQL = "Select Count(*) From HistTransConjunto (NOLOCK) Where IDTipoTransaccion = 7 and IDCompania = 101 and IDConjunto in("
                        lsSQL &= "Select IDConjunto From HistRegistroSurtido (NOLOCK) Where IDCompania = 101 and IDEmbarque = '" & lotblSurtidoExportacion.Tables(0).Rows(0)("IDEmbarque").ToString & "' " & vbCrLf
                        lsSQL &= " and IDDocumentoSalida = '" & lotblSurtidoExportacion.Tables(0).Rows(0)("IDDocumentoSalida").ToString & "')  and IDDocumentoSalida = '" & lotblSurtidoExportacion.Tables(0).Rows(0)("IDDocumentoSalida").ToString & "'"

                        lonTotalTransaccionEnviada = loDB_SQL.ObtieneDato(lsSQL)

                        If lonTotalRegistroMovidos = lonTotalTransaccionEnviada Then

                            lotblCONTROL = New DataSet

                            lsSQL = "Declare @IDCompania int,@IDDocumentoSalida varchar(50),@IDEmbarque varchar(50)" & vbCrLf
                            lsSQL &= "Set @IDCompania = 101 " & vbCrLf
                            lsSQL &= "Set @IDDocumentoSalida = '" & lotblSurtidoExportacion.Tables(0).Rows(0)("IDDocumentoSalida").ToString & "'" & vbCrLf
                            lsSQL &= "Set @IDEmbarque = '" & lotblSurtidoExportacion.Tables(0).Rows(0)("IDEmbarque").ToString & "'" & vbCrLf

                            ' Returns one row per DetalleSalida line of the shipment, with the
                            ' picked quantity (0 when null), the product's Nota2 and header values
                            ' repeated through scalar subqueries. EndDate is the newest
                            ' DetalleSurtidoExportacion timestamp in convert style 3.
                            lsSQL &= " select DTS.IDDocumentoSalida,DS.IDTipoSalida,DS.Nota3," & vbCrLf
                            lsSQL &= " DTS.IDDetalleSalida,DTS.IDProducto,DTS.CantidadRequerida,P.Nota2," & vbCrLf
                            lsSQL &= " ISNULL(DTS.CantidadSurtida,0) 'Cantidad',RS.IDEmbarque," & vbCrLf
                            lsSQL &= " (Select IDDestino From DocumentoSalida Where IDDocumentoSalida = @IDDocumentoSalida and IDCompania = @IDCompania) 'IDDestino'," & vbCrLf
                            lsSQL &= " (Select count(distinct(EtiquetaMaestra)) From HistRegistroSurtido(NOLOCK) Where IDDocumentoSalida = @IDDocumentoSalida" & vbCrLf
                            lsSQL &= " and IDCompania = @IDCompania and IDEstadoRegistroSurtido = 7 and IDEmbarque = @IDEmbarque) 'ContainerCount'," & vbCrLf
                            lsSQL &= " (select top 1 convert(varchar, DateTime, 3) from " & My.Settings.dbInterfazName & "..DetalleSurtidoExportacion(NOLOCK) where IDEmbarque = @IDEmbarque and IDDocumentoSalida = @IDDocumentoSalida" & vbCrLf
                            lsSQL &= " and IDCompania = @IDCompania Order By DateTime Desc) 'EndDate'" & vbCrLf

                            lsSQL &= " from DetalleSalida(NOLOCK) DTS" & vbCrLf
                            lsSQL &= " Left Join HistRegistroSurtido (NOLOCK) RS on RS.IDDocumentoSalida=DTS.IDDocumentoSalida" & vbCrLf
                            lsSQL &= " inner join DocumentoSalida(NOLOCK) DS on DS.IDDocumentoSalida=RS.IDDocumentoSalida and DS.IDDocumentoSalida=RS.IDDocumentoSalida" & vbCrLf
                            lsSQL &= " Inner Join Producto(nolock) P on P.IDProducto=DTS.IDProducto and P.IDCompania=@IDCompania" & vbCrLf
                            lsSQL &= " where DtS.IDDocumentoSalida=@IDDocumentoSalida and DTS.IDEmbarque=@IDEmbarque" & vbCrLf
                            lsSQL &= " group by DTS.IDDocumentoSalida,DS.IDTipoSalida,DS.Nota3,DTS.IDDetalleSalida,DTS.IDProducto,RS.IDEmbarque,DTS.CantidadSurtida,DTS.CantidadRequerida,P.Nota2" & vbCrLf
                            lsSQL &= " order by DTS.IDDetalleSalida,RS.IDEmbarque,DTS.IDProducto" & vbCrLf

                            lotblCONTROL = loDB_SQL.llenaDataset(lsSQL)

                            If lotblCONTROL.Tables(0).Rows.Count > 0 Then
                                'Arma el Cabecero

                                Try

                                    lsEmbarque = lotblSurtidoExportacion.Tables(0).Rows(0)("IDEmbarque").ToString
                                    lsIDDocumentoSalida = lotblSurtidoExportacion.Tables(0).Rows(0)("IDDocumentoSalida").ToString
                                    lsSucursalDestino = Nothing
                                    lsSucursalDestino = lotblCONTROL.Tables(0).Rows(0)("IDDestino").ToString
                                    lsEndate = lotblCONTROL.Tables(0).Rows(0)("EndDate").ToString
                                    ' ObtieneNota2 returns "NA" when the document's Nota2 is null,
                                    ' and that text goes into the header unchanged.
                                    lsNota2 = ObtieneNota2(lsIDDocumentoSalida)

                                    loSucursalAlmacen.Almacen = "01"
                                    loSucursalAlmacen.Sucursal = "PRI"

                                    ' ObtieneVendedor turns a null or "NA" Nota1 into an empty
                                    ' seller field.
                                    Dim lsVendedor As String = ObtieneVendedor(lsIDDocumentoSalida)
                                    ' Header traced with document D1, destination C9, date E,
                                    ' seller V, Nota2 N and sucursal S: "D1|C9|E|E||V|PS|" +
                                    ' "|N||S||||" + "|||||PEDIDO D1|D1". The date appears twice,
                                    ' "PS" is a fixed value, and the document ID closes the
                                    ' record.
                                    lsTextoX = lsIDDocumentoSalida & "|" & lsSucursalDestino & "|" &
                                                lsEndate & "|" & lsEndate & "||" & lsVendedor & "|PS|"

                                    lsTextoX = lsTextoX & "|" & lsNota2 & "||" & loSucursalAlmacen.Sucursal & "||||"

                                    lsTextoX = lsTextoX & "|||||" &
                                                "PEDIDO " & lsIDDocumentoSalida & "|" & lsIDDocumentoSalida

                                    'Arma el detalle
                                    For Each rowDetalle As DataRow In lotblCONTROL.Tables(0).Rows

                                        Dim lisPrecio As New PrecioProducto
                                        ' ObtienePrecio reads price, tax and discount from the
                                        ' same DetalleSalida line. If that lookup throws, price
                                        ' and tax fall back to 0.
                                        lisPrecio = ObtienePrecio(lsIDDocumentoSalida, rowDetalle("IDDetalleSalida"))

                                        Dim lotblLoteMBA As New DataSet
                                        Dim lodCantidad As Double = 0
                                        Dim lodCantidadTotal As Double = 0
                                        Dim lsLote As String = ";"

                                        ' Lines whose product Nota2 is "Servicio" are reported
                                        ' with the requested quantity and an empty lot field,
                                        ' without reading picking transactions.
                                        If rowDetalle("Nota2") = "Servicio" Then

                                            lodCantidadTotal = rowDetalle("CantidadRequerida")
                                            lsDetallesTextoX += "|" & lsIDDocumentoSalida & "|" & rowDetalle("IDProducto") & "|" & lodCantidadTotal & "|" & lisPrecio.Precio & "||" & lisPrecio.Impuesto & "||||||||||||||||||||||||||||" & lisPrecio.Descuento & "||"

                                        Else

                                            ' Other lines are reported only when something was
                                            ' picked. A line with Cantidad 0, or with no type-7
                                            ' transactions, adds nothing to TEXTO3_x.
                                            If rowDetalle("Cantidad") > 0 Then
                                                'Arma un registro por cada cantidad de un producto surtido
                                                lsSQL = "Declare @IDCompania int,@IDDocumentoSalida varchar(50),@IDEmbarque varchar(50)" & vbCrLf
                                                lsSQL &= "Set @IDCompania = 101" & vbCrLf
                                                lsSQL &= "Set @IDDocumentoSalida = '" & lsIDDocumentoSalida & "'" & vbCrLf
                                                lsSQL &= "Set @IDEmbarque = '" & lsEmbarque & "'" & vbCrLf
                                                lsSQL &= "Select IDProducto,Cantidad,LoteProveedor from HistTransConjunto" & vbCrLf
                                                lsSQL &= "Where IDCompania = @IDCompania and IDDocumentoSalida = @IDDocumentoSalida and IDTipoTransaccion = 7" & vbCrLf
                                                lsSQL += "and IDProducto = '" & rowDetalle("IDProducto") & "' and IDDetalleSalida=" & rowDetalle("IDDetalleSalida") & vbCrLf


                                                lotblLoteMBA = loDB_SQL.llenaDataset(lsSQL)

                                                If lotblLoteMBA.Tables(0).Rows.Count > 0 Then

                                                    ' The reported quantity is the sum of the line's
                                                    ' type-7 transactions, not CantidadSurtida. For
                                                    ' lot-tracked products, each non-null lot appends
                                                    ' "lot;qty;N/U;qty;" to lsLote, which starts as ";".
                                                    For i As Integer = 0 To lotblLoteMBA.Tables(0).Rows.Count - 1
                                                        lodCantidad = lotblLoteMBA.Tables(0).Rows(i)("Cantidad").ToString
                                                        lodCantidadTotal = lodCantidadTotal + lotblLoteMBA.Tables(0).Rows(i)("Cantidad").ToString

                                                        If ValidaProductoLotes(rowDetalle("IDProducto")) Then

                                                            If lotblLoteMBA.Tables(0).Rows(i).IsNull("LoteProveedor") = False Then

                                                                lsLote += lotblLoteMBA.Tables(0).Rows(i)("LoteProveedor") & ";" & lodCantidad & ";N/U;" & lodCantidad & ";"

                                                            End If
                                                        End If
                                                    Next

                                                    ' Because lsLote starts as ";", the outcome of this
                                                    ' test depends on ValidaReportaLote. Trace with lots
                                                    ' L1 (2 units) and L2 (3 units):
                                                    ' ";L1;2;N/U;2;L2;3;N/U;3;" loses its first and last
                                                    ' characters and becomes "L1;2;N/U;2;L2;3;N/U;3",
                                                    ' with a total of 5. If no lot was appended, ";"
                                                    ' becomes empty after the first Remove and the
                                                    ' second Remove is skipped.
                                                    If lsLote <> "" And ValidaReportaLote(rowDetalle("IDProducto")) = True Then

                                                        lsLote = lsLote.Remove(0, 1)

                                                        If lsLote <> "" Then
                                                            lsLote = lsLote.Remove(lsLote.Length - 1, 1)
                                                        End If

                                                        ' Line layout:
                                                        ' |document|product|quantity|price||tax, then a long
                                                        ' run of empty fields, the discount, the lot field
                                                        ' and a closing "|". The non-lot variant below is
                                                        ' identical except that the lot field is empty.
                                                        lsDetallesTextoX += "|" & lsIDDocumentoSalida & "|" & rowDetalle("IDProducto") & "|" & lodCantidadTotal & "|" & lisPrecio.Precio & "||" & lisPrecio.Impuesto & "||||||||||||||||||||||||||||" & lisPrecio.Descuento & "|" & lsLote & "|"

                                                    Else

                                                        lsDetallesTextoX += "|" & lsIDDocumentoSalida & "|" & rowDetalle("IDProducto") & "|" & lodCantidadTotal & "|" & lisPrecio.Precio & "||" & lisPrecio.Impuesto & "||||||||||||||||||||||||||||" & lisPrecio.Descuento & "||"

                                                    End If

                                                End If

                                            End If
                                        End If


                                    Next

                                    If lsDetallesTextoX <> "" Then
                                        ' Drops the leading "|" of the first line. Consecutive
                                        ' lines meet as "||", because each ends with "|" and the
                                        ' next begins with one.
                                        lsDetallesTextoX = lsDetallesTextoX.Remove(0, 1)
                                    End If

                                    ' Inserted with INTEGER_1 = 1 and Opcion_i 0. IDConsulta_s is
                                    ' "EM" plus the shipment plus "_2"; for example, shipment 45
                                    ' gives "EM45_2".
                                    lsSQL = "INSERT INTO SIST_API(CODE_s, CORP_s, GROUP_CATEGORY_s, INTEGER_1, TEXTO1_10, TEXTO1_24, TEXTO2_X, TEXTO3_X, NumDoc_s, Origin, Local_Destino, Local_Origen, IDConsulta_s, Opcion_i)" &
                                            "VALUES('22','TELTATOR','API',1,'2','" & My.Settings.IP_MBA & "','" & lsTextoX & "','" & lsDetallesTextoX & "','" & lsIDDocumentoSalida & "','" & loSucursalAlmacen.Sucursal & "','" & loSucursalAlmacen.Sucursal & "','" & loSucursalAlmacen.Sucursal & "','" & "EM" & lsEmbarque & "_2',0)"

                                    loDB_MBA.afectar(lsSQL)

                                    ' On an insert error, all three interface tables are set to 4
                                    ' for this document and shipment, so the pair is not exported
                                    ' again.
                                    If loDB_MBA.Err Then

                                        lsSQL = "Update " & My.Settings.dbInterfazName & "..DocumentoSalidaExportacion Set IDEstadoInterfaz = 4 Where IDDocumentoSalida = '" & row("IDDocumentoSalida") & "' and IDCompania = 101" & vbCrLf
                                        lsSQL += "Update " & My.Settings.dbInterfazName & "..DetalleSalidaExportacion Set IDEstadoInterfaz = 4 Where IDDocumentoSalida = '" & row("IDDocumentoSalida") & "' and IDEmbarque = '" & lsEmbarque & "' and IDCompania = 101" & vbCrLf
                                        lsSQL += "Update " & My.Settings.dbInterfazName & "..DetalleSurtidoExportacion Set IDEstadoInterfaz = 4 Where IDEmbarque = '" & lsEmbarque & "' and IDDocumentoSalida = '" & row("IDDocumentoSalida") & "' and IDCompania = 101" & vbCrLf
                                        loDB_SQL.afectar(lsSQL)

                                        Msg("SurtidoExportacion", False, "IDDocumentoSalida: " & lsIDDocumentoSalida & " - IDEmbarque: " & lsEmbarque)

                                    Else

                                        lsSQL = "Update " & My.Settings.dbInterfazName & "..DocumentoSalidaExportacion Set IDEstadoInterfaz = 2 Where IDDocumentoSalida = '" & row("IDDocumentoSalida") & "' and IDCompania = 101" & vbCrLf
                                        lsSQL += "Update " & My.Settings.dbInterfazName & "..DetalleSalidaExportacion Set IDEstadoInterfaz = 2 Where IDDocumentoSalida = '" & row("IDDocumentoSalida") & "' and IDEmbarque = '" & lsEmbarque & "' and IDCompania = 101" & vbCrLf
                                        lsSQL += "Update " & My.Settings.dbInterfazName & "..DetalleSurtidoExportacion Set IDEstadoInterfaz = 2 Where IDEmbarque = '" & lsEmbarque & "' and IDDocumentoSalida = '" & row("IDDocumentoSalida") & "' and IDCompania = 101" & vbCrLf
                                        loDB_SQL.afectar(lsSQL)

                                        Msg("SurtidoExportacion", True, "IDDocumentoSalida: " & lsIDDocumentoSalida & " - IDEmbarque: " & lsEmbarque & ": " & loDB_MBA.ErrString)

                                    End If

                                Catch ex As Exception

                                    ' Any exception while building or inserting the record marks
                                    ' the pair 4 in all three tables.
                                    lsSQL = "Update " & My.Settings.dbInterfazName & "..DocumentoSalidaExportacion Set IDEstadoInterfaz = 4 Where IDDocumentoSalida = '" & row("IDDocumentoSalida") & "' and IDCompania = 101" & vbCrLf
                                    lsSQL += "Update " & My.Settings.dbInterfazName & "..DetalleSalidaExportacion Set IDEstadoInterfaz = 4 Where IDEmbarque = '" & lsEmbarque & "' and IDDocumentoSalida = '" & row("IDDocumentoSalida") & "' and IDCompania = 101" & vbCrLf
                                    lsSQL += "Update " & My.Settings.dbInterfazName & "..DetalleSurtidoExportacion Set IDEstadoInterfaz = 4 Where IDEmbarque = '" & lsEmbarque & "' and  IDDocumentoSalida = '" & row("IDDocumentoSalida") & "' and IDCompania = 101" & vbCrLf
                                    loDB_SQL.afectar(lsSQL)

                                    Msg("SurtidoExportacion", False, "IDDocumentoSalida: " & lsIDDocumentoSalida & " - IDEmbarque: " & lsEmbarque & ": " & ex.Message)

                                End Try

                            Else

                                ' A pair with no DetalleSalida lines is also marked 4, so it is
                                ' not examined again.
                                lsSQL = "Update " & My.Settings.dbInterfazName & "..DocumentoSalidaExportacion Set IDEstadoInterfaz = 4 Where IDDocumentoSalida = '" & row("IDDocumentoSalida") & "' and IDCompania = 101" & vbCrLf
                                lsSQL += "Update " & My.Settings.dbInterfazName & "..DetalleSalidaExportacion Set IDEstadoInterfaz = 4 Where IDEmbarque = '" & row("IDEmbarque") & "' and IDDocumentoSalida = '" & row("IDDocumentoSalida") & "' and IDCompania = 101" & vbCrLf
                                lsSQL += "Update " & My.Settings.dbInterfazName & "..DetalleSurtidoExportacion Set IDEstadoInterfaz = 4 Where IDEmbarque = '" & row("IDEmbarque") & "' and IDDocumentoSalida = '" & row("IDDocumentoSalida") & "' and IDCompania = 101" & vbCrLf
                                loDB_SQL.afectar(lsSQL)

                                Msg("SurtidoExportacion", False, "IDDocumentoSalida: " & lotblSurtidoExportacion.Tables(0).Rows(0)("IDDocumentoSalida").ToString & " - IDEmbarque: " & lsEmbarque & ": No hay detalles de surtido.")

                            End If

                        Else

                            ' When the pair is not ready, nothing is updated and the same pair is
                            ' examined again on later ticks.
                            Msg("SurtidoExportacion", False, "IDDocumentoSalida: " & lotblSurtidoExportacion.Tables(0).Rows(0)("IDDocumentoSalida").ToString & " - IDEmbarque: " & lsEmbarque & ": El embarque aún no está listo para ser exportado.")

                        End If

                    Catch ex As Exception

                        lsSQL = "Update " & My.Settings.dbInterfazName & "..DocumentoSalidaExportacion Set IDEstadoInterfaz = 4 Where IDDocumentoSalida = '" & lotblSurtidoExportacion.Tables(0).Rows(0)("IDDocumentoSalida").ToString & "' and IDCompania = 101" & vbCrLf
                        lsSQL &= "Update " & My.Settings.dbInterfazName & "..DetalleSalidaExportacion Set IDEstadoInterfaz = 4 Where IDEmbarque = '" & lotblSurtidoExportacion.Tables(0).Rows(0)("IDEmbarque").ToString & "' and IDDocumentoSalida = '" & lotblSurtidoExportacion.Tables(0).Rows(0)("IDDocumentoSalida").ToString & "' and IDCompania = 101" & vbCrLf
                        lsSQL &= "Update " & My.Settings.dbInterfazName & "..DetalleSurtidoExportacion Set IDEstadoInterfaz = 4 Where IDEmbarque = '" & lotblSurtidoExportacion.Tables(0).Rows(0)("IDEmbarque").ToString & "' and IDDocumentoSalida = '" & lotblSurtidoExportacion.Tables(0).Rows(0)("IDDocumentoSalida").ToString & "' and IDCompania = 101" & vbCrLf
                        loDB_SQL.afectar(lsSQL)

                        Msg("SurtidoExportacion", False, "IDDocumentoSalida: " & lotblSurtidoExportacion.Tables(0).Rows(0)("IDDocumentoSalida").ToString & ": " & ex.Message)

                    End Try

                Next

            End If

        Catch ex As Exception

            Msg("SurtidoExportacion", False, ex.Message)

        Finally

            loDB_SQL = Nothing
            lotblSurtidoExportacion = Nothing
            lotblCONTROL = Nothing

            GC.Collect()

        End Try
    End Sub

    ''' <summary>
    ''' Reports one quality-state change (transaction types 14 and 15 with IDEstadoInterfaz 1 in
    ''' company 101) as two SIST_API CODE_s '12' records. First a "-" movement is inserted out of
    ''' the location mapped from the leaving state. The method then polls SIST_API for the answer,
    ''' and on "SUCCESSFUL" inserts the matching "+" movement into the location of the entering
    ''' state. The transactions sit at 4 while waiting, and end at 2 when both steps succeed or 3 on
    ''' error, rejection or timeout.
    ''' </summary>
    Sub ReportaCambioCalidad()
        Dim lsSQL As String = Nothing
        Dim loDB_SQL As New db_Class
        Dim loDB_MBA As New dbMBA_Class
        Dim lotblCambioEstadoCalidadExportacion As DataSet
        Dim lsSucursalEmpresaSale As SucursalAlmacen = New SucursalAlmacen
        Dim lsSucursalEmpresaEntra As SucursalAlmacen = New SucursalAlmacen
        Dim lsCodigoEmpresa As String = Nothing
        Dim lonIDBodega As Integer = 0
        Dim lsIDDocumentoMovimientoInterno As String = Nothing
        Dim lsEndate As String = Nothing
        Dim lsIDProducto As String = Nothing
        Dim lonCantidad As Double = 0
        Dim lsIDConjunto As String = Nothing
        Dim lsIDEstadoCalidadSale As String = Nothing
        Dim lsIDEstadoCalidadEntra As String = Nothing
        Dim lsIDDocumentoIngreso As String
        Dim loSucursalAlmacen As New SucursalAlmacen
        Dim lsHayPedimento As Integer = 0
        Dim SignoMovimiento As String = Nothing
        Dim lonFolio As Integer = 0

        Try

            ' Top 1 over the combined current and historical rows, so each call handles one
            ' transaction.
            lsSQL = "Select Top 1 * From (" & vbCrLf

            'Interfaz desde el SQL
            lsSQL &= "Select t.IDDocumentoIngreso,t.IDcompania,t.IDBodega,t.IDConjunto,t.IDProducto,t.LoteProveedor,t.Cantidad,t.IDDocumentoMovimientoInterno,convert(varchar, t.FechaHora, 3) 'Fecha'," & vbCrLf
            ' Both CASE branches return the same subquery: the quality state of the movement's
            ' type-15 transaction, or '*' when it is null. EntraCalidad is the newest type-14
            ' state of the same movement.
            lsSQL &= "CASE" & vbCrLf
            lsSQL &= "    WHEN (Select Count(*) From TransConjunto(NOLOCK) Where IDDocumentoMovimientoInterno = t.IDDocumentoMovimientoInterno " &
                     " and IDBodega = t.IDBodega and IDCompania = t.IDCompania and IDTipoTransaccion in(15)) = 0 THEN " & vbCrLf
            lsSQL &= vbTab & vbTab & "(Select Top 1 IsNull(IDEstadoCalidad,'*') From TransConjunto(NOLOCK) Where IDDocumentoMovimientoInterno = t.IDDocumentoMovimientoInterno " &
                     " and IDBodega = t.IDBodega and IDCompania = t.IDCompania and IDTipoTransaccion in(15))" & vbCrLf
            lsSQL &= "    ELSE (Select Top 1 IsNull(IDEstadoCalidad,'*') From TransConjunto(NOLOCK) Where IDDocumentoMovimientoInterno = t.IDDocumentoMovimientoInterno " &
                     " and IDBodega = t.IDBodega and IDCompania = t.IDCompania and IDTipoTransaccion in(15))" & vbCrLf
            lsSQL &= "END as 'SaleCalidad'," & vbCrLf
            lsSQL &= "(Select Top 1 IsNull(IDEstadoCalidad,'*') From TransConjunto(NOLOCK) Where IDDocumentoMovimientoInterno = t.IDDocumentoMovimientoInterno " &
                     " and IDBodega = t.IDBodega and IDCompania = t.IDCompania and IDTipoTransaccion = 14 order by FechaHora desc) 'EntraCalidad'" & vbCrLf

            lsSQL &= "From TransConjunto(NOLOCK) t" & vbCrLf
            lsSQL &= "Where t.IDTipoTransaccion in(14,15) and t.IDEstadoInterfaz = 1" & vbCrLf
            lsSQL &= "Group By t.IDBodega,t.IDDocumentoIngreso,t.IDCompania,t.IDConjunto,t.ConjuntoOrigen,t.IDProducto,t.LoteProveedor,t.Cantidad,t.IDDocumentoMovimientoInterno,t.FechaHora" & vbCrLf
            lsSQL &= "Union All" & vbCrLf

            'Histórica del SQL
            lsSQL &= "Select t.IDDocumentoIngreso,t.IDcompania,t.IDBodega,t.IDConjunto,t.IDProducto,t.LoteProveedor,t.Cantidad,t.IDDocumentoMovimientoInterno,convert(varchar, t.FechaHora, 3) 'Fecha'," & vbCrLf
            lsSQL &= "CASE" & vbCrLf
            lsSQL &= "    WHEN (Select Count(*) From TransConjunto(NOLOCK) Where IDDocumentoMovimientoInterno = t.IDDocumentoMovimientoInterno " &
                     " and IDBodega = t.IDBodega and IDCompania = t.IDCompania and IDTipoTransaccion in(15)) = 0 THEN " & vbCrLf
            lsSQL &= vbTab & vbTab & "(Select Top 1 IsNull(IDEstadoCalidad,'*') From TransConjunto(NOLOCK) Where IDDocumentoMovimientoInterno = t.IDDocumentoMovimientoInterno " &
                     " and IDBodega = t.IDBodega and IDCompania = t.IDCompania and IDTipoTransaccion in(15))" & vbCrLf
            lsSQL &= "    ELSE (Select Top 1 IsNull(IDEstadoCalidad,'*') From TransConjunto(NOLOCK) Where IDDocumentoMovimientoInterno = t.IDDocumentoMovimientoInterno " &
                     " and IDBodega = t.IDBodega and IDCompania = t.IDCompania and IDTipoTransaccion in(15))" & vbCrLf
            ' The alias differs from the one in the first SELECT, but UNION ALL takes its column
            ' names from the first query, so the combined column is still read as SaleCalidad.
            lsSQL &= "END as 'SalieCalidad'," & vbCrLf

            ' In the historical half, EntraCalidad has no IsNull, so a missing state arrives as
            ' DBNull rather than '*'.
            lsSQL &= "(Select Top 1 IDEstadoCalidad From HistTransConjunto(NOLOCK) Where IDDocumentoMovimientoInterno = t.IDDocumentoMovimientoInterno " &
                     " and IDBodega = t.IDBodega and IDCompania = t.IDCompania and IDTipoTransaccion = 14 order by FechaHora desc) 'EntraCalidad'" & vbCrLf


            lsSQL &= "From HistTransConjunto(NOLOCK) t" & vbCrLf
            lsSQL &= "Where t.IDTipoTransaccion in(14,15) and t.IDEstadoInterfaz = 1" & vbCrLf
            lsSQL &= "Group By t.IDDocumentoIngreso,t.IDBodega,t.IDCompania,t.IDConjunto,t.ConjuntoOrigen,t.IDProducto,t.LoteProveedor,t.Cantidad,t.IDDocumentoMovimientoInterno,t.FechaHora) as Datos " &
                     "Where IDCompania = 101" & vbCrLf

            lotblCambioEstadoCalidadExportacion = loDB_SQL.llenaDataset(lsSQL)

            If loDB_SQL.Err = False Then

                If lotblCambioEstadoCalidadExportacion.Tables(0).Rows.Count > 0 Then

                    lsSQL = ""

                    For x = 0 To lotblCambioEstadoCalidadExportacion.Tables(0).Rows.Count - 1

                        Try

                            lsIDDocumentoIngreso = lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("IDDocumentoIngreso").ToString
                            lonIDBodega = lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("IDBodega").ToString
                            lsIDConjunto = lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("IDConjunto").ToString
                            lonCantidad = lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("Cantidad").ToString
                            lsEndate = lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("Fecha").ToString
                            lsIDProducto = lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("IDProducto").ToString
                            lsIDDocumentoMovimientoInterno = IIf(lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x).IsNull("IDDocumentoMovimientoInterno"), Nothing, lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("IDDocumentoMovimientoInterno").ToString)
                            lsIDEstadoCalidadSale = lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("SaleCalidad").ToString
                            lsIDEstadoCalidadEntra = lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("EntraCalidad").ToString

                            ' A transaction without IDDocumentoMovimientoInterno cannot be tied to
                            ' a movement, so it is logged and skipped. Its status stays 1.
                            If lsIDDocumentoMovimientoInterno = Nothing Then

                                Msg("ReportaCambioCalidad", False, "CambioEstadoCalidad: IDConjunto:" & lsIDConjunto & ", No cuenta con IDDocumentoMovimientoInterno")

                                Continue For

                            End If

                            ' The folio is only the next free number at this moment. It becomes
                            ' taken when GuardaConsecutivo stores it, so two reads without a store
                            ' return the same value.
                            lonFolio = ObtieneConsecutivoAjuste()

                            'Define la Empresa que reportará el Movimiento
                            lsCodigoEmpresa = "TELTATOR"

                            ' Both locations come from ConversionCalidadMBA, looked up by quality
                            ' state and product division. An unmapped state yields an empty
                            ' SucursalAlmacen.
                            lsSucursalEmpresaSale = ObtieneSucursalEstadoCalidad(lsIDEstadoCalidadSale, lsIDProducto)
                            lsSucursalEmpresaEntra = ObtieneSucursalEstadoCalidad(lsIDEstadoCalidadEntra, lsIDProducto)

                            'Origen es el movimiento de la empresa que tiene el movimiento
                            Dim lsCliente As String = "S" & lsIDDocumentoMovimientoInterno & "-" & lonFolio
                            Dim Salida As String = "SOT-SALIDA OTROS"

                            ' "SOT-SALIDA OTROS".Split("-") gives "SOT" and "SALIDA OTROS". Index
                            ' 1 goes into the third header field and index 0 into the sixth.
                            Dim asContado() As String = Salida.Split("-")
                            Dim lsLote As String = ""

                            ' With the sign "-", both outcomes of ValidaExistencia below produce
                            ' "lot;qty;N/U;qty" and INTEGER_6 = 1. For example, lot L1 with 4
                            ' units gives "L1;4;N/U;4". Products without lot tracking send an
                            ' empty lot field.
                            SignoMovimiento = "-"

                            If ValidaProductoLotes(lsIDProducto) Then

                                If lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x).IsNull("LoteProveedor") = False Then

                                    Dim lsFechaDocumento As String = ""
                                    ' ObtienePedimentoAjuste returns the formatted pedimento and
                                    ' fills lsFechaDocumento by reference, but only for receipts
                                    ' of type 1.
                                    Dim lsPedimento As String = ObtienePedimentoAjuste(lsIDDocumentoIngreso, lsFechaDocumento)

                                    Dim lbExiste As Boolean = ValidaExistencia(lsCodigoEmpresa, lsSucursalEmpresaSale.Sucursal, lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("LoteProveedor").ToString, lsIDProducto, lsSucursalEmpresaSale.Almacen)

                                    If lbExiste = True Then

                                        lsLote = lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("LoteProveedor").ToString & ";" & lonCantidad & ";N/U;" & lonCantidad

                                        lsHayPedimento = 1

                                    Else

                                        If SignoMovimiento = "+" Then

                                            lsLote = lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("LoteProveedor").ToString & ";;N/U;" & lonCantidad & ";" & lsEndate & ";" & lsEndate & ";00/00/00;" & lsPedimento & ";" & lsFechaDocumento & ";;;;DISPO;;;;;"

                                            lsHayPedimento = 0

                                        Else

                                            lsLote = lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("LoteProveedor").ToString & ";" & lonCantidad & ";N/U;" & lonCantidad

                                            lsHayPedimento = 1

                                        End If

                                    End If

                                End If

                            End If

                            '****************************************************************************
                            'Define la división para poner el código de la empresa que reportará el movimiento
                            Dim lsDivision As String = Nothing
                            Dim lsIDDivisionProducto As Integer = 0

                            lsSQL = "Select IDDivisionProducto From Producto Where IDProducto = '" & lsIDProducto & "' and IDCompania = 101"

                            loDB_SQL.Seleccionar(lsSQL, lsIDDivisionProducto)

                            ' Every case assigns the same company code, so the product's division
                            ' does not change the record.
                            Select Case lsIDDivisionProducto
                                Case 1
                                    lsDivision = "TELTATOR"
                                Case 2
                                    lsDivision = "TELTATOR"
                                Case Else
                                    lsDivision = "TELTATOR"
                            End Select

                            lsSQL = "INSERT INTO SIST_API(CODE_s, CORP_s, GROUP_CATEGORY_s, INTEGER_1, INTEGER_6, TEXTO1_10, TEXTO1_24, TEXTO2_X, TEXTO3_X, NumDoc_s, IDConsulta_s, Local_origen, Local_destino, ORIGIN, Opcion_i)VALUES("

                            ' INTEGER_6 carries the lot flag lsHayPedimento. This step writes "TE"
                            ' in TEXTO2_x, where the confirming step writes "TI".
                            lsSQL &= "'12','" & lsCodigoEmpresa & "','API',1," & lsHayPedimento & ",'2','10.100.65.1',"
                            ' Header fields: folio|leaving almacen|SALIDA OTROS|entering
                            ' sucursal|leaving sucursal|SOT||fixed
                            ' account|||0|;division;;;;;;;|TE|entering almacen|0|||date, then zero
                            ' fields. The confirming insert puts the answer's Resultado_Respuesta
                            ' where this one writes 0 after the almacen.
                            lsSQL &= "'" & lonFolio & "|" & lsSucursalEmpresaSale.Almacen & "|" & asContado(1) & "|" & lsSucursalEmpresaEntra.Sucursal & "|" & lsSucursalEmpresaSale.Sucursal & "|" & asContado(0) & "||50010010001|||0|;" & lsDivision & ";;;;;;;|TE|" & lsSucursalEmpresaEntra.Almacen & "|0|||" & lsEndate & "|0||0|0|0|0|0|0',"
                            ' TEXTO3_x is product||lot|sign||qty|0|0|;division;;;;;;;|qty|qty
                            ' followed by zeros. The sign field is "-" here and "+" in the
                            ' confirming insert.
                            lsSQL &= "'" & lsIDProducto & "||" & lsLote & "|-||" & lonCantidad & "|0|0|;" & lsDivision & ";;;;;;;|" & lonCantidad & "|" & lonCantidad & "|0|0|0|0|0|0|0',"
                            lsSQL &= "'" & lsCliente & "','" & lsCliente & "', '" & lsSucursalEmpresaSale.Sucursal & "', '" & lsSucursalEmpresaEntra.Sucursal & "', '" & lsSucursalEmpresaSale.Sucursal & "',0)"

                            loDB_MBA.afectar(lsSQL)

                            ' The folio is stored right after the insert, before its outcome is
                            ' checked, so a failed insert still uses up the folio.
                            GuardaConsecutivo(lonFolio, lsIDDocumentoMovimientoInterno)

                            ' The transactions are set to 4 before the wait and move to 2 or 3
                            ' below. IIf adds the movement filter only when an ID exists,
                            ' producing for example "Where IDDocumentoMovimientoInterno = 'M12'
                            ' and IDConjunto = 'C1' ...".
                            lsSQL = "Update Transconjunto Set IDEstadoInterfaz = 4 Where " & IIf(lsIDDocumentoMovimientoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDocumentoMovimientoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(14,15)" & vbCrLf
                            lsSQL += "Update HistTransconjunto Set IDEstadoInterfaz = 4 Where " & IIf(lsIDDocumentoMovimientoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDocumentoMovimientoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(14,15)"

                            loDB_SQL.afectar(lsSQL)

                            ' An insert error sets the transactions to 3 and moves on to the next
                            ' row without polling.
                            If loDB_MBA.Err Then

                                lsSQL = "Update Transconjunto Set IDEstadoInterfaz = 3 Where " & IIf(lsIDDocumentoMovimientoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDocumentoMovimientoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(14,15)" & vbCrLf
                                lsSQL += "Update HistTransconjunto Set IDEstadoInterfaz = 3 Where " & IIf(lsIDDocumentoMovimientoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDocumentoMovimientoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(14,15)"

                                loDB_SQL.afectar(lsSQL)

                                Msg("ReportaCambioCalidad", False, "Error al enviar Cambio de Calidad: " & loDB_MBA.ErrString)

                                Continue For

                            Else

                                'Verifica si el tránsito ya se mató
                                Dim lonVeces As Integer = 0
                                Dim lbMovimiento As Boolean = True
                                Dim lotblAjusteMBA As DataSet

                                ' Polls every three seconds. lonVeces is incremented after each
                                ' sleep and the loop gives up when it reaches 20, so it queries at
                                ' most 19 times and sleeps 60 seconds in total before setting
                                ' status 3. The worker thread is blocked during the wait, so the
                                ' adjustment steps that follow wait too.
                                While lbMovimiento

                                    'Espera 3 segundos
                                    Threading.Thread.Sleep(3000)
                                    lonVeces += 1

                                    If lonVeces >= 20 Then

                                        lbMovimiento = False

                                        lsSQL = "Update Transconjunto Set IDEstadoInterfaz = 3 Where " & IIf(lsIDDocumentoMovimientoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDocumentoMovimientoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(14,15)" & vbCrLf
                                        lsSQL += "Update HistTransconjunto Set IDEstadoInterfaz = 3 Where " & IIf(lsIDDocumentoMovimientoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDocumentoMovimientoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(14,15)"
                                        loDB_SQL.afectar(lsSQL)

                                        Msg("ReportaCambioCalidad", False, "Error al enviar Cambio de Calidad: Se agotaron los intentos de matar el tránsito para el movimiento " & lsCliente)

                                    Else

                                        lotblAjusteMBA = New DataSet

                                        ' The answer is looked up by CODE_s '12', the company code
                                        ' and IDConsulta_s equal to lsCliente.
                                        lsSQL = "Select * From SIST_API Where CODE_s = '12' and CORP_s = '" & lsCodigoEmpresa & "' and  GROUP_CATEGORY_s = 'API' and IDConsulta_s = '" & lsCliente & "'"

                                        lotblAjusteMBA = loDB_MBA.llenaDataset(lsSQL)

                                        If lotblAjusteMBA.Tables(0).Rows.Count > 0 Then

                                            For y As Integer = 0 To lotblAjusteMBA.Tables(0).Rows.Count - 1

                                                ' Polling continues until a row has TEXTO5_x filled
                                                ' in; until then lbMovimiento stays True.
                                                If lotblAjusteMBA.Tables(0).Rows(y)("TEXTO5_x") <> Nothing Then

                                                    ' The branch runs when TEXTO5_x of row 0 equals
                                                    ' "SUCCESSFUL". Any other answer is treated as a
                                                    ' rejection and sets the transactions to 3.
                                                    If Not lotblAjusteMBA.Tables(0).Rows(0)("TEXTO5_x").ToString <> "SUCCESSFUL" Then

                                                        ' Resultado_Respuesta from the answer goes into the
                                                        ' confirming header.
                                                        Dim lsResultado As String = lotblAjusteMBA.Tables(0).Rows(0)("Resultado_Respuesta").ToString
                                                        SignoMovimiento = "+"

                                                        ' The lot text is rebuilt for the entering location
                                                        ' with sign "+". An existing lot gives "L1;4;N/U;4"
                                                        ' and INTEGER_6 = 1. A new lot gives
                                                        ' "L1;;N/U;4;date;date;00/00/00;pedimento;pedimento
                                                        ' date;;;;DISPO;;;;;" and INTEGER_6 = 0. A row with
                                                        ' a null lot keeps the lot text from the first step.
                                                        If lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x).IsNull("LoteProveedor") = False Then

                                                            Dim lsFechaDocumento As String = ""
                                                            Dim lsPedimento As String = ObtienePedimentoAjuste(lsIDDocumentoIngreso, lsFechaDocumento)

                                                            Dim lbExiste As Boolean = ValidaExistencia(lsCodigoEmpresa, lsSucursalEmpresaEntra.Sucursal, lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("LoteProveedor").ToString, lsIDProducto, lsSucursalEmpresaEntra.Almacen)

                                                            If lbExiste = True Then

                                                                lsLote = lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("LoteProveedor").ToString & ";" & lonCantidad & ";N/U;" & lonCantidad

                                                                lsHayPedimento = 1

                                                            Else

                                                                If SignoMovimiento = "+" Then

                                                                    lsLote = lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("LoteProveedor").ToString & ";;N/U;" & lonCantidad & ";" & lsEndate & ";" & lsEndate & ";00/00/00;" & lsPedimento & ";" & lsFechaDocumento & ";;;;DISPO;;;;;"

                                                                    lsHayPedimento = 0

                                                                Else

                                                                    lsLote = lotblCambioEstadoCalidadExportacion.Tables(0).Rows(x)("LoteProveedor").ToString & ";" & lonCantidad & ";N/U;" & lonCantidad

                                                                    lsHayPedimento = 1

                                                                End If

                                                            End If

                                                        End If
                                                        '****************************************************************************
                                                        'Define la división para poner el código de la empresa que reportará el movimiento
                                                        lsIDDivisionProducto = 0

                                                        lsSQL = "Select IDDivisionProducto From Producto Where IDProducto = '" & lsIDProducto & "' and IDCompania = 101"

                                                        loDB_SQL.Seleccionar(lsSQL, lsIDDivisionProducto)

                                                        Select Case lsIDDivisionProducto
                                                            Case 1
                                                                lsDivision = "TELTATOR"
                                                            Case 2
                                                                lsDivision = "TELTATOR"
                                                            Case Else
                                                                lsDivision = "TELTATOR"
                                                        End Select

                                                        'ingresa el movimiento (entrada diferencia positiva)

                                                        lonFolio = ObtieneConsecutivoAjuste()

                                                        ' The confirming record gets a fresh folio in
                                                        ' TEXTO2_x, while NumDoc_s and IDConsulta_s keep
                                                        ' lsCliente, which was built from the first folio.
                                                        lsSQL = "INSERT INTO SIST_API(CODE_s, CORP_s, GROUP_CATEGORY_s, INTEGER_1, INTEGER_6, TEXTO1_10, TEXTO1_24, TEXTO2_X, TEXTO3_X, NumDoc_s, IDConsulta_s, Local_origen, Local_destino, ORIGIN, Opcion_i)VALUES("

                                                        lsSQL &= "'12','" & lsCodigoEmpresa & "','API',1," & lsHayPedimento & ",'2','10.100.65.1',"
                                                        lsSQL &= "'" & lonFolio & "|" & lsSucursalEmpresaSale.Almacen & "|" & asContado(1) & "|" & lsSucursalEmpresaEntra.Sucursal & "|" & lsSucursalEmpresaSale.Sucursal & "|" & asContado(0) & "||50010010001|||0|;" & lsDivision & ";;;;;;;|TI|" & lsSucursalEmpresaEntra.Almacen & "|" & lsResultado & "|||" & lsEndate & "|0||0|0|0|0|0|0',"
                                                        lsSQL &= "'" & lsIDProducto & "||" & lsLote & "|+||" & lonCantidad & "|0|0|;" & lsDivision & ";;;;;;;|" & lonCantidad & "|" & lonCantidad & "|0|0|0|0|0|0|0',"
                                                        lsSQL &= "'" & lsCliente & "','" & lsCliente & "', '" & lsSucursalEmpresaSale.Sucursal & "', '" & lsSucursalEmpresaEntra.Sucursal & "', '" & lsSucursalEmpresaSale.Sucursal & "',0)"

                                                        loDB_MBA.afectar(lsSQL)

                                                        ' Both steps are done, so the transactions are set
                                                        ' to 2.
                                                        lsSQL = "Update Transconjunto Set IDEstadoInterfaz = 2 Where " & IIf(lsIDDocumentoMovimientoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDocumentoMovimientoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(14,15)" & vbCrLf
                                                        lsSQL += "Update HistTransconjunto Set IDEstadoInterfaz = 2 Where " & IIf(lsIDDocumentoMovimientoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDocumentoMovimientoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(14,15)"

                                                        loDB_SQL.afectar(lsSQL)

                                                        GuardaConsecutivo(lonFolio, lsIDDocumentoMovimientoInterno)

                                                        Msg("ReportaCambioCalidad", True, "MBA ha aceptado el cambio de calidad del conjunto " & lsIDConjunto & ": " & lotblAjusteMBA.Tables(0).Rows(0)("TEXTO5_x").ToString)

                                                    Else

                                                        lsSQL = "Update Transconjunto Set IDEstadoInterfaz = 3 Where " & IIf(lsIDDocumentoMovimientoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDocumentoMovimientoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(14,15)" & vbCrLf
                                                        lsSQL += "Update HistTransconjunto Set IDEstadoInterfaz = 3 Where " & IIf(lsIDDocumentoMovimientoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDocumentoMovimientoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(14,15)"

                                                        loDB_SQL.afectar(lsSQL)

                                                        GuardaConsecutivo(lonFolio, lsIDDocumentoMovimientoInterno)

                                                        Msg("ReportaCambioCalidad", False, "MBA ha rechazado el cambio de calidad del conjunto " & lsIDConjunto & ": " & lotblAjusteMBA.Tables(0).Rows(0)("TEXTO5_x").ToString)

                                                    End If

                                                    ' Any answered row ends the polling, whether it was
                                                    ' accepted or rejected.
                                                    lbMovimiento = False

                                                    Exit For

                                                End If
                                            Next

                                        End If

                                    End If

                                    lotblAjusteMBA = Nothing

                                End While


                            End If

                        Catch ex As Exception

                            lsSQL = "Update Transconjunto Set IDEstadoInterfaz = 4 Where " & IIf(lsIDDocumentoMovimientoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDocumentoMovimientoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(14,15)" & vbCrLf
                            lsSQL += "Update HistTransconjunto Set IDEstadoInterfaz = 4 Where " & IIf(lsIDDocumentoMovimientoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDocumentoMovimientoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(14,15)"

                            loDB_SQL.afectar(lsSQL)

                            Msg("ReportaCambioCalidad", False, "CambioEstadoCalidad: " & ex.Message)

                        End Try

                    Next

                End If

            Else

                Msg("ReportaCambioCalidad", False, "CambioEstadoCalidad: " & loDB_SQL.ErrString)

            End If

        Catch ex As Exception

            Msg("ReportaCambioCalidad", False, "CambioEstadoCalidad: " & loDB_SQL.ErrString)

        Finally

            loDB_SQL = Nothing
            lotblCambioEstadoCalidadExportacion = Nothing

        End Try
    End Sub
    ''' <summary>
    ''' Reports one pending inventory adjustment of the given IDTipoTransaccion as a SIST_API CODE_s
    ''' '12' record with Opcion_i 1. The sign depends on the type. The reason comes from the
    ''' movement's MotivoAjuste, or from a fixed text for type 17. The location comes from
    ''' ConversionCalidadMBA by quality state. The matching TransConjunto and HistTransConjunto rows
    ''' are then set to 2 on success or 4 on failure, and the folio is recorded in both cases.
    ''' </summary>
    Public Sub AjustesInventario(_IDTipoTransaccion As Integer)
        Dim lsSQL As String = Nothing
        Dim loDB_SQL As New db_Class
        Dim loDB_MBA As New dbMBA_Class
        Dim lotblTransConjunto As DataSet
        Dim lonIDCompania As Integer = 0
        Dim lonIDBodega As Integer = 0
        Dim lsIDConjunto As String = Nothing
        Dim lsIDEstadoCalidad As String = Nothing
        Dim lsIDDoctoMovtoInterno As String = ""
        Dim lsIDDocumentoIngreso As String = Nothing
        Dim lsFecha As String = Nothing
        Dim lonCantidad As Double = 0
        Dim lsIDProducto As String = Nothing
        Dim lsEmpresa As String = Nothing
        Dim lonFolio As Integer = 0
        Dim lsMovimiento As String = Nothing
        Dim loSucursal As SucursalAlmacen = New SucursalAlmacen
        Dim lonReportaLote As Integer = False
        Dim lsDivision As String = Nothing

        Try

            lsSQL = "Select Top 1 * From (" & vbCrLf

            'Interfaz desde el SQL
            lsSQL &= "Select t.IDDocumentoIngreso,t.IDcompania,t.IDBodega,t.IDConjunto,t.IDProducto,t.LoteProveedor,t.Cantidad,t.IDEstadoCalidad,t.IDTipoTransaccion,t.IDDocumentoMovimientoInterno,t.Observacion,convert(varchar, t.FechaHora, 3) 'Fecha'" & vbCrLf
            lsSQL &= "From TransConjunto(NOLOCK) t" & vbCrLf
            lsSQL &= "Where t.IDTipoTransaccion in(" & _IDTipoTransaccion & ") and t.IDEstadoInterfaz = 1" & vbCrLf
            lsSQL &= "Group By t.IDDocumentoIngreso,t.IDBodega,t.IDCompania,t.IDConjunto,t.IDProducto,t.LoteProveedor,t.Cantidad,t.IDEstadoCalidad,t.IDTipoTransaccion,t.IDDocumentoMovimientoInterno,t.Observacion,t.FechaHora" & vbCrLf
            lsSQL &= "Union All" & vbCrLf

            'Histórica del SQL
            lsSQL &= "Select t.IDDocumentoIngreso,t.IDcompania,t.IDBodega,t.IDConjunto,t.IDProducto,t.LoteProveedor,t.Cantidad,t.IDEstadoCalidad,t.IDTipoTransaccion,t.IDDocumentoMovimientoInterno,t.Observacion,convert(varchar, t.FechaHora, 3) 'Fecha'" & vbCrLf
            lsSQL &= "From HistTransConjunto(NOLOCK) t" & vbCrLf
            lsSQL &= "Where t.IDTipoTransaccion in(" & _IDTipoTransaccion & ") and t.IDEstadoInterfaz = 1" & vbCrLf
            lsSQL &= "Group By t.IDDocumentoIngreso,t.IDBodega,t.IDCompania,t.IDConjunto,t.IDProducto,t.LoteProveedor,t.Cantidad,t.IDEstadoCalidad,t.IDTipoTransaccion,t.IDDocumentoMovimientoInterno,t.Observacion,t.FechaHora) as Datos" & vbCrLf

            lotblTransConjunto = loDB_SQL.llenaDataset(lsSQL)

            If loDB_SQL.Err = False Then

                If lotblTransConjunto.Tables(0).Rows.Count > 0 Then

                    lsSQL = ""

                    For x = 0 To lotblTransConjunto.Tables(0).Rows.Count - 1

                        Try

                            lonCantidad = lotblTransConjunto.Tables(0).Rows(x)("Cantidad").ToString
                            lsFecha = lotblTransConjunto.Tables(0).Rows(x)("Fecha").ToString
                            lonIDCompania = lotblTransConjunto.Tables(0).Rows(x)("IDCompania").ToString
                            lonIDBodega = lotblTransConjunto.Tables(0).Rows(x)("IDBodega").ToString
                            lsIDConjunto = lotblTransConjunto.Tables(0).Rows(x)("IDConjunto").ToString
                            lsIDProducto = lotblTransConjunto.Tables(0).Rows(x)("IDProducto").ToString
                            lsIDDocumentoIngreso = lotblTransConjunto.Tables(0).Rows(x)("IDDocumentoIngreso").ToString
                            ' A null quality state becomes "*", the same placeholder the
                            ' quality-change query uses, and is looked up as such in
                            ' ConversionCalidadMBA.
                            lsIDEstadoCalidad = IIf(lotblTransConjunto.Tables(0).Rows(x).IsNull("IDEstadoCalidad"), "*", lotblTransConjunto.Tables(0).Rows(x)("IDEstadoCalidad").ToString)
                            lsIDDoctoMovtoInterno = IIf(lotblTransConjunto.Tables(0).Rows(x).IsNull("IDDocumentoMovimientoInterno"), Nothing, lotblTransConjunto.Tables(0).Rows(x)("IDDocumentoMovimientoInterno").ToString)

                            ' Types 9 and 17 are "+", and types 10 and 8 are "-". Any other type
                            ' leaves lsMovimiento at its earlier value, which starts as Nothing.
                            If _IDTipoTransaccion = 9 Then
                                lsMovimiento = "+"
                            End If

                            If _IDTipoTransaccion = 10 Then
                                lsMovimiento = "-"
                            End If

                            If _IDTipoTransaccion = 17 Then
                                lsMovimiento = "+"
                            End If

                            If _IDTipoTransaccion = 8 Then
                                lsMovimiento = "-"
                            End If

                            ' IDCompania 101 selects one fixed company code, and any other company
                            ' selects the second one.
                            lsEmpresa = IIf(lonIDCompania = 101, "TELTATOR", "GBIMP")

                            loSucursal = ObtieneSucursalEstadoCalidad(lsIDEstadoCalidad, lsIDProducto)

                            lonFolio = ObtieneConsecutivoAjuste()

                            Dim lsMotivo As String = ""

                            'Busca el motivo del ajuste para ingresarlo en la interfaz
                            If _IDTipoTransaccion = 17 Then

                                ' Type 17 uses a fixed reason text instead of reading
                                ' MotivoAjuste.
                                lsMotivo = "Ajuste por Inventario Ciclico"

                            Else

                                lsMotivo = ObtieneMotivoAjuste(lsIDDoctoMovtoInterno)

                            End If

                            ' The cyclic-count text, whether fixed above or read from
                            ' MotivoAjuste, is replaced by a code-and-text pair.
                            If lsMotivo = "Ajuste por Inventario Ciclico" Then

                                lsMotivo = "EDI-ENTRADA POR DIFERENCIA DE INVENTARIO"

                            End If

                            ' The reason must have the form CODE-TEXT. "EDI-ENTRADA POR DIFERENCIA
                            ' DE INVENTARIO" gives "EDI" for the sixth header field and the text
                            ' for the third. A reason without "-" makes lsMotivos(1) throw, and
                            ' the Catch sets the rows to 4. When a name has several hyphens, only
                            ' its first two parts are used.
                            Dim lsMotivos() As String = lsMotivo.Split("-")
                            Dim lsDetallesTextoX As String = ""

                            If ValidaProductoLotes(lsIDProducto) Then

                                If lotblTransConjunto.Tables(0).Rows(x).IsNull("LoteProveedor") = False Then

                                    Dim lsFechaDocumento As String = ""
                                    Dim lsPedimento As String = ObtienePedimentoAjuste(lsIDDocumentoIngreso, lsFechaDocumento)

                                    Dim lbExiste As Boolean = ValidaExistencia(lsEmpresa, loSucursal.Sucursal, lotblTransConjunto.Tables(0).Rows(x)("LoteProveedor").ToString, lsIDProducto, loSucursal.Almacen)

                                    ' An existing lot, or any "-" movement, gives
                                    ' "lot;qty;N/U;qty" with flag 1. A new lot in a "+" movement
                                    ' gives the long form with dates, pedimento and DISPO, with
                                    ' flag 0. For example, new lot L9 with 6 units gives
                                    ' "L9;;N/U;6;F;F;00/00/00;P;PF;;;;DISPO;;;;;". Products
                                    ' without lot tracking send an empty lot field.
                                    If lbExiste = True Then

                                        lsDetallesTextoX = lotblTransConjunto.Tables(0).Rows(x)("LoteProveedor").ToString & ";" & lonCantidad & ";N/U;" & lonCantidad

                                        lonReportaLote = 1

                                    Else

                                        If lsMovimiento = "+" Then

                                            lsDetallesTextoX = lotblTransConjunto.Tables(0).Rows(x)("LoteProveedor").ToString & ";;N/U;" & lonCantidad & ";" & lsFecha & ";" & lsFecha & ";00/00/00;" & lsPedimento & ";" & lsFechaDocumento & ";;;;DISPO;;;;;"

                                            lonReportaLote = 0

                                        Else

                                            lsDetallesTextoX = lotblTransConjunto.Tables(0).Rows(x)("LoteProveedor").ToString & ";" & lonCantidad & ";N/U;" & lonCantidad

                                            lonReportaLote = 1

                                        End If

                                    End If

                                End If

                            End If

                            '****************************************************************************
                            'Define la división para poner el código de la empresa que reportará el movimiento
                            lsDivision = Nothing

                            ' Only company 101 looks up a division. For other companies the
                            ' division field is left empty in the record.
                            If lonIDCompania = 101 Then

                                Dim lsIDDivisionProducto As Integer = 0

                                lsSQL = "Select IDDivisionProducto From Producto Where IDProducto = '" & lsIDProducto & "' and IDCompania = 101"

                                loDB_SQL.Seleccionar(lsSQL, lsIDDivisionProducto)

                                Select Case lsIDDivisionProducto
                                    Case 1
                                        lsDivision = "TELTATOR"
                                    Case 2
                                        lsDivision = "TELTATOR"
                                    Case Else
                                        lsDivision = "TELTATOR"
                                End Select

                            End If

                            lsSQL = "INSERT INTO SIST_API(CODE_s, CORP_s, GROUP_CATEGORY_s, INTEGER_1, INTEGER_6, TEXTO1_10, TEXTO1_24, TEXTO2_X, TEXTO3_X, NumDoc_s, IDConsulta_s, Local_origen, Local_destino, ORIGIN, Opcion_i)VALUES("

                            ' INTEGER_6 carries the lot flag. The movement ID fills NumDoc_s and
                            ' IDConsulta_s, whereas ReportaCambioCalidad uses its "S"-prefixed key
                            ' there.
                            lsSQL &= "'12','" & lsEmpresa & "','API',1," & lonReportaLote & ",'2','10.100.65.1',"
                            lsSQL &= "'" & lonFolio & "|" & loSucursal.Almacen & "|" & lsMotivos(1) & "|" & loSucursal.Sucursal & "|" & loSucursal.Sucursal & "|" & lsMotivos(0) & "||50010010001|||0|;" & lsDivision & ";;;;;;;|MA|" & loSucursal.Almacen & "|0|||" & lsFecha & "|0||0|0|0|0|0|0',"
                            lsSQL &= "'" & lsIDProducto & "||" & lsDetallesTextoX & "|" & lsMovimiento & "||" & lonCantidad & "|0|0|;" & lsDivision & ";;;;;;;|" & lonCantidad & "|" & lonCantidad & "|0|0|0|0|0|0|0',"
                            lsSQL &= "'" & lsIDDoctoMovtoInterno & "','" & lsIDDoctoMovtoInterno & "', '" & loSucursal.Sucursal & "', '" & loSucursal.Sucursal & "', '" & loSucursal.Sucursal & "',1)"

                            loDB_MBA.afectar(lsSQL)

                            ' An insert error sets the transactions to 4 so they are not picked
                            ' again. The folio is still recorded.
                            If loDB_MBA.Err Then

                                lsSQL = "Update Transconjunto Set IDEstadoInterfaz = 4 Where " & IIf(lsIDDoctoMovtoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDoctoMovtoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(" & _IDTipoTransaccion & ")" & vbCrLf
                                lsSQL += "Update HistTransconjunto Set IDEstadoInterfaz = 4 Where " & IIf(lsIDDoctoMovtoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDoctoMovtoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(" & _IDTipoTransaccion & ")" & vbCrLf

                                loDB_SQL.afectar(lsSQL)

                                ' The folio is recorded in both branches, so the next adjustment
                                ' receives a new number.
                                GuardaConsecutivo(lonFolio, lsIDDoctoMovtoInterno)

                                Msg("AjustesInventario", False, "AjusteInventario: " & lsIDConjunto & " " & loDB_MBA.ErrString)

                            Else

                                lsSQL = "Update Transconjunto Set IDEstadoInterfaz = 2 Where " & IIf(lsIDDoctoMovtoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDoctoMovtoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(" & _IDTipoTransaccion & ")" & vbCrLf
                                lsSQL += "Update HistTransconjunto Set IDEstadoInterfaz = 2 Where " & IIf(lsIDDoctoMovtoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDoctoMovtoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(" & _IDTipoTransaccion & ")" & vbCrLf

                                loDB_SQL.afectar(lsSQL)

                                Msg("AjustesInventario", True, "AjusteInventario: " & lsIDConjunto)

                                GuardaConsecutivo(lonFolio, lsIDDoctoMovtoInterno)

                            End If

                        Catch ex As Exception

                            lsSQL = "Update Transconjunto Set IDEstadoInterfaz = 4 Where " & IIf(lsIDDoctoMovtoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDoctoMovtoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(" & _IDTipoTransaccion & ")" & vbCrLf
                            lsSQL += "Update HistTransconjunto Set IDEstadoInterfaz = 4 Where " & IIf(lsIDDoctoMovtoInterno = Nothing, "", "IDDocumentoMovimientoInterno = '" & lsIDDoctoMovtoInterno & "' and") & " IDConjunto = '" & lsIDConjunto & "' and IDCompania = 101 and IDBodega = 101 and IDTipoTransaccion in(" & _IDTipoTransaccion & ")" & vbCrLf

                            loDB_SQL.afectar(lsSQL)

                            Msg("AjustesInventario", False, "AjusteInventario: " & lsIDConjunto & " " & ex.Message)

                        End Try

                    Next

                End If

            Else

                Msg("AjustesInventario", False, "AjusteInventario: " & loDB_SQL.ErrString)

            End If

        Catch ex As Exception

            Msg("AjustesInventario", False, "AjusteInventario: " & ex.Message)

        Finally

            loDB_SQL = Nothing
            loDB_MBA = Nothing
            lotblTransConjunto = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Returns the MotivoAjuste.Nombre linked to the movement document in company and warehouse
    ''' 101. It returns "" when nothing matches or the query fails. AjustesInventario expects the
    ''' name in CODE-TEXT form.
    ''' </summary>
    Function ObtieneMotivoAjuste(IDDoctoMovtoInterno As String) As String

        Dim lsSQL As String = Nothing
        Dim loDB_SQL As New db_Class
        Dim lsMotivo As String = ""

        Try

            lsSQL = "Select ma.Nombre From DocumentoMovimientoInterno dm" & vbCrLf
            lsSQL &= "Inner Join MotivoAjuste ma on ma.IDMotivoAjuste = dm.IDMotivoAjuste" & vbCrLf
            lsSQL &= "where dm.IDCompania = 101 And dm.IDBodega = 101 And dm.IDDocumentoMovimientoInterno = '" & IDDoctoMovtoInterno & "'" & vbCrLf

            loDB_SQL.Seleccionar(lsSQL, lsMotivo)

        Catch ex As Exception

        End Try

        Return lsMotivo

    End Function

    ''' <summary>
    ''' Computes the next folio as MAX(Folio)+1 over ConsecutivoAjustesMBA. On an empty table ISNULL
    ''' turns the maximum into 0, so the first folio is 1. Nothing is reserved: a number only
    ''' becomes taken once GuardaConsecutivo inserts it, so each folio must be stored before the
    ''' next is requested.
    ''' </summary>
    Public Function ObtieneConsecutivoAjuste() As String

        Dim lsSQL As String = Nothing
        Dim loDB_SQL As New db_Class
        Dim lsFolio As String = ""

        Try

            lsSQL = "Select (ISNULL(Max(Folio),0) + 1) 'Folio' From " & My.Settings.dbInterfazName & "..ConsecutivoAjustesMBA"

            loDB_SQL.Seleccionar(lsSQL, lsFolio)

        Catch ex As Exception

        End Try

        Return lsFolio

    End Function

    ''' <summary>
    ''' Only receipts whose DocumentoIngreso.IDTipoIngreso is 1 get a pedimento; all others return
    ''' empty values for the number and the date. The number comes from DocumentoIngresoPedimento
    ''' and is laid out as 2/2/4/7 characters joined by double spaces. The date is returned by
    ''' reference in convert style 3.
    ''' </summary>
    Function ObtienePedimentoAjuste(IDDocumentoIngreso As String, ByRef fechapedimento As String) As String

        Dim lsSQL As String = Nothing
        Dim loDB_SQL As New db_Class
        Dim lsPedimento As String = Nothing
        Dim lsPedimento1 As String = ""
        Dim lsPedimento2 As String = ""
        Dim lsPedimento3 As String = ""
        Dim lsPedimento4 As String = ""
        Dim lonTipoIngreso As Integer = 0

        Try

            'Valida el Tipo de Ingreso para definir si tendrá pedimento
            lsSQL = "Select IDTipoIngreso From DocumentoIngreso Where IDDocumentoIngreso = '" & IDDocumentoIngreso & "'"

            loDB_SQL.Seleccionar(lsSQL, lonTipoIngreso)

            If lonTipoIngreso = 1 Then

                'Busca Pedimento
                lsSQL = "Select Pedimento From DocumentoIngresoPedimento Where IDDocumentoIngreso = '" & IDDocumentoIngreso & "'"

                loDB_SQL.carga(lsSQL, "pedimento", lsPedimento)

                ' A number shorter than 15 characters makes Substring throw. The Catch swallows
                ' it, so the unformatted number is returned and the date is not loaded.
                If loDB_SQL.Err = False Then

                    lsPedimento1 = lsPedimento.Substring(0, 2)
                    lsPedimento2 = lsPedimento.Substring(2, 2)
                    lsPedimento3 = lsPedimento.Substring(4, 4)
                    lsPedimento4 = lsPedimento.Substring(8, 7)

                    lsPedimento = lsPedimento1 & "  " & lsPedimento2 & "  " & lsPedimento3 & "  " & lsPedimento4

                End If

                'Busca Fecha del Pedimento
                lsSQL = "Select convert(varchar, FechaPedimento, 3) 'FechaPedimento' From DocumentoIngresoPedimento Where IDDocumentoIngreso = '" & IDDocumentoIngreso & "'"

                loDB_SQL.carga(lsSQL, "FechaPedimento", fechapedimento)

            Else

                fechapedimento = ""
                lsPedimento = ""

            End If

        Catch ex As Exception

        End Try

        Return lsPedimento

    End Function

    ''' <summary>
    ''' Returns True when INVT_Producto_Lotes has any row for the company, sucursal, lot, warehouse
    ''' and product key idproducto + "-" + empresa; product P1 of company X is looked up as "P1-X".
    ''' OH is not inspected, so a row with zero stock still counts. Query errors return False, which
    ''' callers treat as a new lot.
    ''' </summary>
    Function ValidaExistencia(empresa As String, sucursal As String, lote As String, idproducto As String, almacen As String) As Boolean

        Dim lbRegistro As Boolean = False
        Dim lsSQL As String = Nothing
        Dim loDB_MBA As New dbMBA_Class
        Dim lotblCONTROL As New DataSet

        Try

            Dim lsProducto As String = idproducto & "-" & empresa

            lsSQL = "SELECT OH"
            lsSQL &= " FROM INVT_Producto_Lotes"
            lsSQL &= " WHERE CORP = '" & empresa & "' "
            lsSQL &= "    and ORIGIN = '" & sucursal & "'"
            lsSQL &= "    and LOTE_ID = '" & lote & "'"
            lsSQL &= "    and PRODUCT_ID_CORP = '" & lsProducto & "'"
            lsSQL &= "    and WARE_CODE_CORP = '" & almacen & "'"

            lotblCONTROL = loDB_MBA.llenaDataset(lsSQL)

            If loDB_MBA.Err = False Then

                If lotblCONTROL.Tables.Count > 0 Then

                    If lotblCONTROL.Tables(0).Rows.Count > 0 Then

                        lbRegistro = True

                    End If

                End If

            End If

        Catch ex As Exception

        End Try

        Return lbRegistro

    End Function

    ''' <summary>
    ''' Claims a folio by inserting it with the movement ID and the server time. This row is what
    ''' makes ObtieneConsecutivoAjuste return a higher number afterwards. If the insert fails the
    ''' error is swallowed, and the same folio is handed out again.
    ''' </summary>
    Public Sub GuardaConsecutivo(Folio As Integer, IDDocto As String)

        Dim lsSQL As String = Nothing
        Dim loDB_SQL As New db_Class

        Try

            lsSQL = "Insert Into " & My.Settings.dbInterfazName & "..ConsecutivoAjustesMBA (Folio,IDDoctoMovtoInterno,Fecha)VALUES(" & Folio & ",'" & IDDocto & "',GetDate())"

            loDB_SQL.afectar(lsSQL)

        Catch ex As Exception

        End Try

    End Sub

    Public Sub GuardaRegistro(LONGINT_1 As Int64, Proceso As String, ByRef IDDocumento As String)

        Dim lsSQL As String = Nothing
        Dim loDB_SQL As New db_Class

        Try

            lsSQL = "Insert Into " & My.Settings.dbInterfazName & "..InterfazMBA (Fecha, LONGINT_1, Proceso, IDDocumento, IDEstadoInterfaz)VALUES(GetDate(), "
            lsSQL &= "@p0, @p1, @p2, 2)"

            loDB_SQL.afectar(lsSQL, LONGINT_1, Proceso, IDDocumento)

        Catch ex As Exception

            Msg("GuardaRegistro", False, "GuardaRegistro: ERROR: " & ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Maps the Origen row's Nota1 to a receipt type: "Nacional" gives 2, "Extranjero" gives 1,
    ''' anything else 0. A missing Origen row makes Rows(0) throw, and the swallowed exception also
    ''' yields 0.
    ''' </summary>
    Public Function ObtieneTipoIngreso(IDOrigen As String) As Integer

        Dim lonIDTipoIngreso As Integer = 0
        Dim loOrigen As New OrigenRequest.Origen
        Dim lotblOrigen As DataSet
        Dim loDB_SQL As New db_Class
        Dim lsSQL As String = Nothing

        Try

            lsSQL = "Select * From Origen Where IDOrigen = '" & IDOrigen & "'"

            lotblOrigen = loDB_SQL.llenaDataset(lsSQL)

            If loDB_SQL.Err = False Then

                loOrigen.IDOrigen = IDOrigen
                loOrigen.Nota1 = lotblOrigen.Tables(0).Rows(0)("Nota1").ToString

                If loOrigen.Nota1 = "Nacional" Then

                    lonIDTipoIngreso = 2

                End If

                If loOrigen.Nota1 = "Extranjero" Then

                    lonIDTipoIngreso = 1

                End If

            End If

        Catch ex As Exception

        End Try

        Return lonIDTipoIngreso

    End Function
    ''' <summary>
    ''' Returns True only when Producto.Nota1 is "ConLote". A null Nota1 is read as "SinLote", and
    ''' errors give False. In the picking export it decides whether the collected lot text is sent.
    ''' </summary>
    Function ValidaReportaLote(IDProducto As String) As Boolean

        Dim lsSQL As String = Nothing
        Dim loDB_SQL As New db_Class
        Dim lbRegistro As Boolean = False
        Dim lsReportoLote As String = Nothing

        Try

            lsSQL = "Select Isnull(Nota1, 'SinLote') 'Nota1' From Producto Where IDCompania = 101 and IDProducto = '" & IDProducto & "'"

            loDB_SQL.Seleccionar(lsSQL, lsReportoLote)

            If lsReportoLote = "ConLote" Then

                lbRegistro = True

            End If

        Catch ex As Exception

        End Try

        Return lbRegistro

    End Function
    ''' <summary>
    ''' Applies the same "ConLote" test as ValidaReportaLote, but through ObtieneDato with NOLOCK.
    ''' It decides whether lot text is built at all in the picking export, quality-change and
    ''' adjustment steps.
    ''' </summary>
    Function ValidaProductoLotes(IDProducto As String) As Boolean
        Dim lbRegistro As Boolean = False
        Dim lsSQL As String = Nothing
        Dim loDB_SQL As New db_Class
        Dim lsReportaLotes As String = Nothing

        Try

            lsSQL = "Select Nota1 From Producto(NOLOCK) Where IDProducto = '" & IDProducto & "' and IDCompania = 101"
            lsReportaLotes = loDB_SQL.ObtieneDato(lsSQL)

            If lsReportaLotes = "ConLote" Then
                lbRegistro = True
            End If

        Catch ex As Exception
        Finally
            loDB_SQL = Nothing
            GC.Collect()

        End Try

        Return lbRegistro
    End Function

    ''' <summary>
    ''' Reads the DetalleSalida line's Nota1 as the price, Nota2 as the tax and DocumentoAlternativo
    ''' as the discount ("0" when null). If no line matches, the PrecioProducto keeps its defaults.
    ''' If an exception occurs, price and tax are reset to 0 and the discount keeps whatever value
    ''' it had.
    ''' </summary>
    Public Function ObtienePrecio(IDDocumentoSalida As String, IDDetalleSalida As Integer) As PrecioProducto
        Dim loPrecioProducto As New PrecioProducto
        Dim loDB_SQL As New db_Class
        Dim lsSQL As String = Nothing

        Try

            lsSQL = "Select Top 1 * From DetalleSalida Where IDCompania = 101 and IDDocumentoSalida = '" & IDDocumentoSalida & "' and IDDetalleSalida = " & IDDetalleSalida

            Dim lotblPrecio As DataSet = loDB_SQL.llenaDataset(lsSQL)

            If lotblPrecio.Tables(0).Rows.Count > 0 Then
                loPrecioProducto.Precio = lotblPrecio.Tables(0).Rows(0)("Nota1")
                loPrecioProducto.Impuesto = lotblPrecio.Tables(0).Rows(0)("Nota2")
                loPrecioProducto.Descuento = IIf(lotblPrecio.Tables(0).Rows(0).IsNull("DocumentoAlternativo"), "0", lotblPrecio.Tables(0).Rows(0)("DocumentoAlternativo"))
            End If

        Catch ex As Exception
            loPrecioProducto.Precio = 0
            loPrecioProducto.Impuesto = 0
        End Try

        Return loPrecioProducto
    End Function

    ''' <summary>
    ''' Returns the document's Nota1 as the seller. The query maps null to "NA", and "NA" is then
    ''' turned into an empty string, so a stored "NA" also yields an empty string.
    ''' </summary>
    Public Function ObtieneVendedor(IDDocumentoSalida As String) As String
        Dim loDB_SQL As New db_Class
        Dim lsSQL As String = Nothing
        Dim lsVendedor As String = ""

        Try
            lsSQL = "Select isnull(nota1,'NA') From DocumentoSalida Where IDCompania = 101 and IDDocumentoSalida = '" & IDDocumentoSalida & "'"

            loDB_SQL.Seleccionar(lsSQL, lsVendedor)

            If lsVendedor = "NA" Then
                lsVendedor = ""
            End If
        Catch ex As Exception

        End Try
        Return lsVendedor
    End Function

    ''' <summary>
    ''' Returns the document's Nota2, or "NA" when it is null. The value starts as Nothing and keeps
    ''' it if Seleccionar does not assign it or throws.
    ''' </summary>
    Public Function ObtieneNota2(IDDocumentoSalida As String) As String
        Dim lsNota2 As String = Nothing
        Dim loDB_SQL As New db_Class
        Dim lsSQL As String = Nothing

        Try
            lsSQL = "Select IsNULL(Nota2, 'NA') From DocumentoSalida Where IDCompania = 101 and IDDocumentoSalida = '" & IDDocumentoSalida & "'"

            loDB_SQL.Seleccionar(lsSQL, lsNota2)
        Catch ex As Exception
        End Try

        Return lsNota2

    End Function

    ''' <summary>
    ''' Maps a quality state and the product's division to a sucursal and almacen through
    ''' ConversionCalidadMBA, limited to company and warehouse 101 and one fixed company code. The
    ''' first matching row is used. When there is no match or an error occurs, the returned
    ''' SucursalAlmacen keeps its default values.
    ''' </summary>
    Public Function ObtieneSucursalEstadoCalidad(IDEstadoCalidad As String, IDProducto As String) As SucursalAlmacen
        Dim lsSQL As String = Nothing
        Dim loDB_SQL As New db_Class
        Dim lotblSucursalEmpresaSale As DataSet
        Dim loSucursalEmpresa As New SucursalAlmacen

        Try
            lsSQL &= "Select * From " & My.Settings.dbInterfazName & "..ConversionCalidadMBA"
            lsSQL &= " Where IDEstadoCalidad = '" & IDEstadoCalidad & "' and IDCompania = 101 and IDBodega = 101 and Empresa = 'TELTATOR'"
            lsSQL &= " and IDDivisionProducto = (Select IDDivisionProducto From Producto Where IDProducto = '" & IDProducto & "' and IDCompania = 101)"

            lotblSucursalEmpresaSale = loDB_SQL.llenaDataset(lsSQL)

            If lotblSucursalEmpresaSale.Tables(0).Rows.Count > 0 Then
                loSucursalEmpresa.Sucursal = lotblSucursalEmpresaSale.Tables(0).Rows(0)("Sucursal").ToString
                loSucursalEmpresa.Almacen = lotblSucursalEmpresaSale.Tables(0).Rows(0)("Almacen").ToString
            End If
        Catch ex As Exception

        End Try

        Return loSucursalEmpresa

    End Function

    ''' <summary>
    ''' Performs the reverse lookup: returns the IDBodega of the first ConversionCalidadMBA row for
    ''' the sucursal and quality state, or 0 when none is loaded.
    ''' </summary>
    Public Function ObtieneSucursal(IDEstadoCalidad As String, Sucursal As String) As Integer
        Dim lsSQL As String = Nothing
        Dim loDB_SQL As New db_Class

        Dim lonIDBodega As Integer = 0

        Try
            lsSQL = "Select Top 1 IDBodega From " & My.Settings.dbInterfazName & "..ConversionCalidadMBA Where Sucursal = '" & Sucursal & "' and Empresa = 'TELTATOR' and IDEstadoCalidad = '" & IDEstadoCalidad & "'"

            loDB_SQL.carga(lsSQL, "IDBodega", lonIDBodega)
        Catch ex As Exception
        End Try

        Return lonIDBodega
    End Function

    ''' <summary>
    ''' Builds "yyyy-MM-dd HH:mm:ss: funcion: CORRECTO|ERROR: mensaje" and appends it to ListBox1.
    ''' tipo selects the CORRECTO or ERROR label. Any exception while logging is swallowed, so a
    ''' logging failure never interrupts a step.
    ''' </summary>
    Public Sub Msg(funcion As String, tipo As Boolean, mensaje As String)
        Try
            Dim lsMensajeFuncion As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & ": "

            lsMensajeFuncion = lsMensajeFuncion & funcion & ": "

            lsMensajeFuncion += IIf(tipo = True, "CORRECTO", "ERROR") & ": " & mensaje

            'Desde el BackgroundWorker, la lista se actualiza en el hilo de la ventana
            If ListBox1.InvokeRequired Then
                ' Invoke waits until the UI thread has added the item, so log lines from the
                ' worker appear in the order they were written.
                ListBox1.Invoke(New MethodInvoker(Sub() ListBox1.Items.Add(lsMensajeFuncion)))
            Else
                ListBox1.Items.Add(lsMensajeFuncion)
            End If
        Catch ex As Exception
        End Try

    End Sub

End Class
