' Stand-in for WMI's root\cimv2 on this machine (Windows Management Instrumentation is part of Windows).
' ExecQuery runs the WQL the programs send - SELECT * or a property list FROM one class, an optional
' WHERE of comparisons (=, >, <) joined by OR - over instances read from this machine:
'   Win32_ComputerSystem  the host name          Win32_LogicalDisk    System.IO.DriveInfo's fixed disks
'   Win32_Processor       /proc/stat, /proc/cpuinfo  Win32_OperatingSystem  /proc/meminfo
'   Win32_Service         the services file named by HEALTHMONITOR_SERVICES (Name|DisplayName|State|StartMode a line)
'   Win32_NTLogEvent      System.Diagnostics.EventLog (Mono keeps it in files: MONO_EVENTLOG_TYPE=local:<folder>)
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' Answers WQL queries by building plain objects from this machine's own sources and filtering them
''' by reflection. Connect accepts only the local machine, ExecQuery parses the SELECT and WHERE
''' with regular expressions, Instances builds every object of the named class, and each Condition
''' finds its property by case-insensitive name. The SELECT list is matched but ignored, so every
''' property comes back, unlike WMI, which fills only the selected ones; results are eager lists of
''' these objects rather than SWbemObject items.
''' </summary>
Public Class WmiService
    Friend Shared Function Connect(ByVal moniker As String) As WmiService
        ' ...!\\host\root\cimv2 or root\cimv2 alone: only this machine is served.
        Dim m As Match = Regex.Match(moniker, "\\\\([^\\]+)\\root\\cimv2$", RegexOptions.IgnoreCase)
        ' Real WMI can reach remote machines; here any host other than "." or this machine's name
        ' fails with an IOException.
        If m.Success AndAlso m.Groups(1).Value <> "." AndAlso Not String.Equals(m.Groups(1).Value, Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("The RPC server is unavailable: " & m.Groups(1).Value)
        End If
        Return New WmiService()
    End Function

    Public Function ExecQuery(ByVal wql As String) As List(Of Object)
        Dim q As Match = Regex.Match(wql, "^\s*SELECT\s+(.+?)\s+FROM\s+(\w+)\s*(?:WHERE(.*))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not q.Success Then Throw New ArgumentException("Invalid query: " & wql)
        Dim conditions As List(Of Condition) = Nothing
        If q.Groups(3).Success Then conditions = ParseWhere(q.Groups(3).Value, wql)
        Dim result As New List(Of Object)
        For Each instance As Object In Instances(q.Groups(2).Value)
            If conditions Is Nothing OrElse conditions.Exists(Function(c) c.Matches(instance)) Then result.Add(instance)
        Next
        Return result
    End Function

    Private Class Condition
        Public Name As String
        Public Op As String
        Public Value As Object

        Public Function Matches(ByVal instance As Object) As Boolean
            Dim p As PropertyInfo = instance.GetType().GetProperty(Name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If p Is Nothing Then Throw New ArgumentException("Invalid query: no property " & Name)
            Dim actual As Object = p.GetValue(instance, Nothing)
            If actual Is Nothing OrElse TypeOf actual Is DBNull Then Return False
            Dim order As Integer
            If TypeOf Value Is Decimal Then
                order = Convert.ToDecimal(actual).CompareTo(Value)
            ElseIf Op = "=" Then
                order = String.Compare(actual.ToString(), CStr(Value), StringComparison.OrdinalIgnoreCase)
            Else
                order = String.CompareOrdinal(actual.ToString(), CStr(Value))
            End If
            Return (Op = "=" AndAlso order = 0) OrElse (Op = ">" AndAlso order > 0) OrElse (Op = "<" AndAlso order < 0)
        End Function
    End Class

    ''' <summary>Name op literal [OR Name op literal]...; literals 'quoted' with \' and \\ escapes, or bare numbers.</summary>
    Private Shared Function ParseWhere(ByVal text As String, ByVal wql As String) As List(Of Condition)
        Dim token As New Regex("\G\s*(\w+)\s*(=|>|<)\s*(?:'((?:\\.|[^'\\])*)'|(-?\d+(?:\.\d+)?))\s*(OR\b|$)", RegexOptions.IgnoreCase)
        Dim list As New List(Of Condition)
        Dim position As Integer = 0
        Do
            Dim m As Match = token.Match(text, position)
            If Not m.Success Then Throw New ArgumentException("Invalid query: " & wql)
            Dim c As New Condition With {.Name = m.Groups(1).Value, .Op = m.Groups(2).Value}
            If m.Groups(3).Success Then c.Value = Regex.Replace(m.Groups(3).Value, "\\(.)", "$1") Else c.Value = Decimal.Parse(m.Groups(4).Value, Globalization.CultureInfo.InvariantCulture)
            list.Add(c)
            position = m.Index + m.Length
            If m.Groups(5).Value = "" Then Return list
        Loop
    End Function

    Private Shared Function Instances(ByVal className As String) As IEnumerable(Of Object)
        Select Case className.ToLowerInvariant()
            Case "win32_computersystem" : Return {New Win32_ComputerSystem()}
            Case "win32_logicaldisk" : Return Win32_LogicalDisk.All()
            Case "win32_processor" : Return {Win32_Processor.Read()}
            Case "win32_operatingsystem" : Return {Win32_OperatingSystem.Read()}
            Case "win32_service" : Return Win32_Service.All()
            Case "win32_ntlogevent" : Return Win32_NTLogEvent.All()
            Case Else : Throw New ArgumentException("Invalid class: " & className)
        End Select
    End Function
End Class

Public Class Win32_ComputerSystem
    Public ReadOnly Property Name As String = Environment.MachineName
End Class

Public Class Win32_LogicalDisk
    Public Property DeviceID As String
    Public Property DriveType As Integer
    Public Property FreeSpace As Long
    Public Property Size As Long
    Public Property FileSystem As String
    Public Property VolumeName As String

    Friend Shared Function All() As IEnumerable(Of Object)
        Dim list As New List(Of Object)
        For Each d As DriveInfo In DriveInfo.GetDrives()
            If d.DriveType <> IO.DriveType.Fixed OrElse Not d.IsReady OrElse d.TotalSize = 0 Then Continue For
            list.Add(New Win32_LogicalDisk With {.DeviceID = d.Name, .DriveType = 3, .FreeSpace = d.AvailableFreeSpace, .Size = d.TotalSize, .FileSystem = d.DriveFormat, .VolumeName = d.VolumeLabel})
        Next
        Return list
    End Function
End Class

Public Class Win32_Processor
    Public Property LoadPercentage As Integer
    Public Property Description As String
    Public Property ProcessorId As String
    Public Property Status As String = "OK"
    Public Property Manufacturer As String
    Public Property Availability As Integer = 3
    Public Property CurrentClockSpeed As Integer
    Public Property MaxClockSpeed As Integer
    Public Property L2CacheSize As Integer
    Public Property L2CacheSpeed As Object = DBNull.Value
    Public Property PowerManagementSupported As Boolean

    ''' <summary>Busy and total jiffies of all CPUs, from the first line of /proc/stat.</summary>
    Private Shared Sub Sample(ByRef busy As Long, ByRef total As Long)
        Dim fields As String() = File.ReadAllLines("/proc/stat")(0).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        busy = 0 : total = 0
        For i As Integer = 1 To Math.Min(8, fields.Length - 1)
            total += CLng(fields(i))
            If i <> 4 AndAlso i <> 5 Then busy += CLng(fields(i)) ' 4 idle, 5 iowait
        Next
    End Sub

    ''' <summary>
    ''' Real WMI gives one instance per processor with its rated maximum clock. This stub gives one
    ''' instance for all CPUs, copies the current speed into MaxClockSpeed, and keeps Status,
    ''' Availability and L2CacheSpeed at fixed values.
    ''' </summary>
    Friend Shared Function Read() As Win32_Processor
        Dim busy1, total1, busy2, total2 As Long
        Sample(busy1, total1)
        Threading.Thread.Sleep(500)
        Sample(busy2, total2)
        Dim p As New Win32_Processor()
        If total2 > total1 Then p.LoadPercentage = CInt(100 * (busy2 - busy1) / (total2 - total1))
        Dim info As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each line As String In File.ReadAllLines("/proc/cpuinfo")
            Dim colon As Integer = line.IndexOf(":"c)
            If colon > 0 AndAlso Not info.ContainsKey(line.Substring(0, colon).Trim()) Then info(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
        Next
        p.Description = Field(info, "model name")
        p.Manufacturer = Field(info, "vendor_id")
        p.ProcessorId = Field(info, "cpu family") & "-" & Field(info, "model") & "-" & Field(info, "stepping")
        p.CurrentClockSpeed = CInt(Val(Field(info, "cpu MHz")))
        p.MaxClockSpeed = p.CurrentClockSpeed
        p.L2CacheSize = CInt(Val(Field(info, "cache size")))
        p.PowerManagementSupported = Field(info, "power management") <> ""
        Return p
    End Function

    Private Shared Function Field(ByVal info As Dictionary(Of String, String), ByVal name As String) As String
        Dim value As String = Nothing
        Return If(info.TryGetValue(name, value), value, "")
    End Function
End Class

Public Class Win32_OperatingSystem
    Public Property TotalVisibleMemorySize As Long
    Public Property FreePhysicalMemory As Long

    Friend Shared Function Read() As Win32_OperatingSystem
        Dim kb As New Dictionary(Of String, Long)
        For Each line As String In File.ReadAllLines("/proc/meminfo")
            Dim m As Match = Regex.Match(line, "^(\w+):\s+(\d+)")
            If m.Success Then kb(m.Groups(1).Value) = CLng(m.Groups(2).Value)
        Next
        Return New Win32_OperatingSystem With {.TotalVisibleMemorySize = kb("MemTotal"), .FreePhysicalMemory = If(kb.ContainsKey("MemAvailable"), kb("MemAvailable"), kb("MemFree"))}
    End Function
End Class

Public Class Win32_Service
    Public Property Name As String
    Public Property DisplayName As String
    Public Property State As String
    Public Property StartMode As String

    Friend Shared Function All() As IEnumerable(Of Object)
        Dim list As New List(Of Object)
        Dim path As String = Environment.GetEnvironmentVariable("HEALTHMONITOR_SERVICES")
        ' Without the file this gives no services, whereas the real class lists every service the
        ' service control manager knows.
        If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then Return list
        For Each line As String In File.ReadAllLines(path)
            Dim f As String() = line.Split("|"c)
            If f.Length < 4 OrElse line.StartsWith("#") Then Continue For
            list.Add(New Win32_Service With {.Name = f(0).Trim(), .DisplayName = f(1).Trim(), .State = f(2).Trim(), .StartMode = f(3).Trim()})
        Next
        Return list
    End Function
End Class

Public Class Win32_NTLogEvent
    Public Property LogFile As String
    Public Property RecordNumber As Integer
    Public Property Type As String
    Public Property TimeGenerated As String
    Public Property SourceName As String
    Public Property CategoryString As Object
    Public Property Category As Integer
    Public Property EventCode As Integer
    Public Property User As Object
    Public Property ComputerName As String
    Public Property Message As Object

    ''' <summary>WMI's datetime text: yyyymmddHHMMSS.ffffff+UUU, UUU the offset from UTC in minutes.</summary>
    Friend Shared Function WmiTime(ByVal t As DateTime) As String
        Dim offset As Integer = CInt(TimeZoneInfo.Local.GetUtcOffset(t).TotalMinutes)
        Return t.ToString("yyyyMMddHHmmss.ffffff", Globalization.CultureInfo.InvariantCulture) & If(offset < 0, "-", "+") & Math.Abs(offset).ToString("000")
    End Function

    Friend Shared Function All() As IEnumerable(Of Object)
        Dim list As New List(Of Object)
        For Each log As EventLog In EventLog.GetEventLogs()
            For Each e As EventLogEntry In log.Entries
                Dim type As String = e.EntryType.ToString()
                If e.EntryType = EventLogEntryType.SuccessAudit Then type = "Audit Success"
                If e.EntryType = EventLogEntryType.FailureAudit Then type = "Audit Failure"
                list.Add(New Win32_NTLogEvent With {.LogFile = log.Log, .RecordNumber = e.Index, .Type = type,
                    .TimeGenerated = WmiTime(e.TimeGenerated), .SourceName = e.Source,
                    .CategoryString = If(e.CategoryNumber = 0, CObj(DBNull.Value), e.Category), .Category = e.CategoryNumber,
                    .EventCode = CInt(e.InstanceId And &HFFFF), .User = If(String.IsNullOrEmpty(e.UserName), CObj(DBNull.Value), e.UserName),
                    .ComputerName = e.MachineName, .Message = If(e.Message Is Nothing, CObj(DBNull.Value), e.Message)})
            Next
        Next
        Return list
    End Function
End Class
