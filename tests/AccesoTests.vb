''' <summary>The database and API access that every job rests on, on their error paths.</summary>
Public Class AccesoTests

    <Fact>
    Public Sub db_Class_SentenciaFallida_MarcaErrYDaUnDataSetSinTablas()
        ' A failing statement still yields a DataSet, just one with no tables, so callers tell a
        ' failure from an empty answer by Err and not by the result.
        Dim loDB As New db_Class

        Dim loDatos As DataSet = loDB.llenaDataset("Select * From TablaInexistente")

        Assert.Equal(0, loDatos.Tables.Count)
        Assert.True(loDB.Err)
        Assert.Contains("no such table: TablaInexistente", loDB.ErrString)

        ' No rows also sets Err for carga, and the ByRef target keeps its earlier value, which
        ' this sentinel text makes visible.
        Dim lsValor As String = "sin cambio"
        loDB.carga("Select Pedimento From DocumentoIngresoPedimento Where IDDocumentoIngreso = 'NINGUNO'", "Pedimento", lsValor)
        Assert.True(loDB.Err)
        Assert.Equal("sin cambio", lsValor)

        ' A successful call clears Err again, so the flag speaks only for the latest call.
        loDB.carga("Select 'P1' 'Pedimento'", "Pedimento", lsValor)
        Assert.False(loDB.Err)
        Assert.Equal("P1", lsValor)
    End Sub

    <Fact>
    Public Sub ServicioRest_ApiCaida_MarcaErr()
        ' Nothing normally listens on loopback port 1, so the request fails at the connection and
        ' not with an HTTP reply.
        Dim loServicio As New ServicioRest With {.URLServicio = "http://127.0.0.1:1/api/ProductoImportacion", .JsonRequest = "{}"}

        loServicio.Execute()

        Assert.True(loServicio.Err)
        Assert.False(String.IsNullOrEmpty(loServicio.ErrString))
        Assert.Null(loServicio.JsonResponse)
    End Sub

End Class
