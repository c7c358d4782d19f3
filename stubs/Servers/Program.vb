' The stand-in servers in one program:
'   StubServers.exe servicehost <service exe>               the Windows service manager's host (ServiceHost.vb)
'   StubServers.exe releaseserver <port> <release file>     the release server (ReleaseServer.vb)
'   StubServers.exe sqlserver <port> <login> <password> <data folder>   the SQL Server (SqlServer.vb)
Module Program
    Function Main(ByVal args As String()) As Integer
        Select Case If(args.Length > 0, args(0), "")
            Case "servicehost" : Return ServiceHost.Run(args(1))
            Case "releaseserver" : Return ReleaseServer.Run(CInt(args(1)), args(2))
            Case "sqlserver" : Return SqlServer.Run(CInt(args(1)), args(2), args(3), args(4))
            Case Else
                Console.Error.WriteLine("usage: StubServers.exe servicehost <service exe> | releaseserver <port> <release file> | sqlserver <port> <login> <password> <data folder>")
                Return 2
        End Select
    End Function
End Module
