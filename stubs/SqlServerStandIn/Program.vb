' SqlServerStandIn: stands in for the SQL Server that holds the ToolSaver database. It listens on
' 127.0.0.1 for TDS (SqlClient) connections and hands every login, batch, RPC and transaction to
' PostgreSQL (see Session.vb, and Dialect.vb for what of SQL Server's dialect it translates).
'   SqlServerStandIn --port 51433 --postgres "Host=127.0.0.1;Port=5432"
'       serves until stopped; each login's user, password and database open the PostgreSQL
'       connection, so they must exist there.
'   SqlServerStandIn --load ToolSaver.sql --postgres "Host=...;Username=...;Password=...;Database=..."
'       runs a SQL Server script (batches separated by GO lines) through the same translation and
'       exits, non-zero on the first error.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Npgsql

Module Program

    Function Main(ByVal args As String()) As Integer
        Dim arg = Function(name As String) As String
                      Dim i = Array.IndexOf(args, name)
                      Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), Nothing)
                  End Function
        Dim server As New NpgsqlConnectionStringBuilder(If(arg("--postgres"), "Host=127.0.0.1;Port=5432"))
        If arg("--load") IsNot Nothing Then Return Load(arg("--load"), server)

        Dim listener As New TcpListener(IPAddress.Loopback, CInt(If(arg("--port"), "51433")))
        listener.Start()
        Console.WriteLine("SqlServerStandIn listening on {0}", listener.LocalEndpoint)
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim session As New Session(client, server)
            Dim worker As New Threading.Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Function

    Private Function Load(ByVal path As String, ByVal server As NpgsqlConnectionStringBuilder) As Integer
        server.Options = "-c DateStyle=ISO,MDY"
        Using db As New Backend(New NpgsqlConnection(server.ConnectionString))
            For Each batch In Regex.Split(IO.File.ReadAllText(path), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                Dim w As New TdsWriter()
                If Not db.Run(w, batch, New List(Of (String, Object)), False) Then
                    Console.Error.WriteLine("{0}: {1}", path, w.Errors(0))
                    Return 1
                End If
            Next
        End Using
        Console.WriteLine("Loaded {0}", path)
        Return 0
    End Function

End Module
