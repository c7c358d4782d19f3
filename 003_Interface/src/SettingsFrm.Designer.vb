Partial Class SettingsFrm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Tabs As System.Windows.Forms.TabControl
    Friend WithEvents GeneralPage As System.Windows.Forms.TabPage
    Friend WithEvents DiskPage As System.Windows.Forms.TabPage
    Friend WithEvents EventPage As System.Windows.Forms.TabPage
    Friend WithEvents ServicePage As System.Windows.Forms.TabPage
    Friend WithEvents CPUPage As System.Windows.Forms.TabPage
    Friend WithEvents MemoryPage As System.Windows.Forms.TabPage
    Friend WithEvents NotificationPage As System.Windows.Forms.TabPage
    Friend WithEvents LoggingPage As System.Windows.Forms.TabPage
    Friend WithEvents RunOnStartupCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CheckUpdateCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents DiskEnabledCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents DiskTimeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents DiskThresholdTextBox As System.Windows.Forms.TextBox
    Friend WithEvents DiskTypeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents EventEnabledCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents EventTimeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents EventLogicComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents FiltersListView As System.Windows.Forms.ListView
    Friend WithEvents FilterTypeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents FilterValueTextBox As System.Windows.Forms.TextBox
    Friend WithEvents AddFilterButton As System.Windows.Forms.Button
    Friend WithEvents RemoveFilterButton As System.Windows.Forms.Button
    Friend WithEvents ServiceEnabledCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ServiceTimeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ServicesCheckedListBox As System.Windows.Forms.CheckedListBox
    Friend WithEvents CPUEnabledCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CPUTimeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents CPUThresholdTextBox As System.Windows.Forms.TextBox
    Friend WithEvents CPUTypeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents MemoryEnabledCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents MemoryTimeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents MemoryThresholdTextBox As System.Windows.Forms.TextBox
    Friend WithEvents MemoryTypeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents RuleComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents TimeOutTextBox As System.Windows.Forms.TextBox
    Friend WithEvents MailEnabledCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents SMTPTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SenderTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ReceiverTextBox As System.Windows.Forms.TextBox
    Friend WithEvents AuthenticatedCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents UsernameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents PasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents LogFileEnabledCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents LogFileTextBox As System.Windows.Forms.TextBox
    Friend WithEvents NetSendEnabledCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents NetSendReceiverTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SQLEnabledCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents SQLServerTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SQLDatabaseTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SQLLoginTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SQLPasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents TestConnectionButton As System.Windows.Forms.Button
    Friend WithEvents ApplyButton As System.Windows.Forms.Button
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>Puts a caption at the left of a row of a page and the control beside it (or the control alone).</summary>
    Private Sub AddRow(ByVal page As System.Windows.Forms.TabPage, ByVal row As Integer, ByVal caption As String, ByVal control As System.Windows.Forms.Control, Optional ByVal width As Integer = 200)
        Dim top As Integer = 16 + row * 28
        If caption <> "" Then
            page.Controls.Add(New System.Windows.Forms.Label With {.Text = caption, .Location = New System.Drawing.Point(16, top + 3), .Size = New System.Drawing.Size(150, 16)})
            control.Location = New System.Drawing.Point(170, top)
        Else
            control.Location = New System.Drawing.Point(16, top)
        End If
        control.Size = New System.Drawing.Size(width, 22)
        page.Controls.Add(control)
    End Sub

    Private Function NewComboBox(ByVal ParamArray items As String()) As System.Windows.Forms.ComboBox
        Dim combo As New System.Windows.Forms.ComboBox
        combo.Items.AddRange(items)
        Return combo
    End Function

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Tabs = New System.Windows.Forms.TabControl
        Me.GeneralPage = New System.Windows.Forms.TabPage With {.Text = "General"}
        Me.DiskPage = New System.Windows.Forms.TabPage With {.Text = "Disk"}
        Me.EventPage = New System.Windows.Forms.TabPage With {.Text = "Event Log"}
        Me.ServicePage = New System.Windows.Forms.TabPage With {.Text = "Services"}
        Me.CPUPage = New System.Windows.Forms.TabPage With {.Text = "CPU"}
        Me.MemoryPage = New System.Windows.Forms.TabPage With {.Text = "Memory"}
        Me.NotificationPage = New System.Windows.Forms.TabPage With {.Text = "Notification"}
        Me.LoggingPage = New System.Windows.Forms.TabPage With {.Text = "Logging"}
        Me.RunOnStartupCheckBox = New System.Windows.Forms.CheckBox With {.Text = "Run on startup"}
        Me.CheckUpdateCheckBox = New System.Windows.Forms.CheckBox With {.Text = "Check for update on startup"}
        Me.DiskEnabledCheckBox = New System.Windows.Forms.CheckBox With {.Text = "Check disks"}
        Me.DiskTimeTextBox = New System.Windows.Forms.TextBox
        Me.DiskThresholdTextBox = New System.Windows.Forms.TextBox
        Me.DiskTypeComboBox = NewComboBox("Percentage", "MB")
        Me.EventEnabledCheckBox = New System.Windows.Forms.CheckBox With {.Text = "Check the event log"}
        Me.EventTimeTextBox = New System.Windows.Forms.TextBox
        Me.EventLogicComboBox = NewComboBox("Exclusion", "Inclusion")
        Me.FiltersListView = New System.Windows.Forms.ListView
        Me.FilterTypeComboBox = NewComboBox("ID", "CA", "SO", "TY", "ME")
        Me.FilterValueTextBox = New System.Windows.Forms.TextBox
        Me.AddFilterButton = New System.Windows.Forms.Button With {.Text = "Add"}
        Me.RemoveFilterButton = New System.Windows.Forms.Button With {.Text = "Remove"}
        Me.ServiceEnabledCheckBox = New System.Windows.Forms.CheckBox With {.Text = "Check services"}
        Me.ServiceTimeTextBox = New System.Windows.Forms.TextBox
        Me.ServicesCheckedListBox = New System.Windows.Forms.CheckedListBox
        Me.CPUEnabledCheckBox = New System.Windows.Forms.CheckBox With {.Text = "Check the CPU"}
        Me.CPUTimeTextBox = New System.Windows.Forms.TextBox
        Me.CPUThresholdTextBox = New System.Windows.Forms.TextBox
        Me.CPUTypeComboBox = NewComboBox("Simple", "Medium", "Accurate")
        Me.MemoryEnabledCheckBox = New System.Windows.Forms.CheckBox With {.Text = "Check the memory"}
        Me.MemoryTimeTextBox = New System.Windows.Forms.TextBox
        Me.MemoryThresholdTextBox = New System.Windows.Forms.TextBox
        Me.MemoryTypeComboBox = NewComboBox("Percentage", "MB")
        Me.RuleComboBox = NewComboBox("1", "2", "3")
        Me.TimeOutTextBox = New System.Windows.Forms.TextBox
        Me.MailEnabledCheckBox = New System.Windows.Forms.CheckBox With {.Text = "E-Mail"}
        Me.SMTPTextBox = New System.Windows.Forms.TextBox
        Me.SenderTextBox = New System.Windows.Forms.TextBox
        Me.ReceiverTextBox = New System.Windows.Forms.TextBox
        Me.AuthenticatedCheckBox = New System.Windows.Forms.CheckBox With {.Text = "SMTP authentication"}
        Me.UsernameTextBox = New System.Windows.Forms.TextBox
        Me.PasswordTextBox = New System.Windows.Forms.TextBox With {.PasswordChar = "*"c}
        Me.LogFileEnabledCheckBox = New System.Windows.Forms.CheckBox With {.Text = "Log file"}
        Me.LogFileTextBox = New System.Windows.Forms.TextBox
        Me.NetSendEnabledCheckBox = New System.Windows.Forms.CheckBox With {.Text = "NET SEND"}
        Me.NetSendReceiverTextBox = New System.Windows.Forms.TextBox
        Me.SQLEnabledCheckBox = New System.Windows.Forms.CheckBox With {.Text = "MS SQL logging"}
        Me.SQLServerTextBox = New System.Windows.Forms.TextBox
        Me.SQLDatabaseTextBox = New System.Windows.Forms.TextBox
        Me.SQLLoginTextBox = New System.Windows.Forms.TextBox
        Me.SQLPasswordTextBox = New System.Windows.Forms.TextBox With {.PasswordChar = "*"c}
        Me.TestConnectionButton = New System.Windows.Forms.Button With {.Text = "Test connection"}
        Me.ApplyButton = New System.Windows.Forms.Button
        Me.CloseButton = New System.Windows.Forms.Button
        Me.Tabs.SuspendLayout()
        Me.SuspendLayout()
        '
        'Tabs
        '
        Me.Tabs.Controls.AddRange(New System.Windows.Forms.Control() {Me.GeneralPage, Me.DiskPage, Me.EventPage, Me.ServicePage, Me.CPUPage, Me.MemoryPage, Me.NotificationPage, Me.LoggingPage})
        Me.Tabs.Location = New System.Drawing.Point(8, 8)
        Me.Tabs.Name = "Tabs"
        Me.Tabs.Size = New System.Drawing.Size(504, 412)
        Me.Tabs.TabIndex = 0
        '
        'GeneralPage
        '
        AddRow(Me.GeneralPage, 0, "", Me.RunOnStartupCheckBox)
        AddRow(Me.GeneralPage, 1, "", Me.CheckUpdateCheckBox)
        '
        'DiskPage
        '
        AddRow(Me.DiskPage, 0, "", Me.DiskEnabledCheckBox)
        AddRow(Me.DiskPage, 1, "Check every (seconds)", Me.DiskTimeTextBox, 80)
        AddRow(Me.DiskPage, 2, "Threshold (% or MB free)", Me.DiskThresholdTextBox, 80)
        AddRow(Me.DiskPage, 3, "Threshold type", Me.DiskTypeComboBox, 120)
        '
        'EventPage
        '
        AddRow(Me.EventPage, 0, "", Me.EventEnabledCheckBox)
        AddRow(Me.EventPage, 1, "Check every (seconds)", Me.EventTimeTextBox, 80)
        AddRow(Me.EventPage, 2, "Filter logic", Me.EventLogicComboBox, 120)
        Me.FiltersListView.View = System.Windows.Forms.View.Details
        Me.FiltersListView.FullRowSelect = True
        Me.FiltersListView.Columns.Add("Type", 60)
        Me.FiltersListView.Columns.Add("Value", 340)
        AddRow(Me.EventPage, 3, "", Me.FiltersListView, 440)
        Me.FiltersListView.Height = 220
        Me.FilterTypeComboBox.Location = New System.Drawing.Point(16, 332)
        Me.FilterTypeComboBox.Size = New System.Drawing.Size(60, 22)
        Me.FilterValueTextBox.Location = New System.Drawing.Point(84, 332)
        Me.FilterValueTextBox.Size = New System.Drawing.Size(220, 22)
        Me.AddFilterButton.Location = New System.Drawing.Point(312, 331)
        Me.AddFilterButton.Size = New System.Drawing.Size(68, 24)
        Me.RemoveFilterButton.Location = New System.Drawing.Point(388, 331)
        Me.RemoveFilterButton.Size = New System.Drawing.Size(68, 24)
        Me.EventPage.Controls.AddRange(New System.Windows.Forms.Control() {Me.FilterTypeComboBox, Me.FilterValueTextBox, Me.AddFilterButton, Me.RemoveFilterButton})
        '
        'ServicePage
        '
        AddRow(Me.ServicePage, 0, "", Me.ServiceEnabledCheckBox)
        AddRow(Me.ServicePage, 1, "Check every (seconds)", Me.ServiceTimeTextBox, 80)
        Me.ServicesCheckedListBox.CheckOnClick = True
        AddRow(Me.ServicePage, 2, "", Me.ServicesCheckedListBox, 440)
        Me.ServicesCheckedListBox.Height = 280
        '
        'CPUPage
        '
        AddRow(Me.CPUPage, 0, "", Me.CPUEnabledCheckBox)
        AddRow(Me.CPUPage, 1, "Check every (seconds)", Me.CPUTimeTextBox, 80)
        AddRow(Me.CPUPage, 2, "Threshold (% load)", Me.CPUThresholdTextBox, 80)
        AddRow(Me.CPUPage, 3, "Check type", Me.CPUTypeComboBox, 120)
        '
        'MemoryPage
        '
        AddRow(Me.MemoryPage, 0, "", Me.MemoryEnabledCheckBox)
        AddRow(Me.MemoryPage, 1, "Check every (seconds)", Me.MemoryTimeTextBox, 80)
        AddRow(Me.MemoryPage, 2, "Threshold (% or MB free)", Me.MemoryThresholdTextBox, 80)
        AddRow(Me.MemoryPage, 3, "Threshold type", Me.MemoryTypeComboBox, 120)
        '
        'NotificationPage
        '
        AddRow(Me.NotificationPage, 0, "Notification rule", Me.RuleComboBox, 60)
        AddRow(Me.NotificationPage, 1, "Repeat after (hours)", Me.TimeOutTextBox, 60)
        AddRow(Me.NotificationPage, 2, "", Me.MailEnabledCheckBox)
        AddRow(Me.NotificationPage, 3, "SMTP server", Me.SMTPTextBox)
        AddRow(Me.NotificationPage, 4, "Sender", Me.SenderTextBox)
        AddRow(Me.NotificationPage, 5, "Receiver", Me.ReceiverTextBox)
        AddRow(Me.NotificationPage, 6, "", Me.AuthenticatedCheckBox)
        AddRow(Me.NotificationPage, 7, "User", Me.UsernameTextBox)
        AddRow(Me.NotificationPage, 8, "Password", Me.PasswordTextBox)
        AddRow(Me.NotificationPage, 9, "", Me.LogFileEnabledCheckBox)
        AddRow(Me.NotificationPage, 10, "Log file", Me.LogFileTextBox, 300)
        AddRow(Me.NotificationPage, 11, "", Me.NetSendEnabledCheckBox)
        AddRow(Me.NotificationPage, 12, "Receiver", Me.NetSendReceiverTextBox)
        '
        'LoggingPage
        '
        AddRow(Me.LoggingPage, 0, "", Me.SQLEnabledCheckBox)
        AddRow(Me.LoggingPage, 1, "Server", Me.SQLServerTextBox)
        AddRow(Me.LoggingPage, 2, "Database", Me.SQLDatabaseTextBox)
        AddRow(Me.LoggingPage, 3, "Login", Me.SQLLoginTextBox)
        AddRow(Me.LoggingPage, 4, "Password", Me.SQLPasswordTextBox)
        AddRow(Me.LoggingPage, 5, "", Me.TestConnectionButton, 120)
        '
        'ApplyButton
        '
        Me.ApplyButton.Enabled = False
        Me.ApplyButton.Location = New System.Drawing.Point(336, 428)
        Me.ApplyButton.Name = "ApplyButton"
        Me.ApplyButton.Size = New System.Drawing.Size(80, 24)
        Me.ApplyButton.TabIndex = 1
        Me.ApplyButton.Text = "Apply"
        '
        'CloseButton
        '
        Me.CloseButton.Location = New System.Drawing.Point(428, 428)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(80, 24)
        Me.CloseButton.TabIndex = 2
        Me.CloseButton.Text = "Close"
        '
        'SettingsFrm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(520, 462)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.ApplyButton)
        Me.Controls.Add(Me.Tabs)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "SettingsFrm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "HealthMonitor Settings"
        Me.Tabs.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
