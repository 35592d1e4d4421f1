' Stand-in for SQL Server's storage: one SQLite file (Mono.Data.Sqlite) holds the WMS, interface and
' ERP databases, created at start from the T-SQL schema scripts of src/sql. One connection, one lock.
Public Module BaseSqlite

    Public Conexion As SqliteConnection
    Public ReadOnly Candado As New Object

    Public Sub Crea(archivo As String, carpetaEsquemas As String)
        For Each lsExtension As String In {"", "-wal", "-shm", "-journal"}
            File.Delete(archivo & lsExtension)
        Next

        Abre(archivo)

        For Each lsScript As String In Directory.GetFiles(carpetaEsquemas, "*.sql")
            Ejecuta(Regex.Replace(File.ReadAllText(lsScript), "identity\s*\(\s*1\s*,\s*1\s*\)", "", RegexOptions.IgnoreCase))
        Next
    End Sub

    ''' <summary>Opens the file in WAL mode, so that another process (the tests) may open it too.</summary>
    Public Sub Abre(archivo As String)
        Conexion = New SqliteConnection("Data Source=" & archivo & ";Version=3;Journal Mode=WAL")
        Conexion.Open()
        Ejecuta("PRAGMA busy_timeout=5000")
    End Sub

    Private Function Comando(sql As String, valores() As Object) As SqliteCommand
        Dim loComando As New SqliteCommand(sql, Conexion)
        For lonI As Integer = 0 To valores.Length - 1
            loComando.Parameters.AddWithValue("@p" & lonI, If(valores(lonI), DBNull.Value))
        Next
        Return loComando
    End Function

    Public Function Ejecuta(sql As String, ParamArray valores() As Object) As Integer
        SyncLock Candado
            Using loComando As SqliteCommand = Comando(sql, valores)
                Return loComando.ExecuteNonQuery()
            End Using
        End SyncLock
    End Function

    ''' <summary>First column of the first row, or Nothing.</summary>
    Public Function Valor(sql As String, ParamArray valores() As Object) As Object
        SyncLock Candado
            Using loComando As SqliteCommand = Comando(sql, valores)
                Return loComando.ExecuteScalar()
            End Using
        End SyncLock
    End Function

End Module
