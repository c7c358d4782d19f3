Imports Xunit

<Collection("registry")>
Public Class DBLoggingTests
    <Fact>
    Public Sub LogCheckDiskRejectsATooLongDeviceId()
        Settings.Reset()
        Dim sql As New DBLogging.MSSQLLogging With {.SQLServerName = "127.0.0.1,1", .Database = "Healthmonitor", .Login = "sa", .Password = "x"}
        sql.Log_CheckDisk("host", "C:\", "100", "200", 50, "OK")
        Dim log As String = Settings.ReadLog()
        Assert.Contains("WMIDeviceID (C:\) parameter is invalid", log)
        Assert.DoesNotContain("Exception", log)
        Assert.Equal("", sql.ErrorLog)
    End Sub
End Class
