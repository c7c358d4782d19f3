' Keeps the monitor's settings in module-wide fields and moves them to and from
' HKLM\SOFTWARE\HealthMonitor in the registry. readParameters fills the fields from the registry
' and, only if every read succeeds, calls ReadStatus for the per-check status flags.
' writeParameters stores the fields back. loadDefaultParameters fills them with built-in values in
' memory and sets LoadedDefaultParameters, which stays set until writeParameters runs. Event
' filters and the service list are held as two-row arrays whose layout must match the value names
' under the Filters and ServiceList keys. The defaults also write a marker event with ID 9999 and
' use its time as the starting point for event checks.
Imports Microsoft.Win32

Module Parameters
    Public DiskThreshold As Double
    Public DiskCheckTime As Integer
    Public DiskCheckEnabled As Boolean
    Public DiskCheckType As String
    Public DiskCheckStatus As Boolean
    Public EventCheckTime As Integer
    Public EventCheckEnabled As Boolean
    Public EventCheckLastLog As String
    ''' <summary>
    ''' Row 0 holds the filter value and row 1 its two-letter type code (ID, SO, CA, TY or ME), with
    ''' columns 0 to EventFiltersNumber - 1; writeParameters and readParameters both rely on this
    ''' layout.
    ''' </summary>
    Public EventFilters(,) As String
    ''' <summary>
    ''' Number of used columns in EventFilters; writeParameters writes exactly this many filters, so
    ''' it must match the array's size.
    ''' </summary>
    Public EventFiltersNumber As Integer
    Public EventFilterLogic As String
    Public ServiceCheckTime As Integer
    Public ServiceCheckEnabled As Boolean
    ''' <summary>
    ''' Index of the last used column of ServiceArray, not a count: three services give 2, and an
    ''' empty ServiceList gives -1, so the write loop in writeParameters runs zero times.
    ''' </summary>
    Public NumOfService As Integer
    Public ServiceCheckStatus As Boolean
    Public CPUThreshold As Double
    Public CPUCheckTime As Integer
    Public CPUCheckEnabled As Boolean
    Public CPUCheckType As String
    Public CPUCheckStatus As Boolean
    Public MemoryThreshold As Double
    Public MemoryCheckTime As Integer
    Public MemoryCheckEnabled As Boolean
    Public MemoryCheckType As String
    Public MemoryCheckStatus As Boolean
    Public NotificationSMTP As String
    Public NotificationSender As String
    Public NotificationReceiver As String
    Public NotificationSMTPUsername As String
    Public NotificationSMTPPassword As String
    Public NotificationMailEnabled As Boolean
    Public NotificationSMTPAuthenticated As Boolean
    Public NotificationLogFile As String
    Public NotificationLogFileEnabled As Boolean
    Public NotificationRule As String
    Public NotificationTimeOut As String
    Public NotificationNETSENDReceiver As String
    Public NotificationNETSENDEnabled As Boolean
    Public MSSQLEnabled As Boolean
    Public MSSQLServerName As String
    Public MSSQLDBName As String
    Public MSSQLLogin As String
    Public MSSQLPassword As String
    Public MessageString As String
    ''' <summary>
    ''' Row 1 holds the name used as the registry value name under ServiceList, and row 0 the data
    ''' stored under it; columns are 0 to 150, a fixed 151 entries.
    ''' </summary>
    Public ServiceArray(1, 150) As String
    Public RunOnStartup As Boolean
    Public CheckUpdateOnStartup As Boolean
    Public Release As String

    Public LoadedDefaultParameters As Boolean = False

    ''' <summary>
    ''' Reads every setting with Wscript.Shell RegRead and returns True only when all reads succeed.
    ''' The first missing or unreadable value jumps to ErrHandler and returns False, leaving the
    ''' fields read before it updated and the rest holding their previous values, and ReadStatus is
    ''' not called.
    ''' </summary>
    Public Function readParameters() As Boolean

        Dim scriptObj As Object
        Dim i As Integer
        Dim WMI As Object
        Dim objsubkey As RegistryKey
        Dim retkeys As Object
        Dim valueName As Object
        Dim valueNames As Object
        ' The shell object is created before On Error is set, so a failure here raises to the
        ' caller rather than returning False.
        scriptObj = CreateObject("Wscript.Shell")
        On Error GoTo ErrHandler

        NotificationSender = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\Notification\Sender")
        NotificationReceiver = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\Notification\Receiver")
        NotificationSMTP = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\Notification\SMTP")

        NotificationSMTPAuthenticated = scriptObj.RegRead("HKLM\SOFTWARE\HealthMonitor\Notification\SMTPAuthenticated")
        NotificationSMTPUsername = scriptObj.RegRead("HKLM\SOFTWARE\HealthMonitor\Notification\SMTPUsername")
        NotificationSMTPPassword = scriptObj.RegRead("HKLM\SOFTWARE\HealthMonitor\Notification\SMTPPassword")

        NotificationMailEnabled = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationMailEnabled")

        NotificationLogFile = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationLogFile")
        NotificationLogFileEnabled = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationLogFileEnabled")

        NotificationRule = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationRule")
        NotificationTimeOut = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationTimeOut")
        NotificationNETSENDReceiver = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationNETSENDReceiver")
        NotificationNETSENDEnabled = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationNETSENDEnabled")

        MSSQLServerName = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\Logging\MSSQL\ServerName")
        MSSQLDBName = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\Logging\MSSQL\DBName")
        MSSQLLogin = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\Logging\MSSQL\LoginAct")
        MSSQLPassword = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\Logging\MSSQL\LoginPwd")
        MSSQLEnabled = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\Logging\MSSQL\Enabled")

        DiskThreshold = scriptObj.RegRead(("HKLM\SOFTWARE\HealthMonitor\CheckDisk\DiskThreshold"))
        DiskCheckType = scriptObj.RegRead(("HKLM\SOFTWARE\HealthMonitor\CheckDisk\DiskCheckType"))
        DiskCheckTime = scriptObj.RegRead(("HKLM\SOFTWARE\HealthMonitor\CheckDisk\DiskCheckTime"))
        DiskCheckEnabled = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckDisk\DiskCheckEnabled")

        EventCheckTime = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckEvent\EventCheckTime")
        EventCheckLastLog = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckEvent\EventCheckLastLog")
        EventCheckEnabled = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckEvent\EventCheckEnabled")
        ' A count of zero skips the block below, so EventFilters keeps whatever it held before.
        EventFiltersNumber = CountValues("SOFTWARE\HealthMonitor\CheckEvent\Filters")
        EventFilterLogic = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckEvent\EventFilterLogic")
        i = 0
        If EventFiltersNumber > 0 Then
            objsubkey = Registry.LocalMachine.OpenSubKey("SOFTWARE\HealthMonitor\CheckEvent\Filters", False)
            valueNames = objsubkey.GetValueNames
            ' Column count comes from CountValues, while the loop walks GetValueNames, so both
            ' must see the same number of values or the index overflows into ErrHandler.
            ReDim EventFilters(1, EventFiltersNumber - 1)
            For Each valueName In valueNames
                ' writeParameters names each value as code, underscore, index, for example
                ' "SO_11", so the first two characters recover the code "SO"; the index part is
                ' dropped and column order follows GetValueNames.
                EventFilters(1, i) = Left (valueName.ToString, 2)
                EventFilters(0, i) = objsubkey.GetValue(valueName)
                i = i + 1
            Next
            objsubkey.Close()
        End If

        ServiceCheckTime = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckService\ServiceCheckTime")
        ServiceCheckEnabled = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckService\ServiceCheckEnabled")

        ' Wscript.Shell can read single values but cannot list them, so the WMI registry provider
        ' enumerates the value names under ServiceList into retkeys.
        WMI = GetObject("winmgmts:root\default:StdRegProv")
        WMI.EnumValues(RegistryHive.LocalMachine, "SOFTWARE\HealthMonitor\CheckService\ServiceList", retkeys)

        i = 0
        ' ServiceArray has 151 columns, so more than 151 values in ServiceList raises an index
        ' error and the function returns False. No values give Nothing, read as an empty list.
        For Each valueName In If(retkeys, New String() {})
            ServiceArray(1, i) = valueName
            ServiceArray(0, i) = scriptObj.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckService\ServiceList\" & valueName)
            i = i + 1
        Next
        ' Turns the loop count into the last index: four values give 3, no values give -1.
        NumOfService = i - 1

        CPUThreshold = scriptObj.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CPUThreshold")
        CPUCheckType = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CPUCheckType")
        CPUCheckTime = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CPUCheckTime")
        CPUCheckEnabled = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CPUCheckEnabled")

        MemoryThreshold = scriptObj.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckMemory\MemoryThreshold")
        MemoryCheckType = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckMemory\MemoryCheckType")
        MemoryCheckTime = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckMemory\MemoryCheckTime")
        MemoryCheckEnabled = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckMemory\MemoryCheckEnabled")
        ' Taken from the Windows Run key rather than the HealthMonitor key; writeParameters does
        ' not store it.
        RunOnStartup = CheckRunOnStartup()

        CheckUpdateOnStartup = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\General\CheckUpdateOnStartup") 

        ReadStatus() 

        Return True

ErrHandler:
        ' objsubkey is only set once the Filters key is opened, so an earlier failure leaves it
        ' Nothing and skips the Close.
        If Not objsubkey Is Nothing Then objsubkey.Close()
        Return False

    End Function
    ''' <summary>
    ''' Reads the four CheckStatus flags. If any read fails, all four are set to True both in the
    ''' registry and in memory, including flags that were read successfully before the failure.
    ''' </summary>
    Public Sub ReadStatus()
        Dim scriptObj As Object

        Try
            scriptObj = CreateObject("Wscript.Shell")
            DiskCheckStatus = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckDisk\CheckStatus")

            ServiceCheckStatus = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckService\CheckStatus")

            CPUCheckStatus = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CheckStatus")

            MemoryCheckStatus = scriptObj.RegRead ("HKLM\SOFTWARE\HealthMonitor\CheckMemory\CheckStatus")

        Catch ex As Exception
            ResetStatus()
            DiskCheckStatus = True
            ServiceCheckStatus = True
            CPUCheckStatus = True
            MemoryCheckStatus = True
        End Try
    End Sub

    ''' <summary>
    ''' Writes True to each check's CheckStatus value so that the next ReadStatus finds all four
    ''' values present.
    ''' </summary>
    Private Sub ResetStatus()
        WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckService\CheckStatus", True)
        WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckDisk\CheckStatus", True)
        WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckMemory\CheckStatus", True)
        WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CheckStatus", True)
    End Sub

    ''' <summary>
    ''' Writes every field and returns whether all writes succeeded. Because VB And does not
    ''' short-circuit, each WriteStringValue call still runs after an earlier one fails, and WriteOk
    ''' only records that a failure occurred. A failed write or a runtime error logs event 1111 as
    ''' an Error under the HealthMonitor source.
    ''' </summary>
    Public Function writeParameters() As Boolean

        Dim WriteOk As Boolean
        Dim i As Integer
        Dim filtertype As String
        Dim key As String
        WriteOk = True

        On Error GoTo ErrHandler

        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckDisk\DiskThreshold", DiskThreshold)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckDisk\DiskCheckType", DiskCheckType)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckDisk\DiskCheckTime", DiskCheckTime)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckDisk\DiskCheckEnabled", DiskCheckEnabled)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckDisk\CheckStatus", DiskCheckStatus)

        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckEvent\EventCheckTime", EventCheckTime)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckEvent\EventCheckEnabled", EventCheckEnabled)
        ' Old filter values are removed first so that filters dropped from the array don't linger.
        ' For example, when shrinking from 13 filters to 12 without this step, SO_12 would remain
        ' and the next read would count 13 filters again.
        If ExistKey("SOFTWARE\HealthMonitor\CheckEvent\Filters") Then
            WriteOk = WriteOk And deleteValues("SOFTWARE\HealthMonitor\CheckEvent\Filters")
        End If
        For i = 0 To EventFiltersNumber - 1
            filtertype = EventFilters(1, i)
            Select Case filtertype
                Case "ID"
                    ' The code prefix before the underscore is what readParameters reads back with
                    ' Left(…, 2); the index keeps names unique when several filters share a code.
                    key = "HKLM\SOFTWARE\HealthMonitor\CheckEvent\Filters\ID_" & i
                Case "SO"
                    key = "HKLM\SOFTWARE\HealthMonitor\CheckEvent\Filters\SO_" & i
                Case "CA"
                    key = "HKLM\SOFTWARE\HealthMonitor\CheckEvent\Filters\CA_" & i
                Case "TY"
                    key = "HKLM\SOFTWARE\HealthMonitor\CheckEvent\Filters\TY_" & i
                Case "ME"
                    key = "HKLM\SOFTWARE\HealthMonitor\CheckEvent\Filters\ME_" & i
            End Select
            WriteOk = WriteOk And WriteStringValue(key, EventFilters(0, i))
        Next
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckEvent\EventFilterLogic", EventFilterLogic)

        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Notification\Sender", NotificationSender)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Notification\Receiver", NotificationReceiver)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Notification\SMTP", NotificationSMTP)

        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Notification\SMTPAuthenticated", NotificationSMTPAuthenticated)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Notification\SMTPUsername", NotificationSMTPUsername)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Notification\SMTPPassword", NotificationSMTPPassword)

        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationMailEnabled", NotificationMailEnabled)

        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationLogFile", NotificationLogFile)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationLogFileEnabled", NotificationLogFileEnabled)

        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationRule", NotificationRule)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationTimeOut", NotificationTimeOut)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationNETSENDReceiver", NotificationNETSENDReceiver)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationNETSENDEnabled", NotificationNETSENDEnabled)

        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Logging\MSSQL\ServerName", MSSQLServerName)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Logging\MSSQL\DBName", MSSQLDBName)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Logging\MSSQL\LoginAct", MSSQLLogin)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Logging\MSSQL\LoginPwd", MSSQLPassword)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\Logging\MSSQL\Enabled", MSSQLEnabled)

        ' The upper bound is inclusive because NumOfService is the last index, not the count.
        For i = 0 To NumOfService
            WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckService\ServiceList\" & ServiceArray(1, i), ServiceArray(0, i))
        Next
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckService\ServiceCheckTime", ServiceCheckTime)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckService\ServiceCheckEnabled", ServiceCheckEnabled)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckService\CheckStatus", ServiceCheckStatus)

        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CPUThreshold", CPUThreshold)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CPUCheckType", CPUCheckType)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CPUCheckTime", CPUCheckTime)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CPUCheckEnabled", CPUCheckEnabled)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CheckStatus", CPUCheckStatus)

        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckMemory\MemoryThreshold", MemoryThreshold)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckMemory\MemoryCheckType", MemoryCheckType)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckMemory\MemoryCheckTime", MemoryCheckTime)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckMemory\MemoryCheckEnabled", MemoryCheckEnabled)
        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckMemory\CheckStatus", MemoryCheckStatus)

        WriteOk = WriteOk And WriteStringValue("HKLM\SOFTWARE\HealthMonitor\General\CheckUpdateOnStartup", CheckUpdateOnStartup)

        ' This flag is cleared even when some writes failed, but it is skipped when a runtime
        ' error jumps straight to ErrHandler.
        LoadedDefaultParameters = False

        ' Sends failed writes through the same event-log path as runtime errors.
        If WriteOk = False Then GoTo ErrHandler

        writeParameters = WriteOk
        Exit Function

ErrHandler:
        MessageString = "Errors writing parameters on registry"
        EventLog.WriteEntry("HealthMonitor", MessageString, EventLogEntryType.Error, 1111)
        writeParameters = WriteOk
    End Function

    ''' <summary>
    ''' Fills the fields in memory only; nothing reaches the registry until writeParameters is
    ''' called. It is declared without a return type and assigns no result, so it returns Nothing.
    ''' </summary>
    Public Function loadDefaultParameters()

        Main.TextFileLogging(Now & " - " & "Loading Default Parameters")
        LoadedDefaultParameters = True

        NotificationSender = "HealthMonitor@mydomain.com"
        NotificationReceiver = "Administrator@mydomain.com"
        NotificationSMTP = "[my smtp server address]"

        NotificationSMTPAuthenticated = False
        NotificationMailEnabled = False

        NotificationLogFile = Application.StartupPath & "\Notification.log"
        NotificationLogFileEnabled = False

        NotificationNETSENDReceiver = ""
        NotificationNETSENDEnabled = False

        NotificationRule = "3" 'even Warning and Alarm
        ' The result is the string "3 Hour", a number and unit in one value.
        NotificationTimeOut = "3" & " Hour"

        MSSQLDBName = "Healthmonitor"

        DiskThreshold = 10
        DiskCheckType = "Percentage"
        DiskCheckTime = 3600 ' one hour
        DiskCheckEnabled = True
        DiskCheckStatus = True

        EventCheckTime = 120
        EventCheckEnabled = True
        ' This must equal the number of columns filled below; the ReDim that follows sizes columns
        ' 0 to 12 from it.
        EventFiltersNumber = 13

        ReDim EventFilters(1, EventFiltersNumber - 1)
        EventFilters(1, 0) = "TY"
        EventFilters(0, 0) = "Information"
        EventFilters(1, 1) = "ID"
        ' Numbers assigned into the String array are stored as their text form, for example "100".
        EventFilters(0, 1) = 100
        EventFilters(1, 2) = "ID"
        EventFilters(0, 2) = 36
        EventFilters(1, 3) = "ID"
        EventFilters(0, 3) = 312
        EventFilters(1, 4) = "ID"
        EventFilters(0, 4) = 318
        EventFilters(1, 5) = "ID"
        EventFilters(0, 5) = 537
        EventFilters(1, 6) = "ID"
        EventFilters(0, 6) = 680
        EventFilters(1, 7) = "ID"
        EventFilters(0, 7) = 8021
        EventFilters(1, 8) = "ID"
        EventFilters(0, 8) = 10006
        EventFilters(1, 9) = "ID"
        EventFilters(0, 9) = 36871
        EventFilters(1, 10) = "SO"
        EventFilters(0, 10) = "Perflib"
        EventFilters(1, 11) = "SO"
        EventFilters(0, 11) = "MRxSmb"
        EventFilters(1, 12) = "SO"
        EventFilters(0, 12) = "Security"

        ' Writes the 9999 marker event and takes the newest marker's time. It may prompt the user,
        ' and it gives an empty string if the marker cannot be written.
        EventCheckLastLog = GetLastTimeGenerated()
        EventFilterLogic = "Exclusion"

        ServiceCheckTime = 600
        ServiceCheckEnabled = True
        ServiceCheckStatus = True
        ' During the loop this serves as the next free column, and afterwards it is decremented to
        ' the last index.
        NumOfService = 0

        Dim colItems
        Dim objItem
        ' The WMI moniker requests impersonation and the Backup privilege for the Win32_Service
        ' query.
        colItems = GetObject("winmgmts:{impersonationLevel=impersonate,(Backup)}!\\.\root\cimv2").ExecQuery _
            ("SELECT * FROM Win32_Service")

        For Each objItem In colItems
            ' Services with the Auto start mode are stored as "1" and all others as "0", with the
            ' display name as the registry value name for writeParameters.
            If objItem.StartMode = "Auto" Then
                ServiceArray(0, NumOfService) = "1"
            Else
                ServiceArray(0, NumOfService) = "0"
            End If
            ServiceArray(1, NumOfService) = objItem.DisplayName
            NumOfService = NumOfService + 1
        Next
        ' For example, 120 services end as 119. More than 151 services overflow ServiceArray, and
        ' since this function has no handler, the exception reaches the caller.
        NumOfService = NumOfService - 1


        CPUThreshold = 90
        CPUCheckType = "Medium"
        CPUCheckTime = 600
        CPUCheckEnabled = True
        CPUCheckStatus = True

        MemoryThreshold = 20
        MemoryCheckType = "Percentage"
        MemoryCheckTime = 600
        MemoryCheckEnabled = True
        MemoryCheckStatus = True

        ' This is set here although writeParameters never persists RunOnStartup.
        RunOnStartup = True
        CheckUpdateOnStartup = True


    End Function

    ''' <summary>
    ''' Returns True only when ExistValue finds a "HealthMonitor" value under the Run key. Otherwise
    ''' the result keeps its default of False, and an exception also yields False.
    ''' </summary>
    Public Function CheckRunOnStartup() As Boolean
        Try
            If ExistValue("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "HealthMonitor") Then
                CheckRunOnStartup = True
            End If
        Catch ex As Exception
            CheckRunOnStartup = False
        End Try
    End Function

    ''' <summary>
    ''' Writes a fresh 9999 marker event, then returns the largest TimeGenerated among all 9999
    ''' events, so the marker just written is included. Any failure, or the user cancelling, gives
    ''' an empty string.
    ''' </summary>
    Public Function GetLastTimeGenerated() As String
        Dim colItems
        Dim objItem
        Try
            If Not WriteEvent9999() Then
                ' A failed first write is treated as a full event log. The user may clear the log
                ' and press OK for one retry, while Cancel gives up with an empty string.
                If MsgBox("Your EventLog File is full, please clear it and then press OK", MsgBoxStyle.OkCancel, "Healthmonitor") = MsgBoxResult.Ok Then
                    If Not WriteEvent9999() Then
                        GetLastTimeGenerated = ""
                        Exit Function
                    End If
                Else
                    GetLastTimeGenerated = ""
                    Exit Function
                End If
            End If
            ' The query is not limited to one log or source, so any event with code 9999 counts.
            colItems = GetObject("winmgmts:{impersonationLevel=impersonate,(Backup)}!\\.\root\cimv2").ExecQuery _
                   ("SELECT TimeGenerated FROM Win32_NTLogEvent WHERE EventCode = 9999")

            GetLastTimeGenerated = ""
            For Each objItem In colItems
                ' The comparison is done on strings and keeps the largest value seen. Starting
                ' from an empty string means the first non-empty time replaces it. WMI returns
                ' times in CIM datetime form, which begins with the year, so string order follows
                ' time order for equal offsets.
                If GetLastTimeGenerated < objItem.TimeGenerated Then GetLastTimeGenerated = objItem.TimeGenerated
            Next

        Catch ex As Exception
            ' Shows the exception details to the user instead of rethrowing, and the function then
            ' returns an empty string.
            MsgBox(Now() & vbCrLf & ex.Message() & vbCrLf & ex.ToString & vbCrLf & "-----------------")
            GetLastTimeGenerated = ""
        End Try
    End Function

    ''' <summary>
    ''' Writes an Information event with ID 9999 under the HealthMonitor source, returning False
    ''' instead of throwing on any failure; GetLastTimeGenerated treats that failure as a full log.
    ''' </summary>
    Public Function WriteEvent9999() As Boolean
        Try
            EventLog.WriteEntry("HealthMonitor", "Generating Default Parameters", EventLogEntryType.Information, 9999)
            WriteEvent9999 = True
        Catch ex As Exception
            WriteEvent9999 = False
        End Try
    End Function
End Module
