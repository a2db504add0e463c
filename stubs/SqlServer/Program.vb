' Stand-in for SQL Server, used only to run the library's tests and example here.
' Entry point: SqlServerStandIn <port> <schema.sql> [databaseFile]

Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServerStandIn <port> <schema.sql> [databaseFile]")
            Return 2
        End If
        Dim port = Integer.Parse(args(0))
        Dim databaseFile = If(args.Length > 2, args(2),
            Path.Combine(Path.GetTempPath(), "sqlserver-standin-" & Environment.ProcessId & ".db"))
        Dim engine As Engine
        Try
            engine = New Engine(databaseFile, args(1))
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try

        ' Listens only on the loopback address, while SQL Server can also take connections from
        ' other hosts.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port)
        Console.Out.Flush()

        Dim engineLock As New Object()
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim connection As New TdsConnection(client, engine, engineLock)
            Dim thread As New Thread(AddressOf connection.Run) With {.IsBackground = True}
            thread.Start()
        Loop
    End Function
End Module
