' Stand-in for SQL Server (stubs/SqlServer): a console program that speaks TDS 7.4 on 127.0.0.1 and runs
' each T-SQL batch on PostgreSQL after rewriting it. Settings come from settings.json beside the program
' (Port, PG = Npgsql connection string, DbDir = the db/ folder whose name spellings are used for
' SELECT * columns); the environment variables SQLSERVER_PORT and SQLSERVER_PG override the first two.
' Runs until killed; logs one line per batch error to stderr.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.Json
Imports System.Threading

Module Program
    Public PgConnStr As String
    Public ReadOnly DbWords As New Dictionary(Of String, String)     ' lower case -> spelling in db/*.sql

    Sub Main()
        Dim cfg = JsonDocument.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "settings.json"))).RootElement
        Dim port = cfg.GetProperty("Port").GetInt32()
        PgConnStr = cfg.GetProperty("PG").GetString()
        If Environment.GetEnvironmentVariable("SQLSERVER_PORT") <> "" Then port = CInt(Environment.GetEnvironmentVariable("SQLSERVER_PORT"))
        If Environment.GetEnvironmentVariable("SQLSERVER_PG") <> "" Then PgConnStr = Environment.GetEnvironmentVariable("SQLSERVER_PG")
        LoadDbWords(cfg.GetProperty("DbDir").GetString())

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient())
            Dim t As New Thread(AddressOf session.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    ' Names as db/ spells them (tables are created unquoted, so PostgreSQL reports them in lower case).
    ' A mixed-case spelling wins over an all-capitals one (keywords such as TABLE).
    Private Sub LoadDbWords(dir As String)
        If Not Directory.Exists(dir) Then Return
        For Each f In Directory.GetFiles(dir, "*.sql").OrderBy(Function(x) x)
            For Each t In Lex(File.ReadAllText(f))
                If t.Kind <> TK.Word OrElse t.Text = t.Text.ToLowerInvariant() Then Continue For
                Dim key = t.Text.ToLowerInvariant(), have As String = Nothing
                If Not DbWords.TryGetValue(key, have) OrElse (have = have.ToUpperInvariant() AndAlso t.Text <> t.Text.ToUpperInvariant()) Then DbWords(key) = t.Text
            Next
        Next
    End Sub
End Module
