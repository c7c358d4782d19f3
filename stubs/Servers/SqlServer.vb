' Stand-in for Microsoft SQL Server: a TDS server (the public [MS-TDS] protocol, version 7.4) on a loopback
' port, with one login, that runs exactly the statements DBLogging.MSSQLLogging sends:
'   CREATE DATABASE [db]; USE [db]; CREATE TABLE [dbo].[T] (...) ON [PRIMARY];
'   SELECT count(*) AS NUM FROM [sysobjects] WHERE name='T'; INSERT INTO [db].[dbo].[T](columns) VALUES(@p, ..., GETDATE())
' as SQL batches or sp_executesql calls. Each database is a folder under the data folder and each table a
' text file in it: a header line of column names, then one line per row, values separated by tabs.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

Module SqlServer
    Private folder As String
    Private login As String
    Private password As String
    Private ReadOnly storage As New Object()

    Function Run(ByVal port As Integer, ByVal user As String, ByVal secret As String, ByVal dataFolder As String) As Integer
        folder = Path.GetFullPath(dataFolder)
        login = user
        password = secret
        Directory.CreateDirectory(Path.Combine(folder, "master"))
        ' This server listens only on the loopback address, while a real SQL Server can accept
        ' connections on any network interface it is set up for.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & port & ", data in " & folder)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New Session(client.GetStream())
            Dim t As New Threading.Thread(Sub()
                                              Try
                                                  session.Serve()
                                              Catch ex As IOException
                                              Catch ex As ObjectDisposedException
                                              Finally
                                                  client.Close()
                                              End Try
                                          End Sub) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    ''' <summary>A statement that fails: it becomes an ERROR token and ends the batch.</summary>
    Private Class SqlError
        Inherits Exception
        Public ReadOnly Number As Integer
        Public Sub New(ByVal number As Integer, ByVal message As String)
            MyBase.New(message)
            Me.Number = number
        End Sub
    End Class

    ''' <summary>The TDS tokens of one answer, written little-endian as the protocol wants.</summary>
    Private Class Tokens
        Public ReadOnly Buffer As New MemoryStream()
        Private ReadOnly w As New BinaryWriter(Buffer, Encoding.Unicode)

        Public Sub B(ByVal ParamArray values As Byte())
            w.Write(values)
        End Sub
        Public Sub U16(ByVal v As Integer)
            w.Write(CUShort(v))
        End Sub
        Public Sub I32(ByVal v As Integer)
            w.Write(v)
        End Sub
        Public Sub BVarChar(ByVal s As String)
            w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
        End Sub
        Public Sub UsVarChar(ByVal s As String)
            U16(s.Length) : w.Write(Encoding.Unicode.GetBytes(s))
        End Sub

        Public Sub EnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
            B(&HE3) : U16(3 + 2 * (newValue.Length + oldValue.Length))
            B(type) : BVarChar(newValue) : BVarChar(oldValue)
        End Sub

        Public Sub Message(ByVal token As Byte, ByVal number As Integer, ByVal severity As Byte, ByVal text As String)
            B(token) : U16(4 + 1 + 1 + 2 + 2 * text.Length + 1 + 2 * "HEALTHSQL".Length + 1 + 4)
            I32(number) : B(1, severity) : UsVarChar(text) : BVarChar("HEALTHSQL") : BVarChar("") : I32(1)
        End Sub

        ''' <summary>DONE (&HFD), DONEPROC (&HFE) or DONEINPROC (&HFF); status 1 more, 2 error, &H10 count.</summary>
        Public Sub Done(ByVal token As Byte, ByVal status As Integer, ByVal count As Long)
            B(token) : U16(status) : U16(0) : w.Write(count)
        End Sub
    End Class

    Private Class Session
        Private ReadOnly stream As NetworkStream
        Private database As String = "master"
        Private packetId As Byte = 1

        Public Sub New(ByVal stream As NetworkStream)
            Me.stream = stream
        End Sub

        Private Sub ReadExactly(ByVal buffer As Byte(), ByVal count As Integer)
            Dim got As Integer = 0
            Do While got < count
                Dim n As Integer = stream.Read(buffer, got, count - got)
                If n = 0 Then Throw New IOException("closed")
                got += n
            Loop
        End Sub

        ''' <summary>One client message: its packet type and the data of all its packets.</summary>
        Private Function ReadMessage(ByRef type As Byte) As Byte()
            Dim data As New MemoryStream()
            Dim header(7) As Byte
            Do
                ReadExactly(header, 8)
                type = header(0)
                Dim body(header(2) * 256 + header(3) - 9) As Byte
                ReadExactly(body, body.Length)
                data.Write(body, 0, body.Length)
                If (header(1) And 1) = 1 Then Return data.ToArray()
            Loop
        End Function

        Private Sub Send(ByVal type As Byte, ByVal data As Byte())
            Const Size As Integer = 4096
            Dim offset As Integer = 0
            Do
                Dim n As Integer = Math.Min(Size - 8, data.Length - offset)
                Dim last As Boolean = offset + n = data.Length
                Dim packet(n + 7) As Byte
                packet(0) = type : packet(1) = If(last, CByte(1), CByte(0))
                packet(2) = CByte((n + 8) >> 8) : packet(3) = CByte((n + 8) And &HFF)
                packet(5) = 51 : packet(6) = packetId
                packetId = CByte((packetId + 1) And &HFF)
                Array.Copy(data, offset, packet, 8, n)
                stream.Write(packet, 0, packet.Length)
                offset += n
                If last Then Exit Do
            Loop
        End Sub

        Public Sub Serve()
            Do
                Dim type As Byte
                Dim data As Byte() = ReadMessage(type)
                Select Case type
                    Case &H12 : Send(4, PreLogin())
                    Case &H10 : Send(4, Login(data))
                    Case &H1 : Send(4, Batch(Encoding.Unicode.GetString(data, SkipHeaders(data), data.Length - SkipHeaders(data)), Nothing))
                    Case &H3 : Send(4, Rpc(data))
                    Case &H6
                        Dim t As New Tokens() : t.Done(&HFD, &H20, 0) : Send(4, t.Buffer.ToArray())
                    Case Else
                        ' Every other packet type, bulk load and transaction manager requests
                        ' among them, is refused here, while a real server handles them.
                        Dim t As New Tokens() : t.Message(&HAA, 40508, 16, "Packet type " & type & " is not supported.") : t.Done(&HFD, 2, 0) : Send(4, t.Buffer.ToArray())
                End Select
            Loop
        End Sub

        Private Shared Function SkipHeaders(ByVal data As Byte()) As Integer
            Return BitConverter.ToInt32(data, 0) ' ALL_HEADERS: its total length comes first
        End Function

        ''' <summary>VERSION, ENCRYPTION = not supported (so no TLS follows), INSTOPT, THREADID, MARS.</summary>
        Private Function PreLogin() As Byte()
            Dim options As Byte()() = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
            Dim t As New Tokens()
            Dim offset As Integer = options.Length * 5 + 1
            For i As Integer = 0 To options.Length - 1
                t.B(CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length))
                offset += options(i).Length
            Next
            t.B(&HFF)
            For Each o As Byte() In options
                t.B(o)
            Next
            Return t.Buffer.ToArray()
        End Function

        Private Shared Function LoginField(ByVal data As Byte(), ByVal at As Integer, Optional ByVal obfuscated As Boolean = False) As String
            Dim offset As Integer = BitConverter.ToUInt16(data, at)
            Dim bytes(BitConverter.ToUInt16(data, at + 2) * 2 - 1) As Byte
            Array.Copy(data, offset, bytes, 0, bytes.Length)
            If obfuscated Then
                For i As Integer = 0 To bytes.Length - 1
                    Dim x As Integer = bytes(i) Xor &HA5
                    bytes(i) = CByte(((x And &HF) << 4) Or (x >> 4))
                Next
            End If
            Return Encoding.Unicode.GetString(bytes)
        End Function

        Private Function Login(ByVal data As Byte()) As Byte()
            Dim t As New Tokens()
            Dim user As String = LoginField(data, 40)
            ' Only the single login given on the command line is accepted here, while a real
            ' server checks the name and password against all the logins it holds.
            If user <> SqlServer.login OrElse LoginField(data, 44, True) <> SqlServer.password Then
                t.Message(&HAA, 18456, 14, "Login failed for user '" & user & "'.")
                t.Done(&HFD, 2, 0)
                Return t.Buffer.ToArray()
            End If
            Dim requested As String = LoginField(data, 68)
            ' A requested database that does not exist leaves the session in master here, while a
            ' real server fails the login with error 4060.
            If requested <> "" AndAlso DatabaseFolder(requested) IsNot Nothing Then database = requested
            t.EnvChange(1, database, "master")
            t.Message(&HAB, 5701, 0, "Changed database context to '" & database & "'.")
            t.B(&HE3) : t.U16(8) : t.B(7, 5, 9, 4, &HD0, 0, &H34, 0) ' collation: Latin1_General_CI_AS
            t.EnvChange(4, "4096", "4096")
            t.B(&HAD) : t.U16(1 + 4 + 1 + 2 * "Microsoft SQL Server".Length + 4)
            t.B(1, &H74, 0, 0, 4) : t.BVarChar("Microsoft SQL Server") : t.B(15, 0, 7, &HD0)
            t.Done(&HFD, 0, 0)
            Return t.Buffer.ToArray()
        End Function

        ''' <summary>sp_executesql with its statement, its parameter list and the parameters' values.</summary>
        Private Function Rpc(ByVal data As Byte()) As Byte()
            Dim r As New BinaryReader(New MemoryStream(data), Encoding.Unicode)
            r.BaseStream.Position = SkipHeaders(data)
            ' Any RPC is run as sp_executesql here. The procedure name or id is skipped, the first
            ' parameter becomes the statement and the parameter list is ignored. A real server
            ' runs the procedure named.
            Dim nameLength As Integer = r.ReadUInt16()
            If nameLength = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(nameLength * 2)
            r.ReadUInt16() ' option flags
            Dim values As New List(Of KeyValuePair(Of String, Object))
            Do While r.BaseStream.Position < data.Length
                Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                r.ReadByte() ' status flags
                values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
            Loop
            Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 2 To values.Count - 1
                parameters(values(i).Key) = values(i).Value
            Next
            Return Batch(CStr(values(0).Value), parameters)
        End Function

        ''' <summary>A parameter's TYPE_INFO and value: NVARCHAR (also as PLP), INTN and INT4.</summary>
        Private Shared Function ReadValue(ByVal r As BinaryReader) As Object
            Dim type As Byte = r.ReadByte()
            Select Case type
                Case &HE7, &HEF ' NVARCHAR, NCHAR
                    Dim max As Integer = r.ReadUInt16()
                    r.ReadBytes(5) ' collation
                    If max <> &HFFFF Then
                        Dim length As Integer = r.ReadUInt16()
                        Return If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
                    End If
                    If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
                    Dim text As New MemoryStream()
                    Do
                        Dim chunk As Integer = r.ReadInt32()
                        If chunk = 0 Then Exit Do
                        text.Write(r.ReadBytes(chunk), 0, chunk)
                    Loop
                    Return Encoding.Unicode.GetString(text.ToArray())
                Case &H26 ' INTN
                    r.ReadByte()
                    Select Case r.ReadByte()
                        Case 0 : Return Nothing
                        Case 1 : Return CInt(r.ReadByte())
                        Case 2 : Return CInt(r.ReadInt16())
                        Case 4 : Return r.ReadInt32()
                        Case Else : Return r.ReadInt64()
                    End Select
                Case &H38 : Return r.ReadInt32()
                ' Parameters of any other type, such as datetime, bit or varbinary, fail here,
                ' while a real server accepts all TDS data types.
                Case Else : Throw New SqlError(8016, "Parameter type 0x" & type.ToString("X2") & " is not supported.")
            End Select
        End Function

        ''' <summary>Runs the statements separated by ";"; the first that fails ends the batch.</summary>
        Private Function Batch(ByVal sql As String, ByVal parameters As Dictionary(Of String, Object)) As Byte()
            Dim t As New Tokens()
            Dim statements As List(Of String) = SplitStatements(sql)
            Dim proc As Boolean = parameters IsNot Nothing
            For i As Integer = 0 To statements.Count - 1
                Dim more As Integer = If(i < statements.Count - 1 OrElse proc, 1, 0)
                Try
                    Dim count As Long = Execute(statements(i), parameters, t)
                    t.Done(If(proc, CByte(&HFF), CByte(&HFD)), more Or If(count >= 0, &H10, 0), Math.Max(count, 0))
                Catch ex As SqlError
                    t.Message(&HAA, ex.Number, 16, ex.Message)
                    t.Done(If(proc, CByte(&HFF), CByte(&HFD)), 2 Or If(proc, 1, 0), 0)
                    Exit For
                End Try
            Next
            If proc Then
                t.B(&H79) : t.I32(0)
                t.Done(&HFE, 0, 0)
            End If
            Return t.Buffer.ToArray()
        End Function

        Private Shared Function SplitStatements(ByVal sql As String) As List(Of String)
            Dim list As New List(Of String)
            Dim current As New StringBuilder()
            Dim closing As Char = Nothing
            ' Statements are split only at semicolons outside brackets and quotes, and comments
            ' are not recognised. A real server also separates statements that have no semicolon
            ' between them.
            For Each c As Char In sql
                If closing <> Nothing Then
                    If c = closing Then closing = Nothing ' ]] and '' close and reopen: the text is kept as it is
                ElseIf c = "["c Then
                    closing = "]"c
                ElseIf c = "'"c Then
                    closing = "'"c
                ElseIf c = ";"c Then
                    If current.ToString().Trim() <> "" Then list.Add(current.ToString().Trim())
                    current.Clear()
                    Continue For
                End If
                current.Append(c)
            Next
            If current.ToString().Trim() <> "" Then list.Add(current.ToString().Trim())
            Return list
        End Function

        Private Const Name As String = "\[((?:[^\]]|\]\])*)\]"

        Private Shared Function Unquote(ByVal m As Group) As String
            Return m.Value.Replace("]]", "]")
        End Function

        Private Shared Function FileName(ByVal name As String) As String
            Return Uri.EscapeDataString(name.ToLowerInvariant())
        End Function

        Private Shared Function DatabaseFolder(ByVal db As String) As String
            Dim dir As String = Path.Combine(folder, FileName(db))
            Return If(Directory.Exists(dir), dir, Nothing)
        End Function

        Private Function TableFile(ByVal db As String, ByVal table As String) As String
            Dim dir As String = DatabaseFolder(db)
            If dir Is Nothing Then Throw New SqlError(911, "Database '" & db & "' does not exist. Make sure that the name is entered correctly.")
            Return Path.Combine(dir, FileName(table) & ".txt")
        End Function

        ''' <summary>Runs one statement; returns its row count, or -1 where there is none.</summary>
        Private Function Execute(ByVal sql As String, ByVal parameters As Dictionary(Of String, Object), ByVal t As Tokens) As Long
            Dim m As Match
            SyncLock storage
                m = Regex.Match(sql, "^CREATE\s+DATABASE\s+" & Name & "$", RegexOptions.IgnoreCase)
                If m.Success Then
                    Dim db As String = Unquote(m.Groups(1))
                    If DatabaseFolder(db) IsNot Nothing Then Throw New SqlError(1801, "Database '" & db & "' already exists. Choose a different database name.")
                    Directory.CreateDirectory(Path.Combine(folder, FileName(db)))
                    Return -1
                End If
                m = Regex.Match(sql, "^USE\s+" & Name & "$", RegexOptions.IgnoreCase)
                If m.Success Then
                    Dim db As String = Unquote(m.Groups(1))
                    If DatabaseFolder(db) Is Nothing Then Throw New SqlError(911, "Database '" & db & "' does not exist. Make sure that the name is entered correctly.")
                    t.EnvChange(1, db, database)
                    t.Message(&HAB, 5701, 0, "Changed database context to '" & db & "'.")
                    database = db
                    Return -1
                End If
                m = Regex.Match(sql, "^CREATE\s+TABLE\s+(?:" & Name & "\.)?" & Name & "\s*\((.*)\)\s*ON\s+\[PRIMARY\]$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If m.Success Then
                    Dim file As String = TableFile(database, Unquote(m.Groups(2)))
                    If IO.File.Exists(file) Then Throw New SqlError(2714, "There is already an object named '" & Unquote(m.Groups(2)) & "' in the database.")
                    Dim columns As New List(Of String)
                    For Each column As String In Regex.Split(m.Groups(3).Value, ",(?![^(]*\))")
                        Dim c As Match = Regex.Match(column, "^\s*" & Name & "(.*)$", RegexOptions.Singleline)
                        If Not c.Success Then Throw New SqlError(102, "Incorrect syntax near '" & column.Trim() & "'.")
                        ' Only the names and the IDENTITY mark are kept; types, NOT NULL, defaults
                        ' and keys are dropped. Values are therefore stored as text and no
                        ' constraint is checked, while a real server converts values and enforces
                        ' the definition.
                        columns.Add(Unquote(c.Groups(1)) & If(c.Groups(2).Value.ToUpperInvariant().Contains("IDENTITY"), " IDENTITY", ""))
                    Next
                    IO.File.WriteAllText(file, String.Join(vbTab, columns) & vbLf)
                    Return -1
                End If
                m = Regex.Match(sql, "^SELECT\s+count\(\*\)\s+AS\s+(\w+)\s+FROM\s+\[sysobjects\]\s+WHERE\s+name\s*=\s*'((?:[^']|'')*)'$", RegexOptions.IgnoreCase)
                If m.Success Then
                    ' The count is 1 only when a table file of that name exists in the current
                    ' database. A real sysobjects also lists views, procedures, constraints and
                    ' other objects.
                    Dim count As Integer = If(IO.File.Exists(TableFile(database, m.Groups(2).Value.Replace("''", "'"))), 1, 0)
                    t.B(&H81) : t.U16(1) : t.I32(0) : t.U16(1) : t.B(&H26, 4) : t.BVarChar(m.Groups(1).Value) ' one nullable INTN column
                    t.B(&HD1, 4) : t.I32(count)
                    Return 1
                End If
                m = Regex.Match(sql, "^INSERT\s+INTO\s+(?:(?:" & Name & "\.)?" & Name & "\.)?" & Name & "\s*\(([^)]*)\)\s*VALUES\s*\((.*)\)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If m.Success Then
                    Return Insert(If(m.Groups(1).Success, Unquote(m.Groups(1)), database), Unquote(m.Groups(3)), m.Groups(4).Value, m.Groups(5).Value, parameters)
                End If
            End SyncLock
            ' Any statement outside the five forms above, even a plain SELECT from a table, fails
            ' with 102 here, while a real server runs the whole T-SQL language.
            Throw New SqlError(102, "Incorrect syntax near '" & sql.Split(" "c)(0) & "': the SQL Server stand-in does not run this statement.")
        End Function

        Private Function Insert(ByVal db As String, ByVal table As String, ByVal columnList As String, ByVal valueList As String, ByVal parameters As Dictionary(Of String, Object)) As Long
            Dim file As String = TableFile(db, table)
            If Not IO.File.Exists(file) Then Throw New SqlError(208, "Invalid object name '" & db & ".dbo." & table & "'.")
            Dim lines As String() = IO.File.ReadAllText(file).TrimEnd(ControlChars.Lf).Split(ControlChars.Lf)
            Dim header As String() = lines(0).Split(ControlChars.Tab)
            Dim names As New List(Of String)
            For Each c As Match In Regex.Matches(columnList, Name)
                names.Add(Unquote(c.Groups(1)))
            Next
            Dim values As New List(Of String)
            For Each v As Match In Regex.Matches(valueList, "@\w+|GETDATE\(\)|'(?:[^']|'')*'|-?\d+", RegexOptions.IgnoreCase)
                If v.Value.StartsWith("@") Then
                    If Not parameters.ContainsKey(v.Value) Then Throw New SqlError(137, "Must declare the scalar variable """ & v.Value & """.")
                    values.Add(If(parameters(v.Value) Is Nothing, "NULL", Convert.ToString(parameters(v.Value), Globalization.CultureInfo.InvariantCulture)))
                ElseIf v.Value.ToUpperInvariant() = "GETDATE()" Then
                    ' GETDATE() becomes local-time text with milliseconds here, while a real
                    ' datetime value is rounded to steps of .000, .003 or .007 seconds.
                    values.Add(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                ElseIf v.Value.StartsWith("'") Then
                    values.Add(v.Value.Substring(1, v.Value.Length - 2).Replace("''", "'"))
                Else
                    values.Add(v.Value)
                End If
            Next
            ' Any mismatch raises 109 here. A real server gives 110, fewer columns than values,
            ' when the values outnumber the columns.
            If names.Count <> values.Count Then Throw New SqlError(109, "There are more columns in the INSERT statement than values specified in the VALUES clause.")
            Dim row(header.Length - 1) As String
            For i As Integer = 0 To header.Length - 1
                Dim column As String = header(i).Replace(" IDENTITY", "")
                Dim index As Integer = names.FindIndex(Function(n) String.Equals(n, column, StringComparison.OrdinalIgnoreCase))
                If header(i).EndsWith(" IDENTITY") Then
                    row(i) = CStr(lines.Length) ' rows are never deleted: the next id is the row count + 1
                ElseIf index < 0 Then
                    ' A column left out of the insert becomes NULL here, while a real server would
                    ' use the column's default or reject the row for a NOT NULL column.
                    row(i) = "NULL"
                Else
                    row(i) = values(index).Replace("\", "\\").Replace(vbTab, "\t").Replace(vbCr, "\r").Replace(vbLf, "\n")
                End If
            Next
            For Each n As String In names
                If Array.FindIndex(header, Function(h) String.Equals(h.Replace(" IDENTITY", ""), n, StringComparison.OrdinalIgnoreCase)) < 0 Then Throw New SqlError(207, "Invalid column name '" & n & "'.")
            Next
            IO.File.AppendAllText(file, String.Join(vbTab, row) & vbLf)
            Return 1
        End Function
    End Class
End Module
