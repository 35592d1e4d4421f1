''' <summary>Quality-state changes and inventory adjustments: TransConjunto movements to SIST_API code 12.</summary>
Public Class InventarioTests

    ''' <summary>Plays the ERP: answers the '-' row of the movement once it appears.</summary>
    Private Shared Function ResponderComoERP(idMovimiento As String, respuesta As String) As Threading.Tasks.Task
        ' Runs on a pool thread while ReportaCambioCalidad, on the test thread, waits for an
        ' answer. It polls every 100 ms, up to 150 tries (about 15 seconds), for this movement's
        ' code 12 row that holds the '-' part. If no such row ever appears, the task ends quietly
        ' and the asserts fail instead.
        Return Threading.Tasks.Task.Run(Sub()
                                            For lonIntento As Integer = 1 To 150
                                                ' Requiring an empty TEXTO5_x answers each '-' row
                                                ' only once, so a later responder for the same
                                                ' movement reaches the new row. IDConsulta_s must
                                                ' start with S, the movement id and a dash.
                                                If Ejecuta("Update SIST_API Set TEXTO5_x = @p0, Resultado_Respuesta = 'RES1' Where CODE_s = '12' and IDConsulta_s Like @p1 and TEXTO3_x Like '%|-|%' and TEXTO5_x = ''",
                                                           respuesta, "S" & idMovimiento & "-%") > 0 Then Exit For
                                                Threading.Thread.Sleep(100)
                                            Next
                                        End Sub)
    End Function

    ''' <summary>
    ''' Writes the two movements of one quality change on the same set, both pending at 1: type 15
    ''' at quality D and type 14 at quality C. The qualities map through the seeded conversion rows.
    ''' </summary>
    Private Shared Sub CambioCalidad(idMovimiento As String, idProducto As String)
        Producto(idProducto, "ConLote")
        Conjunto("TransConjunto", "CC-" & idMovimiento, 15, idProducto, "LC1", 2, "D", idMovimiento:=idMovimiento, estado:=1)
        Conjunto("TransConjunto", "CC-" & idMovimiento, 14, idProducto, "LC1", 2, "C", idMovimiento:=idMovimiento, estado:=1)
    End Sub

    <Fact>
    Public Sub ReportaCambioCalidad_AceptadoPorElERP_EnviaLaEntradaConSuLote_YDespuesElOtroConjunto()
        CambioCalidad("DMC1", "CALA")
        ' A second set under the same movement document shows that one run handles just one set
        ' per document.
        Conjunto("TransConjunto", "CC2-DMC1", 15, "CALA", "LC2", 1, "D", idMovimiento:="DMC1", estado:=1)
        Conjunto("TransConjunto", "CC2-DMC1", 14, "CALA", "LC2", 1, "C", idMovimiento:="DMC1", estado:=1)
        ' The responder must start before the call, because the answer is awaited inside
        ' ReportaCambioCalidad.
        Dim loERP = ResponderComoERP("DMC1", "SUCCESSFUL")

        Using loForma As New Form1
            loForma.ReportaCambioCalidad()
            loERP.Wait()

            ' The '-' row carries the lot with its quantity, LC1;2, and then the sign between
            ' pipes.
            Assert.StartsWith("CALA||LC1;2;N/U;2|-||2|", Valor("Select TEXTO3_x From SIST_API Where IDConsulta_s Like 'SDMC1-%' and TEXTO3_x Like '%|-|%'"))
            Dim lsEntrada As String = Valor("Select TEXTO2_x || '#' || TEXTO3_x From SIST_API Where IDConsulta_s Like 'SDMC1-%' and TEXTO3_x Like '%|+|%'")
            ' The '+' row, written only after the reply, carries RES1 copied from
            ' Resultado_Respuesta, plus CUA and 02 of quality C.
            Assert.Contains("|SALIDA OTROS|CUA|PRI|SOT||50010010001|||0|;TELTATOR;;;;;;;|TI|02|RES1|||15/12/26|", lsEntrada)
            Assert.Contains("#CALA||LC1;;N/U;2;15/12/26;15/12/26;00/00/00;;;;;;DISPO;;;;;|+||2|", lsEntrada)
            Assert.Equal("2,2", Valor("Select group_concat(IDEstadoInterfaz) From TransConjunto Where IDConjunto = 'CC-DMC1'"))
            Assert.Contains(Lineas(loForma), Function(l) l.EndsWith("ReportaCambioCalidad: CORRECTO: MBA ha aceptado el cambio de calidad del conjunto CC-DMC1: SUCCESSFUL"))

            ' The other set of the same movement document waits for the next cycle
            Assert.Equal("1,1", Valor("Select group_concat(IDEstadoInterfaz) From TransConjunto Where IDConjunto = 'CC2-DMC1'"))
            ' A fresh responder is needed because the first one stopped after its single update.
            loERP = ResponderComoERP("DMC1", "SUCCESSFUL")
            loForma.ReportaCambioCalidad()
            loERP.Wait()

            Assert.Equal("2,2", Valor("Select group_concat(IDEstadoInterfaz) From TransConjunto Where IDConjunto = 'CC2-DMC1'"))
            Assert.Contains(Lineas(loForma), Function(l) l.EndsWith("MBA ha aceptado el cambio de calidad del conjunto CC2-DMC1: SUCCESSFUL"))
        End Using
    End Sub

    <Fact>
    Public Sub ReportaCambioCalidad_RechazadoPorElERP_QuedaEn3()
        CambioCalidad("DMC2", "CALB")
        Dim loERP = ResponderComoERP("DMC2", "RECHAZADO")

        Using loForma As New Form1
            loForma.ReportaCambioCalidad()
            loERP.Wait()

            ' On a rejection no '+' row is written, and both movements go to 3.
            Assert.Null(Valor("Select 1 From SIST_API Where IDConsulta_s Like 'SDMC2-%' and TEXTO3_x Like '%|+|%'"))
            Assert.Equal("3,3", Valor("Select group_concat(IDEstadoInterfaz) From TransConjunto Where IDDocumentoMovimientoInterno = 'DMC2'"))
            Assert.Contains(Lineas(loForma), Function(l) l.EndsWith("MBA ha rechazado el cambio de calidad del conjunto CC-DMC2: RECHAZADO"))
        End Using
    End Sub

    ''' <summary>
    ''' Adds a motive with the next id (Max + 1, or 1 on an empty table) and a movement document
    ''' that points at it through Max. Each call therefore links its own motive only while tests run
    ''' one at a time, as the assembly setting enforces.
    ''' </summary>
    Private Shared Sub Ajuste(idMovimiento As String, tipo As Integer, motivo As String)
        Ejecuta("Insert Into MotivoAjuste Values ((Select IfNull(Max(IDMotivoAjuste), 0) + 1 From MotivoAjuste), @p0)", motivo)
        Ejecuta("Insert Into DocumentoMovimientoInterno Values (@p0, 101, 101, (Select Max(IDMotivoAjuste) From MotivoAjuste))", idMovimiento)
        Conjunto("TransConjunto", "CA-" & idMovimiento, tipo, "AJUA", "L" & idMovimiento, 5, idMovimiento:=idMovimiento, estado:=1)
    End Sub

    <Fact>
    Public Sub AjustesInventario_EntradaYSalida_EnvianMotivoYLote()
        Producto("AJUA", "ConLote")
        ' The motive holds a code before the dash and a description after it, and both parts
        ' appear separately in TEXTO2_x.
        Ajuste("DMA9", 9, "EAJ-ENTRADA POR AJUSTE")
        Ajuste("DMA10", 10, "SAJ-SALIDA POR AJUSTE")

        Using loForma As New Form1
            loForma.AjustesInventario(9)
            loForma.AjustesInventario(10)

            Assert.Contains("|01|ENTRADA POR AJUSTE|PRI|PRI|EAJ||", Valor("Select TEXTO2_x From SIST_API Where IDConsulta_s = 'DMA9'"))
            ' Type 9 is sent as an entry with sign + and the full lot block, with no quantity
            ' after LDMA9.
            Assert.Equal("AJUA||LDMA9;;N/U;5;15/12/26;15/12/26;00/00/00;;;;;;DISPO;;;;;|+||5|0|0|;TELTATOR;;;;;;;|5|5|0|0|0|0|0|0|0", Valor("Select TEXTO3_x From SIST_API Where IDConsulta_s = 'DMA9'"))
            Assert.Contains("|01|SALIDA POR AJUSTE|PRI|PRI|SAJ||", Valor("Select TEXTO2_x From SIST_API Where IDConsulta_s = 'DMA10'"))
            ' Type 10 is sent as an exit with sign -, and its lot is followed by the quantity 5,
            ' like the '-' half of a quality change.
            Assert.Equal("AJUA||LDMA10;5;N/U;5|-||5|0|0|;TELTATOR;;;;;;;|5|5|0|0|0|0|0|0|0", Valor("Select TEXTO3_x From SIST_API Where IDConsulta_s = 'DMA10'"))
            Assert.Equal("TELTATOR,TELTATOR", Valor("Select group_concat(CORP_s) From SIST_API Where IDConsulta_s In ('DMA9', 'DMA10')"))
            Assert.Equal("2,2", Valor("Select group_concat(IDEstadoInterfaz) From TransConjunto Where IDDocumentoMovimientoInterno In ('DMA9', 'DMA10')"))
            Assert.Contains(Lineas(loForma), Function(l) l.EndsWith("AjustesInventario: CORRECTO: AjusteInventario: CA-DMA10"))
        End Using
    End Sub

    <Fact>
    Public Sub AjustesInventario_MotivoSinGuion_QuedaEn4()
        ' A motive with no dash is refused: the movement goes to 4, and no SIST_API row is
        ' written.
        Ajuste("DMA8", 8, "SIN GUION")

        Using loForma As New Form1
            loForma.AjustesInventario(8)

            Assert.Equal(4L, Valor("Select IDEstadoInterfaz From TransConjunto Where IDDocumentoMovimientoInterno = 'DMA8'"))
            Assert.Null(Valor("Select 1 From SIST_API Where IDConsulta_s = 'DMA8'"))
        End Using
    End Sub

End Class
