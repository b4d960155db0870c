' Stand-in for Microsoft SQL Server (see Tds.vb, Store.vb, TSql.vb). Usage:
'   mono SqlServer.exe <dbdir>                                  listen on 127.0.0.1:1433 (ZF_SQL_PORT overrides)
'   mono SqlServer.exe <dbdir> --load <database> <file.sql>    run a T-SQL script into a database, no network
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        If args.Length <> 1 AndAlso Not (args.Length = 4 AndAlso args(1) = "--load") Then
            Console.Error.WriteLine("usage: SqlServer.exe <dbdir> [--load <database> <file.sql>]") : Return 2
        End If
        Store.DataDir = Path.GetFullPath(args(0))
        Directory.CreateDirectory(Store.DataDir)
        If args.Length = 4 Then
            Using db As New Store(args(2))
                Dim failed = db.Run(File.ReadAllText(args(3)), Nothing).FirstOrDefault(Function(r) r.Err IsNot Nothing)
                If failed Is Nothing Then Return 0
                Console.Error.WriteLine(args(3) & ": " & failed.Err) : Return 1
            End Using
        End If
        Dim port = CInt(If(Environment.GetEnvironmentVariable("ZF_SQL_PORT"), "1433"))
        ' Only loopback addresses are bound, so no other host can connect, unlike SQL Server,
        ' which listens on all of the machine's addresses once TCP is enabled.
        Dim listeners As New List(Of TcpListener) From {New TcpListener(IPAddress.Loopback, port)}
        If Socket.OSSupportsIPv6 Then listeners.Add(New TcpListener(IPAddress.IPv6Loopback, port))
        For Each l In listeners
            Try
                l.Start()
            Catch ex As SocketException When l.LocalEndpoint.AddressFamily = AddressFamily.InterNetworkV6
                Continue For
            End Try
            Dim t As New Thread(Sub() Accept(l)) With {.IsBackground = l.LocalEndpoint.AddressFamily = AddressFamily.InterNetworkV6}
            t.Start()
        Next
        Console.WriteLine("SQL Server stand-in listening on port " & port & ", databases in " & Store.DataDir)
        Return 0
    End Function

    Private Sub Accept(l As TcpListener)
        Do
            Dim s = l.AcceptSocket()
            s.NoDelay = True
            Dim t As New Thread(Sub() Call New Session(s).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module
