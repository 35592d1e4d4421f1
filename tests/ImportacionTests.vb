''' <summary>Product, receipt and customer-order import: SIST_API rows from the ERP to the WMS import API.</summary>
Public Class ImportacionTests

    ''' <summary>
    ''' Invokes a Form1 routine by name through reflection, including non-public ones. A misspelt
    ''' name makes GetMethod return Nothing, so Invoke then throws. An exception inside the routine
    ''' arrives wrapped in TargetInvocationException.
    ''' </summary>
    Private Shared Sub Corre(loForma As Form1, rutina As String)
        GetType(Form1).GetMethod(rutina, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).Invoke(loForma, Nothing)
    End Sub

    <Fact>
    Public Sub ObtieneProductos_ImportaLosProductosYMarcaSusFilas()
        ' The last field is a flag and the fourth a type. The expected notes show flag 1 giving
        ' ConLote and 0 giving SinLote, while INV gives Regular and SER gives Servicio.
        Dim lonFila1 As Long = PendienteERP("116", "IMP1|Con lote|x|INV|||||||||||1")
        Dim lonFila2 As Long = PendienteERP("116", "IMP2|Servicio|x|SER|||||||||||0")

        Using loForma As New Form1
            Corre(loForma, "ObtieneProductos")

            Assert.Equal("ConLote|Regular", Valor("Select Nota1 || '|' || Nota2 From Producto Where IDProducto = 'IMP1'"))
            Assert.Equal("SinLote|Servicio", Valor("Select Nota1 || '|' || Nota2 From Producto Where IDProducto = 'IMP2'"))
            ' PendienteERP inserts both rows with INTEGER_1 at 1, so a sum of 0 proves that both
            ' rows were marked done.
            Assert.Equal(0L, Valor("Select Sum(INTEGER_1) From SIST_API Where LONGINT_1 In (@p0, @p1)", lonFila1, lonFila2))
            Assert.Contains(Lineas(loForma), Function(l) l.EndsWith("ObtieneProductos: CORRECTO: ProductoImportacion: CORRECTO: IMP2"))
        End Using
    End Sub

    <Fact>
    Public Sub ObtieneProductos_ProductoRechazado_QuedaEn3ConElMotivo()
        ' Seeding IMP3 beforehand makes the import reject it as a duplicate. The row goes to 3,
        ' and the rejection reason is appended to the log line.
        Producto("IMP3", "SinLote")
        Dim lonFila As Long = PendienteERP("116", "IMP3|Repetido|x|INV|||||||||||0")

        Using loForma As New Form1
            Corre(loForma, "ObtieneProductos")

            Assert.Equal(3L, Valor("Select INTEGER_1 From SIST_API Where LONGINT_1 = @p0", lonFila))
            Assert.Contains(Lineas(loForma), Function(l) l.EndsWith("ObtieneProductos: ERROR: ProductoImportacion: ERROR: IMP3: IDProducto IMP3 ya existe"))
        End Using
    End Sub

    <Fact>
    Public Sub ObtieneIngresos_ImportaElDocumento_YElRepetidoQuedaEn3ConRegistro()
        ' The apostrophe in ING'1 checks that the id survives quoting on the way in. The SQL
        ' lookups below double it as ING''1.
        Dim lsTexto2 As String = "PROV1|ING'1|x|x|x|ALM1"
        ' Each line takes eight fields, with the product first and the quantity third. So the
        ' sixteen fields become two DetalleIngreso rows, IMP1 with 10 and IMP2 with 4.
        Dim lsTexto3 As String = "IMP1|x|10|x|x|x|x|x|IMP2|x|4|x|x|x|x|x"
        Dim lonFila As Long = PendienteERP("118", lsTexto2, lsTexto3)

        Using loForma As New Form1
            loForma.ObtieneIngresos()
            Assert.Equal(0L, Valor("Select INTEGER_1 From SIST_API Where LONGINT_1 = @p0", lonFila))
            Assert.Equal("PROV1|ALM1|1", Valor("Select IDOrigen || '|' || Nota2 || '|' || IDTipoIngreso From DocumentoIngreso Where IDDocumentoIngreso = 'ING''1'"))
            Assert.Equal("IMP1 10.0,IMP2 4.0", Valor("Select group_concat(IDProducto || ' ' || CantidadPedida) From DetalleIngreso Where IDDocumentoIngreso = 'ING''1'"))

            ' Sending the same texts again must not duplicate the document. The new row goes to 3,
            ' and InterfazMBA records the process and document against its LONGINT_1.
            Dim lonRepetida As Long = PendienteERP("118", lsTexto2, lsTexto3)
            loForma.ObtieneIngresos()
            Assert.Equal(3L, Valor("Select INTEGER_1 From SIST_API Where LONGINT_1 = @p0", lonRepetida))
            Assert.Equal("IngresoImportacion", Valor("Select Proceso From InterfazMBA Where LONGINT_1 = @p0 and IDDocumento = 'ING''1'", lonRepetida))
            Assert.Contains(Lineas(loForma), Function(l) l.EndsWith("ObtieneIngresos: ERROR: DocumentoIngresoImportacion: ERROR: ING'1: IDDocumentoIngreso ING'1 ya existe"))
        End Using
    End Sub

    <Fact>
    Public Sub ObtienePedidoCliente_ImportaPrecioImpuestoYDescuento_YElRepetidoQuedaEn3()
        ' The fifth field becomes Nota1, while the last two land swapped: N3 goes to Nota3 and N2
        ' to Nota2.
        Dim lsTexto2 As String = "PED1|CLI1|x|x|VEND1|N3|N2"
        ' Each line takes six fields: order, product, quantity, price, discount and tax. They are
        ' stored as Nota1 price, Nota2 tax and DocumentoAlternativo discount, so 100.5, 2.5, 16
        ' reads back as 100.5 16 2.5.
        Dim lsTexto3 As String = "PED1|IMP1|3|100.5|2.5|16|PED1|IMP2|1|50|0|16"
        Dim lonFila As Long = PendienteERP("101", lsTexto2, lsTexto3)

        Using loForma As New Form1
            loForma.ObtienePedidoCliente()
            Assert.Equal(0L, Valor("Select INTEGER_1 From SIST_API Where LONGINT_1 = @p0", lonFila))
            ' Code 101 rows become IDTipoSalida 51, the type that ExportaSurtidoPedidoCliente(51)
            ' picks up for export.
            Assert.Equal("51|CLI1|VEND1|N2|N3", Valor("Select IDTipoSalida || '|' || IDDestino || '|' || Nota1 || '|' || Nota2 || '|' || Nota3 From DocumentoSalida Where IDDocumentoSalida = 'PED1'"))
            Assert.Equal("IMP1 3.0 100.5 16 2.5,IMP2 1.0 50 16 0",
                         Valor("Select group_concat(IDProducto || ' ' || CantidadRequerida || ' ' || Nota1 || ' ' || Nota2 || ' ' || DocumentoAlternativo) From DetalleSalida Where IDDocumentoSalida = 'PED1'"))

            Dim lonRepetida As Long = PendienteERP("101", lsTexto2, lsTexto3)
            loForma.ObtienePedidoCliente()
            Assert.Equal(3L, Valor("Select INTEGER_1 From SIST_API Where LONGINT_1 = @p0", lonRepetida))
            Assert.Equal("SalidaImportacion", Valor("Select Proceso From InterfazMBA Where LONGINT_1 = @p0", lonRepetida))
        End Using
    End Sub

End Class
