''' <summary>
''' Lets the user export chosen groups of settings to an XML file, or import them back from one.
''' Eleven check boxes choose the groups and two radio buttons choose the direction. The file
''' dialogs store the chosen paths in ImportFile and ExportFile through their FileOk handlers, and
''' Button1 runs ExportParameters when RadioButton1 is checked and ImportParameters otherwise.
''' Switching to import clears every box, asks for a file, and lets ConfigFileIsValid tick a box for
''' each section element it finds; if the file cannot be parsed, the form switches back to
''' RadioButton1. Export writes one section element per ticked box and import reads values back by
''' element name through SearchParameter, so both sides must keep the same element names.
''' </summary>
Public Class ImportExport
    ''' <summary>
    ''' Full path confirmed in the open dialog. It stays Nothing until a file is confirmed, and once
    ''' set, later Button1 clicks import from it again without asking.
    ''' </summary>
    Dim ImportFile As String
    ''' <summary>
    ''' Full path confirmed in the save dialog. Once set, later Button1 clicks overwrite the same
    ''' file without asking.
    ''' </summary>
    Dim ExportFile As String

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        'Force screen refresh
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Does its work only when RadioButton2 becomes checked. It unticks every box first so that,
    ''' after ConfigFileIsValid runs, only the sections present in the newly chosen file are ticked.
    ''' </summary>
    Private Sub RadioButton2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton2.CheckedChanged
        Try
            If RadioButton2.Checked = True Then
                'Reset all the checkbox
                ResetCheckBox(False)

                'Show a dialog to select the inport file
                OpenFileDialog1.ShowDialog()

                'Check if the file selected is a valid config file
                If ConfigFileIsValid(ImportFile) = False Then
                    ' Checking RadioButton1 unchecks RadioButton2 and raises this handler again,
                    ' but the Checked test above stops the dialog from reopening.
                    RadioButton1.Checked = True
                End If
            End If
        Catch ex As Exception
            ' Exceptions from the whole sequence end here, including one from the XmlTextReader
            ' constructor, which ConfigFileIsValid creates before its own Try.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Healthmonitor")
        End Try
    End Sub

    ''' <summary>
    ''' Sets all eleven boxes to the same value. It is called with False before a file is checked,
    ''' so ticks left from a previous file do not carry over.
    ''' </summary>
    Private Sub ResetCheckBox(ByVal status As Boolean)
        'To change all the checkbox status
        CheckBox1.Checked = status
        CheckBox2.Checked = status
        CheckBox3.Checked = status
        CheckBox4.Checked = status
        CheckBox5.Checked = status
        CheckBox6.Checked = status
        CheckBox7.Checked = status
        CheckBox8.Checked = status
        CheckBox9.Checked = status
        CheckBox10.Checked = status
        CheckBox11.Checked = status
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' RadioButton1 checked means export; any other state means import.
        If RadioButton1.Checked = True Then
            ' In Visual Basic a Nothing string compares equal to an empty string, so this is true
            ' until the save dialog has confirmed a path.
            If ExportFile = "" Then
                SaveFileDialog1.ShowDialog()
                ' If the dialog was cancelled, FileOk never ran, so the field is still empty and
                ' nothing is written.
                If ExportFile <> "" Then
                    ExportParameters(ExportFile)
                End If
            Else
                ExportParameters(ExportFile)
            End If
        Else
            ' True when no file was confirmed, either on switching to import or on an earlier
            ' click.
            If ImportFile = "" Then
                OpenFileDialog1.ShowDialog()
                ' The file chosen here ticks its groups, as when it is chosen on switching to Import.
                If ImportFile <> "" AndAlso ConfigFileIsValid(ImportFile) Then
                    ImportParameters(ImportFile)
                End If
            Else
                ' A file chosen on switching to import was already parsed and its boxes ticked, so
                ' it is imported directly, using whatever boxes the user has left ticked.
                ImportParameters(ImportFile)
            End If
        End If
    End Sub

    ''' <summary>
    ''' FileOk fires only when the user confirms a file, so cancelling leaves ImportFile unchanged.
    ''' </summary>
    Private Sub OpenFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk
        ImportFile = OpenFileDialog1.FileName
    End Sub

    ''' <summary>
    ''' Fires only on confirmation, so cancelling keeps any earlier ExportFile.
    ''' </summary>
    Private Sub SaveFileDialog1_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles SaveFileDialog1.FileOk
        ExportFile = SaveFileDialog1.FileName
    End Sub

    ''' <summary>
    ''' Parses the whole file node by node. As it goes, it ticks the box for each of the eleven
    ''' section names it meets as an element name, at any depth. Boxes are only set to True here and
    ''' never cleared, which is why callers reset them first. A parse error is shown, logged through
    ''' TextFileLogging, and returns False; boxes ticked before the error stay ticked.
    ''' </summary>
    Private Function ConfigFileIsValid(ByVal FileName As String) As Boolean 'Return True if the file can be read as XML
        Dim myTextReader As New System.Xml.XmlTextReader(FileName)
        ' With no resolver, external resources referenced by the document are not fetched while
        ' reading.
        myTextReader.XmlResolver = Nothing
        'this var hold the name of the last read element while parsing elements
        Dim lastElement As String

        Try
            ' Read returns False at the end of input, so reaching the code after the loop means
            ' the whole file was well formed.
            While myTextReader.Read()

                Select Case myTextReader.NodeType

                    Case Xml.XmlNodeType.Comment
                        'do nothing

                    Case Xml.XmlNodeType.Element

                        'remind the name of this element, 
                        'will be used in a coming case statement
                        lastElement = myTextReader.Name

                        'Select the checkbox of each section found in the file
                        Select Case lastElement
                            ' These are the same section names ExportParameters writes, so a file
                            ' it produced ticks exactly the boxes it was exported with.
                            Case "Startup_Parameters"
                                CheckBox1.Checked = True
                            Case "Checks_Disk"
                                CheckBox2.Checked = True
                            Case "Checks_Event"
                                CheckBox3.Checked = True
                            Case "Checks_Service"
                                CheckBox4.Checked = True
                            Case "Checks_CPU"
                                CheckBox5.Checked = True
                            Case "Checks_Memory"
                                CheckBox6.Checked = True
                            Case "General_Rules"
                                CheckBox7.Checked = True
                            Case "E-Mail_Notification"
                                CheckBox8.Checked = True
                            Case "LogFile_Notification"
                                CheckBox9.Checked = True
                            Case "NET_SEND_Notification"
                                CheckBox10.Checked = True
                            Case "MSSQL_Logging"
                                CheckBox11.Checked = True
                        End Select


                End Select
            End While
            ' The reader is closed on both the success and the failure path, so the file is not
            ' held open afterwards.
            myTextReader.Close()
            Return True

        Catch theException As Exception
            'Error filter (select record or file not well formed)
            MsgBox("Failed to load file", MsgBoxStyle.Exclamation, "Healthmonitor")
            TextFileLogging(theException.Message & vbNewLine & theException.ToString)
            myTextReader.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the file afresh on every call and returns the text of the first element, in document
    ''' order and at any depth, whose name is ParameterName, so each name must be unique across
    ''' sections. If no such element exists, SelectSingleNode returns Nothing and reading InnerText
    ''' throws; the error is shown, the function returns Nothing, and the caller goes on with that
    ''' value.
    ''' </summary>
    Private Function SearchParameter(ByVal FileName As String, ByVal ParameterName As String) As String    'This function is used to search a node and returns the value

        Try
            Dim xmlDoc As New Xml.XmlDocument
            xmlDoc.XmlResolver = Nothing
            ' The resolver is cleared before Load, so external resources are not fetched while the
            ' document is built.
            xmlDoc.Load(FileName)

            'Search for a specific node
            Dim nod As Xml.XmlNode = xmlDoc.SelectSingleNode("//" & ParameterName)
            ' For ParameterName DiskThreshold the query is //DiskThreshold, which matches that
            ' element wherever it sits under Configuration.
            Return nod.InnerText
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation, "Healthmonitor")
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Copies values from fileName into the Parameters members one ticked group at a time.
    ''' SearchParameter is called once per value, so the file is reloaded for each one. Groups are
    ''' applied in order, and a group already assigned stays assigned if a later step fails.
    ''' </summary>
    Private Function ImportParameters(ByVal fileName As String) As Boolean
        Try
            'Perform actual import
            If CheckBox1.Checked = True Then
                Parameters.RunOnStartup = SearchParameter(fileName, "RunOnStartup")
                Parameters.CheckUpdateOnStartup = SearchParameter(fileName, "CheckUpdateOnStartup")
            End If

            If CheckBox2.Checked = True Then
                Parameters.DiskThreshold = SearchParameter(fileName, "DiskThreshold")
                Parameters.DiskCheckTime = SearchParameter(fileName, "DiskCheckTime")
                Parameters.DiskCheckEnabled = SearchParameter(fileName, "DiskCheckEnabled")
                Parameters.DiskCheckType = SearchParameter(fileName, "DiskCheckType")
            End If

            If CheckBox3.Checked = True Then
                Parameters.EventCheckTime = SearchParameter(fileName, "EventCheckTime")
                Parameters.EventCheckEnabled = SearchParameter(fileName, "EventCheckEnabled")
                Parameters.EventCheckLastLog = SearchParameter(fileName, "EventCheckLastLog")
                Parameters.EventFilterLogic = SearchParameter(fileName, "EventFilterLogic")
                Parameters.EventFiltersNumber = SearchParameter(fileName, "EventFiltersNumber")
                ' The count read from the file sizes the array and drives the loop. For example, 3
                ' gives ReDim (1, 2) and reads EventFilters_0_2 and EventFilters_1_2, then index
                ' 1, then index 0. A count of 0 gives an empty array and no reads.
                Dim i As Integer = Parameters.EventFiltersNumber 'This var is used for the cicle
                ReDim Parameters.EventFilters(1, i - 1)
                'Cicle to import the parameters
                While i > 0
                    i = i - 1
                    Parameters.EventFilters(0, i) = SearchParameter(fileName, "EventFilters_0_" & i)
                    Parameters.EventFilters(1, i) = SearchParameter(fileName, "EventFilters_1_" & i)
                End While
            End If


            If CheckBox4.Checked = True Then
                Parameters.ServiceCheckTime = SearchParameter(fileName, "ServiceCheckTime")
                Parameters.ServiceCheckEnabled = SearchParameter(fileName, "ServiceCheckEnabled")
                Parameters.NumOfService = SearchParameter(fileName, "NumOfService")
                ' Unlike the event filters, NumOfService is used as the highest index: 2 reads
                ' indices 2, 1 and 0, which is three entries. ServiceArray is not resized here, so
                ' it must already have room for index NumOfService.
                Dim i As Integer = Parameters.NumOfService
                'Cicle to import the parameters
                While i >= 0
                    Parameters.ServiceArray(1, i) = SearchParameter(fileName, "ServiceArray_1_" & i)
                    Parameters.ServiceArray(0, i) = SearchParameter(fileName, "ServiceArray_0_" & i)
                    i = i - 1
                End While
            End If

            If CheckBox5.Checked = True Then
                Parameters.CPUThreshold = SearchParameter(fileName, "CPUThreshold")
                Parameters.CPUCheckTime = SearchParameter(fileName, "CPUCheckTime")
                Parameters.CPUCheckEnabled = SearchParameter(fileName, "CPUCheckEnabled")
                Parameters.CPUCheckType = SearchParameter(fileName, "CPUCheckType")
            End If

            If CheckBox6.Checked = True Then
                Parameters.MemoryThreshold = SearchParameter(fileName, "MemoryThreshold")
                Parameters.MemoryCheckTime = SearchParameter(fileName, "MemoryCheckTime")
                Parameters.MemoryCheckEnabled = SearchParameter(fileName, "MemoryCheckEnabled")
                Parameters.MemoryCheckType = SearchParameter(fileName, "MemoryCheckType")
            End If

            If CheckBox7.Checked = True Then
                Parameters.NotificationRule = SearchParameter(fileName, "NotificationRule")
                Parameters.NotificationTimeOut = SearchParameter(fileName, "NotificationTimeOut")
            End If

            If CheckBox8.Checked = True Then
                Parameters.NotificationSMTP = SearchParameter(fileName, "NotificationSMTP")
                Parameters.NotificationSender = SearchParameter(fileName, "NotificationSender")
                Parameters.NotificationReceiver = SearchParameter(fileName, "NotificationReceiver")
                Parameters.NotificationSMTPUsername = SearchParameter(fileName, "NotificationSMTPUsername")
                Parameters.NotificationSMTPPassword = SearchParameter(fileName, "NotificationSMTPPassword")
                Parameters.NotificationMailEnabled = SearchParameter(fileName, "NotificationMailEnabled")
                Parameters.NotificationSMTPAuthenticated = SearchParameter(fileName, "NotificationSMTPAuthenticated")
            End If

            If CheckBox9.Checked = True Then
                Parameters.NotificationLogFile = SearchParameter(fileName, "NotificationLogFile")
                Parameters.NotificationLogFileEnabled = SearchParameter(fileName, "NotificationLogFileEnabled")
            End If

            If CheckBox10.Checked = True Then
                Parameters.NotificationNETSENDReceiver = SearchParameter(fileName, "NotificationNETSENDReceiver")
                Parameters.NotificationNETSENDEnabled = SearchParameter(fileName, "NotificationNETSENDEnabled")
            End If

            If CheckBox11.Checked = True Then
                Parameters.MSSQLEnabled = SearchParameter(fileName, "MSSQLEnabled")
                Parameters.MSSQLServerName = SearchParameter(fileName, "MSSQLServerName")
                Parameters.MSSQLDBName = SearchParameter(fileName, "MSSQLDBName")
                Parameters.MSSQLLogin = SearchParameter(fileName, "MSSQLLogin")
                Parameters.MSSQLPassword = SearchParameter(fileName, "MSSQLPassword")
            End If

            ' The message asks the user to press Apply. For that, a new SettingsFrm is stored in
            ' form1 and shown with its ApplyButton enabled, then form3 is closed.
            MsgBox("Import complete, please save the settings using Apply button", MsgBoxStyle.Information, "Healthmonitor")
            form1 = New SettingsFrm()
            form1.Show()

            form1.ApplyButton.Enabled = True
            form3.Close()

        Catch ex As Exception
            ' Any failure stops the import here and is shown in full. Groups assigned before the
            ' failure keep their new values.
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation, "Healthmonitor")
            Exit Function
        End Try


    End Function

    ''' <summary>
    ''' Builds the whole file in one pass: UTF-8, two-space indentation, a standalone declaration
    ''' and a comment holding Release and the current time. The four container elements under
    ''' Configuration are always written, even when empty, and only the sections for ticked boxes go
    ''' inside them. Element names match those SearchParameter looks up, and section names match
    ''' ConfigFileIsValid, so the output can be imported again.
    ''' </summary>
    Private Function ExportParameters(ByVal FileName As String) As Boolean 'You must pass the Fullpath
        Dim writer As System.Xml.XmlTextWriter = Nothing
        Try
            writer = New System.Xml.XmlTextWriter(FileName, System.Text.Encoding.UTF8)
            writer.Formatting = Xml.Formatting.Indented
            writer.Indentation = 2
            writer.IndentChar = Chr(32)
            ' True adds standalone="yes" to the XML declaration.
            writer.WriteStartDocument(True)
            writer.WriteComment("Heathmonitor " & Release & "    - Export Parameters File (" & Now & ")")

            'Write the entire root start tag with its attributes
            writer.WriteStartElement("Configuration")
            ' Containers are written whether or not any of their boxes are ticked, so an export
            ' with no boxes ticked still yields a valid file with four empty containers.
            writer.WriteStartElement("General_Parameters")

            If CheckBox1.Checked = True Then
                writer.WriteStartElement("Startup_Parameters")
                writer.WriteElementString("RunOnStartup", RunOnStartup)
                writer.WriteElementString("CheckUpdateOnStartup", CheckUpdateOnStartup)
                writer.WriteEndElement() 'Close element Startup_Parameters
            End If

            writer.WriteEndElement() 'Close element General_Parameters
            writer.WriteStartElement("Checks_Parameters")

            If CheckBox2.Checked = True Then
                'Adding node with disk parameters
                writer.WriteStartElement("Checks_Disk")
                writer.WriteElementString("DiskThreshold", DiskThreshold)
                writer.WriteElementString("DiskCheckTime", DiskCheckTime)
                writer.WriteElementString("DiskCheckEnabled", DiskCheckEnabled)
                writer.WriteElementString("DiskCheckType", DiskCheckType)

                writer.WriteEndElement() 'Close node Checks_Disk
            End If

            If CheckBox3.Checked = True Then

                'Adding node with event parameters
                writer.WriteStartElement("Checks_Event")
                writer.WriteElementString("EventCheckTime", EventCheckTime)
                writer.WriteElementString("EventCheckEnabled", EventCheckEnabled)
                writer.WriteElementString("EventCheckLastLog", EventCheckLastLog)
                writer.WriteElementString("EventFilterLogic", EventFilterLogic)

                writer.WriteElementString("EventFiltersNumber", EventFiltersNumber)
                ' Filters are written from the highest index down. For EventFiltersNumber 2, the
                ' order is EventFilters_0_1, EventFilters_1_1, EventFilters_0_0, EventFilters_1_0.
                ' Import finds them by name, so the order does not matter.
                Dim i As Integer = EventFiltersNumber
                While i > 0
                    i = i - 1
                    writer.WriteElementString("EventFilters_0_" & i, EventFilters(0, i))
                    writer.WriteElementString("EventFilters_1_" & i, EventFilters(1, i))
                End While
                writer.WriteEndElement() 'Close node Checks_Event
            End If

            If CheckBox4.Checked = True Then

                'Adding node with Service parameters
                writer.WriteStartElement("Checks_Service")
                writer.WriteElementString("ServiceCheckTime", ServiceCheckTime)
                writer.WriteElementString("ServiceCheckEnabled", ServiceCheckEnabled)

                writer.WriteElementString("NumOfService", NumOfService)
                ' Writes indices NumOfService down to 0 inclusive, the same range ImportParameters
                ' reads back.
                Dim i As Integer = NumOfService
                While i >= 0
                    writer.WriteElementString("ServiceArray_1_" & i, ServiceArray(1, i))
                    writer.WriteElementString("ServiceArray_0_" & i, ServiceArray(0, i))
                    i = i - 1
                End While
                writer.WriteEndElement() 'Close node Checks_Service
            End If

            If CheckBox5.Checked = True Then
                'Add CPU Parameters
                writer.WriteStartElement("Checks_CPU")
                writer.WriteElementString("CPUThreshold", CPUThreshold)
                writer.WriteElementString("CPUCheckTime", CPUCheckTime)
                writer.WriteElementString("CPUCheckEnabled", CPUCheckEnabled)
                writer.WriteElementString("CPUCheckType", CPUCheckType)

                writer.WriteEndElement() 'Close node Checks_CPU
            End If

            If CheckBox6.Checked = True Then
                'Add memory Parameters
                writer.WriteStartElement("Checks_Memory")
                writer.WriteElementString("MemoryThreshold", MemoryThreshold)
                writer.WriteElementString("MemoryCheckTime", MemoryCheckTime)
                writer.WriteElementString("MemoryCheckEnabled", MemoryCheckEnabled)

                writer.WriteElementString("MemoryCheckType", MemoryCheckType)

                writer.WriteEndElement() 'Close node Checks_memory
            End If


            ' Each WriteEndElement closes the most recently opened element, so every start and end
            ' call must stay paired in this order for the sections to land in the right container.
            writer.WriteEndElement() 'Close Checks_Parameters element
            writer.WriteStartElement("Notification_Parameters")

            If CheckBox7.Checked = True Then
                'Save general notification rules paramers
                writer.WriteStartElement("General_Rules")
                writer.WriteElementString("NotificationRule", NotificationRule)
                writer.WriteElementString("NotificationTimeOut", NotificationTimeOut)
                writer.WriteEndElement() 'Close General_Rules element
            End If

            If CheckBox8.Checked = True Then

                'Save ALL email notification parameters
                writer.WriteStartElement("E-Mail_Notification")
                writer.WriteElementString("NotificationSMTP", NotificationSMTP)
                writer.WriteElementString("NotificationSender", NotificationSender)
                writer.WriteElementString("NotificationReceiver", NotificationReceiver)
                writer.WriteElementString("NotificationSMTPUsername", NotificationSMTPUsername)
                writer.WriteElementString("NotificationSMTPPassword", NotificationSMTPPassword)
                writer.WriteElementString("NotificationMailEnabled", NotificationMailEnabled)
                writer.WriteElementString("NotificationSMTPAuthenticated", NotificationSMTPAuthenticated)
                writer.WriteEndElement() 'Close E-Mail_Notification element
            End If

            If CheckBox9.Checked = True Then

                'Save all logfile notification parameters
                writer.WriteStartElement("LogFile_Notification")
                writer.WriteElementString("NotificationLogFile", NotificationLogFile)
                writer.WriteElementString("NotificationLogFileEnabled", NotificationLogFileEnabled)
                writer.WriteEndElement() 'Close LogFile_Notification element
            End If

            If CheckBox10.Checked = True Then
                'Save net send notification
                writer.WriteStartElement("NET_SEND_Notification")
                writer.WriteElementString("NotificationNETSENDReceiver", NotificationNETSENDReceiver)
                writer.WriteElementString("NotificationNETSENDEnabled", NotificationNETSENDEnabled)
                writer.WriteEndElement() 'Close NET_SEND_Notification element
            End If

            writer.WriteEndElement() 'Close Notification_Parameters element
            writer.WriteStartElement("Logging_Parameters")

            If CheckBox11.Checked = True Then
                'Save MS SQL Plugin
                writer.WriteStartElement("MSSQL_Logging")
                writer.WriteElementString("MSSQLEnabled", MSSQLEnabled)
                writer.WriteElementString("MSSQLServerName", MSSQLServerName)
                writer.WriteElementString("MSSQLDBName", MSSQLDBName)
                writer.WriteElementString("MSSQLLogin", MSSQLLogin)
                writer.WriteElementString("MSSQLPassword", MSSQLPassword)
                writer.WriteEndElement() 'Close MSSQL_Logging element
            End If


            writer.WriteEndElement() 'Close Logging_Parameters element
            ' Closing the root here leaves WriteEndDocument nothing open to close.
            writer.WriteEndElement() 'Close Configuration element 
            writer.WriteEndDocument()
            ' Close flushes the buffered output to the file before the success message is shown.
            writer.Close()

            'Communicate the user that export was successful
            MsgBox("Export complete", MsgBoxStyle.Information, "Healthmonitor")
            ' The form closes only after a successful export. On failure it stays open, and
            ' ExportFile keeps the path for the next click.
            Me.Close()
        Catch ex As Exception
            ' The file is released, so a retry can write it again.
            If Not writer Is Nothing Then writer.Close()
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation, "Healthmonitor")
            Exit Function
        End Try
    End Function


End Class
