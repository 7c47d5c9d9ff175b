' Stand-in for Microsoft SQL Server, which can't run here. It listens on 127.0.0.1, speaks the part of
' the TDS protocol that System.Data.SqlClient uses for stored procedures (PRELOGIN without encryption,
' LOGIN7, RPC), and hands every stored-procedure call to MariaDB, where the schema and procedures live.
Module Program

    Sub Main()
        Dim port = Integer.Parse(ConfigurationManager.AppSettings("Port"))
        Dim mariaDbConnectionString = ConfigurationManager.ConnectionStrings("MariaDb").ConnectionString

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}", port)

        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), mariaDbConnectionString)
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

End Module
