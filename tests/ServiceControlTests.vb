Imports Xunit

''' <summary>The service run by the service-manager stand-in, as the tray program drives it.</summary>
<Collection("registry")>
Public Class ServiceControlTests
    <Fact>
    Public Sub StartCommandAndStop()
        Settings.WriteAll()
        Settings.SetValue("CheckDisk", "DiskCheckEnabled", "True")
        Settings.SetValue("CheckDisk", "DiskThreshold", "100") ' every disk with anything on it trips
        Environment.SetEnvironmentVariable("SERVICE_EXE_HEALTHMONITOR", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HealthMonitor.exe"))
        Dim controller As New ServiceController("HealthMonitor")
        controller.Start()
        Assert.Equal("Running", controller.Status.ToString())
        Assert.Equal("True", Settings.GetValue("CheckDisk", "CheckStatus"))
        Assert.Matches("Starting HealthMonitor \d+\.\d+\.\d+\.\d+", Settings.ReadLog())

        controller.ExecuteCommand(128)
        Settings.WaitFor(Function() Settings.GetValue("CheckDisk", "CheckStatus") = "False")
        Assert.Equal("False", Settings.GetValue("CheckDisk", "CheckStatus"))

        controller.Stop()
        Assert.Equal("Stopped", controller.Status.ToString())
        Assert.Matches("Stopping HealthMonitor \S+\s+-+\s*$", Settings.ReadLog())
        Assert.Throws(Of InvalidOperationException)(Sub() Call New ServiceController("Unknown").Refresh())
    End Sub
End Class
