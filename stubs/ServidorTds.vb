' Stand-in for SQL Server's network side: a TDS listener on 127.0.0.1 that answers Mono's SqlClient
' (pre-login, login, SQL batches, sp_executesql with parameters) and runs each batch, rewritten by
' TraductorSql, on the SQLite file of BaseSqlite. Each statement goes back as a result set, a row count or an error.
Public Module ServidorTds

    Private ReadOnly loPrelogin() As Byte = {&H0, &H0, &H1A, &H0, &H6, &H1, &H0, &H20, &H0, &H1, &H2, &H0, &H21, &H0, &H1,
                                              &H3, &H0, &H22, &H0, &H0, &H4, &H0, &H22, &H0, &H1, &HFF,
                                              &HF, &H0, &H7, &HD0, &H0, &H0, &H2, &H0, &H0}
    Private Const TipoEntero As Byte = &H26, TipoFlotante As Byte = &H6D, TipoTexto As Byte = &HE7
    Private ReadOnly loIntercalacion() As Byte = {9, 4, &HD0, 0, &H34}

    Public Sub Inicia(puerto As Integer)
        Dim loEscucha As New TcpListener(IPAddress.Loopback, puerto)
        loEscucha.Start()

        Dim loHilo As New Threading.Thread(Sub()
                                               Do
                                                   Dim loCliente As New Threading.Thread(AddressOf Atiende)
                                                   loCliente.IsBackground = True
                                                   loCliente.Start(loEscucha.AcceptTcpClient())
                                               Loop
                                           End Sub)
        loHilo.IsBackground = True
        loHilo.Start()
    End Sub

    Private Sub Atiende(loObjeto As Object)
        Dim lonTamano As Integer = 4096

        Using loCliente As TcpClient = loObjeto, loFlujo As NetworkStream = loCliente.GetStream()
            Try
                Do
                    Dim lonTipo As Byte
                    Dim loMensaje() As Byte = LeeMensaje(loFlujo, lonTipo)
                    If loMensaje Is Nothing Then Exit Do

                    ' Message types other than these four are read but get no reply, whereas SQL
                    ' Server answers, for instance, an attention (cancel) request.
                    Select Case lonTipo
                        Case &H12
                            ' Each pre-login gets this one fixed reply, whatever the client
                            ' offers, unlike SQL Server, whose reply follows the client's options
                            ' and its own settings.
                            Envia(loFlujo, lonTamano, loPrelogin)
                        Case &H10
                            ' The login is accepted without checking user or password, where SQL
                            ' Server authenticates and may refuse it.
                            Envia(loFlujo, lonTamano, RespuestaLogin(loMensaje))
                            ' The client's requested packet size is used unchecked; SQL Server
                            ' keeps it within its limits.
                            lonTamano = BitConverter.ToInt32(loMensaje, 8)
                        Case &H1
                            Dim lonEncabezados As Integer = BitConverter.ToInt32(loMensaje, 0)
                            Envia(loFlujo, lonTamano, EjecutaLote(Encoding.Unicode.GetString(loMensaje, lonEncabezados, loMensaje.Length - lonEncabezados), New Dictionary(Of String, Object)))
                        Case &H3
                            Envia(loFlujo, lonTamano, EjecutaRpc(loMensaje))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>One TDS message, its packets put together; Nothing once the client has closed.</summary>
    Private Function LeeMensaje(loFlujo As Stream, ByRef tipo As Byte) As Byte()
        Dim loDatos As New MemoryStream
        Dim loCabecera(7) As Byte

        Do
            If Not Lee(loFlujo, loCabecera) Then Return Nothing
            tipo = loCabecera(0)
            Dim loCuerpo(loCabecera(2) * 256 + loCabecera(3) - 9) As Byte
            If Not Lee(loFlujo, loCuerpo) Then Return Nothing
            loDatos.Write(loCuerpo, 0, loCuerpo.Length)
        Loop Until (loCabecera(1) And 1) = 1

        Return loDatos.ToArray()
    End Function

    Private Function Lee(loFlujo As Stream, loBuffer() As Byte) As Boolean
        Dim lonLeidos As Integer = 0
        While lonLeidos < loBuffer.Length
            Dim lonBytes As Integer = loFlujo.Read(loBuffer, lonLeidos, loBuffer.Length - lonLeidos)
            If lonBytes = 0 Then Return False
            lonLeidos += lonBytes
        End While
        Return True
    End Function

    ''' <summary>Sends a reply (type 4) in packets of the agreed size; the last one has status 1.</summary>
    Private Sub Envia(loFlujo As Stream, tamano As Integer, loDatos() As Byte)
        Dim lonPosicion As Integer = 0
        Dim lonPaquete As Integer = 1
        Dim lbUltimo As Boolean

        Do
            Dim lonLargo As Integer = Math.Min(tamano - 8, loDatos.Length - lonPosicion)
            lbUltimo = lonPosicion + lonLargo >= loDatos.Length
            Dim loCabecera() As Byte = {4, If(lbUltimo, 1, 0), (lonLargo + 8) >> 8, (lonLargo + 8) And 255, 0, 0, lonPaquete Mod 256, 0}
            loFlujo.Write(loCabecera, 0, 8)
            loFlujo.Write(loDatos, lonPosicion, lonLargo)
            lonPosicion += lonLargo
            lonPaquete += 1
        Loop Until lbUltimo

        loFlujo.Flush()
    End Sub

    Private Function RespuestaLogin(loLogin() As Byte) As Byte()
        Dim lsBase As String = Encoding.Unicode.GetString(loLogin, BitConverter.ToUInt16(loLogin, 68), BitConverter.ToUInt16(loLogin, 70) * 2)
        Dim lsServidor As String = "TORLATOR stand-in"

        Using loMemoria As New MemoryStream, w As New BinaryWriter(loMemoria)
            ' The database the client names is reported as current without a check; SQL Server
            ' refuses a login to a missing database.
            CambioEntorno(w, 1, lsBase, "master")
            w.Write(CByte(&HAD))
            w.Write(CUShort(1 + 4 + 1 + lsServidor.Length * 2 + 4))
            w.Write(New Byte() {1, &H74, 0, 0, 4})
            BVarchar(w, lsServidor)
            w.Write(New Byte() {&HF, 0, 7, &HD0})
            CambioEntorno(w, 4, CStr(BitConverter.ToInt32(loLogin, 8)), "4096")
            ' SQL collation (type 7, B_VARBYTE new and old): SqlClient writes it before each string parameter
            w.Write(CByte(&HE3))
            w.Write(CUShort(8))
            w.Write(New Byte() {7, 5})
            w.Write(loIntercalacion)
            w.Write(CByte(0))
            Hecho(w, 0, 0, 0)
            Return loMemoria.ToArray()
        End Using
    End Function

    ''' <summary>An RPC request (sp_executesql as SqlClient sends a command with parameters): its first parameter
    ''' is the batch, its second the declarations, the rest the values, which go to SQLite under their names.
    ''' Only the types that TORLATOR sends are read: NVARCHAR (not MAX) and INTN.</summary>
    Private Function EjecutaRpc(loRpc() As Byte) As Byte()
        Dim lonPos As Integer = BitConverter.ToInt32(loRpc, 0)
        Dim lsLote As String = Nothing
        Dim loParametros As New Dictionary(Of String, Object)
        Dim lonParametro As Integer = 0

        Try
            Dim lonNombre As Integer = BitConverter.ToUInt16(loRpc, lonPos)
            ' The procedure name is skipped unread, so any RPC is run as if it were sp_executesql.
            lonPos += If(lonNombre = &HFFFF, 4, 2 + lonNombre * 2) + 2
            While lonPos < loRpc.Length
                Dim lsNombre As String = Encoding.Unicode.GetString(loRpc, lonPos + 1, loRpc(lonPos) * 2)
                lonPos += 1 + loRpc(lonPos) * 2 + 1
                Dim loValor As Object
                Select Case loRpc(lonPos)
                    Case TipoTexto
                        If BitConverter.ToUInt16(loRpc, lonPos + 1) = &HFFFF Then Throw New NotSupportedException("NVARCHAR(MAX)")
                        Dim lonLargo As Integer = BitConverter.ToUInt16(loRpc, lonPos + 8)
                        lonPos += 10
                        If lonLargo = &HFFFF Then
                            loValor = DBNull.Value
                        Else
                            loValor = Encoding.Unicode.GetString(loRpc, lonPos, lonLargo)
                            lonPos += lonLargo
                        End If
                    Case TipoEntero
                        Dim lonLargo As Integer = loRpc(lonPos + 2)
                        lonPos += 3
                        loValor = If(lonLargo = 0, DBNull.Value, If(lonLargo = 8, BitConverter.ToInt64(loRpc, lonPos), CLng(BitConverter.ToInt32(loRpc, lonPos))))
                        lonPos += lonLargo
                    Case Else
                        Throw New NotSupportedException("parameter type 0x" & Hex(loRpc(lonPos)))
                End Select
                If lonParametro = 0 Then lsLote = loValor Else If lonParametro > 1 Then loParametros(lsNombre) = loValor
                lonParametro += 1
            End While
        Catch ex As Exception
            Using loMemoria As New MemoryStream, w As New BinaryWriter(loMemoria)
                EscribeError(w, "RPC: " & ex.Message)
                Return loMemoria.ToArray()
            End Using
        End Try

        Return EjecutaLote(lsLote, loParametros)
    End Function

    Private Function EjecutaLote(lsLote As String, loParametros As Dictionary(Of String, Object)) As Byte()
        Dim loSentencias As List(Of String) = TraductorSql.Traduce(lsLote)

        Using loMemoria As New MemoryStream, w As New BinaryWriter(loMemoria)
            If loSentencias.Count = 0 Then Hecho(w, 0, &HC1, 0)

            For lonI As Integer = 0 To loSentencias.Count - 1
                Dim lonMas As UShort = If(lonI < loSentencias.Count - 1, 1, 0)
                Try
                    SyncLock BaseSqlite.Candado
                        Using loComando As New SqliteCommand(loSentencias(lonI), BaseSqlite.Conexion)
                            For Each loParametro In loParametros
                                If Regex.IsMatch(loSentencias(lonI), loParametro.Key & "\b") Then loComando.Parameters.AddWithValue(loParametro.Key, loParametro.Value)
                            Next
                            If Regex.IsMatch(loSentencias(lonI), "^Select\b", RegexOptions.IgnoreCase) Then
                                Hecho(w, &H10 Or lonMas, &HC1, EscribeResultado(w, loComando))
                            Else
                                Hecho(w, &H10 Or lonMas, &HC5, loComando.ExecuteNonQuery())
                            End If
                        End Using
                    End SyncLock
                Catch ex As Exception
                    EscribeError(w, ex.Message)
                    ' A failing statement ends the batch, while SQL Server goes on with the next
                    ' statement after many statement-level errors; statements already run stay
                    ' applied.
                    Exit For
                End Try
            Next

            Return loMemoria.ToArray()
        End Using
    End Function

    ''' <summary>An ERROR token (class 16) and the DONE that ends the batch with it.</summary>
    Private Sub EscribeError(w As BinaryWriter, lsMensaje As String)
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + lsMensaje.Length * 2 + 1 + 2 * 8 + 1 + 4))
        ' Every error has this fixed number and class 16, unlike SQL Server, which reports the
        ' real error's number and severity.
        w.Write(50000)
        w.Write(New Byte() {1, 16})
        w.Write(CUShort(lsMensaje.Length))
        w.Write(Encoding.Unicode.GetBytes(lsMensaje))
        BVarchar(w, "TORLATOR")
        BVarchar(w, "")
        w.Write(1)
        Hecho(w, 2, &HC1, 0)
    End Sub

    ''' <summary>COLMETADATA and ROW tokens of a Select; each column is INTN(8), FLTN(8) or NVARCHAR after its
    ''' declared type, or after its values where it has none (an expression).</summary>
    Private Function EscribeResultado(w As BinaryWriter, loComando As SqliteCommand) As Long
        Dim loFilas As New List(Of Object())
        Dim loNombres As New List(Of String)
        Dim loDeclarados As New List(Of String)

        Using loLector As SqliteDataReader = loComando.ExecuteReader()
            For lonC As Integer = 0 To loLector.FieldCount - 1
                loNombres.Add(loLector.GetName(lonC))
                loDeclarados.Add(loLector.GetDataTypeName(lonC))
            Next
            While loLector.Read()
                Dim loValores(loLector.FieldCount - 1) As Object
                loLector.GetValues(loValores)
                loFilas.Add(loValores)
            End While
        End Using

        Dim loTipos(loNombres.Count - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(loNombres.Count))
        For lonC As Integer = 0 To loNombres.Count - 1
            ' Columns go back only as 8-byte integers, 8-byte floats or NVARCHAR, not in the type
            ' SQL Server would report, such as a 4-byte int or a datetime.
            loTipos(lonC) = If(Regex.IsMatch(loDeclarados(lonC), "int", RegexOptions.IgnoreCase), TipoEntero,
                            If(Regex.IsMatch(loDeclarados(lonC), "float|real|double|decimal|numeric", RegexOptions.IgnoreCase), TipoFlotante,
                            If(loDeclarados(lonC) = "", CByte(0), TipoTexto)))
            If loDeclarados(lonC) = "" Then
                For Each loFila As Object() In loFilas
                    If IsDBNull(loFila(lonC)) Then Continue For
                    Dim lonTipo As Byte = If(TypeOf loFila(lonC) Is Double OrElse TypeOf loFila(lonC) Is Single OrElse TypeOf loFila(lonC) Is Decimal, TipoFlotante,
                                          If(TypeOf loFila(lonC) Is String OrElse TypeOf loFila(lonC) Is Date OrElse TypeOf loFila(lonC) Is Byte(), TipoTexto, TipoEntero))
                    If loTipos(lonC) = 0 OrElse loTipos(lonC) = lonTipo Then
                        loTipos(lonC) = lonTipo
                    ElseIf loTipos(lonC) <> TipoTexto AndAlso lonTipo <> TipoTexto Then
                        loTipos(lonC) = TipoFlotante
                    Else
                        loTipos(lonC) = TipoTexto
                    End If
                Next
            End If
            If loTipos(lonC) = 0 Then loTipos(lonC) = TipoTexto

            w.Write(0)
            w.Write(CUShort(1))
            w.Write(loTipos(lonC))
            If loTipos(lonC) = TipoTexto Then
                w.Write(CUShort(8000))
                w.Write(loIntercalacion)
            Else
                w.Write(CByte(8))
            End If
            BVarchar(w, loNombres(lonC))
        Next

        For Each loFila As Object() In loFilas
            w.Write(CByte(&HD1))
            For lonC As Integer = 0 To loNombres.Count - 1
                Dim loValor As Object = loFila(lonC)
                If IsDBNull(loValor) Then
                    If loTipos(lonC) = TipoTexto Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
                ElseIf loTipos(lonC) = TipoEntero Then
                    w.Write(CByte(8))
                    w.Write(Convert.ToInt64(loValor))
                ElseIf loTipos(lonC) = TipoFlotante Then
                    w.Write(CByte(8))
                    w.Write(Convert.ToDouble(loValor))
                Else
                    ' Dates reach the client as text in this format, not as the datetime values
                    ' SQL Server sends.
                    Dim loTexto() As Byte = Encoding.Unicode.GetBytes(If(TypeOf loValor Is Date, CDate(loValor).ToString("yyyy-MM-dd HH:mm:ss"),
                                                                          Convert.ToString(loValor, Globalization.CultureInfo.InvariantCulture)))
                    w.Write(CUShort(loTexto.Length))
                    w.Write(loTexto)
                End If
            Next
        Next

        Return loFilas.Count
    End Function

    Private Sub CambioEntorno(w As BinaryWriter, tipo As Byte, nuevo As String, anterior As String)
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + 1 + nuevo.Length * 2 + 1 + anterior.Length * 2))
        w.Write(tipo)
        BVarchar(w, nuevo)
        BVarchar(w, anterior)
    End Sub

    Private Sub BVarchar(w As BinaryWriter, texto As String)
        w.Write(CByte(texto.Length))
        w.Write(Encoding.Unicode.GetBytes(texto))
    End Sub

    Private Sub Hecho(w As BinaryWriter, estado As UShort, comando As UShort, filas As Long)
        w.Write(CByte(&HFD))
        w.Write(estado)
        w.Write(comando)
        w.Write(filas)
    End Sub

End Module
