' Stand-in for System.ServiceProcess.ServiceController, which throws NotImplementedException on Linux.
' In the global namespace, so New ServiceController(name) binds here unchanged. A service is known when
' the environment variable SERVICE_EXE_<NAME> (upper case) names its exe; Start runs the host program
' StubServers.exe (from the service exe's folder) on it, and the two talk through files in
' SERVICE_CONTROL_DIR (see stubs/Servers/ServiceHost.vb).
Imports System.IO
Imports System.ServiceProcess

Public Class ServiceController
    Private ReadOnly name As String
    Private ReadOnly exe As String

    Public Sub New(ByVal name As String)
        Me.name = name
        exe = Environment.GetEnvironmentVariable("SERVICE_EXE_" & name.ToUpperInvariant())
    End Sub

    ''' <summary>The folder the host and the controller share: SERVICE_CONTROL_DIR, else a temporary one.</summary>
    Public Shared Function ControlFolder() As String
        Dim dir As String = Environment.GetEnvironmentVariable("SERVICE_CONTROL_DIR")
        If String.IsNullOrEmpty(dir) Then dir = Path.Combine(Path.GetTempPath(), "service-control")
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Private Sub Known()
        If String.IsNullOrEmpty(exe) OrElse Not File.Exists(exe) Then
            Throw New InvalidOperationException("Service " & name & " was not found on computer '.'.")
        End If
    End Sub

    Private Function Running() As Boolean
        Dim pidFile As String = Path.Combine(ControlFolder(), name & ".pid")
        If Not File.Exists(pidFile) Then Return False
        Try
            Return Not Process.GetProcessById(CInt(File.ReadAllText(pidFile))).HasExited
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Refresh()
        Known()
    End Sub

    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            Known()
            Return If(Running(), ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
        End Get
    End Property

    ''' <summary>Waits (at most a minute) until the condition holds.</summary>
    Private Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal what As String)
        Dim until As DateTime = DateTime.Now.AddMinutes(1)
        Do Until condition()
            If DateTime.Now > until Then Throw New System.ServiceProcess.TimeoutException("Time out has expired and the operation has not been completed: " & what)
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    Public Sub Start()
        Known()
        If Running() Then Throw New InvalidOperationException("An instance of the service is already running.")
        Dim host As String = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(exe)), "StubServers.exe")
        Dim info As New ProcessStartInfo("mono", """" & host & """ servicehost """ & exe & """") With {.UseShellExecute = False}
        Dim hostProcess As Process = Process.Start(info)
        WaitFor(Function() Running() OrElse hostProcess.HasExited, "start " & name) ' a service whose start fails stops
    End Sub

    Public Sub [Stop]()
        Known()
        If Not Running() Then Throw New InvalidOperationException("Cannot stop " & name & " service on computer '.'.")
        ExecuteCommand("stop")
        WaitFor(Function() Not Running(), "stop " & name)
    End Sub

    Public Sub ExecuteCommand(ByVal command As Integer)
        Known()
        If Not Running() Then Throw New InvalidOperationException("Cannot control " & name & " service on computer '.'.")
        ExecuteCommand(CStr(command))
    End Sub

    Private Sub ExecuteCommand(ByVal command As String)
        Dim file As String = Path.Combine(ControlFolder(), name & "." & DateTime.UtcNow.Ticks.ToString("D20") & ".cmd")
        IO.File.WriteAllText(file & ".new", command)
        IO.File.Move(file & ".new", file)
    End Sub
End Class
