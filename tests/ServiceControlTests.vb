Imports Xunit

''' <summary>The service run by the service-manager stand-in, as the tray program drives it.</summary>
<Collection("registry")>
Public Class ServiceControlTests
    ''' <summary>
    ''' A new instance per test, so each test gets its own controller for the HealthMonitor service.
    ''' </summary>
    Private ReadOnly controller As ServiceController

    Public Sub New()
        Environment.SetEnvironmentVariable("SERVICE_EXE_HEALTHMONITOR", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HealthMonitor.exe"))
        controller = New ServiceController("HealthMonitor")
    End Sub

    ''' <summary>
    ''' Reads every message in the Application log, so the assertions also match entries left by
    ''' earlier runs.
    ''' </summary>
    Private Shared Function EventMessages() As String()
        Using log As New EventLog("Application")
            Return log.Entries.Cast(Of EventLogEntry)().Select(Function(e) e.Message).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub StartCommandAndStop()
        Settings.WriteAll()
        Settings.SetValue("CheckDisk", "DiskCheckEnabled", "True")
        Settings.SetValue("CheckDisk", "DiskThreshold", "100") ' every disk with anything on it trips
        controller.Start()
        Assert.Equal("Running", controller.Status.ToString())
        ' Starting the service runs the disk check once, and with the threshold of 100 CheckStatus
        ' reads True.
        Assert.Equal("True", Settings.GetValue("CheckDisk", "CheckStatus"))
        ' The version in the start message has four numeric parts.
        Assert.Matches("Starting HealthMonitor \d+\.\d+\.\d+\.\d+", Settings.ReadLog())

        ' 128 is the lowest code of the custom command range (128 to 255); the status changes
        ' later, hence the wait.
        controller.ExecuteCommand(128)
        Settings.WaitFor(Function() Settings.GetValue("CheckDisk", "CheckStatus") = "False")
        Assert.Equal("False", Settings.GetValue("CheckDisk", "CheckStatus"))

        controller.Stop()
        Assert.Equal("Stopped", controller.Status.ToString())
        ' After the stop message the log ends with a line of dashes.
        Assert.Matches("Stopping HealthMonitor \S+\s+-+\s*$", Settings.ReadLog())
        ' Refresh on a service that does not exist throws InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Sub() Call New ServiceController("Unknown").Refresh())
    End Sub

    <Fact>
    Public Sub StartErrorsGoToTheEventLog()
        ' With no settings stored, the service can't read its parameters and reports it in the
        ' event log; CheckCPU's CheckStatus still ends up True.
        Settings.Reset()
        controller.Start()
        controller.Stop()
        Assert.Contains("Error reading parameters, system is not checked", EventMessages())
        Assert.Equal("True", Settings.GetValue("CheckCPU", "CheckStatus"))

        Settings.WriteAll()
        Settings.SetValue("Logging\MSSQL", "Enabled", "True")
        Settings.SetValue("Logging\MSSQL", "ServerName", "127.0.0.1,1") ' nothing listens there
        controller.Start()
        controller.Stop()
        Assert.Contains(EventMessages(), Function(m) m.StartsWith("Failed to connect to SQL server"))
        ' A failed SQL connection still lets the service stop normally and log it.
        Assert.Contains("Stopping HealthMonitor", Settings.ReadLog())

        Settings.WriteAll()
        Settings.SetValue("CheckDisk", "DiskCheckEnabled", "True")
        Settings.SetValue("CheckDisk", "DiskCheckTime", "0") ' a timer takes no zero interval
        controller.Start()
        ' Start returns without an exception, but the service does not stay up and the failure
        ' goes to the event log.
        Assert.Equal("Stopped", controller.Status.ToString())
        Assert.Contains(EventMessages(), Function(m) m.StartsWith("Service cannot be started."))
    End Sub

    <Fact>
    Public Sub InstallUtilRunsTheInstaller()
        ' The working directory makes the relative HealthMonitor.exe resolve; the output is read
        ' to the end before WaitForExit, so a full pipe can't block the process.
        Dim info As New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe HealthMonitor.exe") With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
        Using installer As Process = Process.Start(info)
            Dim output As String = installer.StandardOutput.ReadToEnd()
            installer.WaitForExit()
            Assert.Equal(0, installer.ExitCode)
            ' A zero exit code and the OnCommitted line show that the install went through to the
            ' commit step.
            Assert.Contains("OnCommitted", output)
        End Using
    End Sub
End Class
