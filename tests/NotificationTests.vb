Imports Xunit
Imports HM = HealthMonitor

''' <summary>The notification engine's rules and its channels.</summary>
<Collection("registry")>
Public Class NotificationTests
    ''' <summary>
    ''' xUnit creates a new instance per test, so each test gets its own empty temporary log file.
    ''' </summary>
    Private ReadOnly logFile As String = IO.Path.GetTempFileName()

    ''' <summary>
    ''' Only the log-file channel is on, and the timeout of "3 Hour" is the interval that rule 3
    ''' waits between repeated failures.
    ''' </summary>
    Public Sub New()
        Settings.Reset()
        HM.Parameters.HostName = Environment.MachineName
        HM.Parameters.NotificationMailEnabled = False
        HM.Parameters.NotificationNETSENDEnabled = False
        HM.Parameters.NotificationLogFileEnabled = True
        HM.Parameters.NotificationLogFile = logFile
        HM.Parameters.NotificationTimeOut = "3 Hour"
    End Sub

    ''' <summary>Runs the engine once and tells whether a notification went to the log file.</summary>
    Private Function Sends(ByVal rule As String, ByVal result As String, ByVal previousStatus As Boolean, ByRef lastNotification As Date) As Boolean
        ' The file is emptied first, so the result reflects this call only; the "Priority: High"
        ' marker appears on recoveries as well, as rule 2's OK case shows.
        HM.Parameters.NotificationRule = rule
        IO.File.WriteAllText(logFile, "")
        ' lastNotification is passed ByRef, and under rule 3 the engine moves it to the time of
        ' the notification it sends.
        HM.Notifications.ProcessNotificationEngine(result, "Check Disk", previousStatus, lastNotification)
        Return IO.File.ReadAllText(logFile).Contains("Priority: High")
    End Function

    <Fact>
    Public Sub RulesDecideWhenToSend()
        Dim last As Date = Now
        ' rule 1: every failure, no recovery
        Assert.True(Sends("1", "Disk full", True, last))
        ' previousStatus True means the previous check passed; rule 1 sends on every failure
        ' whatever came before.
        Assert.True(Sends("1", "Disk full", False, last))
        Assert.False(Sends("1", "OK", False, last))
        ' rule 2: only the change to failure, and the recovery
        Assert.True(Sends("2", "Disk full", True, last))
        ' Under rule 2 a failure that follows a failure sends nothing, and an OK after a failure
        ' sends the recovery.
        Assert.False(Sends("2", "Disk full", False, last))
        Assert.True(Sends("2", "OK", False, last))
        Assert.False(Sends("2", "OK", True, last))
        ' rule 3: the first failure, then again only after NotificationTimeOut hours, and the recovery
        last = Now.AddDays(-1)
        ' A day has passed since the last notification, well over 3 hours, so the failure is sent
        ' and last is moved to now.
        Assert.True(Sends("3", "Disk full", True, last))
        Assert.True(Now.Subtract(last).TotalMinutes < 1)
        Assert.False(Sends("3", "Disk full", False, last))
        ' Four hours back is past the 3-hour timeout, so the failure is sent again; the call moves
        ' last to now, and the next one right after is held back.
        last = Now.AddHours(-4)
        Assert.True(Sends("3", "Disk full", False, last))
        Assert.False(Sends("3", "Disk full", False, last))
        ' A recovery is sent whatever the timeout.
        Assert.True(Sends("3", "OK", False, last))
        Assert.Contains("Disk full", If(Sends("1", "Disk full", True, last), IO.File.ReadAllText(logFile), ""))
    End Sub

    <Fact>
    Public Sub MailAndNetSendReachTheirTargets()
        Dim port As Integer = Settings.FreePort()
        ' aiosmtpd listens on the free port and prints each message it receives; -u makes Python's
        ' output unbuffered, so lines arrive as the messages do.
        Dim info As New ProcessStartInfo("/usr/bin/python3", "-u -m aiosmtpd -n -l 127.0.0.1:" & port) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim received As New Text.StringBuilder()
        Using smtp As Process = Process.Start(info)
            ' Output lines arrive on another thread, so both writing and reading the buffer take
            ' the same lock.
            AddHandler smtp.OutputDataReceived, Sub(s, e)
                                                    SyncLock received
                                                        received.AppendLine(e.Data)
                                                    End SyncLock
                                                End Sub
            smtp.BeginOutputReadLine()
            Try
                ' Waits until the SMTP server accepts connections before sending.
                WaitFor(Function() PortOpen(port))
                HM.Parameters.NotificationLogFileEnabled = False
                HM.Parameters.NotificationMailEnabled = True
                ' Host and port go in one "host:port" string.
                HM.Parameters.NotificationSMTP = "127.0.0.1:" & port
                HM.Parameters.NotificationSender = "healthmonitor@localhost"
                HM.Parameters.NotificationReceiver = "admin@localhost"
                HM.Parameters.NotificationNETSENDEnabled = True
                HM.Parameters.NotificationNETSENDReceiver = "ADMINPC"
                HM.Notifications.SendNotification("Check Disk", "Disk C: is full", "High")
                WaitFor(Function()
                            SyncLock received
                                Return received.ToString().Contains("Disk C: is full")
                            End SyncLock
                        End Function)
                Dim text As String = received.ToString()
                Assert.Contains("Subject: HealthMonitor - Check Disk on " & Environment.MachineName, text)
                Assert.Contains("To: admin@localhost", text)
                Assert.Contains("Disk C: is full", text)
            Finally
                smtp.Kill()
            End Try
        End Using
        ' The net-send message goes to the file named by the NETSEND_LOG environment variable,
        ' which may appear only after a delay.
        Dim netSendLog As String = Environment.GetEnvironmentVariable("NETSEND_LOG")
        WaitFor(Function() IO.File.Exists(netSendLog))
        ' The line holds the receiver, the check name and the word Error.
        Assert.Contains("ADMINPC: Check Disk: Error", IO.File.ReadAllText(netSendLog))
    End Sub
End Class
