''' <summary>
''' Decides whether a check result should raise an alert and delivers it by mail, a configured text
''' log and NET SEND, each switched on by its own Parameters flag. ProcessNotificationEngine applies
''' the configured notification rule to the current result, the earlier status and the caller's
''' last-alert time, and calls SendNotification only when the rule allows it. SendNotification then
''' runs each enabled channel in turn. Mail and NET SEND failures go to a local log.txt and the
''' Windows event log, while failures of the text-log writers go to the event log alone.
''' </summary>
Module Notifications

    ''' <summary>
    ''' The channels are independent, so any combination of the three flags may be on, and with none
    ''' on nothing is sent.
    ''' </summary>
    Public Function SendNotification(ByVal Subject, ByVal MessageString, ByVal Priority)
        If Parameters.NotificationMailEnabled = True Then
            EMailNotification(Subject, MessageString, Priority)
        End If
        If Parameters.NotificationLogFileEnabled = True Then
            TextFileNotification(Subject, MessageString, Priority)
        End If
        If Parameters.NotificationNETSENDEnabled = True Then
            NETSENDNotification(Subject, MessageString, Priority)
        End If
    End Function
    Public Function EventLogNotification(ByVal MessageString, ByVal Priority)
        Dim EventEntryType As EventLogEntryType
        ' Only the exact strings "High" and "Medium" map to Error and Warning, and any other
        ' priority is logged as Information.
        Select Case Priority
            Case "High"
                EventEntryType = EventLogEntryType.Error
            Case "Medium"
                EventEntryType = EventLogEntryType.Warning
            Case Else
                EventEntryType = EventLogEntryType.Information
        End Select
        System.Diagnostics.EventLog.WriteEntry("HealthMonitor", MessageString, EventEntryType, 1111)
    End Function
    Public Function TextFileNotification(ByVal Subject, ByVal MessageString, ByVal Priority)
        Dim oFS, f
        Try
            oFS = CreateObject("Scripting.FileSystemObject")
            ' FileSystemObject mode 8 appends, and True creates the file when it does not exist,
            ' so entries accumulate across runs.
            f = oFS.OpenTextFile(Parameters.NotificationLogFile, 8, True)
            f.writeline(Parameters.HostName & " - Priority: " & Priority)
            f.writeline(MessageString)
            f.writeline("__________________________________________________________________________")
            f.Close()
        Catch ex As Exception
            ' Failures here go straight to the event log rather than to TextFileLogging, so a
            ' broken log path does not lead to another file write.
            MessageString = ex.Message & vbCrLf & "-----------------" & vbCrLf & ex.ToString
            EventLogNotification(MessageString, "High")
        End Try
    End Function
    Public Function EMailNotification(ByVal Subject, ByVal MessageString, ByVal Priority)
        ' Line breaks become HTML breaks because the body is sent as HTML, where plain CRLF would
        ' not show.
        MessageString = "<html><p align='center'><font face='tahoma' size='2'>" & MessageString.Replace(vbCrLf, "<br>") & "<br><br><br><br><i>Visit&nbsp;<a href='http://www.project-site.example'>http://www.project-site.example</a></i></font></p></html>"
        Try
            Dim objMessage, objConfig, Fields
            objMessage = CreateObject("CDO.Message")
            objConfig = CreateObject("CDO.Configuration")
            Fields = objConfig.Fields
            If Parameters.NotificationSMTPAuthenticated = True Then
                Fields("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate") = 1
                Fields("http://schemas.microsoft.com/cdo/configuration/SendUserName") = Parameters.NotificationSMTPUsername
                Fields("http://schemas.microsoft.com/cdo/configuration/SendPassword") = Parameters.NotificationSMTPPassword
            End If
            ' sendusing 2 sends through the named SMTP server over the network, and a 15-second
            ' connection timeout keeps an unreachable server from stalling the check.
            Fields("http://schemas.microsoft.com/cdo/configuration/sendusing") = 2
            Fields("http://schemas.microsoft.com/cdo/configuration/smtpserver") = Parameters.NotificationSMTP
            Fields("http://schemas.microsoft.com/cdo/configuration/smtpConnectionTimeout") = 15
            Fields.Update()
            With objMessage
                .Configuration = objConfig
                .To = Parameters.NotificationReceiver
                .From = "HealthMonitor"
                .Sender = Parameters.NotificationSender
                .Subject = "HealthMonitor" & " - " & Subject & " on " & Parameters.HostName
                .HTMLBody = MessageString
                .Send()
            End With
        Catch ex As Exception
            ' By this point MessageString already holds the HTML-wrapped body, so the event log
            ' entry carries the markup.
            TextFileLogging(Now & vbCrLf & "Failed to send mail" & vbCrLf & ex.Message)
            EventLogNotification("Failed to send mail" & vbCrLf & MessageString, "High")
        End Try
    End Function
    Public Function NETSENDNotification(ByVal Subject, ByVal MessageString, ByVal Priority)
        Try
            ' NET SEND receives only "OK" or "Error", never the full result text.
            If MessageString <> "OK" Then
                MessageString = "Error"
            End If
            ' Double quotes are removed from the subject because the whole message is passed as
            ' one quoted argument to the command line.
            Shell("net send " & Parameters.NotificationNETSENDReceiver & " """ & Replace(CStr(Subject), """", "") & ": " & MessageString & """", AppWinStyle.Hide)
        Catch ex As Exception
            TextFileLogging(Now & vbCrLf & "Failed to NET SEND message" & vbCrLf & ex.Message)
            EventLogNotification("Failed to NET SEND message" & vbCrLf & MessageString, "High")
        End Try
    End Function
    Public Function TextFileLogging(ByVal MessageString)
        Dim oFS, f
        Try
            oFS = CreateObject("Scripting.FileSystemObject")
            ' Unlike TextFileNotification, this always appends to log.txt in the application
            ' folder, whatever log file is configured.
            f = oFS.OpenTextFile(System.AppDomain.CurrentDomain.BaseDirectory & "\log.txt", 8, True)
            f.writeline(MessageString)
            f.Close()
        Catch ex As Exception
            MessageString = ex.Message & vbCrLf & "-----------------" & vbCrLf & ex.ToString
            EventLogNotification(MessageString, "High")
        End Try
    End Function

    ''' <summary>
    ''' LastNotification is ByRef so that rule 3 can store the time of the alert it just sent back
    ''' into the caller's state.
    ''' </summary>
    Public Sub ProcessNotificationEngine(ByVal Result As String, ByVal CheckName As String, ByVal PreviousStatus As Boolean, _
 ByRef LastNotification As Date)

        Try
            Dim SendNotificationFlag As Boolean = False
            Dim NrOfHours As Integer
            ' Jag processar om msg skall skickas eller ej
            ' Jag skall skicka vid fel och vid överfart(rule=1)
            ' Jag skall inte skicka vid OK och ingen överfart(rule=2)
            ' Jag skall skicka vid Fel och om NrOfHours har passerat(rule=3)

            If Result = "OK" Then
                ' A recovery to OK is reported only when the previous status was False and the
                ' rule is not 1.
                If PreviousStatus = False AndAlso CDbl(Parameters.NotificationRule) <> 1 Then
                    SendNotificationFlag = True
                End If

            Else
                ' In these rules PreviousStatus True is treated as the check having been fine
                ' before this failure.
                Select Case Parameters.NotificationRule
                    ' Rule 1: Alltid
                    Case "1"
                        SendNotificationFlag = True
                        ' Rule 2: Endast vid övergång
                    Case "2"
                        ' Rule 2 reports only the first failure after a good state, and repeated
                        ' failures stay silent.
                        If PreviousStatus Then
                            SendNotificationFlag = True
                        End If
                        '  Rule 3:Vid fel om visst antal timmar har passerat sedan senaste larm
                    Case "3"
                        ' A new failure after a good state always alerts and restarts the timeout
                        ' clock.
                        If PreviousStatus Then
                            LastNotification = Now
                            SendNotificationFlag = True
                        Else
                            ' The timeout setting ends in " hour", so its length is cut off: "12
                            ' hour" has 7 characters, minus 5 leaves "12", which converts to 12.
                            NrOfHours = Left$(Parameters.NotificationTimeOut, Len(Parameters.NotificationTimeOut) - Len(" hour"))
                            ' DateDiff counts hour boundaries crossed, so 10:50 to 11:10 already
                            ' counts as 1 hour.
                            If DateDiff(DateInterval.Hour, LastNotification, Now) >= NrOfHours Then
                                SendNotificationFlag = True
                                ' Tid för utskick denna ggn
                                LastNotification = Now
                            End If
                        End If
                End Select
            End If

            ' Subject is the check name and the body is the raw result, always sent with High
            ' priority.
            If SendNotificationFlag = True Then
                SendNotification(CheckName, Result, "High")
            End If

        Catch exc As Exception
            ' Errors from the engine itself, such as an unparsable rule or timeout, are only
            ' written to log.txt and no alert is sent.
            TextFileLogging(Now & vbCrLf & exc.ToString)
        End Try
    End Sub

End Module
