' Runs health checks against the machine named by HostName through WMI queries: disk space, event
' log entries, service states, processor load and physical memory. Each public check returns the
' literal "OK" when nothing crossed its threshold. Otherwise it returns a readable notification
' that starts with a timestamped header and separates several failing items with divider lines.
' When MSSQLEnabled is set, results also go to MSSQLLoggingObj: the disk, service and memory
' checks log every item examined, the event check logs only reported events, and the CPU check
' logs one row. The event check carries a time mark between calls through EventCheckLastLog and a
' registry value.
Imports System.ServiceProcess
Imports System.Threading
Imports System.Data.SqlClient
Imports System.IO

Module Checks
    ''' <summary>
    ''' Checks every local fixed disk (DriveType 3) in one of two modes. With "Percentage",
    ''' DiskThresholdPar is the minimum free percentage to keep. With any other mode string, it is
    ''' the minimum free megabytes.
    ''' </summary>
    Public Function checkDisk(ByVal DiskCheckTypePar As String, ByVal DiskThresholdPar As Long) As String
        Dim colDisks
        Dim objDisk
        Dim objDiskPercentage
        Dim DiskStatus As String
        Dim MessageString As String
        Dim objDiskUsedSpace
        Dim objWMIService
        Dim objDiskSize
        Dim objDiskFreeSpaceMB

        Dim sQueryStringDisk As String = "SELECT * FROM Win32_LogicalDisk WHERE DriveType = 3"
        MessageString = "OK"
        Try
            objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate,(Backup)}!\\" & _
               HostName & "\root\cimv2")
            colDisks = objWMIService.ExecQuery(sQueryStringDisk)
            For Each objDisk In colDisks
                DiskStatus = "OK"
                ' FreeSpace and Size arrive in bytes, so dividing twice by 1024 gives fractional
                ' megabytes. Int truncates them only when they are printed or logged.
                objDiskFreeSpaceMB = objDisk.FreeSpace / 1024 / 1024
                objDiskSize = objDisk.Size / 1024 / 1024
                objDiskUsedSpace = objDiskSize - objDiskFreeSpaceMB
                ' This is percent used. Example: size 100000 MB, free 8000 MB gives used 92000 MB
                ' and 92.
                objDiskPercentage = (objDiskUsedSpace / objDiskSize) * 100
                If DiskCheckTypePar = "Percentage" Then
                    ' The threshold is the free percentage to keep. With DiskThresholdPar 10 the
                    ' limit is 90, so the 92 percent drive in the example above is an Error, while
                    ' a drive at exactly 90 passes.
                    If objDiskPercentage > (100 - DiskThresholdPar) Then
                        DiskStatus = "Error"
                        ' The first failing drive replaces "OK" with a header, and later failures
                        ' add a divider before their details. The caller can therefore test the
                        ' whole result against "OK".
                        If MessageString = "OK" Then
                            MessageString = "Check Disk Notification at " & Now() & vbCrLf _
                            & vbCrLf
                        Else
                            MessageString = MessageString & "________________________________________________" & vbCrLf
                        End If
                        MessageString = MessageString & "DriveType: " & vbTab & "Local hard disk." & vbCrLf & _
                                        "Drive " & objDisk.DeviceID & vbCrLf & "File System: " & vbTab & _
                                        objDisk.FileSystem & vbCrLf & _
                                        "Drive Size = " & Int(objDiskSize) & "Mb" & vbCrLf & _
                                        "Current free space = " & Int(objDiskFreeSpaceMB) & " Mb" & _
                                        vbCrLf & "Volume Name = " & objDisk.VolumeName & vbCrLf & _
                                        "Percentage Used = " & objDiskPercentage & vbCrLf
                    End If
                Else
                    ' Any mode other than "Percentage" compares free megabytes directly. For
                    ' example, DiskThresholdPar 10240 flags a drive with 8000 MB free.
                    If objDiskFreeSpaceMB < DiskThresholdPar Then
                        DiskStatus = "Error"
                        If MessageString = "OK" Then
                            MessageString = "Check Disk Notification at " & Now() & vbCrLf _
                            & vbCrLf
                        Else
                            MessageString = MessageString & "________________________________________________" & vbCrLf
                        End If
                        MessageString = MessageString & "DriveType: " & vbTab & "Local hard disk." & vbCrLf & _
                                        "Drive " & objDisk.DeviceID & vbCrLf & "File System: " & vbTab & _
                                        objDisk.FileSystem & vbCrLf & _
                                        "Drive Size = " & Int(objDiskSize) & "Mb" & vbCrLf & _
                                        "Current free space = " & Int(objDiskFreeSpaceMB) & " Mb" & _
                                        vbCrLf & "Volume Name = " & objDisk.VolumeName & vbCrLf & _
                                        "Percentage Used = " & objDiskPercentage & vbCrLf
                    End If
                End If
                ' Every drive is logged, passing or not. CInt rounds the percentage (92.4 becomes
                ' 92), while the MB figures are truncated by Int.
                If MSSQLEnabled Then
                    MSSQLLoggingObj.Log_CheckDisk(HostName, CStr(objDisk.DeviceID), CStr(Int(objDiskFreeSpaceMB)), CStr(Int(objDiskSize)), CInt(objDiskPercentage), DiskStatus)
                End If
            Next

        Catch exc As Exception
            ' An exception ends the loop, and the caller receives whatever MessageString held at
            ' that point. That is still "OK" if no drive had failed before the error.
            TextFileLogging(Now() & vbCrLf & "QueryString = " & _
                            sQueryStringDisk & vbCrLf & exc.Message & vbCrLf & _
                            exc.ToString & vbCrLf & "-----------------")
        End Try
        checkDisk = MessageString
    End Function
    ''' <summary>
    ''' Reads event records newer than EventCheckLastLogPar and reports those FilterEvents accepts.
    ''' It then advances the time mark to the newest TimeGenerated seen among all records, reported
    ''' or not. Filters are read as FilteredID(0, i) for the value and FilteredID(1, i) for the
    ''' kind, for i below N_Of_Filters.
    ''' </summary>
    Public Function checkEvent(ByVal EventCheckLastLogPar As String, ByVal FilteredID(,) As String, ByVal N_Of_Filters As Integer) As String
        Dim colLogFiles
        Dim objLogFile
        Dim sQueryStringEvent As String = "SELECT * FROM Win32_NTLogEvent "
        ' A blank mark drops the WHERE clause, so every record in every log is read. Otherwise the
        ' mark is placed inside quotes in the WQL text, so it must use the same format WMI returns
        ' for TimeGenerated.
        If Trim$(EventCheckLastLogPar) <> "" Then
            sQueryStringEvent = sQueryStringEvent & "WHERE TimeGenerated > '" & EventCheckLastLogPar & "' "
        End If
        Dim MessageString As String = "OK"
        Dim CategoryString As String
        Dim UserString As String
        Dim EventMessage As String
        Dim MaxTime As String
        Dim WshShell
        Dim objWMIService

        Try
            WshShell = CreateObject("Wscript.Shell")
            objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate,(Security,Backup)}!\\" _
                                     & HostName & "\root\cimv2")
            colLogFiles = objWMIService.ExecQuery(sQueryStringEvent)
            ' MaxTime starts at the previous mark, so the mark can only move forward.
            MaxTime = EventCheckLastLogPar

            For Each objLogFile In colLogFiles
                With objLogFile
                    ' Null properties are swapped for placeholders before filtering and logging,
                    ' so FilterEvents and the SQL logger receive text.
                    If IsDBNull(.CategoryString) Then
                        CategoryString = "None"
                    Else
                        CategoryString = .CategoryString
                    End If
                    If IsDBNull(.User) Then
                        UserString = "N/A"
                    Else
                        UserString = .User
                    End If
                    If IsDBNull(.Message) Then
                        EventMessage = "N/A"
                    Else
                        EventMessage = .Message
                    End If
                    If FilterEvents(.EventCode, CategoryString, .SourceName, .Type, EventMessage, FilteredID, N_Of_Filters) Then
                        If MessageString = "OK" Then
                            MessageString = "Check Event Notification at " & Now() & vbCrLf & vbCrLf
                        Else
                            MessageString = MessageString & "________________________________________________" & vbCrLf
                        End If
                        MessageString = MessageString & "Log File:        " & .LogFile & vbCrLf & _
                                                  "Record Number:   " & .RecordNumber & vbCrLf & _
                                                  "Type:            " & .Type & vbCrLf & _
                                                  "Time Generated:  " & .TimeGenerated & vbCrLf & _
                                                  "Source:          " & .SourceName & vbCrLf & _
                                                  "Category:        " & CategoryString & vbCrLf & _
                                                  "Category String: " & .CategoryString & vbCrLf & _
                                                  "Event:           " & .EventCode & vbCrLf & _
                                                  "User:            " & UserString & vbCrLf & _
                                                  "Computer:        " & .ComputerName & vbCrLf & _
                                                  "Message:         " & EventMessage & vbCrLf

                        If MSSQLEnabled Then
                            MSSQLLoggingObj.Log_CheckEvent(HostName, CStr(.LogFile), CInt(.RecordNumber), CStr(.Type), _
                                                           CStr(.TimeGenerated), CStr(.SourceName), _
                                                           CategoryString, CInt(.EventCode), UserString, EventMessage)

                        End If

                    End If
                    ' The mark is updated for every record, including filtered-out ones, so
                    ' excluded events also fall behind the next mark.
                    If .TimeGenerated > MaxTime Then
                        MaxTime = .TimeGenerated
                    End If
                End With
            Next

            ' The mark is written only when it has advanced. Assigning the ByVal parameter changes
            ' only the local copy. EventCheckLastLog carries the new mark to later calls, and the
            ' registry value stores it.
            If EventCheckLastLogPar < MaxTime Then
                EventCheckLastLogPar = MaxTime
                EventCheckLastLog = MaxTime
                WshShell.RegWrite("HKLM\SOFTWARE\HealthMonitor\CheckEvent\EventCheckLastLog", EventCheckLastLogPar, "REG_SZ")
            End If

        Catch exc As Exception
            ' An error before this point skips the mark update, and the partly built MessageString
            ' is still returned.
            TextFileLogging(Now() & vbCrLf & exc.Message & vbCrLf & _
                            "QueryString: " & sQueryStringEvent & vbCrLf & "-----------------" & vbCrLf & _
                            exc.ToString)

        End Try

        Return MessageString
    End Function
    ''' <summary>
    ''' Decides whether one event is reported. With EventFilterLogic "Exclusion", an event is
    ''' reported unless some filter matches it. With any other value, it is reported only if some
    ''' filter matches. Every filter is examined, last index first, with no early exit, so filter
    ''' order does not change the result. With N_Of_Filters 0, exclusion reports everything and
    ''' inclusion reports nothing.
    ''' </summary>
    Private Function FilterEvents(ByVal ID As String, ByVal Category As String, ByVal Source As String, ByVal Type As String, ByVal Message As String, ByVal FilteredID(,) As String, ByVal N_Of_Filters As Integer) As Boolean
        Dim Filter As String
        If EventFilterLogic = "Exclusion" Then
            FilterEvents = True
            While N_Of_Filters > 0
                N_Of_Filters = N_Of_Filters - 1
                ' Row 1 holds the kind code and row 0 the value to compare. A kind other than ID,
                ' CA, SO, TY or ME matches nothing.
                Filter = FilteredID(1, N_Of_Filters)
                If Filter = "ID" Then
                    If ID = FilteredID(0, N_Of_Filters) Then
                        FilterEvents = False
                    End If
                ElseIf Filter = "CA" Then
                    ' In this branch the category, source and type tests ignore case. The
                    ' inclusion branch below compares those three exactly, and only the message
                    ' test ignores case in both branches.
                    If UCase(Category) = UCase(FilteredID(0, N_Of_Filters)) Then
                        FilterEvents = False
                    End If
                ElseIf Filter = "SO" Then
                    If UCase(Source) = UCase(FilteredID(0, N_Of_Filters)) Then
                        FilterEvents = False
                    End If
                ElseIf Filter = "TY" Then
                    If UCase(Type) = UCase(FilteredID(0, N_Of_Filters)) Then
                        FilterEvents = False
                    End If
                ElseIf Filter = "ME" Then
                    ' Message filters match as a case-insensitive substring. A filter "timeout"
                    ' matches the message "The operation hit a TIMEOUT".
                    If InStr(UCase(Message), UCase(FilteredID(0, N_Of_Filters))) Then
                        FilterEvents = False
                    End If
                End If
            End While
        Else
            FilterEvents = False
            While N_Of_Filters > 0
                N_Of_Filters = N_Of_Filters - 1
                Filter = FilteredID(1, N_Of_Filters)
                If Filter = "ID" Then
                    ' Event codes are compared as text, so a filter "0007" does not match code 7.
                    If ID = FilteredID(0, N_Of_Filters) Then
                        FilterEvents = True
                    End If
                ElseIf Filter = "CA" Then
                    If Category = FilteredID(0, N_Of_Filters) Then
                        FilterEvents = True
                    End If
                ElseIf Filter = "SO" Then
                    If Source = FilteredID(0, N_Of_Filters) Then
                        FilterEvents = True
                    End If
                ElseIf Filter = "TY" Then
                    If Type = FilteredID(0, N_Of_Filters) Then
                        FilterEvents = True
                    End If
                ElseIf Filter = "ME" Then
                    If InStr(UCase(Message), UCase(FilteredID(0, N_Of_Filters))) Then
                        FilterEvents = True
                    End If
                End If
            End While
        End If
    End Function
    ''' <summary>
    ''' Reports every Win32_Service row selected by the caller's condition whose State is not
    ''' "Running". The condition is appended straight after "WHERE", so QueryStringWhereClause must
    ''' begin with a space, e.g. " StartMode = 'Auto'".
    ''' </summary>
    Public Function checkService(ByVal QueryStringWhereClause As String) As String
        Dim objWMIService
        Dim objService
        Dim ServiceStatus As String
        Dim colServices
        Dim sQueryStringService As String = "Select * from Win32_Service WHERE"
        Dim MessageString As String
        MessageString = "OK"
        Try
            sQueryStringService = sQueryStringService + QueryStringWhereClause
            objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate,(Backup)}!\\" _
               & HostName & "\root\cimv2")
            colServices = objWMIService.ExecQuery(sQueryStringService)
            For Each objService In colServices
                ServiceStatus = "OK"
                ' Only the exact text "Running" passes, so Stopped, Paused and pending states all
                ' count as errors.
                If objService.State <> "Running" Then
                    ServiceStatus = "Error"
                    If MessageString = "OK" Then
                        MessageString = "Check Service Notification at " & Now() & vbCrLf & vbCrLf
                    Else
                        MessageString = MessageString & "------------------------------------------------" & vbCrLf
                    End If
                    MessageString = MessageString & "Service Name: " & vbTab & objService.displayname & _
                    vbCrLf & "   Status: " & vbTab & objService.State & vbCrLf
                End If
                ' Every selected service is logged, running or not.
                If MSSQLEnabled Then
                    MSSQLLoggingObj.Log_CheckService(HostName, CStr(objService.displayname), CStr(objService.State), ServiceStatus)
                End If
            Next

        Catch exc As Exception
            ' On any exception the result is whatever had been built so far.
            TextFileLogging(Now() & vbCrLf & exc.Message & _
                vbCrLf & exc.ToString & vbCrLf & "-----------------")
        End Try
        checkService = MessageString
    End Function
    ''' <summary>
    ''' Turns the single snapshot from checkCPUNow into a confirmed alert by resampling. Brief
    ''' spikes that drop back under CPUThresholdPar are therefore not reported.
    ''' </summary>
    Public Function checkCPU(ByVal CPUCheckTypePar As String, ByVal CPUThresholdPar As Long) As String
        Dim MessageString As String
        Dim CPUStatus As String
        Dim CPUSamples As Integer
        Dim CheckCPUResult As String
        Dim CPUValue As String = Nothing
        CPUStatus = "OK"
        MessageString = "OK"
        Select Case CPUCheckTypePar
            Case "Simple"
                CPUSamples = 1
            Case "Medium"
                CPUSamples = 2
            Case "Accurate"
                CPUSamples = 3
        End Select
        CheckCPUResult = checkCPUNow(CPUThresholdPar, CPUValue)
        ' Resamples every 5 seconds while the load stays over the threshold. Simple takes one
        ' sample, Medium up to two, Accurate up to three; any OK sample ends the loop. Load is
        ' reported only if every sample exceeded. A mode not listed leaves CPUSamples at 0,
        ' giving one sample.
        While CPUSamples > 1 And CheckCPUResult <> "OK"
            Thread.Sleep(5000)
            CheckCPUResult = checkCPUNow(CPUThresholdPar, CPUValue)
            CPUSamples = CPUSamples - 1
        End While
        ' Example with threshold 80 and "Accurate": loads 85, 90, 95 take three samples five
        ' seconds apart and return the third sample's text. Loads 85, 70 stop after two samples
        ' and return "OK".
        If CheckCPUResult <> "OK" Then
            MessageString = CheckCPUResult
            CPUStatus = "Error"
        End If
        ' CPUValue holds the load from the last sample, passed back ByRef by checkCPUNow.
        If MSSQLEnabled Then
            MSSQLLoggingObj.Log_CheckCPU(HostName, CInt(CPUValue), CPUCheckTypePar, CPUStatus)
        End If
        Return MessageString
    End Function
    ''' <summary>
    ''' Takes one WMI snapshot of every processor and returns "OK" unless one reports LoadPercentage
    ''' above the threshold. With several processors, CPUValue ends as the last processor's load.
    ''' Each processor over the threshold rebuilds the message from scratch, so the text describes
    ''' the last one that exceeded it.
    ''' </summary>
    Function checkCPUNow(ByVal CPUThresholdPar As Long, ByRef CPUValue As String) As String
        Dim sQueryStringProcessor As String = "SELECT * FROM Win32_Processor"

        Dim colProcessors
        Dim objProcessor
        Dim objWMIService

        Try
            objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate,(Backup)}!\\" & _
                                            HostName & "\root\cimv2")
            colProcessors = objWMIService.ExecQuery(sQueryStringProcessor)
            ' An empty processor collection leaves the result at "OK".
            checkCPUNow = "OK"
            For Each objProcessor In colProcessors
                With objProcessor
                    CPUValue = .LoadPercentage
                    ' The test is strictly greater: with threshold 80, a load of 80 passes and 81
                    ' fails.
                    If .LoadPercentage > CInt(CPUThresholdPar) Then
                        MessageString = "Check CPU Error at " & Now() & vbCrLf

                        MessageString = MessageString & "Load Percentage: " & .LoadPercentage & "%" & _
                                        vbCrLf & vbCrLf

                        MessageString = MessageString & "Description: " & .Description & vbCrLf

                        MessageString = MessageString & "Processor ID: " & .ProcessorID & vbCrLf

                        MessageString = MessageString & "Status: " & .Status & vbCrLf

                        MessageString = MessageString & "Manufacturer: " & .Manufacturer & vbCrLf

                        ' AvailabilityToString turns the numeric Availability code into text.
                        MessageString = MessageString & "Availability: " & AvailabilityToString(.Availability) & vbCrLf

                        MessageString = MessageString & "Current Clock Speed: " & .CurrentClockSpeed & " MHz" & vbCrLf

                        MessageString = MessageString & "Maximum Clock Speed: " & .MaxClockSpeed & vbCrLf

                        MessageString = MessageString & "Level 2 Cache Size: " & .L2CacheSize & vbCrLf

                        MessageString = MessageString & "Level 2 Cache Speed: " & .L2CacheSpeed & vbCrLf

                        MessageString = MessageString & "Power Management Supported: " & .PowerManagementSupported

                        checkCPUNow = MessageString
                    End If

                End With
            Next

        Catch exc As Exception
            TextFileLogging(Now() & vbCrLf & exc.Message & _
                vbCrLf & exc.ToString & vbCrLf & "-----------------")
            ' An exception returns error text rather than "OK". checkCPU therefore treats a failed
            ' query like high load and resamples.
            checkCPUNow = "Check CPU Error at " & Now() & vbCrLf & exc.Message
        End Try
    End Function
    ''' <summary>
    ''' Maps the processor Availability code to a label. Codes 1 and 2, and any code outside 1 to
    ''' 17, give "Unknown".
    ''' </summary>
    Private Function AvailabilityToString(ByVal Code As Integer) As String
        Select Case Code
            Case 1, 2
                Return "Unknown"
            Case 3
                Return "Running/Full Power"
            Case 4
                Return "Warning"
            Case 5
                Return "In Test"
            Case 6
                Return "Not Applicable"
            Case 7
                Return "Power Off"
            Case 8
                Return "Off Line"
            Case 9
                Return "Off Duty"
            Case 10
                Return "Degraded"
            Case 11
                Return "Not Installed"
            Case 12
                Return "Install Error"
            Case 13
                Return "Power Save - Unknown"
            Case 14
                Return "Power Save - Low Power Mode"
            Case 15
                Return "Power Save - Standby"
            Case 16
                Return "Power Cycle"
            Case 17
                Return "Power Save - Warning"
            Case Else
                Return "Unknown"
        End Select
    End Function
    ''' <summary>
    ''' Applies the disk check's two modes to physical memory. With "Percentage", MemoryThresholdPar
    ''' is the minimum free percentage. With any other mode, it is the minimum free megabytes.
    ''' </summary>
    Public Function checkMemory(ByVal MemoryCheckTypePar As String, ByVal MemoryThresholdPar As Long) As String
        Dim colMemory
        Dim objMemory
        Dim objMemoryPercentage
        Dim MemoryStatus As String
        Dim MessageString As String
        Dim objMemoryUsedSpace
        Dim objWMIService
        Dim objMemorySize
        Dim objMemoryFreeSpaceMB

        Dim sQueryStringMemory As String = "SELECT * FROM Win32_OperatingSystem"
        MessageString = "OK"
        Try
            objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate,(Backup)}!\\" & _
               HostName & "\root\cimv2")
            colMemory = objWMIService.ExecQuery(sQueryStringMemory)
            For Each objMemory In colMemory
                MemoryStatus = "OK"
                ' Both properties are in kilobytes, so one division gives MB. Example: 8388608 KB
                ' total and 2097152 KB free give 8192 MB total, 2048 MB free and 75 percent used.
                ' Threshold 20 in percentage mode flags only above 80, so this passes.
                objMemorySize = objMemory.TotalVisibleMemorySize / 1024
                objMemoryFreeSpaceMB = objMemory.FreePhysicalMemory / 1024
                objMemoryUsedSpace = objMemorySize - objMemoryFreeSpaceMB
                objMemoryPercentage = (objMemoryUsedSpace / objMemorySize) * 100
                If MemoryCheckTypePar = "Percentage" Then
                    If objMemoryPercentage > (100 - MemoryThresholdPar) Then
                        MemoryStatus = "Error"
                        If MessageString = "OK" Then
                            MessageString = "Check Memory Notification at " & Now() & vbCrLf _
                            & vbCrLf
                        Else
                            MessageString = MessageString & "________________________________________________" & vbCrLf
                        End If
                        MessageString = MessageString & "Total Memory = " & Int(objMemorySize) & " Mb" & vbCrLf & _
                        "Available Memory = " & Int(objMemoryFreeSpaceMB) & " Mb" & vbCrLf & _
                                        "Percentage Used = " & objMemoryPercentage & vbCrLf
                    End If
                Else
                    ' With the figures above, a threshold of 4096 MB flags the 2048 MB free.
                    If objMemoryFreeSpaceMB < MemoryThresholdPar Then
                        MemoryStatus = "Error"
                        If MessageString = "OK" Then
                            MessageString = "Check Memory Notification at " & Now() & vbCrLf _
                            & vbCrLf
                        Else
                            MessageString = MessageString & "________________________________________________" & vbCrLf
                        End If
                        MessageString = MessageString & "Total Memory = " & Int(objMemorySize) & " Mb" & vbCrLf & _
                        "Available Memory = " & Int(objMemoryFreeSpaceMB) & " Mb" & vbCrLf & _
                                        "Percentage Used = " & objMemoryPercentage & vbCrLf
                    End If
                End If
                If MSSQLEnabled Then
                    ' Free memory is logged as the untruncated MB value in text form, unlike the
                    ' whole numbers shown in the message.
                    MSSQLLoggingObj.Log_CheckMemory(HostName, CStr(objMemoryFreeSpaceMB), CInt(objMemoryPercentage), MemoryStatus)
                End If
            Next

        Catch exc As Exception
            ' Errors are logged to the text file, and the function returns what it had built: "OK"
            ' if nothing had failed yet.
            TextFileLogging(Now() & vbCrLf & exc.Message & vbCrLf & _
             exc.ToString & vbCrLf & "-----------------")
        End Try
        checkMemory = MessageString
    End Function
End Module
