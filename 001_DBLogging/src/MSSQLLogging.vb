' Writes health-check results for CPU, disk, event log, memory and services into five tables of a
' SQL Server database, and can create that database and its tables. A caller sets the server,
' login, password and database properties, then calls TestConnection. If the database is missing,
' TestConnection offers to create it with all five tables; if it exists, it checks each table and
' offers to add any that is missing. StartConn opens five long-lived connections, one per table,
' and each Log_ method inserts through its own connection, reopening it if it is closed; StopConn
' closes all five. Failures are not thrown to callers: they surface through message boxes,
' Generic.TextFileLogging and LastLog, which ErrorLog exposes.
Imports System.Data.SqlClient

Public Class MSSQLLogging

#Region "    Variables"
    ''' <summary>
    ''' Connection settings are empty until the properties set them. TestConnection refuses an empty
    ''' server or login, but StartConn and the Log_ methods use whatever is stored.
    ''' </summary>
    Dim Priv_SQLServerName As String = ""
    Dim Priv_Database As String = ""
    Dim Priv_Login As String = ""
    Dim Priv_Password As String = ""
    ''' <summary>
    ''' SQLConn1 to SQLConn5 each serve one table only: 1 for CheckCPU, 2 for CheckDisk, 3 for
    ''' CheckEvent, 4 for CheckMemory and 5 for CheckService. ConnStatus reports only SQLConn1.
    ''' </summary>
    Dim SQLConn1 As New SqlConnection()
    Dim SQLConn2 As New SqlConnection()
    Dim SQLConn3 As New SqlConnection()
    Dim SQLConn4 As New SqlConnection()
    Dim SQLConn5 As New SqlConnection()
    ''' <summary>
    ''' Overwritten by each caught exception, so it holds only the latest failure. Parameter
    ''' validation failures in the Log_ methods go to the text log and do not touch it.
    ''' </summary>
    Dim LastLog As String = ""
    ''' <summary>
    ''' UpdateSchema uses these DDL constants to add a single missing table. CreateTableSchema uses
    ''' the CheckCPU constant but inline copies of the other four statements, so a column change
    ''' must be made in both places to keep the two paths creating the same tables.
    ''' </summary>
    Private Const SQLCreate_CheckCPUTable As String = "CREATE TABLE [dbo].[CheckCPU] ( [ID] [int] IDENTITY (1, 1) NOT NULL , [WMIComputerName] [nvarchar] (64) NOT NULL , [WMILoadPercentage] [int] NOT NULL , [CheckType] [nvarchar] (25) NOT NULL , [CheckResult] [nvarchar] (10) NOT NULL, [CheckDate] [datetime] NOT NULL ) ON [PRIMARY]"
    Private Const SQLCreate_CheckDiskTable As String = "CREATE TABLE [dbo].[CheckDisk] ([ID] [int] IDENTITY (1, 1) NOT NULL ,[WMIComputerName] [nvarchar] (64) NOT NULL ,[WMIDeviceID] [nvarchar] (2) NOT NULL ,[WMIFreeSpace] [nvarchar] (50) NOT NULL ,[WMISize] [nvarchar] (50) NOT NULL ,[WMIPercentage] [int] NOT NULL ,[CheckResult] [nvarchar] (10) NOT NULL, [CheckDate] [datetime] NOT NULL ) ON [PRIMARY]"
    Private Const SQLCreate_CheckEventTable As String = "CREATE TABLE [dbo].[CheckEvent] ([ID] [int] IDENTITY (1, 1) NOT NULL ,[WMIComputerName] [char] (64) NOT NULL ,[WMILogFile] [nvarchar] (25) NOT NULL ,[WMIRecordNumber] [int] NOT NULL ,[WMIType] [nvarchar] (50) NOT NULL ,[WMITimeGenerated] [char] (25) NOT NULL ,[WMISourceName] [nvarchar] (255) NOT NULL ,[WMICategorystring] [nvarchar] (255) NOT NULL ,[WMIEventCode] [int] NOT NULL ,[WMIUser] [nvarchar] (50) NOT NULL ,[WMIMessage] [nvarchar] (1024) NULL ,[CheckDate] [datetime] NOT NULL ) ON [PRIMARY]"
    Private Const SQLCreate_CheckMemoryTable As String = "CREATE TABLE [dbo].[CheckMemory] ([ID] [int] IDENTITY (1, 1) NOT NULL ,[WMIComputerName] [nvarchar] (64) NOT NULL ,[WMIFreePhisicalMemory] [nvarchar] (15)  NOT NULL ,[WMIPercentage] [int] NOT NULL ,[CheckResult] [nvarchar] (10) NOT NULL, [CheckDate] [datetime] NOT NULL ) ON [PRIMARY]"
    Private Const SQLCreate_CheckServiceTable As String = "CREATE TABLE [dbo].[CheckService] ([ID] [int] IDENTITY (1, 1) NOT NULL ,[WMIComputerName] [nvarchar] (64) NOT NULL ,[ServiceName] [nvarchar] (100) NOT NULL ,[ServiceStatus] [nvarchar] (10) NOT NULL ,[CheckResult] [nvarchar] (10) NOT NULL, [CheckDate] [datetime] NOT NULL ) ON [PRIMARY]"
#End Region
#Region "    Private Functions"
    ''' <summary>
    ''' Returns a bracket-delimited identifier with every closing bracket doubled, so the name
    ''' cannot end the quoting early. For example, "My]DB" becomes "[My]]DB]", and an empty name
    ''' becomes "[]".
    ''' </summary>
    Private Function QuoteDBName(ByVal database_name As String) As String
        Return "[" & Replace(database_name, "]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Needs an already open connection. TestConnection supplies one because CheckDBExistance
    ''' leaves the connection open when the USE fails. A failure is shown and stored in LastLog, and
    ''' the caller still goes on to CreateTableSchema.
    ''' </summary>
    Private Sub CreateDB(ByVal SQLConn As SqlConnection, ByVal database_name As String)
        Dim oDbCommand As SqlCommand
        Dim sCreateDB As String

        ' T-SQL statement for creating database.
        sCreateDB = "CREATE DATABASE " & QuoteDBName(database_name)

        ' Without an Initial Catalog in the connection string, this runs in the login's default
        ' database.
        oDbCommand = New SqlCommand(sCreateDB, SQLConn)

        Try
            oDbCommand.ExecuteNonQuery()
            MsgBox("Database created succesfully !", MsgBoxStyle.Information, "Healthmonitor")

        Catch ex As SqlException

            MsgBox("Create Database fail" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "HealthMonitor Interface")
            LastLog = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Creates all five tables in the named database on the given connection, opening it first if
    ''' it is closed. Success or failure is reported by message box, and a failure is also stored in
    ''' LastLog, which TestConnection inspects afterwards.
    ''' </summary>
    Private Sub CreateTableSchema(ByVal SQLConn As SqlConnection, ByVal database_name As String)
        Dim cmd As New SqlCommand()
        Dim sCreateData As String
        Dim sUseData As String
        ' The connection is opened only when it is not already open.
        If SQLConn.State <> ConnectionState.Open Then
            SQLConn.Open()
        End If
        ' T-SQL statement for setting the new default database.
        sUseData = "USE " & QuoteDBName(database_name)
        ' The CREATE TABLE statements below name no database, so the USE has to run first on this
        ' same connection for the tables to land in the new database; if it fails, none is created.
        Try
            ' The same command object is reused for the USE and the CREATE batch, so both run on
            ' this connection and session.
            cmd.Connection = SQLConn
            cmd.CommandText = sUseData
            cmd.ExecuteNonQuery()

        Catch ex As SqlException
            MsgBox("Use database fail" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "HealthMonitor Interface")
            LastLog = ex.ToString
            Exit Sub
        End Try
        ' T-SQL statement for creating a new table.
        sCreateData = SQLCreate_CheckCPUTable
        ' The five CREATE TABLE statements are joined with semicolons into one batch and sent in a
        ' single ExecuteNonQuery call.
        sCreateData = sCreateData + "; CREATE TABLE [dbo].[CheckDisk] ([ID] [int] IDENTITY (1, 1) NOT NULL ,[WMIComputerName] [nvarchar] (64) NOT NULL ,[WMIDeviceID] [nvarchar] (2) NOT NULL ,[WMIFreeSpace] [nvarchar] (50) NOT NULL ,[WMISize] [nvarchar] (50) NOT NULL ,[WMIPercentage] [int] NOT NULL ,[CheckResult] [nvarchar] (10) NOT NULL, [CheckDate] [datetime] NOT NULL ) ON [PRIMARY]"
        sCreateData = sCreateData + "; CREATE TABLE [dbo].[CheckEvent] ([ID] [int] IDENTITY (1, 1) NOT NULL ,[WMIComputerName] [char] (64) NOT NULL ,[WMILogFile] [nvarchar] (25) NOT NULL ,[WMIRecordNumber] [int] NOT NULL ,[WMIType] [nvarchar] (50) NOT NULL ,[WMITimeGenerated] [char] (25) NOT NULL ,[WMISourceName] [nvarchar] (255) NOT NULL ,[WMICategorystring] [nvarchar] (255) NOT NULL ,[WMIEventCode] [int] NOT NULL ,[WMIUser] [nvarchar] (50) NOT NULL ,[WMIMessage] [nvarchar] (1024) NULL ,[CheckDate] [datetime] NOT NULL ) ON [PRIMARY]"
        sCreateData = sCreateData + "; CREATE TABLE [dbo].[CheckMemory] ([ID] [int] IDENTITY (1, 1) NOT NULL ,[WMIComputerName] [nvarchar] (64) NOT NULL ,[WMIFreePhisicalMemory] [nvarchar] (15)  NOT NULL ,[WMIPercentage] [int] NOT NULL ,[CheckResult] [nvarchar] (10) NOT NULL, [CheckDate] [datetime] NOT NULL ) ON [PRIMARY]"
        sCreateData = sCreateData + "; CREATE TABLE [dbo].[CheckService] ([ID] [int] IDENTITY (1, 1) NOT NULL ,[WMIComputerName] [nvarchar] (64) NOT NULL ,[ServiceName] [nvarchar] (100) NOT NULL ,[ServiceStatus] [nvarchar] (10) NOT NULL ,[CheckResult] [nvarchar] (10) NOT NULL, [CheckDate] [datetime] NOT NULL ) ON [PRIMARY]"

        Try

            cmd.Connection = SQLConn
            cmd.CommandText = sCreateData
            cmd.ExecuteNonQuery()
            MsgBox("DB structures created succesfully !", MsgBoxStyle.Information, "Healthmonitor")
        Catch ex As SqlException
            MsgBox("Failed to create DB Structure" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "HealthMonitor Interface")
            LastLog = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Treats a successful USE of the configured database as proof that it exists and that the
    ''' login can enter it; any exception counts as "does not exist". On success the connection is
    ''' closed here, and on failure it is left open for CreateDB.
    ''' </summary>
    Private Function CheckDBExistance(ByVal SQLConn As SqlConnection) As Boolean
        Dim cmd As New SqlCommand()
        ' Exit Function here assigns nothing, so the function returns the Boolean default, False,
        ' and the caller then offers to create the database.
        If Priv_Database = "" Then
            MsgBox("Missing database name")
            Exit Function
        End If
        Try
            Dim sUseData As String
            ' T-SQL statement for setting the new default database.
            sUseData = "USE " & QuoteDBName(Priv_Database)
            cmd.Connection = SQLConn
            cmd.CommandText = sUseData
            cmd.ExecuteNonQuery()
            ' Closing here is why CheckIfDBNeedUpdate reopens the connection before its queries.
            SQLConn.Close()
            CheckDBExistance = True
        Catch ex As Exception
            CheckDBExistance = False
        End Try
    End Function

    ''' <summary>
    ''' Checks the five tables in a fixed order (CPU, Disk, Event, Memory, Service) by counting
    ''' sysobjects rows with the table's name. A table counts as present only if the count is
    ''' exactly 1; otherwise UpdateSchema is asked to create just that table.
    ''' </summary>
    Private Sub CheckIfDBNeedUpdate(ByVal SQLConn As SqlConnection)
        Try
            Dim cmd As New SqlCommand()
            If SQLConn.State <> ConnectionState.Open Then
                SQLConn.Open()
            End If
            Dim reader As SqlDataReader
            cmd.Connection = SQLConn
            ' Check if all the tables are created, if not we update the schema
            cmd.CommandText = "USE " & QuoteDBName(Priv_Database) & "; SELECT count(*) AS NUM FROM [sysobjects] WHERE name='CheckCPU'"
            reader = cmd.ExecuteReader()
            ' count(*) always returns exactly one row, so Read succeeds and NUM is 0 when the
            ' table is absent.
            If reader.Read And (reader.Item("NUM") = 1) Then
                reader.Close()
            Else
                ' The reader is closed before UpdateSchema because that method runs another
                ' command on this same connection, and only one open reader per connection is
                ' allowed by default.
                reader.Close()
                UpdateSchema(SQLConn, "Missing CheckCPU")
            End If

            cmd.CommandText = "USE " & QuoteDBName(Priv_Database) & "; SELECT count(*) AS NUM FROM [sysobjects] WHERE name='CheckDisk'"
            reader = cmd.ExecuteReader()
            If reader.Read And (reader.Item("NUM") = 1) Then
                reader.Close()
            Else
                reader.Close()
                UpdateSchema(SQLConn, "Missing CheckDisk")
            End If

            cmd.CommandText = "USE " & QuoteDBName(Priv_Database) & "; SELECT count(*) AS NUM FROM [sysobjects] WHERE name='CheckEvent'"
            reader = cmd.ExecuteReader()
            If reader.Read And (reader.Item("NUM") = 1) Then
                reader.Close()
            Else
                reader.Close()
                UpdateSchema(SQLConn, "Missing CheckEvent")
            End If

            cmd.CommandText = "USE " & QuoteDBName(Priv_Database) & "; SELECT count(*) AS NUM FROM [sysobjects] WHERE name='CheckMemory'"
            reader = cmd.ExecuteReader()
            If reader.Read And (reader.Item("NUM") = 1) Then
                reader.Close()
            Else
                reader.Close()
                UpdateSchema(SQLConn, "Missing CheckMemory")
            End If

            cmd.CommandText = "USE " & QuoteDBName(Priv_Database) & "; SELECT count(*) AS NUM FROM [sysobjects] WHERE name='CheckService'"
            reader = cmd.ExecuteReader()
            If reader.Read And (reader.Item("NUM") = 1) Then
                reader.Close()
            Else
                reader.Close()
                UpdateSchema(SQLConn, "Missing CheckService")
            End If


        Catch ex As Exception
            ' Any exception stops the remaining table checks and is kept only in LastLog;
            ' TestConnection still returns "OK" afterwards.
            LastLog = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Asks the user for permission and, on Yes, runs the DDL constant that matches Action on the
    ''' given connection. Action must be exactly one of the five "Missing ..." strings. Any other
    ''' value appends nothing, so only the USE statement runs, yet that is still logged as a schema
    ''' update.
    ''' </summary>
    Private Sub UpdateSchema(ByVal SQLConn As SqlConnection, ByVal Action As String)
        Dim cmd As New SqlCommand()
        Dim sCreateData As String
        Try
            If SQLConn.State <> ConnectionState.Open Then
                SQLConn.Open()
            End If
            ' T-SQL statement for setting the new default database.
            ' T-SQL statement for creating a new table.
            sCreateData = "USE " & QuoteDBName(Priv_Database) & "; "
            ' The prompt appears once per missing table, so with three tables absent the user
            ' answers three times. Answering No changes nothing and logs nothing.
            Dim DBCreateAction As MsgBoxResult = MsgBox("Your DB schema need to be updated, do you want to do it now ?", MsgBoxStyle.YesNo, "Healthmonitor")
            If DBCreateAction = MsgBoxResult.Yes Then
                Select Case Action
                    Case "Missing CheckCPU" : sCreateData = sCreateData + SQLCreate_CheckCPUTable
                    Case "Missing CheckDisk" : sCreateData = sCreateData + SQLCreate_CheckDiskTable
                    Case "Missing CheckEvent" : sCreateData = sCreateData + SQLCreate_CheckEventTable
                    Case "Missing CheckMemory" : sCreateData = sCreateData + SQLCreate_CheckMemoryTable
                    Case "Missing CheckService" : sCreateData = sCreateData + SQLCreate_CheckServiceTable
                End Select
                cmd.Connection = SQLConn
                cmd.CommandText = sCreateData
                cmd.ExecuteNonQuery()
                ' Writes the full batch that was run to the text log as a record of the change.
                Generic.TextFileLogging(Now & vbCrLf & "Update DB schema..." & vbCrLf & "Action: " & Action & vbCrLf & sCreateData & vbCrLf & "-----------------")
                ' The connection stays open for the caller's next table check; the Catch below
                ' closes it on failure.
            End If
        Catch ex As Exception
            ' On failure the connection is closed. The next check in CheckIfDBNeedUpdate reopens
            ' it, and its own USE restores the target database.
            If SQLConn.State = ConnectionState.Open Then
                SQLConn.Close()
            End If
            Generic.TextFileLogging(Now & vbCrLf & ex.Message & vbCrLf & ex.ToString & vbCrLf & "-----------------")
        End Try
    End Sub
#End Region
#Region "    Public Functions"
    Public Property SQLServerName() As String
        Get
            Return Priv_SQLServerName
        End Get
        Set(ByVal MyValue As String)
            Priv_SQLServerName = MyValue
        End Set
    End Property

    Public Property Login() As String
        Get
            Return Priv_Login
        End Get
        Set(ByVal MyValue As String)
            Priv_Login = MyValue
        End Set
    End Property

    Public Property Password() As String
        Get
            Return Priv_Password
        End Get
        Set(ByVal MyValue As String)
            Priv_Password = MyValue
        End Set
    End Property

    Public Property Database() As String
        Get
            Return Priv_Database
        End Get
        Set(ByVal MyValue As String)
            Priv_Database = MyValue
        End Set
    End Property

    ''' <summary>
    ''' Reflects SQLConn1 only; the other four connections may be in a different state.
    ''' </summary>
    Public ReadOnly Property ConnStatus() As String
        Get
            Return SQLConn1.State.ToString
        End Get
    End Property

    Public ReadOnly Property ErrorLog() As String
        Get
            ' Holds only the most recent exception text. Only TestConnection clears it, before it
            ' creates a database.
            Return LastLog
        End Get
    End Property

    ''' <summary>
    ''' Validates the settings on a separate, short-lived connection and leaves the five logging
    ''' connections untouched. It returns "Missing parameters", "Connection failed", "Database
    ''' doesn't exist" or "OK", and may show message boxes along the way. Only a SqlException is
    ''' turned into "Connection failed"; any other exception reaches the caller.
    ''' </summary>
    Public Function TestConnection() As String
        Dim SQLConn As New SqlConnection()
        Dim InputParameters As String
        Try
            ' An empty password is allowed; only the server name and login are required.
            If Priv_SQLServerName = "" Or Priv_Login = "" Then
                TestConnection = "Missing parameters"
                Exit Function
            End If
            ' The string has no database entry, so the connection opens in the login's default
            ' database. That is why every schema statement here is preceded by USE and every
            ' insert uses a three-part table name.
            InputParameters = "User Id=" & Priv_Login & ";Password=" & Priv_Password & ";Data Source=" & Priv_SQLServerName
            SQLConn.ConnectionString = InputParameters
            SQLConn.Open()
            ' is the DB exist ?
            If Not CheckDBExistance(SQLConn) Then
                Dim DBCreateAction As MsgBoxResult = MsgBox("Database doesn't exist, do you want to create it now ?", MsgBoxStyle.YesNo, "Healthmonitor")
                If DBCreateAction = MsgBoxResult.Yes Then
                    ' CreateDB and CreateTableSchema report failures through message boxes and
                    ' LastLog, so LastLog is cleared first and "OK" is returned only if it stays empty.
                    LastLog = ""
                    CreateDB(SQLConn, Priv_Database)
                    CreateTableSchema(SQLConn, Priv_Database)
                    SQLConn.Close()
                    TestConnection = If(LastLog = "", "OK", "Database doesn't exist")
                    Exit Function
                Else
                    SQLConn.Close()
                    TestConnection = "Database doesn't exist"
                    Exit Function
                End If
            End If
            ' Reached only when the database exists. Missing tables are then offered for creation
            ' one by one rather than rebuilding the whole schema.
            CheckIfDBNeedUpdate(SQLConn)
            SQLConn.Close()
            TestConnection = "OK"
            Exit Function
        Catch ex As SqlException
            LastLog = ex.ToString
            TestConnection = "Connection failed"
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Opens the five logging connections in order with one shared connection string. If one fails
    ''' to open, the later ones stay closed; the failure goes to the text log and LastLog. The Log_
    ''' methods open their own connection on demand, so a partial start only delays those opens.
    ''' Calling this again while connections are open makes the ConnectionString assignment throw,
    ''' which lands in the same Catch.
    ''' </summary>
    Public Sub StartConn()
        Dim InputParameters As String
        Try
            InputParameters = "User Id=" & Priv_Login & ";Password=" & Priv_Password & ";Data Source=" & Priv_SQLServerName
            SQLConn1.ConnectionString = InputParameters
            SQLConn1.Open()
            SQLConn2.ConnectionString = InputParameters
            SQLConn2.Open()
            SQLConn3.ConnectionString = InputParameters
            SQLConn3.Open()
            SQLConn4.ConnectionString = InputParameters
            SQLConn4.Open()
            SQLConn5.ConnectionString = InputParameters
            SQLConn5.Open()
        Catch ex As Exception
            Generic.TextFileLogging(Now & vbCrLf & ex.Message & vbCrLf & ex.ToString & vbCrLf & "-----------------")
            LastLog = ex.ToString
        End Try

    End Sub

    ''' <summary>
    ''' Closing an already closed SqlConnection does nothing, so this can run after a partial
    ''' StartConn. An exception from one Close skips the remaining ones.
    ''' </summary>
    Public Sub StopConn()
        Try
            SQLConn1.Close()
            SQLConn2.Close()
            SQLConn3.Close()
            SQLConn4.Close()
            SQLConn5.Close()
        Catch ex As Exception
            Generic.TextFileLogging(Now & vbCrLf & ex.Message & vbCrLf & ex.ToString & vbCrLf & "-----------------")
            LastLog = ex.ToString
        End Try
    End Sub

#End Region
#Region "    Data Log"
    ''' <summary>
    ''' Every Log_ method follows the same pattern. Each string is checked against its column
    ''' length, where empty or too long is logged and the row is skipped without an exception or a
    ''' LastLog entry. Single quotes are then removed, and one parameterized INSERT runs, with the
    ''' server's GETDATE() as CheckDate. Lengths are checked before quotes are removed. For example,
    ''' "PC'01" (5 characters) passes and is stored as "PC01", while a 65-character name containing
    ''' one quote is rejected even though it would fit after removal.
    ''' </summary>
    Public Sub Log_CheckCPU(ByVal WMIComputerName As String, ByVal WMILoadPercentage As Integer, ByVal CheckType As String, ByVal CheckResult As String)

        Dim cmd As New SqlCommand()
        Dim sCreateData As String
        Try
            If (WMIComputerName = "") Or (Len(WMIComputerName) > 64) Then '64 nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "WMIComputerName parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                WMIComputerName = Replace(WMIComputerName, "'", "")
            End If

            If (CheckType = "") Or (Len(CheckType) > 25) Then '25 = nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "CheckType parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                CheckType = Replace(CheckType, "'", "")
            End If

            If (CheckResult = "") Or (Len(CheckResult) > 10) Then '10 = nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "CheckResult parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                CheckResult = Replace(CheckResult, "'", "")
            End If

            ' The three-part name targets the configured database directly, so the insert works
            ' whichever database the connection is currently in.
            sCreateData = "INSERT INTO " & QuoteDBName(Priv_Database) & ".[dbo].[CheckCPU]([WMIComputerName], [WMILoadPercentage], [CheckType], [CheckResult], [CheckDate]) VALUES(@WMIComputerName, @WMILoadPercentage, @CheckType, @CheckResult, GETDATE() )"
            ' Reopening here lets logging work without StartConn, or after a connection has
            ' dropped to Closed.
            If SQLConn1.State <> ConnectionState.Open Then
                SQLConn1.Open()
            End If
            ' Each call builds a new command with its own parameter collection, so parameters
            ' never carry over between rows.
            cmd.Connection = SQLConn1
            cmd.CommandText = sCreateData
            cmd.Parameters.AddWithValue("@WMIComputerName", WMIComputerName)
            cmd.Parameters.AddWithValue("@WMILoadPercentage", WMILoadPercentage)
            cmd.Parameters.AddWithValue("@CheckType", CheckType)
            cmd.Parameters.AddWithValue("@CheckResult", CheckResult)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Generic.TextFileLogging(Now & vbCrLf & ex.Message & vbCrLf & ex.ToString & vbCrLf & "-----------------")
            LastLog = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Uses SQLConn2. WMIDeviceID may be at most 2 characters, so a drive letter such as "C:" fits.
    ''' Free space and size arrive as strings of up to 50 characters and are stored unconverted.
    ''' </summary>
    Public Sub Log_CheckDisk(ByVal WMIComputerName As String, ByVal WMIDeviceID As String, ByVal WMIFreeSpace As String, ByVal WMISize As String, ByVal WMIPercentage As Integer, ByVal CheckResult As String)

        Dim cmd As New SqlCommand()
        Dim sCreateData As String
        Try
            If (WMIComputerName = "") Or (Len(WMIComputerName) > 64) Then '64 nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "WMIComputerName parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                WMIComputerName = Replace(WMIComputerName, "'", "")
            End If

            ' The rejected value is included in the log message here, unlike the other checks,
            ' which name only the parameter.
            If (WMIDeviceID = "") Or (Len(WMIDeviceID) > 2) Then '2 = nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "WMIDeviceID (" & WMIDeviceID & ") parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                WMIDeviceID = Replace(WMIDeviceID, "'", "")
            End If

            If (WMIFreeSpace = "") Or (Len(WMIFreeSpace) > 50) Then '50 = nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "WMIFreeSpace parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                WMIFreeSpace = Replace(WMIFreeSpace, "'", "")
            End If

            If (WMISize = "") Or (Len(WMISize) > 50) Then '50 = nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "WMISize parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                WMISize = Replace(WMISize, "'", "")
            End If

            If (CheckResult = "") Or (Len(CheckResult) > 10) Then '10 = nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "CheckResult parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                CheckResult = Replace(CheckResult, "'", "")
            End If

            sCreateData = "INSERT INTO " & QuoteDBName(Priv_Database) & ".[dbo].[CheckDisk]([WMIComputerName], [WMIDeviceID], [WMIFreeSpace], [WMISize], [WMIPercentage], [CheckResult], [CheckDate]) VALUES(@WMIComputerName, @WMIDeviceID, @WMIFreeSpace, @WMISize, @WMIPercentage, @CheckResult, GETDATE() )"
            If SQLConn2.State <> ConnectionState.Open Then
                SQLConn2.Open()
            End If
            cmd.Connection = SQLConn2
            cmd.CommandText = sCreateData
            cmd.Parameters.AddWithValue("@WMIComputerName", WMIComputerName)
            cmd.Parameters.AddWithValue("@WMIDeviceID", WMIDeviceID)
            cmd.Parameters.AddWithValue("@WMIFreeSpace", WMIFreeSpace)
            cmd.Parameters.AddWithValue("@WMISize", WMISize)
            cmd.Parameters.AddWithValue("@WMIPercentage", WMIPercentage)
            cmd.Parameters.AddWithValue("@CheckResult", CheckResult)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Generic.TextFileLogging(Now & vbCrLf & ex.Message & vbCrLf & ex.ToString & vbCrLf & "-----------------")
            LastLog = ex.ToString
        End Try

    End Sub

    ''' <summary>
    ''' Uses SQLConn3. The two Integer arguments and WMIMessage have no length or emptiness check. A
    ''' message longer than the 1024-character column makes the INSERT fail, and that failure is
    ''' logged in the Catch.
    ''' </summary>
    Public Sub Log_CheckEvent(ByVal WMIComputerName As String, ByVal WMILogFile As String, ByVal WMIRecordNumber As Integer, ByVal WMIType As String, ByVal WMITimeGenerated As String, ByVal WMISourceName As String, ByVal WMICategoryString As String, ByVal WMIEventCode As Integer, ByVal WMIUser As String, ByVal WMIMessage As String)

        Dim cmd As New SqlCommand()
        Dim sCreateData As String
        Try
            If (WMIComputerName = "") Or (Len(WMIComputerName) > 64) Then '64 = char
                Generic.TextFileLogging(Now & vbCrLf & "WMIComputerName parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                WMIComputerName = Replace(WMIComputerName, "'", "")
            End If

            If (WMILogFile = "") Or (Len(WMILogFile) > 25) Then '25 = nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "WMILogFile parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                WMILogFile = Replace(WMILogFile, "'", "")
            End If

            If (WMIType = "") Or (Len(WMIType) > 50) Then '50 = nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "WMIType parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                WMIType = Replace(WMIType, "'", "")
            End If

            If (WMITimeGenerated = "") Or (Len(WMITimeGenerated) > 25) Then '25 = char
                Generic.TextFileLogging(Now & vbCrLf & "WMITimeGenerated parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                WMITimeGenerated = Replace(WMITimeGenerated, "'", "")
            End If

            ' WMIType is checked a second time here with the same rule, so this check never
            ' rejects a value the first one passed.
            If (WMIType = "") Or (Len(WMIType) > 50) Then '50 = nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "WMIType parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            End If

            ' For WMISourceName, quotes are removed before the length check. A source name made
            ' only of quotes therefore becomes empty and is rejected.
            WMISourceName = Replace(WMISourceName, "'", "")
            If (WMISourceName = "") Or (Len(WMISourceName) > 255) Then '255 = nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "WMISourceName parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                WMISourceName = Replace(WMISourceName, "'", "")
            End If

            If (WMICategoryString = "") Or (Len(WMICategoryString) > 255) Then '255 = nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "WMICategoryString parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                WMICategoryString = Replace(WMICategoryString, "'", "")
            End If

            If (WMIUser = "") Or (Len(WMIUser) > 50) Then '50 = NVARCHAR 
                Generic.TextFileLogging(Now & vbCrLf & "WMIUser parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                WMIUser = Replace(WMIUser, "'", "")
            End If

            ' The message is passed through Replace directly, without an emptiness or length
            ' check.
            WMIMessage = Replace(WMIMessage, "'", "")

            sCreateData = "INSERT INTO " & QuoteDBName(Priv_Database) & ".[dbo].[CheckEvent]([WMILogFile], [WMIRecordNumber], [WMIType], [WMITimeGenerated], [WMISourceName], [WMICategorystring], [WMIEventCode], [WMIUser], [WMIComputerName], [WMIMessage], [CheckDate]) VALUES(@WMILogFile, @WMIRecordNumber, @WMIType, @WMITimeGenerated, @WMISourceName, @WMICategoryString, @WMIEventCode, @WMIUser, @WMIComputerName, @WMIMessage, GETDATE() )"
            If SQLConn3.State <> ConnectionState.Open Then
                SQLConn3.Open()
            End If
            cmd.Connection = SQLConn3
            cmd.CommandText = sCreateData
            cmd.Parameters.AddWithValue("@WMILogFile", WMILogFile)
            cmd.Parameters.AddWithValue("@WMIRecordNumber", WMIRecordNumber)
            cmd.Parameters.AddWithValue("@WMIType", WMIType)
            cmd.Parameters.AddWithValue("@WMITimeGenerated", WMITimeGenerated)
            cmd.Parameters.AddWithValue("@WMISourceName", WMISourceName)
            cmd.Parameters.AddWithValue("@WMICategoryString", WMICategoryString)
            cmd.Parameters.AddWithValue("@WMIEventCode", WMIEventCode)
            cmd.Parameters.AddWithValue("@WMIUser", WMIUser)
            cmd.Parameters.AddWithValue("@WMIComputerName", WMIComputerName)
            ' A Nothing message is sent as an empty string, because AddWithValue with a Nothing
            ' value would leave the parameter without a usable value.
            cmd.Parameters.AddWithValue("@WMIMessage", If(WMIMessage, ""))
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' The Catch here logs the INSERT text instead of ex.Message. If the exception happens
            ' before sCreateData is set, the text is Nothing and concatenates as empty.
            Generic.TextFileLogging(Now & vbCrLf & sCreateData & vbCrLf & ex.ToString & vbCrLf & "-----------------")
            LastLog = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Uses SQLConn4. Free physical memory arrives as a string of at most 15 characters and is
    ''' stored as text; only the percentage is an integer column.
    ''' </summary>
    Public Sub Log_CheckMemory(ByVal WMIComputerName As String, ByVal WMIFreePhisicalMemory As String, ByVal WMIPercentage As Integer, ByVal CheckResult As String)

        Dim cmd As New SqlCommand()
        Dim sCreateData As String
        Try
            If (WMIComputerName = "") Or (Len(WMIComputerName) > 64) Then '64 nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "WMIComputerName parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                WMIComputerName = Replace(WMIComputerName, "'", "")
            End If

            If (WMIFreePhisicalMemory = "") Or (Len(WMIFreePhisicalMemory) > 15) Then '15 = nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "WMIFreePhisicalMemory parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                WMIFreePhisicalMemory = Replace(WMIFreePhisicalMemory, "'", "")
            End If

            If (CheckResult = "") Or (Len(CheckResult) > 10) Then '10 = nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "CheckResult parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                CheckResult = Replace(CheckResult, "'", "")
            End If

            sCreateData = "INSERT INTO " & QuoteDBName(Priv_Database) & ".[dbo].[CheckMemory]([WMIComputerName], [WMIFreePhisicalMemory], [WMIPercentage], [CheckResult], [CheckDate]) VALUES(@WMIComputerName, @WMIFreePhisicalMemory, @WMIPercentage, @CheckResult, GETDATE() )"
            If SQLConn4.State <> ConnectionState.Open Then
                SQLConn4.Open()
            End If
            cmd.Connection = SQLConn4
            cmd.CommandText = sCreateData
            cmd.Parameters.AddWithValue("@WMIComputerName", WMIComputerName)
            cmd.Parameters.AddWithValue("@WMIFreePhisicalMemory", WMIFreePhisicalMemory)
            cmd.Parameters.AddWithValue("@WMIPercentage", WMIPercentage)
            cmd.Parameters.AddWithValue("@CheckResult", CheckResult)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Generic.TextFileLogging(Now & vbCrLf & ex.Message & vbCrLf & ex.ToString & vbCrLf & "-----------------")
            LastLog = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Uses SQLConn5. ServiceName may be up to 100 characters, and ServiceStatus and CheckResult up
    ''' to 10 each. A longer status string is rejected before any insert is attempted.
    ''' </summary>
    Public Sub Log_CheckService(ByVal WMIComputerName As String, ByVal ServiceName As String, ByVal ServiceStatus As String, ByVal CheckResult As String)

        Dim cmd As New SqlCommand()
        Dim sCreateData As String
        Try
            If (WMIComputerName = "") Or (Len(WMIComputerName) > 64) Then '64 nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "WMIComputerName parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                WMIComputerName = Replace(WMIComputerName, "'", "")
            End If

            If (ServiceName = "") Or (Len(ServiceName) > 100) Then '100 = nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "ServiceName parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                ServiceName = Replace(ServiceName, "'", "")
            End If

            If (ServiceStatus = "") Or (Len(ServiceStatus) > 10) Then '10 = nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "ServiceStatus parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                ServiceStatus = Replace(ServiceStatus, "'", "")
            End If

            If (CheckResult = "") Or (Len(CheckResult) > 10) Then '10 = nvarchar
                Generic.TextFileLogging(Now & vbCrLf & "CheckResult parameter is invalid" & vbCrLf & "-----------------")
                Exit Sub
            Else
                CheckResult = Replace(CheckResult, "'", "")
            End If

            ' The column list and the VALUES list must stay in the same order, because the
            ' parameters are matched by name but the columns by position.
            sCreateData = "INSERT INTO " & QuoteDBName(Priv_Database) & ".[dbo].[CheckService]([WMIComputerName], [ServiceName],[ServiceStatus], [CheckResult], [CheckDate]) VALUES(@WMIComputerName, @ServiceName, @ServiceStatus, @CheckResult, GETDATE() )"
            If SQLConn5.State <> ConnectionState.Open Then
                SQLConn5.Open()
            End If
            cmd.Connection = SQLConn5
            cmd.CommandText = sCreateData
            cmd.Parameters.AddWithValue("@WMIComputerName", WMIComputerName)
            cmd.Parameters.AddWithValue("@ServiceName", ServiceName)
            cmd.Parameters.AddWithValue("@ServiceStatus", ServiceStatus)
            cmd.Parameters.AddWithValue("@CheckResult", CheckResult)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Generic.TextFileLogging(Now & vbCrLf & ex.Message & vbCrLf & ex.ToString & vbCrLf & "-----------------")
            LastLog = ex.ToString
        End Try
    End Sub


#End Region
End Class
