Imports Microsoft.Win32

''' <summary>Test helper: a full set of HealthMonitor settings in the (per-run) registry, and log.txt access.</summary>
Public Module Settings
    ''' <summary>
    ''' log.txt is looked for beside the test binaries.
    ''' </summary>
    Public ReadOnly Property LogFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log.txt")

    ''' <summary>Waits at most a minute for the condition.</summary>
    Public Sub WaitFor(ByVal condition As Func(Of Boolean))
        ' The deadline is one minute from now; the condition is checked before each 100 ms sleep,
        ' and on timeout the sub just returns, so callers must assert the outcome themselves.
        Dim until As DateTime = DateTime.Now.AddMinutes(1)
        Do Until condition() OrElse DateTime.Now > until
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>A loopback port that nothing listens on now.</summary>
    Public Function FreePort() As Integer
        ' Port 0 lets the system pick an unused port; stopping the listener frees it again, though
        ' another process could take it before the caller binds it.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        ' Assigning to the function name sets its return value, so Stop still runs afterwards.
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function

    Public Function PortOpen(ByVal port As Integer) As Boolean
        Try
            ' The connection only succeeds when something listens; a refused connection throws
            ' SocketException, which gives False.
            Using c As New Net.Sockets.TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As Net.Sockets.SocketException
            Return False
        End Try
    End Function

    ''' <summary>Starts a stand-in server of StubServers.exe and waits until it listens on the port.</summary>
    Public Function StartServer(ByVal port As Integer, ByVal ParamArray args As String()) As Process
        Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StubServers.exe")
        ' The arguments are joined with single spaces and only the exe path is quoted, so an
        ' argument containing a space reaches the server split in two.
        Dim server As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args)) With {.UseShellExecute = False})
        ' The process is returned even if the port never opened within the minute; the caller owns
        ' it and must end it.
        WaitFor(Function() PortOpen(port))
        Return server
    End Function

    Public Sub Reset()
        ' Passing False means a missing tree does not throw, so Reset works on a clean machine.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\HealthMonitor", False)
        IO.File.Delete(LogFile)
    End Sub

    Public Function ReadLog() As String
        ' A missing log reads as an empty string, so tests can search it without a null check.
        Return If(IO.File.Exists(LogFile), IO.File.ReadAllText(LogFile), "")
    End Function

    Public Sub SetValue(ByVal key As String, ByVal name As String, ByVal value As Object)
        ' CreateSubKey also creates missing parent keys such as CheckEvent\Filters; CStr stores
        ' every value as a string, leaving parsing to the reader.
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\HealthMonitor\" & key)
            k.SetValue(name, CStr(value))
        End Using
    End Sub

    Public Function GetValue(ByVal key As String, ByVal name As String) As String
        Using k As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\HealthMonitor\" & key)
            ' Returns Nothing both when the key is missing and when the value is missing.
            Return If(k Is Nothing, Nothing, CStr(k.GetValue(name)))
        End Using
    End Function

    ''' <summary>Writes every value readParameters reads: all checks off, two services, two event filters.</summary>
    Public Sub WriteAll()
        ' Resetting first removes keys and values deleted or changed by an earlier test, so every
        ' call starts from the same state.
        Reset()
        ' Each entry is a subkey under SOFTWARE\HealthMonitor, a value name and the value; the
        ' filter names ID_0 and SO_1 read back as "ID=9999" and "SO=Perflib".
        For Each pair As String() In {
            ({"Notification", "Sender", "hm@localhost"}), ({"Notification", "Receiver", "admin@localhost"}), ({"Notification", "SMTP", "127.0.0.1"}),
            ({"Notification", "SMTPAuthenticated", "False"}), ({"Notification", "SMTPUsername", ""}), ({"Notification", "SMTPPassword", ""}),
            ({"Notification", "NotificationMailEnabled", "False"}), ({"Notification", "NotificationLogFile", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "notification.log")}),
            ({"Notification", "NotificationLogFileEnabled", "False"}), ({"Notification", "NotificationRule", "1"}), ({"Notification", "NotificationTimeOut", "3 Hour"}),
            ({"Notification", "NotificationNETSENDReceiver", ""}), ({"Notification", "NotificationNETSENDEnabled", "False"}),
            ({"Logging\MSSQL", "ServerName", ""}), ({"Logging\MSSQL", "DBName", "Healthmonitor"}), ({"Logging\MSSQL", "LoginAct", ""}),
            ({"Logging\MSSQL", "LoginPwd", ""}), ({"Logging\MSSQL", "Enabled", "False"}),
            ({"CheckDisk", "DiskThreshold", "10"}), ({"CheckDisk", "DiskCheckType", "Percentage"}), ({"CheckDisk", "DiskCheckTime", "3600"}), ({"CheckDisk", "DiskCheckEnabled", "False"}),
            ({"CheckEvent", "EventCheckTime", "120"}), ({"CheckEvent", "EventCheckLastLog", ""}), ({"CheckEvent", "EventCheckEnabled", "False"}), ({"CheckEvent", "EventFilterLogic", "Exclusion"}),
            ({"CheckEvent\Filters", "ID_0", "9999"}), ({"CheckEvent\Filters", "SO_1", "Perflib"}),
            ({"CheckService", "ServiceCheckEnabled", "False"}), ({"CheckService", "ServiceCheckTime", "600"}),
            ({"CheckService\ServiceList", "Cron Daemon", "1"}), ({"CheckService\ServiceList", "Print Spooler", "0"}),
            ({"CheckCPU", "CPUThreshold", "90"}), ({"CheckCPU", "CPUCheckType", "Simple"}), ({"CheckCPU", "CPUCheckTime", "600"}), ({"CheckCPU", "CPUCheckEnabled", "False"}),
            ({"CheckMemory", "MemoryThreshold", "20"}), ({"CheckMemory", "MemoryCheckType", "Percentage"}), ({"CheckMemory", "MemoryCheckTime", "600"}), ({"CheckMemory", "MemoryCheckEnabled", "False"}),
            ({"General", "CheckUpdateOnStartup", "False"})}
            ' Values are written one at a time, each opening and closing its own key.
            SetValue(pair(0), pair(1), pair(2))
        Next
    End Sub
End Module
