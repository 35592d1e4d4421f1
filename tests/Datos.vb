<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests' own access to the stand-ins' SQLite file ($TORLATOR_DB): they write the rows that the
''' warehouse and the ERP would hold, and read back what Form1 wrote.
''' </summary>
Public Module Datos

    Private ReadOnly lbAbierta As Boolean = Abre()

    Private Function Abre() As Boolean
        Stubs.BaseSqlite.Abre(Environment.GetEnvironmentVariable("TORLATOR_DB"))
        ' The quality states D (PRI/01) and C (CUA/02) of product division 1
        Stubs.BaseSqlite.Ejecuta("Insert Into ConversionCalidadMBA Values (101, 101, 'TELTATOR', 'D', 1, 'PRI', '01'), (101, 101, 'TELTATOR', 'C', 1, 'CUA', '02')")
        Return True
    End Function

    ''' <summary>Runs sql with @p0, @p1... and gives the rows it changed.</summary>
    Public Function Ejecuta(sql As String, ParamArray valores() As Object) As Integer
        Return Stubs.BaseSqlite.Ejecuta(sql, valores)
    End Function

    ''' <summary>First column of the first row, or Nothing.</summary>
    Public Function Valor(sql As String, ParamArray valores() As Object) As Object
        Return Stubs.BaseSqlite.Valor(sql, valores)
    End Function

    ''' <summary>A pending SIST_API row from the ERP; gives its LONGINT_1.</summary>
    Public Function PendienteERP(codigo As String, texto2 As String, Optional texto3 As String = Nothing) As Long
        Ejecuta("Insert Into SIST_API (CODE_s, GROUP_CATEGORY_s, INTEGER_1, TEXTO2_x, TEXTO3_x, Local_origen, Local_destino) Values (@p0, 'APIOT', 1, @p1, @p2, 'PRI', 'PRI')",
                codigo, texto2, texto3)
        Return Valor("Select last_insert_rowid()")
    End Function

    Public Sub Producto(idProducto As String, nota1 As String, Optional nota2 As String = "Regular")
        Ejecuta("Insert Into Producto (IDProducto, IDCompania, Nombre, IDDivisionProducto, Nota1, Nota2) Values (@p0, 101, @p0, 1, @p1, @p2)", idProducto, nota1, nota2)
    End Sub

    ''' <summary>A row of TransConjunto or HistTransConjunto of company and warehouse 101.</summary>
    Public Sub Conjunto(tabla As String, idConjunto As String, tipo As Integer, idProducto As String, lote As String, cantidad As Double,
                        Optional calidad As String = "D", Optional idIngreso As String = Nothing, Optional idRecepcion As String = Nothing,
                        Optional idSalida As String = Nothing, Optional idDetalleSalida As Object = Nothing, Optional idMovimiento As String = Nothing,
                        Optional estado As Object = Nothing)
        Ejecuta("Insert Into " & tabla & " (IDCompania, IDBodega, IDConjunto, IDTipoTransaccion, IDProducto, LoteProveedor, Cantidad, IDEstadoCalidad, IDDocumentoIngreso, " &
                "IDRecepcionTransporte, IDDocumentoSalida, IDDetalleSalida, IDDocumentoMovimientoInterno, FechaHora, IDEstadoInterfaz) " &
                "Values (101, 101, @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, '2026-12-15 10:30:00', @p11)",
                idConjunto, tipo, idProducto, lote, cantidad, calidad, idIngreso, idRecepcion, idSalida, idDetalleSalida, idMovimiento, estado)
    End Sub

    Public Function Lineas(loForma As Form1) As List(Of String)
        Return CType(loForma.Controls("ListBox1"), ListBox).Items.Cast(Of String)().ToList()
    End Function

End Module
