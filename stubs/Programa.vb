' Stand-ins for what TORLATOR reaches and this machine lacks: SQL Server (ServidorTds over the SQLite
' file of BaseSqlite) and the WMS JSON import API (ApiImportacion). Not part of TORLATOR itself.
' Usage: mono TORLATOR.Stubs.exe <archivo.db> <token> [puertoSql=14330] [urlApi=http://127.0.0.1:8090/api/]
Public Module Programa

    Public Sub Main(args As String())
        Dim lsArchivo As String = args(0)
        Dim lsToken As String = args(1)
        Dim lonPuerto As Integer = If(args.Length > 2, CInt(args(2)), 14330)
        Dim lsUrlApi As String = If(args.Length > 3, args(3), "http://127.0.0.1:8090/api/")

        BaseSqlite.Crea(lsArchivo, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql"))
        ServidorTds.Inicia(lonPuerto)
        ApiImportacion.Inicia(lsUrlApi, lsToken)

        Console.WriteLine("Stand-ins listos: SQL en 127.0.0.1:" & lonPuerto & ", API en " & lsUrlApi)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
