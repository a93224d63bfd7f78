' Stand-in for SQL Server: listens on 127.0.0.1, speaks the part of TDS that the site's SqlClient
' uses, and hands every statement to SQLite (Microsoft.Data.Sqlite) on one database file.
' Usage: SqlServerStandIn --port N --db <file> --schema <file>
Module Program

    Sub Main(ByVal args() As String)
        Dim port As Integer = 1433, dbFile As String = "travel.db", schemaFile As String = ""
        For i As Integer = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--db" : dbFile = Path.GetFullPath(args(i + 1))
                Case "--schema" : schemaFile = args(i + 1)
            End Select
        Next
        If Not File.Exists(dbFile) Then CreateDatabase(dbFile, schemaFile)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port & ", database " & dbFile)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New TdsSession(client, dbFile)
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ' Creates the database file from the project's T-SQL schema and seed.
    Private Sub CreateDatabase(ByVal dbFile As String, ByVal schemaFile As String)
        Using conn As SqliteConnection = OpenDatabase(dbFile)
            Using cmd As SqliteCommand = conn.CreateCommand()
                cmd.CommandText = "PRAGMA dbo.journal_mode=WAL"
                cmd.ExecuteNonQuery()
                If schemaFile <> "" Then
                    cmd.CommandText = RewriteSql(File.ReadAllText(schemaFile))
                    cmd.ExecuteNonQuery()
                End If
            End Using
        End Using
    End Sub

    ' The database file is attached under the name dbo, so that [dbo].[Table] names it as T-SQL does.
    Public Function OpenDatabase(ByVal dbFile As String) As SqliteConnection
        Dim conn As New SqliteConnection("Data Source=:memory:;Pooling=False")
        conn.Open()
        Using cmd As SqliteCommand = conn.CreateCommand()
            cmd.CommandText = "ATTACH DATABASE @file AS dbo; PRAGMA busy_timeout=10000"
            cmd.Parameters.AddWithValue("@file", dbFile)
            cmd.ExecuteNonQuery()
        End Using
        Return conn
    End Function

    ' The few rewrites that T-SQL needs on SQLite.
    Public Function RewriteSql(ByVal sql As String) As String
        sql = Regex.Replace(sql, "\bint\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "INTEGER", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "@@IDENTITY|SCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bGETDATE\s*\(\s*\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "^\s*GO\s*$", "", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
    End Function

End Module
