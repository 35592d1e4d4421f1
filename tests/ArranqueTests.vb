''' <summary>
''' Checks that Form1, started through Application.Run with no routine called by the test, imports a
''' pending product row by itself. A 100 ms timer closes the form once the list box holds a line and
''' BackgroundWorker1 is idle, or after 60 seconds. The log line and the cleared INTEGER_1 are then
''' checked.
''' </summary>
Public Class ArranqueTests

    <Fact>
    Public Sub ElCicloDelTemporizador_ImportaElProductoPendiente()
        Dim lonFila As Long = PendienteERP("116", "ARR1|Arranque|x|INV|||||||||||0")
        Dim loForma As New Form1
        Dim loTrabajo = CType(GetType(Form1).GetProperty("BackgroundWorker1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(loForma), ComponentModel.BackgroundWorker)
        Dim loLimite As Date = Date.Now.AddSeconds(60)
        Dim loVigia As New Timer With {.Interval = 100, .Enabled = True}
        Dim lsLineas As List(Of String) = Nothing

        AddHandler loVigia.Tick, Sub()
                                     lsLineas = Lineas(loForma)
                                     ' Waiting for IsBusy to drop as well lets the worker finish
                                     ' its database writes before the asserts read them.
                                     If (lsLineas.Count > 0 AndAlso Not loTrabajo.IsBusy) OrElse Date.Now > loLimite Then loForma.Close()
                                 End Sub
        Application.Run(loForma)
        loVigia.Dispose()

        Assert.Contains(lsLineas, Function(l) l.EndsWith("ObtieneProductos: CORRECTO: ProductoImportacion: CORRECTO: ARR1"))
        Assert.Equal(0L, Valor("Select INTEGER_1 From SIST_API Where LONGINT_1 = @p0", lonFila))
    End Sub

End Class
