' Loads the monitor's settings from the HKLM\SOFTWARE\HealthMonitor registry tree into module-wide
' public fields that the rest of the program reads. readParameters reads settings in this order:
' notification, SQL logging, disk, event-log, service, CPU and memory. It then calls ReadStatus to
' load the per-check status flags. When any flag cannot be read, ReadStatus calls ResetStatus to
' write every status back as "True". Callers should check readParameters' Boolean result, because
' a failure leaves the fields partly updated.
Imports Microsoft.Win32
Module Parameters
    Public DiskThreshold As Double
    Public DiskCheckTime As Integer
    Public DiskCheckEnabled As Boolean
    Public DiskCheckType As String
    Public DiskCheckStatus As Boolean
    Public DiskCheckChangedStatus As DateTime
    Public EventCheckTime As Integer
    Public EventCheckEnabled As Boolean
    Public EventCheckLastLog As String
    ''' <summary>
    ''' Row 0 holds each filter value's data and row 1 the first two characters of its value name;
    ''' the column count comes from the filter count.
    ''' </summary>
    Public EventFilters(,) As String
    Public EventFiltersNumber As Integer
    Public EventFilterLogic As String
    ''' <summary>
    ''' Fixed at 151 columns (indices 0 to 150); row 1 holds a service value name and row 0 that
    ''' value's registry data.
    ''' </summary>
    Public ServiceArray(1, 150) As String
    Public ServiceCheckTime As Integer
    Public ServiceCheckEnabled As Boolean
    ''' <summary>
    ''' Holds the index of the last filled column of ServiceArray, not the count, so it is -1 when
    ''' no services are listed.
    ''' </summary>
    Public NumOfService As Integer
    Public ServiceCheckStatus As Boolean
    Public ServiceCheckChangedStatus As DateTime
    Public CPUThreshold As Double
    Public CPUCheckTime As Integer
    Public CPUCheckEnabled As Boolean
    Public CPUCheckType As String
    Public CPUCheckStatus As Boolean
    Public CPUCheckChangedStatus As DateTime
    Public MemoryThreshold As Double
    Public MemoryCheckTime As Integer
    Public MemoryCheckEnabled As Boolean
    Public MemoryCheckType As String
    Public MemoryCheckStatus As Boolean
    Public MemoryCheckChangedStatus As DateTime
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
    ''' <summary>
    ''' Created when the module is first used, so the logging object exists whether or not
    ''' MSSQLEnabled is set.
    ''' </summary>
    Public MSSQLLoggingObj As New DBLogging.MSSQLLogging
    Public Priority As String
    ''' <summary>
    ''' Bound to the Application log on the local machine ("."), with Application as the source.
    ''' </summary>
    Public EventLog As New EventLog("Application", ".", "Application")
    Public MessageString As String
    Public strComputer As String
    Public HostName As String
    Public Version As String
    ''' <summary>
    ''' Returns True only when every read succeeds. Any error in the reads, including a missing
    ''' value or one that cannot convert to its field's type, jumps to Err1 and returns False.
    ''' Fields read before the failure keep their new values, and later ones keep their previous
    ''' values.
    ''' </summary>
    Public Function readParameters() As Boolean
        Dim objShell, ServiceChild, objWMIService, ValueName As Object
        Dim objRegistryKey As RegistryKey
        Dim i As Integer
        Dim EventFilterArray As Object

        ' RegRead is late-bound, so each result converts implicitly to the target field's type,
        ' for example the string "True" into a Boolean.
        objShell = CreateObject("Wscript.Shell")

        On Error GoTo Err1
        ' Read value from registry ----------------------------------------------------------

        ' BEGIN Notification Parameters --------------------------------------------------------
        NotificationSender = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Notification\Sender")
        NotificationReceiver = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Notification\Receiver")
        NotificationSMTP = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Notification\SMTP")
        NotificationSMTPAuthenticated = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Notification\SMTPAuthenticated")
        NotificationSMTPUsername = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Notification\SMTPUsername")
        NotificationSMTPPassword = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Notification\SMTPPassword")
        NotificationMailEnabled = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationMailEnabled")
        NotificationLogFile = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationLogFile")
        NotificationLogFileEnabled = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationLogFileEnabled")
        NotificationRule = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationRule")
        NotificationTimeOut = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationTimeOut")
        NotificationNETSENDReceiver = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationNETSENDReceiver")
        NotificationNETSENDEnabled = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Notification\NotificationNETSENDEnabled")
        ' END Notification Parameters ----------------------------------------------------------
        ' BEGIN Logging Parameters -------------------------------------------------------------
        MSSQLServerName = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Logging\MSSQL\ServerName")
        MSSQLDBName = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Logging\MSSQL\DBName")
        MSSQLLogin = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Logging\MSSQL\LoginAct")
        MSSQLPassword = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Logging\MSSQL\LoginPwd")
        MSSQLEnabled = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\Logging\MSSQL\Enabled")
        ' END Logging Parameters ---------------------------------------------------------------


        ' BEGIN Disk Check Parameters --------------------------------------------------------
        DiskThreshold = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckDisk\DiskThreshold")
        DiskCheckType = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckDisk\DiskCheckType")
        DiskCheckTime = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckDisk\DiskCheckTime")
        DiskCheckEnabled = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckDisk\DiskCheckEnabled")
        ' END Disk Check Parameters ----------------------------------------------------------

        ' BEGIN Event Log Check Parameters --------------------------------------------------------
        EventCheckTime = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckEvent\EventCheckTime")
        EventCheckLastLog = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckEvent\EventCheckLastLog")
        EventCheckEnabled = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckEvent\EventCheckEnabled")

        ' This count sizes EventFilters before the value names are read below.
        EventFiltersNumber = CountValues("SOFTWARE\HealthMonitor\CheckEvent\Filters")
        EventFilterLogic = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckEvent\EventFilterLogic")
        ' Event Filter Items
        i = 0
        ' With no filters, EventFilters is left untouched, so it stays Nothing on a first call or
        ' keeps an earlier call's array.
        If EventFiltersNumber > 0 Then
            objRegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\HealthMonitor\CheckEvent\Filters")
            EventFilterArray = objRegistryKey.GetValueNames()
            ' ReDim without Preserve drops any previous filters; with 3 filters the columns run 0
            ' to 2, and i fills them in the order GetValueNames returns.
            ReDim EventFilters(1, EventFiltersNumber - 1)
            For Each ValueName In EventFilterArray
                EventFilters(1, i) = Left(ValueName.ToString, 2)
                EventFilters(0, i) = objRegistryKey.GetValue(ValueName)
                i = i + 1
            Next
            objRegistryKey.Close()
        End If
        ' END Event Log Check Parameters --------------------------------------------------------

        ' BEGIN Service Check Parameters -------------------------------------------------------
        ServiceCheckEnabled = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckService\ServiceCheckEnabled")
        ServiceCheckTime = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckService\ServiceCheckTime")

        ' Uses WMI's StdRegProv instead of WScript.Shell, because RegRead cannot list a key's
        ' value names; the LocalMachine enum value matches the hive handle EnumValues expects.
        objWMIService = GetObject("winmgmts:root\default:StdRegProv")
        ' ServiceChild receives the array of value names under ServiceList through the out
        ' parameter.
        Call objWMIService.EnumValues(RegistryHive.LocalMachine, "SOFTWARE\HealthMonitor\CheckService\ServiceList", ServiceChild)
        ' Service Child -------------------------------------------------------------------
        ' EnumValues gives Nothing for a key with no values, which is read as an empty list.
        i = 0
        For Each ValueName In If(ServiceChild, New String() {})
            ServiceArray(1, i) = ValueName
            ' Each value's data is read back by name from the same key that was just enumerated.
            ServiceArray(0, i) = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckService\ServiceList\" & ValueName)
            i += 1
        Next
        ' With three services i ends at 3 and NumOfService becomes 2; a 152nd service would index
        ' past column 150 and send control to Err1.
        NumOfService = i - 1
        ' END Service Check Parameters ---------------------------------------------------------

        ' BEGIN CPU Check Parameters ---------------------------------------------------------
        CPUThreshold = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CPUThreshold")
        CPUCheckType = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CPUCheckType")
        CPUCheckTime = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CPUCheckTime")
        CPUCheckEnabled = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CPUCheckEnabled")
        ' END CPU Check Parameters ----------------------------------------------------------

        ' BEGIN Memory Check Parameters ---------------------------------------------------------
        MemoryThreshold = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckMemory\MemoryThreshold")
        MemoryCheckType = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckMemory\MemoryCheckType")
        MemoryCheckTime = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckMemory\MemoryCheckTime")
        MemoryCheckEnabled = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckMemory\MemoryCheckEnabled")
        ' END Memory Check Parameters -------------------------------------------------------

        ReadStatus()

        Return True

Err1:
        ' objRegistryKey is only assigned when filters exist, so this check avoids calling Close
        ' on a key that was never opened.
        If Not objRegistryKey Is Nothing Then objRegistryKey.Close()
        Return False
    End Function
    ''' <summary>
    ''' Loads the saved state of four checks; the event-log check has none. If any read throws, the
    ''' values already read are discarded as well: ResetStatus rewrites all four in the registry,
    ''' and all four are set True in memory.
    ''' </summary>
    Private Sub ReadStatus()
        Dim objShell As Object

        Try
            objShell = CreateObject("Wscript.Shell")

            ' Status ---------------------------------------------------------------------
            DiskCheckStatus = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckDisk\CheckStatus")
            ServiceCheckStatus = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckService\CheckStatus")
            CPUCheckStatus = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CheckStatus")
            MemoryCheckStatus = objShell.RegRead("HKLM\SOFTWARE\HealthMonitor\CheckMemory\CheckStatus")

        Catch Ex As Exception
            ResetStatus()
            DiskCheckStatus = True
            ServiceCheckStatus = True
            CPUCheckStatus = True
            MemoryCheckStatus = True

        End Try
    End Sub
    Private Sub ResetStatus()
        ' CStr(True) stores the text "True", which ReadStatus later gets back through RegRead and
        ' converts to a Boolean.
        WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckService\CheckStatus", CStr(True))
        WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckDisk\CheckStatus", CStr(True))
        WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckMemory\CheckStatus", CStr(True))
        WriteStringValue("HKLM\SOFTWARE\HealthMonitor\CheckCPU\CheckStatus", CStr(True))
    End Sub
End Module
