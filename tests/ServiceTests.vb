Imports Xunit
Imports HM = HealthMonitor

<Collection("registry")>
Public Class ServiceTests
    <Fact>
    Public Sub ReadParametersFillsEveryFieldAndFailsOnAMissingValue()
        Settings.WriteAll()
        Assert.True(HM.Parameters.readParameters())
        Assert.Equal(10.0, HM.Parameters.DiskThreshold)
        Assert.Equal("Percentage", HM.Parameters.DiskCheckType)
        Assert.Equal(3600, HM.Parameters.DiskCheckTime)
        Assert.Equal(1, HM.Parameters.NumOfService)
        Dim services = {HM.Parameters.ServiceArray(1, 0) & "=" & HM.Parameters.ServiceArray(0, 0), HM.Parameters.ServiceArray(1, 1) & "=" & HM.Parameters.ServiceArray(0, 1)}
        Assert.Contains("Cron Daemon=1", services)
        Assert.Contains("Print Spooler=0", services)
        Assert.Equal(2, HM.Parameters.EventFiltersNumber)
        Dim filters = {HM.Parameters.EventFilters(1, 0) & "=" & HM.Parameters.EventFilters(0, 0), HM.Parameters.EventFilters(1, 1) & "=" & HM.Parameters.EventFilters(0, 1)}
        Assert.Contains("ID=9999", filters)
        Assert.Contains("SO=Perflib", filters)
        Assert.Equal("3 Hour", HM.Parameters.NotificationTimeOut)
        Assert.True(HM.Parameters.DiskCheckStatus)

        Using k = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\HealthMonitor\CheckCPU", True)
            k.DeleteValue("CPUCheckType")
        End Using
        Assert.False(HM.Parameters.readParameters())
    End Sub
End Class
