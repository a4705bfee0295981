' Stands in for SQL Server for this program's runs and tests: a TDS listener that hands each SQL batch and
' sp_executesql call to SQLite. Usage: SqlServer.exe <database.sqlite> [port]. The database file's base name
' is the catalog it serves (e.g. RFIDWarehouse.sqlite serves Initial Catalog=RFIDWarehouse), besides master.
Module Program

    Function Main(Args As String()) As Integer
        If Args.Length < 1 Then
            Console.Error.WriteLine("usage: SqlServer.exe <database.sqlite> [port]")
            Return 2
        End If
        SqliteBackend.DbFile = Path.GetFullPath(Args(0))
        SqliteBackend.Catalog = Path.GetFileNameWithoutExtension(Args(0))
        Dim Port As Integer = If(Args.Length > 1, CInt(Args(1)), 1433)

        ' The program connects to the machine's own name (frmMain sets DataSource = My.Computer.Name). /etc/hosts
        ' maps that name to 127.0.0.1, but Mono resolves the machine's own name to its interface addresses (not
        ' loopback), and SqlClient connects there. So the listener binds 127.0.0.1 and exactly the addresses this
        ' same Mono lookup gives for the name, found at start (no fixed address): a connection to the name is one
        ' from this machine to itself, and nothing listens on any other address.
        Dim Addresses As New List(Of IPAddress) From {IPAddress.Loopback}
        Try
            For Each Address In Dns.GetHostAddresses(Dns.GetHostName())
                If Not Addresses.Contains(Address) Then Addresses.Add(Address)
            Next
        Catch Ex As SocketException
        End Try

        For Each Address In Addresses
            Dim Listener As New TcpListener(Address, Port)
            Listener.Start()
            Dim Acceptor As New Thread(Sub() AcceptLoop(Listener))
            Acceptor.IsBackground = True
            Acceptor.Start()
        Next
        Console.WriteLine("listening on " & Port)
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

    Private Sub AcceptLoop(Listener As TcpListener)
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Worker As New Thread(Sub() Call New TdsSession(Client).Run())
            Worker.IsBackground = True
            Worker.Start()
        Loop
    End Sub

End Module
