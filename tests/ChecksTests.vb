Imports Xunit
Imports HM = HealthMonitor

''' <summary>Each check of Checks.vb on this machine's values, through the WMI stand-in.</summary>
<Collection("registry")>
Public Class ChecksTests
    Public Sub New()
        Settings.Reset()
        HM.Parameters.HostName = Environment.MachineName
        HM.Parameters.MSSQLEnabled = False
    End Sub

    <Fact>
    Public Sub DiskReportsOnlyWhenTheThresholdTrips()
        ' A threshold of 0 can never be undercut, so the check answers OK, while a threshold of
        ' 100 is undercut by any disk holding data, and the report names the percentage used.
        Assert.Equal("OK", HM.Checks.checkDisk("Percentage", 0))
        Assert.Contains("Percentage Used", HM.Checks.checkDisk("Percentage", 100))
        Assert.Equal("OK", HM.Checks.checkDisk("MB", 0))
        ' Half of Long.MaxValue (integer division) is a megabyte figure no disk's free space
        ' reaches, so MB mode must report and its text opens with the notification heading.
        Assert.StartsWith("Check Disk Notification", HM.Checks.checkDisk("MB", Long.MaxValue \ 2))
    End Sub

    <Fact>
    Public Sub MemoryReportsOnlyWhenTheThresholdTrips()
        ' Memory follows the same rule as disk: 0 never trips, while 100 trips and the report
        ' includes the total memory.
        Assert.Equal("OK", HM.Checks.checkMemory("Percentage", 0))
        Assert.Contains("Total Memory", HM.Checks.checkMemory("Percentage", 100))
        Assert.StartsWith("Check Memory Notification", HM.Checks.checkMemory("MB", Long.MaxValue \ 2))
    End Sub

    <Fact>
    Public Sub ServiceReportsTheStoppedOneOnly()
        ' The argument is a condition joined with OR, and both services are queried in one call;
        ' only the one not running on this machine appears in the result.
        Dim result As String = HM.Checks.checkService(" DisplayName ='Print Spooler' OR DisplayName='Cron Daemon'")
        Assert.Contains("Print Spooler", result)
        Assert.DoesNotContain("Cron Daemon", result)
        ' When the condition matches only a running service, the answer is the plain "OK".
        Assert.Equal("OK", HM.Checks.checkService(" DisplayName ='Cron Daemon'"))
    End Sub

    <Fact>
    Public Sub CpuReportsALoadOverTheThreshold()
        ' With a threshold of -1, any load, 0 included, is over it; no load exceeds 100, so that
        ' threshold gives OK.
        Assert.StartsWith("Check CPU Error", HM.Checks.checkCPU("Simple", -1))
        Assert.Equal("OK", HM.Checks.checkCPU("Simple", 100))
    End Sub

    <Fact>
    Public Sub EventFiltersAndTheBookmark()
        If Not EventLog.SourceExists("HMTest") Then EventLog.CreateEventSource("HMTest", "Application")
        Dim start As String = HM.Checks.checkEvent("", Nothing, 0) ' sets the bookmark past every older event
        Dim bookmark As String = Settings.GetValue("CheckEvent", "EventCheckLastLog")
        ' Waits more than a second so that the two entries written next carry a generated time
        ' later than the bookmark just stored.
        Threading.Thread.Sleep(1100)
        EventLog.WriteEntry("HMTest", "disk almost full", EventLogEntryType.Warning, 501)
        EventLog.WriteEntry("HMTest", "backup done", EventLogEntryType.Information, 502)

        ' The filters are a 2x1 array: row 0 holds the value ("Information") and row 1 the field
        ' it applies to ("TY"); the last argument, 1, is passed as the filter count.
        Dim filters(,) As String = {{"Information"}, {"TY"}}
        ' With Exclusion, events matching the filter are dropped, so only the Warning entry
        ' survives.
        HM.Parameters.EventFilterLogic = "Exclusion"
        Dim excluded As String = HM.Checks.checkEvent(bookmark, filters, 1)
        Assert.Contains("disk almost full", excluded)
        Assert.DoesNotContain("backup done", excluded)

        ' With Inclusion, only events matching the filter are kept: here event ID 502.
        HM.Parameters.EventFilterLogic = "Inclusion"
        Dim included As String = HM.Checks.checkEvent(bookmark, {{"502"}, {"ID"}}, 1)
        Assert.Contains("backup done", included)
        Assert.DoesNotContain("disk almost full", included)

        ' the bookmark has moved past both events: nothing is reported again
        Assert.True(String.CompareOrdinal(Settings.GetValue("CheckEvent", "EventCheckLastLog"), bookmark) > 0)
        ' The bookmark read back from the parameters now lies past both entries, so even the
        ' matching filter finds nothing.
        Assert.Equal("OK", HM.Checks.checkEvent(HM.Parameters.EventCheckLastLog, {{"502"}, {"ID"}}, 1))
    End Sub
End Class
