Imports System
Imports System.Diagnostics
Imports System.Reflection
Imports System.Resources
Imports System.ServiceProcess
Imports System.Timers
Imports System.Security.Permissions

Module Conversion

    ''' <summary>
    ''' Characters 1-4 of a WMI datetime are the year, 5-6 the month and 7-8 the day. They come
    ''' back as month/day/year whatever the culture. Mid returns "" for positions past the end,
    ''' so an empty input gives "//".
    ''' </summary>
    Function ConvWMIDate(ByVal WMIDateTime)
        Dim year As String
        Dim month As String
        Dim day As String
        year = Mid(WMIDateTime, 1, 4)
        month = Mid(WMIDateTime, 5, 2)
        day = Mid(WMIDateTime, 7, 2)
        Return (month & "/" & day & "/" & year)

    End Function
    ''' <summary>
    ''' Characters 9-14 hold hours, minutes and seconds. Each Mid start position is 1-based.
    ''' </summary>
    Function ConvWMITime(ByVal WMIDateTime)
        Dim hour As String
        Dim minute As String
        Dim second As String
        hour = Mid(WMIDateTime, 9, 2)
        minute = Mid(WMIDateTime, 11, 2)
        second = Mid(WMIDateTime, 13, 2)
        Return (hour & ":" & minute & ":" & second)

    End Function
