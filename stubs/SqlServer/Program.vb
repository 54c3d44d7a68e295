' Stand-in replacement for SQL Server used to run the program here: the command line and the listener.
' Usage: SqlServer.exe --port 14330 --data <folder> [--seed <Database>=<file.sql>]...

Module Program

    Function Main(args As String()) As Integer
        CultureInfo.DefaultThreadCurrentCulture = CultureInfo.InvariantCulture
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Dim port = 14330
        For i = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port" : port = Integer.Parse(args(i + 1))
                Case "--data" : Database.Folder = Path.GetFullPath(args(i + 1))
                Case "--seed"
                    Dim p = args(i + 1).IndexOf("="c)
                    Database.Seeds(args(i + 1).Substring(0, p)) = Path.GetFullPath(args(i + 1).Substring(p + 1))
            End Select
        Next
        If Database.Folder Is Nothing Then
            Console.Error.WriteLine("usage: SqlServer.exe --port 14330 --data <folder> [--seed <Database>=<file.sql>]...")
            Return 1
        End If
        Directory.CreateDirectory(Database.Folder)
        SqliteFunction.RegisterFunction(GetType(NoCase))
        ' Only loopback clients can connect, unlike a SQL Server instance listening on all
        ' addresses.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SqlServer listening on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim t As New Thread(Sub() Call New Session(client.GetStream()).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

End Module
