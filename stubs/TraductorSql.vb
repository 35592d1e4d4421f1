' Part of the SQL Server stand-in: rewrites a T-SQL batch as Form1 sends it into SQLite statements
' (Declare/Set variables, Top n, NOLOCK hints, Name..Table, IsNull, GetDate(), convert(varchar, x, 3),
' statements run back to back). String literals are left as they are.
Public Module TraductorSql

    Private ReadOnly loLiteral As New Regex("('(?:[^']|'')*')")
    Private Const Opciones As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Multiline

    Public Function Traduce(lote As String) As List(Of String)
        Dim loVariables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        lote = Regex.Replace(lote, "^[ \t]*Declare[ \t]+@[^\r\n]*", "", Opciones)
        ' A Set only records its expression text, which then replaces the variable at each use, so
        ' it is evaluated there each time rather than once as in SQL Server.
        lote = Regex.Replace(lote, "^[ \t]*Set[ \t]+(@\w+)[ \t]*=[ \t]*([^\r\n]*?)[ \t]*(?=\r?$)",
                             Function(m)
                                 loVariables(m.Groups(1).Value) = m.Groups(2).Value
                                 Return ""
                             End Function, Opciones)
        lote = EnCodigo(lote, Function(c) Regex.Replace(c, "@\w+", Function(m) If(loVariables.ContainsKey(m.Value), loVariables(m.Value), m.Value)))

        lote = EnCodigo(lote, Function(c)
                                  c = Regex.Replace(c, "\b\w+\.\.(?=\w)", "")
                                  c = Regex.Replace(c, "\(\s*NOLOCK\s*\)", "", Opciones)
                                  c = Regex.Replace(c, "\bIsNull\s*\(", "IfNull(", Opciones)
                                  ' GetDate() becomes a text literal holding the time of
                                  ' translation, where SQL Server yields a datetime.
                                  c = Regex.Replace(c, "\bGetDate\s*\(\s*\)", "'" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "'", Opciones)
                                  c = Regex.Replace(c, "\bconvert\s*\(\s*varchar\s*,\s*([\w.]+)\s*,\s*3\s*\)", "(strftime('%d/%m/', $1) || substr(strftime('%Y', $1), 3))", Opciones)
                                  c = Regex.Replace(c, "\b(Update|Insert)\b", ";$1", Opciones)
                                  Return c.Replace(";", vbNullChar)
                              End Function)

        Dim loSentencias As New List(Of String)
        For Each lsSentencia As String In lote.Split(vbNullChar)
            If lsSentencia.Trim() <> "" Then loSentencias.Add(QuitaTop(lsSentencia.Trim()))
        Next
        Return loSentencias
    End Function

    ''' <summary>Applies cambio to the text outside string literals.</summary>
    Private Function EnCodigo(texto As String, cambio As Func(Of String, String)) As String
        Dim loPartes() As String = loLiteral.Split(texto)
        For lonI As Integer = 0 To loPartes.Length - 1 Step 2
            loPartes(lonI) = cambio(loPartes(lonI))
        Next
        Return String.Concat(loPartes)
    End Function

    ''' <summary>Select Top n ... becomes Select ... LIMIT n, at the end of that Select (or of its parentheses).</summary>
    Private Function QuitaTop(sentencia As String) As String
        Dim loTop As Match = Regex.Match(sentencia, "\bSelect\s+Top\s+(\d+)\s+", Opciones)

        While loTop.Success
            Dim lonInicio As Integer = loTop.Index + "Select ".Length
            sentencia = sentencia.Remove(loTop.Index, loTop.Length).Insert(loTop.Index, "Select ")

            Dim lonNivel As Integer = 0
            Dim lbLiteral As Boolean = False
            Dim lonFin As Integer = sentencia.Length
            For lonI As Integer = lonInicio To sentencia.Length - 1
                Select Case sentencia(lonI)
                    Case "'"c : lbLiteral = Not lbLiteral
                    Case "("c : If Not lbLiteral Then lonNivel += 1
                    Case ")"c : If Not lbLiteral Then lonNivel -= 1
                End Select
                If lonNivel < 0 Then
                    lonFin = lonI
                    Exit For
                End If
            Next

            sentencia = sentencia.Insert(lonFin, " LIMIT " & loTop.Groups(1).Value & " ")
            loTop = Regex.Match(sentencia, "\bSelect\s+Top\s+(\d+)\s+", Opciones)
        End While

        Return sentencia
    End Function

End Module