End Module
Public Class HealthMonitor
    Inherits System.ServiceProcess.ServiceBase
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New HealthMonitor}

        ' Run blocks until every service in the array has stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub


    'Required for Windows service apps
    'This method must be manually added, it cannot be modified using the Designer.
    'Do not modify this using the Code Editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'CheckDiskTimer
        '
        Me.CheckDiskTimer = New System.Timers.Timer
        Me.CheckServiceTimer = New System.Timers.Timer
        Me.CheckEventTimer = New System.Timers.Timer
        Me.CheckMemoryTimer = New System.Timers.Timer
        Me.CheckCPUTimer = New System.Timers.Timer
        CType(Me.CheckDiskTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CheckServiceTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CheckEventTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CheckMemoryTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CheckCPUTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.CheckDiskTimer.Interval = 1000
        Me.CheckMemoryTimer.Interval = 1000
        Me.CheckCPUTimer.Interval = 1000

        ' 
        'HealthMonitor
        ' 
        Me.ServiceName = "HealthMonitor"
        CType(Me.CheckDiskTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CheckServiceTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CheckEventTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CheckMemoryTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CheckCPUTimer, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub


    ' Dispose of objects that need it here.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' OnStart: Put startup code here
    '   - Start threads, get inital data, etc.
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim ex As Exception

        Try

            'get the assembly version
            Parameters.Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
            Notifications.TextFileLogging(Now() & vbCrLf & "Starting HealthMonitor " & Parameters.Version & vbCrLf & "-----------------")

            'If th eventlog source is not created, created it
            If EventLog.SourceExists("HealthMonitor") = False Then
                EventLog.CreateEventSource("HealthMonitor", "Application")
            End If

            'Set the local computer and mark every check as working in the registry
            Parameters.strComputer = "."

            'Get the hostname of the system
            If Parameters.strComputer = "." Then
                ' Exceptions here are not caught locally. They reach the Catch in OnStart,
                ' which ends the start before the registry writes, parameters and timers.
                GetHostname()
            End If

            ' The flags are written before readParameters, so every check shows as working
            ' even when the parameters fail to load and nothing is checked.
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckService\CheckStatus", True)
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckDisk\CheckStatus", True)
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckMemory\CheckStatus", True)
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CheckStatus", True)
            ' The change times start at service start, so the first state change is measured
            ' from here.
            Parameters.DiskCheckChangedStatus = Now()
            Parameters.CPUCheckChangedStatus = Now()
            Parameters.ServiceCheckChangedStatus = Now()
            Parameters.MemoryCheckChangedStatus = Now()


            If Parameters.readParameters = False Then
                EventLog.WriteEntry("HealthMonitor", "Error reading parameters, system is not checked", EventLogEntryType.Error, 1111)
                ' The service keeps running with no timers enabled.
                Exit Sub
            End If

            'Start the checks timer for each check if enabled
            If Parameters.DiskCheckEnabled Then
                ' The configured time is in seconds and is converted to milliseconds, so 60
                ' becomes 60000. A time of zero or less makes Interval throw, and the Catch below
                ' then ends the start.
                CheckDiskTimer.Interval = Parameters.DiskCheckTime * 1000
                CheckDiskTimer.Enabled = True
            End If

            If Parameters.EventCheckEnabled Then
                CheckEventTimer.Interval = Parameters.EventCheckTime * 1000
                CheckEventTimer.Enabled = True
            End If

            If Parameters.ServiceCheckEnabled Then
                CheckServiceTimer.Interval = Parameters.ServiceCheckTime * 1000
                CheckServiceTimer.Enabled = True
            End If

            If Parameters.CPUCheckEnabled Then
                CheckCPUTimer.Interval = Parameters.CPUCheckTime * 1000
                CheckCPUTimer.Enabled = True
            End If
            If Parameters.MemoryCheckEnabled Then
                CheckMemoryTimer.Interval = Parameters.MemoryCheckTime * 1000
                CheckMemoryTimer.Enabled = True
            End If

            'If MSSQL logging is enabled, start the connection to the databases and if the connection fails stop
            'MSSQL logging
            If Parameters.MSSQLEnabled Then
                Parameters.MSSQLLoggingObj.SQLServerName = Parameters.MSSQLServerName
                Parameters.MSSQLLoggingObj.Database = Parameters.MSSQLDBName
                Parameters.MSSQLLoggingObj.Login = Parameters.MSSQLLogin

                Parameters.MSSQLLoggingObj.Password = Parameters.MSSQLPassword
                Parameters.MSSQLLoggingObj.StartConn()
                If Parameters.MSSQLLoggingObj.ConnStatus <> "Open" Then
                    ' Turning logging off here also stops OnStop from calling StopConn on a
                    ' connection that never opened.
                    Parameters.MSSQLEnabled = False
                    EventLog.WriteEntry("HealthMonitor", "Failed to connect to SQL server" & vbCrLf & Parameters.MSSQLLoggingObj.ErrorLog, EventLogEntryType.Error, 1111)
                End If
            End If
        Catch ex
            ' Startup errors go to the text log and are thrown on, so the service fails to start
            ' and the service manager reports it.
            TextFileLogging(Now() & vbCrLf & ex.Message & vbCrLf & ex.ToString & vbCrLf & "-----------------")
            Throw
        End Try

    End Sub

    ' OnStop: Put your stop code here
    ' - Stop threads, set final data, etc.
    Protected Overrides Sub OnStop()

        Notifications.TextFileLogging(Now() & vbCrLf & "Stopping HealthMonitor " & Parameters.Version & vbCrLf & "-----------------")
        ' The timers are stopped before the SQL connection is closed, so no new check starts
        ' against a closed connection.
        CheckDiskTimer.Enabled = False
        CheckEventTimer.Enabled = False
        CheckServiceTimer.Enabled = False
        CheckCPUTimer.Enabled = False
        CheckMemoryTimer.Enabled = False
        If Parameters.MSSQLEnabled Then
            Parameters.MSSQLLoggingObj.StopConn()
        End If
    End Sub

#Region "Timer Checks Events"
    Friend WithEvents CheckEventTimer As System.Timers.Timer
    Friend WithEvents CheckServiceTimer As System.Timers.Timer
    Friend WithEvents CheckMemoryTimer As System.Timers.Timer
    Friend WithEvents CheckCPUTimer As System.Timers.Timer
    Friend WithEvents CheckDiskTimer As System.Timers.Timer


    Private Sub CheckServiceTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CheckServiceTimer.Elapsed
        'If the check was requested on demand (interval of 1), restore
        'the configured interval and restart the timer if the check is enabled
        If CheckServiceTimer.Interval = 1 Then
            CheckServiceTimer.Stop()
            CheckServiceTimer.Interval = Parameters.ServiceCheckTime * 1000
            If Parameters.ServiceCheckEnabled Then CheckServiceTimer.Start()
        End If
        SubmitCheckServices()

    End Sub
    Private Sub CheckEventTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CheckEventTimer.Elapsed

        SubmitCheckEvent()

    End Sub
    Private Sub CheckDiskTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CheckDiskTimer.Elapsed
        SubmitCheckDisk()
    End Sub
    Private Sub CheckMemoryTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CheckMemoryTimer.Elapsed

        SubmitCheckMemory()


    End Sub
    Private Sub CheckCPUTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CheckCPUTimer.Elapsed
        SubmitCheckCPU()
    End Sub
#End Region


    Private Sub SubmitCheckDisk()
        Try
            Dim Result As String
            Result = Checks.checkDisk(Parameters.DiskCheckType, Parameters.DiskThreshold)
            ' The notification engine gets the status from before this run, so it can compare
            ' it with Result. Only the exact text "OK" counts as success, and any other text
            ' is a failure.
            Notifications.ProcessNotificationEngine(Result, "Check Disk", Parameters.DiskCheckStatus, Parameters.DiskCheckChangedStatus)

            If Result = "OK" Then
                Parameters.DiskCheckStatus = True
            Else
                Parameters.DiskCheckStatus = False
            End If
            ' Registry key names ignore case, so "Checkdisk" is the same key OnStart writes as
            ' "CheckDisk".
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Checkdisk\CheckStatus", Parameters.DiskCheckStatus)
        Catch ex As Exception
            TextFileLogging(Now() & vbCrLf & ex.Message() & vbCrLf & ex.ToString & vbCrLf & "-----------------")
        End Try

    End Sub
    Private Sub SubmitCheckServices()
        Try
            Dim i As Integer
            Dim HasTerm As Integer
            Dim Result As String
            Dim nextFilter As String
            i = 0
            nextFilter = ""
            HasTerm = 0
            ' The upper bound is inclusive, so NumOfService is the last index, not the count.
            For i = 0 To Parameters.NumOfService
                ' Row 0 of ServiceArray holds the "1" enable flag and row 1 holds the display
                ' name. HasTerm marks whether a term has already been added, so only later terms
                ' get " OR ". With enabled names A and B the filter is " DisplayName ='A' OR
                ' DisplayName='B'". If no service is enabled, the filter stays empty.
                If Parameters.ServiceArray(0, i) = "1" And HasTerm = 1 Then
                    nextFilter = nextFilter & " OR DisplayName='" & EscapeWql(Parameters.ServiceArray(1, i)) & "'"
                ElseIf Parameters.ServiceArray(0, i) = "1" And HasTerm = 0 Then
                    nextFilter = nextFilter & " DisplayName ='" & EscapeWql(Parameters.ServiceArray(1, i)) & "'"
                    HasTerm = 1
                Else
                End If

            Next i
            Result = Checks.checkService(nextFilter)

            Notifications.ProcessNotificationEngine(Result, "Check Service", Parameters.ServiceCheckStatus, Parameters.ServiceCheckChangedStatus)

            If Result = "OK" Then
                Parameters.ServiceCheckStatus = True
            Else
                Parameters.ServiceCheckStatus = False
            End If
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckService\CheckStatus", Parameters.ServiceCheckStatus)
        Catch ex As Exception
            TextFileLogging(Now() & vbCrLf & ex.Message() & vbCrLf & ex.ToString & vbCrLf & "-----------------")
        End Try

    End Sub

    'Escapes a value for use inside a quoted WQL string literal
    Private Function EscapeWql(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        ' Backslashes are doubled first, so the backslash added before a quote is not doubled
        ' again. For example, a'b becomes a\'b.
        Return value.Replace("\", "\\").Replace("'", "\'")
    End Function

    Private Sub SubmitCheckCPU()
        Try
            Dim Result As String
            Result = Checks.checkCPU(Parameters.CPUCheckType, Parameters.CPUThreshold)
            Notifications.ProcessNotificationEngine(Result, "Check CPU", Parameters.CPUCheckStatus, Parameters.CPUCheckChangedStatus)
            If Result = "OK" Then
                Parameters.CPUCheckStatus = True
            Else
                Parameters.CPUCheckStatus = False
            End If
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CheckStatus", Parameters.CPUCheckStatus)
        Catch ex As Exception
            TextFileLogging(Now() & vbCrLf & ex.Message() & vbCrLf & ex.ToString & vbCrLf & "-----------------")
        End Try
    End Sub

    Private Sub SubmitCheckMemory()
        Try
            Dim Result As String
            Result = Checks.checkMemory(Parameters.MemoryCheckType, Parameters.MemoryThreshold)
            Notifications.ProcessNotificationEngine(Result, "Check Memory", Parameters.MemoryCheckStatus, Parameters.MemoryCheckChangedStatus)
            If Result = "OK" Then
                Parameters.MemoryCheckStatus = True
            Else
                Parameters.MemoryCheckStatus = False
            End If
            WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckMemory\CheckStatus", Parameters.MemoryCheckStatus)
        Catch ex As Exception
            TextFileLogging(Now() & vbCrLf & ex.Message() & vbCrLf & ex.ToString & vbCrLf & "-----------------")
        End Try

    End Sub

    Private Sub SubmitCheckEvent()
        Try
            Dim Result As String
            Result = Checks.checkEvent(Parameters.EventCheckLastLog, Parameters.EventFilters, Parameters.EventFiltersNumber)

            'If the event check fails then send a notification
            If Result = "OK" Then
                'nothing to do
            Else
                ' No status is kept for this check, so every failing run sends a new
                ' notification at "High".
                Notifications.SendNotification("Check Event", Result, "High")
            End If
        Catch ex As Exception
            TextFileLogging(Now() & vbCrLf & ex.Message() & vbCrLf & ex.ToString & vbCrLf & "-----------------")
        End Try
    End Sub

    Private Sub GetHostname()
        Dim objWMIService As Object
        Dim colItems As Object
        Dim objItem As Object
        objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & Parameters.strComputer & "\root\cimv2")
        colItems = objWMIService.ExecQuery("Select * from Win32_ComputerSystem")
        ' The loop keeps the last name returned. The local machine has a single
        ' Win32_ComputerSystem instance.
        For Each objItem In colItems
            Parameters.HostName = objItem.name
        Next
    End Sub

    Protected Overrides Sub OnCustomCommand(ByVal command As Integer)
        Dim ex As Exception
        Try
            ' Codes 128 to 255 are the range for custom service commands, and codes below 128
            ' are reserved by the system. Codes that match nothing here are ignored.
            If (command = 128) Then
                SubmitCheckDisk()
            End If
            If (command = 129) Then
                ' The service check does not run here. A 1 ms interval makes the timer fire
                ' almost at once, so the check runs on a timer thread and this call returns
                ' straight away. The other commands run their check synchronously.
                CheckServiceTimer.Stop()
                CheckServiceTimer.Interval = 1
                CheckServiceTimer.Start()
            End If
            If (command = 130) Then
                SubmitCheckCPU()
            End If
            If (command = 131) Then
                SubmitCheckMemory()
            End If
        Catch ex
            TextFileLogging(Now() & vbCrLf & ex.Message() & vbCrLf & ex.ToString & vbCrLf & "-----------------")
        End Try
    End Sub

End Class
