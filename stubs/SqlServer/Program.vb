' Stand-in for Microsoft SQL Server, for the tests and the example (not the real server): a small TDS
' server that keeps each database in a SQLite file and answers Mono's / .NET's System.Data.SqlClient.
' Start: dotnet run --project stubs/SqlServer -- --data <folder> --sa-password P [--port N] [--lock-timeout MS]
'        [--password-alias A=B]...
' The port also comes from SQLSTANDIN_PORT, sa's password from SQLSTANDIN_SA_PASSWORD (the options win).
' sa is the login there is first, to create the others with; a sign-in giving password A is checked as
' giving B (the library spells its one scrubbed password two ways, <password> and YOUR_SQL_PASSWORD).
' It listens on 127.0.0.1 and on the addresses of the machine's own name, so that it also answers at
' its @@SERVERNAME (the machine name), which ConnectionInfo connects to when it is given localhost.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Program
    Function Main(args As String()) As Integer
        Dim dataDir As String = Environment.GetEnvironmentVariable("SQLSTANDIN_DATA")
        Dim port = 1433
        Dim envPort = Environment.GetEnvironmentVariable("SQLSTANDIN_PORT")
        If Not String.IsNullOrEmpty(envPort) Then port = Integer.Parse(envPort)
        Dim lockTimeout = 5000
        Dim saPassword = Environment.GetEnvironmentVariable("SQLSTANDIN_SA_PASSWORD")
        Dim aliases As New List(Of String())
        Dim i = 0
        While i < args.Length
            Select Case args(i)
                Case "--data" : i += 1 : dataDir = args(i)
                Case "--port" : i += 1 : port = Integer.Parse(args(i))
                Case "--lock-timeout" : i += 1 : lockTimeout = Integer.Parse(args(i))
                Case "--sa-password" : i += 1 : saPassword = args(i)
                Case "--password-alias" : i += 1 : aliases.Add(args(i).Split("="c, 2))
                Case "--trace" : Session.Verbose = True
                Case Else
                    Return Usage()
            End Select
            i += 1
        End While
        If String.IsNullOrEmpty(dataDir) OrElse String.IsNullOrEmpty(saPassword) Then Return Usage()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Values.Ansi = Encoding.GetEncoding(1252)
        Server.Instance = New Server(dataDir, saPassword) With {.LockTimeoutMs = lockTimeout}
        aliases.ForEach(Sub(a) Server.Instance.PasswordAliases(a(0)) = a(1))
        Dim addresses As New List(Of IPAddress) From {IPAddress.Loopback}
        Try
            For Each a In Dns.GetHostAddresses(Server.Instance.MachineName)
                If a.AddressFamily = AddressFamily.InterNetwork AndAlso Not addresses.Contains(a) Then addresses.Add(a)
            Next
        Catch ex As SocketException
            Console.Error.WriteLine("the machine name " & Server.Instance.MachineName & " does not resolve: " & ex.Message)
        End Try
        Dim listeners = addresses.Select(Function(a) New TcpListener(a, port)).ToList()
        listeners.ForEach(Sub(l) l.Start())
        Console.WriteLine("SQL Server stand-in listening on " & String.Join(", ", addresses) & " port " & port & ", data in " & Server.Instance.DataDir)
        For Each l In listeners.Skip(1)
            Dim th As New Threading.Thread(Sub() Accept(l)) With {.IsBackground = True}
            th.Start()
        Next
        Accept(listeners(0))
        Return 0
    End Function

    Private Function Usage() As Integer
        Console.Error.WriteLine("usage: SqlServer --data <folder> --sa-password P [--port N] [--lock-timeout MS] [--password-alias A=B]... [--trace]")
        Return 2
    End Function

    Private Sub Accept(listener As TcpListener)
        While True
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim s As New Session(client, Server.Instance)
            Dim th As New Threading.Thread(AddressOf s.Run) With {.IsBackground = True, .Name = "session " & s.Spid}
            th.Start()
        End While
    End Sub
End Module
