' Starts the stand-ins that SellsyWorker needs on this machine: the SQL Server stand-in (TDS on
' loopback, data in SQLite) and the CRM API stand-in (an HTTPS proxy). Options:
'   --sql-port=1433  --db=PATH (default: a fresh file)  --schema=PATH (default: Schema.sql beside the program)
'   --proxy-port=3128 (0 picks a free port, as does --sql-port=0)  --data=PATH (default: sample-data.json beside the program)
'   --cert=PATH (where the proxy's certificate is written as PEM; default: a fresh temporary file)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim options = args.Where(Function(a) a.StartsWith("--") AndAlso a.Contains("=")) _
                          .ToDictionary(Function(a) a.Substring(2, a.IndexOf("="c) - 2).ToLowerInvariant(), Function(a) a.Substring(a.IndexOf("="c) + 1))
        Dim opt = Function(name As String, fallback As String) If(options.ContainsKey(name), options(name), fallback)

        Dim dbPath = opt("db", Path.Combine(Path.GetTempPath(), $"sellsy-standin-{Guid.NewGuid():N}.db"))
        Dim sql As New SqlServerStandIn(dbPath, opt("schema", Path.Combine(AppContext.BaseDirectory, "Schema.sql")))
        Dim sqlPort = sql.Start(CInt(opt("sql-port", "1433")))
        Console.WriteLine($"SQL Server stand-in ready on 127.0.0.1,{sqlPort} (SQLite file: {dbPath})")

        Dim certificatePath = opt("cert", Path.Combine(Path.GetTempPath(), $"sellsy-standin-ca-{Guid.NewGuid():N}.pem"))
        Dim api As New CrmApiStandIn(opt("data", Path.Combine(AppContext.BaseDirectory, "sample-data.json")), certificatePath)
        Dim proxyPort = api.Start(CInt(opt("proxy-port", "3128")))
        Console.WriteLine("CRM API stand-in ready; export these two lines where SellsyWorker runs:")
        Console.WriteLine($"export HTTPS_PROXY=http://127.0.0.1:{proxyPort}")
        Console.WriteLine($"export SSL_CERT_FILE={certificatePath}")

        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Listens on 127.0.0.1 (port 0 picks a free one), serves each client on its own thread and returns the port.</summary>
    Public Function Listen(port As Integer, serve As Action(Of TcpClient)) As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accepting As New Thread(Sub()
                                        Do
                                            Dim client = listener.AcceptTcpClient()
                                            Dim serving As New Thread(Sub() serve(client)) With {.IsBackground = True}
                                            serving.Start()
                                        Loop
                                    End Sub) With {.IsBackground = True}
        accepting.Start()
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function
End Module
