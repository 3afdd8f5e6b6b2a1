' SqlServerStandIn: a stand-in for SQL Server that runs requests on MariaDB.
'
' It listens on a loopback TCP port and speaks the part of TDS (MS-TDS, version 7.4) that
' System.Data.SqlClient (Mono 6.8) and LINQ to SQL use: PRELOGIN (no encryption), LOGIN7,
' SQL batches, RPC calls (stored procedures and sp_executesql), ATTENTION and transaction
' manager requests. Each TDS connection gets its own MariaDB connection (MySqlConnector),
' opened with the login's database, user name and password. Stored procedures run as CALL with
' the caller's parameters matched by name; T-SQL text is rewritten to MariaDB SQL (SqlRewriter).
'
' Settings (App.config, appSettings): ListenAddress, ListenPort, MariaDbServer, MariaDbPort.
' Start: mono SqlServerStandIn.exe  (it runs until killed; one thread per client connection).

Public Module Program

    Public Function Setting(name As String, fallback As String) As String
        Dim value = ConfigurationManager.AppSettings(name)
        Return If(String.IsNullOrEmpty(value), fallback, value)
    End Function

    Public Sub Main()
        Dim address = IPAddress.Parse(Setting("ListenAddress", "127.0.0.1"))
        Dim port = Integer.Parse(Setting("ListenPort", "14330"))
        Dim listener As New TcpListener(address, port)
        listener.Start()
        Console.WriteLine("SqlServerStandIn listening on {0}:{1}, MariaDB at {2}:{3}",
                          address, port, Setting("MariaDbServer", "127.0.0.1"), Setting("MariaDbPort", "3307"))
        Dim nextSpid = 51
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim session As New TdsSession(client, nextSpid)
            nextSpid = If(nextSpid >= 30000, 51, nextSpid + 1)
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

End Module
