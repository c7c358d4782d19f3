Imports System.Data.SqlClient
Imports Xunit

''' <summary>The SQL Server stand-in on a free port, with a database holding the five tables.</summary>
Public Class SqlServerFixture
    Implements IDisposable
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' A new temporary folder for each fixture, named by a GUID in "N" form (32 hex digits, no
    ''' hyphens); Rows reads the table files from it.
    ''' </summary>
    Public ReadOnly Data As String = IO.Path.Combine(IO.Path.GetTempPath(), "sql-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The server process that Dispose kills when the test class ends.
    ''' </summary>
    Private ReadOnly server As Process

    ''' <summary>
    ''' xUnit builds one fixture per test class through IClassFixture, so the database is created
    ''' once and rows stay between that class's tests, which is why one test counts the rows before
    ''' acting.
    ''' </summary>
    Public Sub New()
        Port = Settings.FreePort()
        server = Settings.StartServer(Port, "sqlserver", CStr(Port), "sa", "Secret1", Data)
        Using conn As New SqlConnection("User Id=sa;Password=Secret1;Data Source=127.0.0.1," & Port)
            conn.Open()
            ' Five CREATE TABLE statements joined with semicolons into one batch; the column sizes
            ' bound the values, e.g. WMIDeviceID is nvarchar(2), room for "C:" but not for the
            ' three characters of "C:\".
            Dim tables As String = "CREATE TABLE [dbo].[CheckCPU] ([ID] [int] IDENTITY (1, 1) NOT NULL, [WMIComputerName] [nvarchar] (64), [WMILoadPercentage] [int], [CheckType] [nvarchar] (25), [CheckResult] [nvarchar] (10), [CheckDate] [datetime]) ON [PRIMARY];" &
                "CREATE TABLE [dbo].[CheckDisk] ([ID] [int] IDENTITY (1, 1) NOT NULL, [WMIComputerName] [nvarchar] (64), [WMIDeviceID] [nvarchar] (2), [WMIFreeSpace] [nvarchar] (50), [WMISize] [nvarchar] (50), [WMIPercentage] [int], [CheckResult] [nvarchar] (10), [CheckDate] [datetime]) ON [PRIMARY];" &
                "CREATE TABLE [dbo].[CheckEvent] ([ID] [int] IDENTITY (1, 1) NOT NULL, [WMIComputerName] [char] (64), [WMILogFile] [nvarchar] (25), [WMIRecordNumber] [int], [WMIType] [nvarchar] (50), [WMITimeGenerated] [char] (25), [WMISourceName] [nvarchar] (255), [WMICategorystring] [nvarchar] (255), [WMIEventCode] [int], [WMIUser] [nvarchar] (50), [WMIMessage] [nvarchar] (1024), [CheckDate] [datetime]) ON [PRIMARY];" &
                "CREATE TABLE [dbo].[CheckMemory] ([ID] [int] IDENTITY (1, 1) NOT NULL, [WMIComputerName] [nvarchar] (64), [WMIFreePhisicalMemory] [nvarchar] (15), [WMIPercentage] [int], [CheckResult] [nvarchar] (10), [CheckDate] [datetime]) ON [PRIMARY];" &
                "CREATE TABLE [dbo].[CheckService] ([ID] [int] IDENTITY (1, 1) NOT NULL, [WMIComputerName] [nvarchar] (64), [ServiceName] [nvarchar] (100), [ServiceStatus] [nvarchar] (10), [CheckResult] [nvarchar] (10), [CheckDate] [datetime]) ON [PRIMARY]"
            ' The database is created in its own command first; USE then switches the connection
            ' to it, so the tables in the next batch land in HMTest and not in the login's default
            ' database.
            Call New SqlCommand("CREATE DATABASE [HMTest]", conn).ExecuteNonQuery()
            Call New SqlCommand("USE [HMTest]; " & tables, conn).ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The password can be overridden so that a test can build a connection whose login fails.
    ''' </summary>
    Public Function Logging(Optional ByVal password As String = "Secret1") As DBLogging.MSSQLLogging
        Return New DBLogging.MSSQLLogging With {.SQLServerName = "127.0.0.1," & Port, .Database = "HMTest", .Login = "sa", .Password = password}
    End Function

    ''' <summary>The rows of a table, as the stand-in keeps them (tab-separated, the header line left out).</summary>
    Public Function Rows(ByVal table As String) As String()
        ' The database and table names are lowercased to find the file, and Skip(1) drops the
        ' header line; each remaining line is one row with its columns separated by tabs.
        Return IO.File.ReadAllLines(IO.Path.Combine(Data, "hmtest", table.ToLowerInvariant() & ".txt")).Skip(1).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class

<Collection("registry")>
Public Class DBLoggingTests
    Implements IClassFixture(Of SqlServerFixture)
    Private ReadOnly sql As SqlServerFixture

    ''' <summary>
    ''' xUnit passes in the shared fixture; the settings are reset for each test, since each test
    ''' gets a new instance.
    ''' </summary>
    Public Sub New(ByVal fixture As SqlServerFixture)
        sql = fixture
        Settings.Reset()
    End Sub

    <Fact>
    Public Sub TestConnectionAnswers()
        ' With no server name and no database set, the answer comes back as "Missing parameters".
        Assert.Equal("Missing parameters", New DBLogging.MSSQLLogging With {.Login = "sa"}.TestConnection())
        Dim wrong As DBLogging.MSSQLLogging = sql.Logging("wrong")
        Assert.Equal("Connection failed", wrong.TestConnection())
        ' After the failed login, ErrorLog holds the server's error text, which includes this
        ' error number.
        Assert.Contains("18456", wrong.ErrorLog)
        Assert.Equal("OK", sql.Logging().TestConnection())

        Using conn As New SqlConnection("User Id=sa;Password=Secret1;Data Source=127.0.0.1," & sql.Port)
            conn.Open()
            Call New SqlCommand("CREATE DATABASE [HMNoTables]", conn).ExecuteNonQuery()
        End Using
        Dim update As DBLogging.MSSQLLogging = sql.Logging()
        update.Database = "HMNoTables"
        Dim result As String = Nothing
        ' Every dialog is answered Yes; five dialogs come up, one per missing table, and accepting
        ' each creates that table, as the five files checked below show.
        Assert.Equal(5, Answering(Windows.Forms.DialogResult.Yes, Sub() result = update.TestConnection()).Count) ' one question a missing table
        Assert.Equal("OK", result)
        Assert.Equal(5, IO.Directory.GetFiles(IO.Path.Combine(sql.Data, "hmnotables")).Length)
    End Sub

    <Fact>
    Public Sub EachLogMethodInsertsOneRow()
        Dim logging As DBLogging.MSSQLLogging = sql.Logging()
        ' StartConn opens the connection that the five Log_ calls below share; StopConn closes it,
        ' and ConnStatus reports the state in between.
        logging.StartConn()
        Assert.Equal("Open", logging.ConnStatus)
        logging.Log_CheckCPU("host1", 42, "Simple", "Error")
        logging.Log_CheckDisk("host1", "C:", "1024", "4096", 75, "OK")
        logging.Log_CheckEvent("host1", "Application", 7, "Warning", "20261215101010.000000+060", "HMTest", "None", 501, "N/A", "disk almost full")
        logging.Log_CheckMemory("host1", "2048", 60, "OK")
        logging.Log_CheckService("host1", "Print Spooler", "Stopped", "Error")
        logging.StopConn()
        Assert.Equal("Closed", logging.ConnStatus)
        ' Each row starts with ID 1, since the other test in this class adds no row to CheckDisk
        ' or any of these tables with "host1"; the trailing \d{4}- matches the year of CheckDate.
        Assert.Matches("^1\thost1\t42\tSimple\tError\t\d{4}-", sql.Rows("CheckCPU").Single())
        Assert.Matches("^1\thost1\tC:\t1024\t4096\t75\tOK\t", sql.Rows("CheckDisk").Single())
        ' The time string is exactly 25 characters (14 digits, a dot, 6 digits, a signed 3-digit
        ' offset), so it fills the char(25) column with no padding; the "+" is escaped for the
        ' regex.
        Assert.Matches("^1\thost1\tApplication\t7\tWarning\t20261215101010.000000\+060\tHMTest\tNone\t501\tN/A\tdisk almost full\t", sql.Rows("CheckEvent").Single())
        Assert.Matches("^1\thost1\t2048\t60\tOK\t", sql.Rows("CheckMemory").Single())
        Assert.Matches("^1\thost1\tPrint Spooler\tStopped\tError\t", sql.Rows("CheckService").Single())
        ' An empty log shows that none of the five inserts reported an error.
        Assert.Equal("", Settings.ReadLog())
    End Sub

    <Fact>
    Public Sub AnInvalidValueIsLoggedAndNotInserted()
        Dim logging As DBLogging.MSSQLLogging = sql.Logging()
        ' Rows from other tests of this class may already exist, so the count is taken first and
        ' compared afterwards.
        Dim before As Integer = sql.Rows("CheckDisk").Length
        ' "C:\" is longer than the two characters WMIDeviceID holds, and the empty service name is
        ' the second invalid value; each call is expected to reject its value instead of
        ' inserting.
        logging.Log_CheckDisk("host", "C:\", "100", "200", 50, "OK")
        logging.Log_CheckService("host", "", "Running", "OK")
        Dim log As String = Settings.ReadLog()
        Assert.Contains("WMIDeviceID (C:\) parameter is invalid", log)
        Assert.Contains("ServiceName parameter is invalid", log)
        ' Each rejection is logged as a plain message, with no exception text.
        Assert.DoesNotContain("Exception", log)
        Assert.Equal(before, sql.Rows("CheckDisk").Length)
        ' A row with an empty service name would show "host" followed by two tabs in a row.
        Assert.Empty(sql.Rows("CheckService").Where(Function(r) r.Contains("host" & vbTab & vbTab)))
    End Sub
End Class
