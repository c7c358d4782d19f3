''' <summary>
''' The settings screen: shows every setting that Parameters reads and writes, grouped as ImportExport
''' groups them. Any change enables Apply, which saves them with Parameters.writeParameters and the Run
''' entry that CheckRunOnStartup reads.
''' </summary>
Public Class SettingsFrm
    Private Const RunEntry As String = "HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Run\HealthMonitor"
    ''' <summary>
    ''' One menu instance is handed by AttachHandlers to every text box on the form, so all of them
    ''' share it.
    ''' </summary>
    Private ReadOnly textMenu As New ObtaVo.TextBoxContextMenu()

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Values are loaded before any handler is attached, so filling the controls does not count
        ' as an edit. Apply's state then comes only from LoadedDefaultParameters.
        FillControls()
        AttachHandlers(Me)
        ' Defaults that were just loaded are not saved yet.
        ApplyButton.Enabled = LoadedDefaultParameters
    End Sub

    Private Sub FillControls()
        RunOnStartupCheckBox.Checked = RunOnStartup
        CheckUpdateCheckBox.Checked = CheckUpdateOnStartup

        DiskEnabledCheckBox.Checked = DiskCheckEnabled
        DiskTimeTextBox.Text = CStr(DiskCheckTime)
        DiskThresholdTextBox.Text = CStr(DiskThreshold)
        DiskTypeComboBox.Text = DiskCheckType

        EventEnabledCheckBox.Checked = EventCheckEnabled
        EventTimeTextBox.Text = CStr(EventCheckTime)
        EventLogicComboBox.Text = EventFilterLogic
        ' Row 1 of EventFilters goes to the list's first column (the filter type) and row 0 to the
        ' second (the value). CopyControls reads them back with the same crossing, and a count of
        ' zero adds no rows.
        For i As Integer = 0 To EventFiltersNumber - 1
            FiltersListView.Items.Add(New ListViewItem(New String() {EventFilters(1, i), EventFilters(0, i)}))
        Next

        ServiceEnabledCheckBox.Checked = ServiceCheckEnabled
        ServiceTimeTextBox.Text = CStr(ServiceCheckTime)
        ' NumOfService is the last index, not a count: with three services it is 2 and the loop
        ' runs for 0, 1 and 2. Row 1 holds the name, and row 0 holds "1" for a checked entry.
        For i As Integer = 0 To NumOfService
            ServicesCheckedListBox.Items.Add(ServiceArray(1, i), ServiceArray(0, i) = "1")
        Next

        CPUEnabledCheckBox.Checked = CPUCheckEnabled
        CPUTimeTextBox.Text = CStr(CPUCheckTime)
        CPUThresholdTextBox.Text = CStr(CPUThreshold)
        CPUTypeComboBox.Text = CPUCheckType

        MemoryEnabledCheckBox.Checked = MemoryCheckEnabled
        MemoryTimeTextBox.Text = CStr(MemoryCheckTime)
        MemoryThresholdTextBox.Text = CStr(MemoryThreshold)
        MemoryTypeComboBox.Text = MemoryCheckType

        RuleComboBox.Text = NotificationRule
        ' NotificationTimeOut is kept as "N Hour".
        TimeOutTextBox.Text = CStr(Val(NotificationTimeOut))
        MailEnabledCheckBox.Checked = NotificationMailEnabled
        SMTPTextBox.Text = NotificationSMTP
        SenderTextBox.Text = NotificationSender
        ReceiverTextBox.Text = NotificationReceiver
        AuthenticatedCheckBox.Checked = NotificationSMTPAuthenticated
        UsernameTextBox.Text = NotificationSMTPUsername
        PasswordTextBox.Text = NotificationSMTPPassword
        LogFileEnabledCheckBox.Checked = NotificationLogFileEnabled
        LogFileTextBox.Text = NotificationLogFile
        NetSendEnabledCheckBox.Checked = NotificationNETSENDEnabled
        NetSendReceiverTextBox.Text = NotificationNETSENDReceiver

        SQLEnabledCheckBox.Checked = MSSQLEnabled
        SQLServerTextBox.Text = MSSQLServerName
        SQLDatabaseTextBox.Text = MSSQLDBName
        SQLLoginTextBox.Text = MSSQLLogin
        SQLPasswordTextBox.Text = MSSQLPassword
    End Sub

    ''' <summary>
    ''' Raises a conversion error, before anything is changed, when a number field holds no number.
    ''' </summary>
    Private Sub CopyControls()
        ' The times are disk, event, service, CPU and memory, in that order. The thresholds are
        ' disk, CPU, memory and then the notification timeout. Converting all of them first keeps
        ' a bad field from leaving some settings copied and others not.
        Dim times() As Integer = {CInt(DiskTimeTextBox.Text), CInt(EventTimeTextBox.Text), CInt(ServiceTimeTextBox.Text), CInt(CPUTimeTextBox.Text), CInt(MemoryTimeTextBox.Text)}
        Dim thresholds() As Double = {CDbl(DiskThresholdTextBox.Text), CDbl(CPUThresholdTextBox.Text), CDbl(MemoryThresholdTextBox.Text), CDbl(TimeOutTextBox.Text)}

        RunOnStartup = RunOnStartupCheckBox.Checked
        CheckUpdateOnStartup = CheckUpdateCheckBox.Checked

        DiskCheckEnabled = DiskEnabledCheckBox.Checked
        DiskCheckTime = times(0)
        DiskThreshold = thresholds(0)
        DiskCheckType = DiskTypeComboBox.Text

        EventCheckEnabled = EventEnabledCheckBox.Checked
        EventCheckTime = times(1)
        EventFilterLogic = EventLogicComboBox.Text
        EventFiltersNumber = FiltersListView.Items.Count
        ' An empty filter list gives bounds (1, -1), an array with no columns, and the loop below
        ' does not run.
        ReDim EventFilters(1, EventFiltersNumber - 1)
        For i As Integer = 0 To EventFiltersNumber - 1
            EventFilters(1, i) = FiltersListView.Items(i).SubItems(0).Text
            EventFilters(0, i) = FiltersListView.Items(i).SubItems(1).Text
        Next

        ServiceCheckEnabled = ServiceEnabledCheckBox.Checked
        ServiceCheckTime = times(2)
        ' ServiceArray is written in place rather than resized as EventFilters is, and each
        ' checked state is stored as "1" or "0".
        For i As Integer = 0 To ServicesCheckedListBox.Items.Count - 1
            ServiceArray(1, i) = CStr(ServicesCheckedListBox.Items(i))
            ServiceArray(0, i) = If(ServicesCheckedListBox.GetItemChecked(i), "1", "0")
        Next
        ' The count is stored back as the last index, matching how the loop in FillControls reads
        ' it.
        NumOfService = ServicesCheckedListBox.Items.Count - 1

        CPUCheckEnabled = CPUEnabledCheckBox.Checked
        CPUCheckTime = times(3)
        CPUThreshold = thresholds(1)
        CPUCheckType = CPUTypeComboBox.Text

        MemoryCheckEnabled = MemoryEnabledCheckBox.Checked
        MemoryCheckTime = times(4)
        MemoryThreshold = thresholds(2)
        MemoryCheckType = MemoryTypeComboBox.Text

        NotificationRule = RuleComboBox.Text
        ' The timeout is stored as "N Hour": 2 becomes "2 Hour", and FillControls shows it as 2
        ' again through Val.
        NotificationTimeOut = thresholds(3) & " Hour"
        NotificationMailEnabled = MailEnabledCheckBox.Checked
        NotificationSMTP = SMTPTextBox.Text
        NotificationSender = SenderTextBox.Text
        NotificationReceiver = ReceiverTextBox.Text
        NotificationSMTPAuthenticated = AuthenticatedCheckBox.Checked
        NotificationSMTPUsername = UsernameTextBox.Text
        NotificationSMTPPassword = PasswordTextBox.Text
        NotificationLogFileEnabled = LogFileEnabledCheckBox.Checked
        NotificationLogFile = LogFileTextBox.Text
        NotificationNETSENDEnabled = NetSendEnabledCheckBox.Checked
        NotificationNETSENDReceiver = NetSendReceiverTextBox.Text

        MSSQLEnabled = SQLEnabledCheckBox.Checked
        MSSQLServerName = SQLServerTextBox.Text
        MSSQLDBName = SQLDatabaseTextBox.Text
        MSSQLLogin = SQLLoginTextBox.Text
        MSSQLPassword = SQLPasswordTextBox.Text
    End Sub

    ''' <summary>
    ''' Every edit enables Apply; every text box gets the project's text-box menu.
    ''' </summary>
    Private Sub AttachHandlers(ByVal parent As Control)
        ' The recursion at the end of the loop also reaches controls inside group boxes, panels
        ' and tab pages.
        For Each c As Control In parent.Controls
            If TypeOf c Is TextBox Then
                c.ContextMenu = textMenu
                AddHandler c.TextChanged, AddressOf SettingChanged
            ElseIf TypeOf c Is ComboBox Then
                ' A combo box's TextChanged covers both typed text and a picked item.
                AddHandler c.TextChanged, AddressOf SettingChanged
            ElseIf TypeOf c Is CheckBox Then
                AddHandler CType(c, CheckBox).CheckedChanged, AddressOf SettingChanged
            ElseIf TypeOf c Is CheckedListBox Then
                ' ItemCheck is raised before the check state changes, which is enough here because
                ' the handler only enables Apply.
                AddHandler CType(c, CheckedListBox).ItemCheck, AddressOf SettingChanged
            End If
            AttachHandlers(c)
        Next
    End Sub

    Private Sub SettingChanged(ByVal sender As Object, ByVal e As EventArgs)
        ApplyButton.Enabled = True
    End Sub

    Private Sub ApplyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ApplyButton.Click
        Try
            ' A conversion failure leaves every shared setting as it was, and Apply stays enabled.
            CopyControls()
        Catch ex As InvalidCastException
            MsgBox("Please enter numbers in the time and threshold fields", MsgBoxStyle.Exclamation, "Healthmonitor")
            Exit Sub
        End Try
        ' When the write fails, the settings are already copied into the shared fields, but Apply
        ' stays enabled, so pressing it again retries the write.
        If Not writeParameters() Then
            MsgBox("Errors writing parameters on registry", MsgBoxStyle.Exclamation, "Healthmonitor")
            Exit Sub
        End If
        ' While the option is on, each Apply rewrites the Run value under HKLM with this
        ' executable's path. The value is removed only when CheckRunOnStartup finds it, so a
        ' missing value is never deleted.
        If RunOnStartup Then
            WriteStringValue(RunEntry, Application.ExecutablePath)
        ElseIf CheckRunOnStartup() Then
            deleteValue(RunEntry)
        End If
        ' This line is reached only when the conversion, the parameter write and the Run entry
        ' step have all returned.
        ApplyButton.Enabled = False
    End Sub

    Private Sub CloseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseButton.Click
        Me.Close()
    End Sub

    Private Sub AddFilterButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddFilterButton.Click
        ' Both a type and a value are required. The value box is cleared for the next filter while
        ' the type stays selected.
        If FilterTypeComboBox.Text <> "" And FilterValueTextBox.Text <> "" Then
            FiltersListView.Items.Add(New ListViewItem(New String() {FilterTypeComboBox.Text, FilterValueTextBox.Text}))
            FilterValueTextBox.Text = ""
            ApplyButton.Enabled = True
        End If
    End Sub

    Private Sub RemoveFilterButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveFilterButton.Click
        ' The selection is copied to a list first, since removing items changes SelectedItems
        ' during the loop. Apply is enabled only when something was selected.
        For Each item As ListViewItem In FiltersListView.SelectedItems.Cast(Of ListViewItem)().ToList()
            FiltersListView.Items.Remove(item)
            ApplyButton.Enabled = True
        Next
    End Sub

    Private Sub TestConnectionButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestConnectionButton.Click
        ' The test uses what the boxes hold now, not the saved settings, so server details can be
        ' tried before Apply. The message shows whatever TestConnection returns.
        Dim sql As New DBLogging.MSSQLLogging
        sql.SQLServerName = SQLServerTextBox.Text
        sql.Database = SQLDatabaseTextBox.Text
        sql.Login = SQLLoginTextBox.Text
        sql.Password = SQLPasswordTextBox.Text
        MsgBox(sql.TestConnection(), MsgBoxStyle.Information, "Healthmonitor")
    End Sub
End Class
