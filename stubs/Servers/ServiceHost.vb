' Stand-in for the Windows service manager's side of a service process: loads a service exe, creates its
' ServiceBase class and calls OnStart (one that throws goes to the event log, as ServiceBase writes it, and
' ends the host), then carries out what ServiceController (stubs/ServiceController.vb) sends through the
' control folder: OnCustomCommand(n) for a custom command, OnStop then exit for stop (also on SIGTERM or
' SIGINT). <folder>/<name>.pid says the service is running.
Imports System.IO
Imports System.Reflection
Imports System.ServiceProcess
Imports Mono.Unix
Imports Mono.Unix.Native

Module ServiceHost
    ''' <summary>Calls the method; returns what it threw, or Nothing.</summary>
    Private Function Invoke(ByVal service As ServiceBase, ByVal method As String, ParamArray ByVal args As Object()) As Exception
        Try
            service.GetType().GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(service, args)
            Return Nothing
        Catch ex As TargetInvocationException
            Console.Error.WriteLine(method & ": " & ex.InnerException.ToString())
            Return ex.InnerException
        End Try
    End Function

    Function Run(ByVal exePath As String) As Integer
        Dim asm As Assembly = Assembly.LoadFrom(Path.GetFullPath(exePath))
        Dim type As Type = Array.Find(asm.GetTypes(), Function(t) GetType(ServiceBase).IsAssignableFrom(t) AndAlso Not t.IsAbstract)
        Dim service As ServiceBase = CType(Activator.CreateInstance(type), ServiceBase)
        Dim folder As String = ServiceController.ControlFolder()
        Dim pidFile As String = Path.Combine(folder, service.ServiceName & ".pid")
        Dim stopping As Boolean = False
        Dim signals As New Threading.Thread(
            Sub()
                UnixSignal.WaitAny({New UnixSignal(Signum.SIGTERM), New UnixSignal(Signum.SIGINT)})
                stopping = True
            End Sub) With {.IsBackground = True}
        signals.Start()

        Dim failure As Exception = Invoke(service, "OnStart", New Object() {New String() {}})
        If failure IsNot Nothing Then
            ' As ServiceBase does when OnStart throws: the failure goes to the event log and the service does not run.
            If service.AutoLog Then EventLog.WriteEntry(service.ServiceName, "Service cannot be started. " & failure.ToString(), EventLogEntryType.Error)
            Return 1
        End If
        File.WriteAllText(pidFile, Process.GetCurrentProcess().Id.ToString())
        Console.WriteLine(service.ServiceName & " started")
        Try
            Do Until stopping
                Dim commands As String() = Directory.GetFiles(folder, service.ServiceName & ".*.cmd")
                Array.Sort(commands, StringComparer.Ordinal)
                For Each commandFile As String In commands
                    Dim command As String = File.ReadAllText(commandFile).Trim()
                    File.Delete(commandFile)
                    If command = "stop" Then stopping = True : Exit For
                    Invoke(service, "OnCustomCommand", CInt(command))
                Next
                If Not stopping Then Threading.Thread.Sleep(100)
            Loop
            Invoke(service, "OnStop")
        Finally
            File.Delete(pidFile)
        End Try
        Console.WriteLine(service.ServiceName & " stopped")
        Return 0
    End Function
End Module
