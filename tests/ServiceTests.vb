Imports Xunit
Imports HM = HealthMonitor

''' <summary>
''' The collection name makes xUnit run these tests one after another with other tests in the
''' "registry" collection, because each rewrites and deletes the shared HKLM\SOFTWARE\HealthMonitor
''' tree through Settings.
''' </summary>
<Collection("registry")>
Public Class ServiceTests
    <Fact>
    Public Sub ReadParametersFillsEveryFieldAndFailsOnAMissingValue()
        ' WriteAll wipes the tree and writes the full settings set; readParameters must come after
        ' it or it reads values left by an earlier test.
        Settings.WriteAll()
        Assert.True(HM.Parameters.readParameters())
        Assert.Equal(10.0, HM.Parameters.DiskThreshold)
        Assert.Equal("Percentage", HM.Parameters.DiskCheckType)
        Assert.Equal(3600, HM.Parameters.DiskCheckTime)
        Assert.Equal(1, HM.Parameters.NumOfService)
        ' Names come from row 1 and values from row 0, so each entry reads "name=value"; Contains
        ' is used because the order of the two entries is not fixed.
        Dim services = {HM.Parameters.ServiceArray(1, 0) & "=" & HM.Parameters.ServiceArray(0, 0), HM.Parameters.ServiceArray(1, 1) & "=" & HM.Parameters.ServiceArray(0, 1)}
        Assert.Contains("Cron Daemon=1", services)
        Assert.Contains("Print Spooler=0", services)
        Assert.Equal(2, HM.Parameters.EventFiltersNumber)
        Dim filters = {HM.Parameters.EventFilters(1, 0) & "=" & HM.Parameters.EventFilters(0, 0), HM.Parameters.EventFilters(1, 1) & "=" & HM.Parameters.EventFilters(0, 1)}
        Assert.Contains("ID=9999", filters)
        Assert.Contains("SO=Perflib", filters)
        Assert.Equal("3 Hour", HM.Parameters.NotificationTimeOut)
        Assert.True(HM.Parameters.DiskCheckStatus)

        Microsoft.Win32.Registry.LocalMachine.DeleteSubKey("SOFTWARE\HealthMonitor\CheckService\ServiceList")
        Assert.True(HM.Parameters.readParameters()) ' no service listed
        ' With two services NumOfService is 1 and with none it is -1, so it holds the last index,
        ' not a count.
        Assert.Equal(-1, HM.Parameters.NumOfService)
        Assert.True([Interface].Parameters.readParameters())
        Assert.Equal(-1, [Interface].Parameters.NumOfService)

        ' Deleting a single required value makes readParameters fail as a whole, unlike the
        ' missing ServiceList key above.
        Using k = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\HealthMonitor\CheckCPU", True)
            k.DeleteValue("CPUCheckType")
        End Using
        Assert.False(HM.Parameters.readParameters())
    End Sub

    <Fact>
    Public Sub ServiceCommandLeavesADisabledCheckOff()
        Settings.WriteAll()
        Assert.True(HM.Parameters.readParameters()) ' the service check is off, every 600 seconds
        Using service As New HM.HealthMonitor()
            Dim timer As Timers.Timer = service.CheckServiceTimer
            ' OnCustomCommand is not public, so it is reached by reflection; 129 is the command
            ' code under test.
            GetType(HM.HealthMonitor).GetMethod("OnCustomCommand", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(service, {129})
            ' The interval changes after the command returns, so the test polls; WaitFor gives up
            ' silently after a minute and the asserts then report the state.
            Settings.WaitFor(Function() timer.Interval <> 1)
            ' 600000 ms is the ServiceCheckTime of 600 seconds times 1000.
            Assert.Equal(600000.0, timer.Interval)
            Assert.False(timer.Enabled)
        End Using
    End Sub
End Class
