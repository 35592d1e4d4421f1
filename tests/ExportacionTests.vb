''' <summary>Receipt and shipment export: WMS interface tables to SIST_API codes 20 and 22.</summary>
Public Class ExportacionTests

    ''' <summary>
    ''' Seeds the three export-interface rows of one receipt, each ending in 1. The transport
    ''' receipt id is the document id with RT- in front, and Conjunto calls must use that same id to
    ''' be picked up.
    ''' </summary>
    Private Shared Sub Recepcion(idIngreso As String, tipoIngreso As Integer)
        Ejecuta("Insert Into DocumentoIngresoExportacion Values (101, @p0, 'RT-' || @p0, @p1, '2026-12-15 10:00:00', 1)", idIngreso, tipoIngreso)
        Ejecuta("Insert Into DetalleIngresoExportacion Values (101, @p0, 'RT-' || @p0, 1)", idIngreso)
        Ejecuta("Insert Into DetalleRecepcionExportacion Values (101, @p0, 'RT-' || @p0, 1)", idIngreso)
    End Sub

    ''' <summary>
    ''' Joins the three rows' IDEstadoInterfaz into one string, so '222' means all three were set to
    ''' 2 and '444' all to 4. A missing row makes the whole concatenation NULL, because SQLite's ||
    ''' gives NULL on any NULL operand.
    ''' </summary>
    Private Shared Function EstadoRecepcion(idIngreso As String) As String
        Return Valor("Select (Select IDEstadoInterfaz From DocumentoIngresoExportacion Where IDDocumentoIngreso = @p0) || (Select IDEstadoInterfaz From DetalleIngresoExportacion Where IDDocumentoIngreso = @p0) || " &
                     "(Select IDEstadoInterfaz From DetalleRecepcionExportacion Where IDDocumentoIngreso = @p0)", idIngreso)
    End Function

    <Fact>
    Public Sub IngresoExportacion_EnviaLaRecepcionConSusLineasYPedimento()
        Ejecuta("Insert Into DocumentoIngreso (IDDocumentoIngreso, IDCompania, IDTipoIngreso, IDOrigen, Nota2) Values ('EXP1', 101, 1, 'PROV9', 'ALM9')")
        Recepcion("EXP1", 1)
        ' One set is in TransConjunto and one in HistTransConjunto. The quantity 10 expected in
        ' TEXTO3_x is 6 + 4, so both tables are summed for lot LA.
        Conjunto("TransConjunto", "EC1", 2, "EXPA", "LA", 6, idIngreso:="EXP1", idRecepcion:="RT-EXP1")
        Conjunto("HistTransConjunto", "EC2", 2, "EXPA", "LA", 4, idIngreso:="EXP1", idRecepcion:="RT-EXP1")

        Using loForma As New Form1
            loForma.IngresoExportacion(1)

            ' The pipe-separated header carries the document, IDOrigen PROV9, the FechaHora
            ' written by Conjunto in day/month/two-digit-year form, PRI, Nota2 ALM9, and a text
            ' built from the document id.
            Assert.Equal("EXP1|PROV9|15/12/26|PRI|ALM9|RECEPCION EXP1||||||||||", Valor("Select TEXTO2_x From SIST_API Where CODE_s = '20' and NumDoc_s = 'EXP1'"))
            Assert.Equal("EXPA|10||LA;;N/U;10|22  81  3865  9001441;20221220;;;|DISPO;;|", Valor("Select TEXTO3_x From SIST_API Where CODE_s = '20' and NumDoc_s = 'EXP1'"))
            Assert.Equal("222", EstadoRecepcion("EXP1"))
            Assert.Contains(Lineas(loForma), Function(l) l.Contains("IngresoExportacion: CORRECTO: CORRECTO: IngresoExportacion: IDDocumentoIngreso: EXP1"))
        End Using
    End Sub

    <Fact>
    Public Sub IngresoExportacion_SinMovimientos_QuedaEn4()
        ' No Conjunto rows reference EXP2, so the receipt has nothing to send.
        Recepcion("EXP2", 2)

        Using loForma As New Form1
            loForma.IngresoExportacion(2)

            ' An empty receipt sends all three rows to 4, which keeps them apart from the 2 of a
            ' receipt that was sent.
            Assert.Equal("444", EstadoRecepcion("EXP2"))
            Assert.Contains(Lineas(loForma), Function(l) l.EndsWith("IDDocumentoIngreso: EXP2 - IDRecepcionTransporte: RT-EXP2: NO HAY DETALLES DE RECEPCION"))
        End Using
    End Sub

    <Fact>
    Public Sub ExportaSurtidoPedidoCliente_EsperaTodosLosMovimientos_YEnviaPrecioImpuestoDescuentoYLote()
        Producto("SURA", "ConLote")
        Producto("SURB", "SinLote", "Servicio")
        ' Nota1 VEND9 is sent as the seller and Nota2 follows it in TEXTO2_x. This is the same
        ' slot layout that ObtienePedidoCliente fills on import.
        Ejecuta("Insert Into DocumentoSalida (IDDocumentoSalida, IDCompania, IDTipoSalida, IDDestino, Nota1, Nota2, Nota3) Values ('SUR1', 101, 51, 'CLI9', 'VEND9', 'N2', 'N3')")
        Ejecuta("Insert Into DetalleSalida Values ('SUR1', 1, 101, 101, 'SURA', 3, 3, 'EMB1', '100.5', '16', '2.5'), ('SUR1', 2, 101, 101, 'SURB', 1, 1, 'EMB1', '50', '16', NULL)")
        Ejecuta("Insert Into HistRegistroSurtido Values (101, 'EMB1', 'SUR1', 'SC1', 'ETQ1', 7), (101, 'EMB1', 'SUR1', 'SC2', 'ETQ1', 7)")
        Ejecuta("Insert Into DetalleSurtidoExportacion Values (101, 'SUR1', 'EMB1', '2026-12-15 11:00:00', 1)")
        Ejecuta("Insert Into DocumentoSalidaExportacion Values (101, 'SUR1', 1)")
        Ejecuta("Insert Into DetalleSalidaExportacion Values (101, 'SUR1', 'EMB1', 1)")
        Conjunto("HistTransConjunto", "SC1", 7, "SURA", "LS1", 3, idSalida:="SUR1", idDetalleSalida:=1)

        Using loForma As New Form1
            loForma.ExportaSurtidoPedidoCliente(51)
            Assert.Contains(Lineas(loForma), Function(l) l.EndsWith("IDDocumentoSalida: SUR1 - IDEmbarque: : El embarque aún no está listo para ser exportado."))
            Assert.Null(Valor("Select 1 From SIST_API Where CODE_s = '22' and NumDoc_s = 'SUR1'"))

            Conjunto("HistTransConjunto", "SC2", 7, "SURB", Nothing, 1, idSalida:="SUR1", idDetalleSalida:=2)
            loForma.ExportaSurtidoPedidoCliente(51)

            Assert.Equal("SUR1|CLI9|15/12/26|15/12/26||VEND9|PS||N2||PRI|||||||||PEDIDO SUR1|SUR1", Valor("Select TEXTO2_x From SIST_API Where CODE_s = '22' and NumDoc_s = 'SUR1'"))
            Assert.Equal("SUR1|SURA|3|100.5||16||||||||||||||||||||||||||||2.5|LS1;3;N/U;3||SUR1|SURB|1|50||16||||||||||||||||||||||||||||0||",
                         Valor("Select TEXTO3_x From SIST_API Where CODE_s = '22' and NumDoc_s = 'SUR1'"))
            Assert.Equal(2L, Valor("Select IDEstadoInterfaz From DetalleSurtidoExportacion Where IDDocumentoSalida = 'SUR1'"))
        End Using
    End Sub

End Class
