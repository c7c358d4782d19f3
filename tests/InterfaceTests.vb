Imports System.Windows.Forms
Imports Xunit
Imports Tray = [Interface]

''' <summary>The tray program's screens (they need an X display: the test command runs under Xvfb).</summary>
<Collection("registry")>
Public Class InterfaceTests
    ''' <summary>
    ''' The startup checkbox adds or removes the HealthMonitor value under this key of the local
    ''' machine hive.
    ''' </summary>
    Private Const RunKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"

    ''' <summary>
    ''' Every test starts from the full set of settings; readParameters returns True only when it
    ''' could load them into Tray.Parameters.
    ''' </summary>
    Public Sub New()
        Settings.WriteAll()
        Assert.True(Tray.Parameters.readParameters())
    End Sub

    ''' <summary>
    ''' OpenSubKey gives Nothing when the key is absent; Using accepts Nothing, and AndAlso then
    ''' skips GetValue.
    ''' </summary>
    Private Shared Function RunEntryExists() As Boolean
        Using k = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RunKey)
            Return k IsNot Nothing AndAlso k.GetValue("HealthMonitor") IsNot Nothing
        End Using
    End Function

    <Fact>
    Public Sub SettingsApplySavesTheEditedValues()
        Using form As New Tray.SettingsFrm()
            form.Show()
            ' The form opens showing the stored threshold of 10 and with Apply disabled until
            ' something is edited.
            Assert.Equal("10", form.DiskThresholdTextBox.Text)
            Assert.False(form.ApplyButton.Enabled)
            form.DiskThresholdTextBox.Text = "25"
            ' The item is found by its text; an index of -1 would make GetItemChecked throw.
            Dim spooler As Integer = form.ServicesCheckedListBox.Items.IndexOf("Print Spooler")
            Assert.False(form.ServicesCheckedListBox.GetItemChecked(spooler))
            form.ServicesCheckedListBox.SetItemChecked(spooler, True)
            form.RunOnStartupCheckBox.Checked = True
            Assert.True(form.ApplyButton.Enabled)
            form.ApplyButton.PerformClick()

            Assert.Equal("25", Settings.GetValue("CheckDisk", "DiskThreshold"))
            Assert.Equal("1", Settings.GetValue("CheckService\ServiceList", "Print Spooler"))
            ' Cron Daemon was not touched and still reads 1, so saving leaves the other services'
            ' values as they were.
            Assert.Equal("1", Settings.GetValue("CheckService\ServiceList", "Cron Daemon"))
            Assert.True(RunEntryExists())
            ' Saving disables Apply again until the next edit.
            Assert.False(form.ApplyButton.Enabled)

            form.RunOnStartupCheckBox.Checked = False
            form.ApplyButton.PerformClick()
            ' Unchecking the box and applying removes the Run value again.
            Assert.False(RunEntryExists())
        End Using

        ' An empty value name writes the key's unnamed default value.
        Settings.SetValue("CheckEvent\Filters", "", "default") ' the key's unnamed value
        ' deleteValues empties the key but keeps it; the test expects a count of 0 afterwards, the
        ' unnamed value included.
        Assert.True(Tray.RegFunctions.deleteValues("SOFTWARE\HealthMonitor\CheckEvent\Filters"))
        Assert.True(Tray.RegFunctions.ExistKey("SOFTWARE\HealthMonitor\CheckEvent\Filters"))
        Assert.Equal(0, Tray.RegFunctions.CountValues("SOFTWARE\HealthMonitor\CheckEvent\Filters"))
    End Sub

    <Fact>
    Public Sub TextBoxMenuOpensWhateverTheClipboardHolds()
        Using form As New Tray.SettingsFrm()
            form.Show()
            ' This is the menu that SettingsFrm attached to the text box.
            Dim menu As ContextMenu = form.DiskThresholdTextBox.ContextMenu
            Dim hidden = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            ' The private src_control field is set to the text box, as a real right-click on it
            ' would do; invoking the protected OnPopup then raises the Popup handler without
            ' showing the menu.
            GetType(ContextMenu).GetField("src_control", hidden).SetValue(menu, form.DiskThresholdTextBox)
            GetType(ContextMenu).GetMethod("OnPopup", hidden).Invoke(menu, {EventArgs.Empty})
            Assert.Equal(Clipboard.ContainsText(), menu.MenuItems(4).Enabled) ' Paste; a fresh display's clipboard is empty
        End Using
    End Sub

    <Fact>
    Public Sub ImportBringsBackTheExportedGroups()
        ' GetTempFileName creates an empty file, which the export fills.
        Dim file As String = IO.Path.GetTempFileName()
        Tray.Main.form3 = New Tray.ImportExport()
        Tray.Main.form3.Show()
        Tray.Main.form3.CheckBox5.Checked = False ' CPU is left out of the file
        ' With the path already in the private ExportFile field, the export button writes there
        ' instead of asking for a file.
        SetPrivate(Tray.Main.form3, "ExportFile", file)
        ' Answering closes the message box and returns its text.
        Assert.Contains("Export complete", Answering(DialogResult.OK, AddressOf Tray.Main.form3.Button1.PerformClick))

        ' Three values change after the export: importing is expected to restore disk and rule
        ' from the file, while CPU keeps 77 because its group was left out.
        Tray.Parameters.DiskThreshold = 55
        Tray.Parameters.CPUThreshold = 77
        Tray.Parameters.NotificationRule = "3"

        Tray.Main.form3 = New Tray.ImportExport()
        Dim import As Tray.ImportExport = Tray.Main.form3
        import.Show()
        SetPrivate(import, "ImportFile", file)
        ' Choosing the import option reads the file and ticks the checkbox of each group it holds
        ' (CheckBox2 and CheckBox7 on, CPU's CheckBox5 off); Cancel closes any dialog that opens
        ' meanwhile.
        Answering(DialogResult.Cancel, Sub() import.RadioButton2.Checked = True)
        Assert.True(import.CheckBox2.Checked)
        Assert.True(import.CheckBox7.Checked)
        Assert.False(import.CheckBox5.Checked)
        Assert.Contains("Import complete, please save the settings using Apply button", Answering(DialogResult.OK, AddressOf import.Button1.PerformClick))

        Assert.Equal(10.0, Tray.Parameters.DiskThreshold)
        Assert.Equal("1", Tray.Parameters.NotificationRule)
        Assert.Equal(77.0, Tray.Parameters.CPUThreshold)
        ' The import leaves the settings form open with Apply enabled, so the values still have to
        ' be saved; it is closed here for the tests that follow.
        Assert.True(Tray.Main.form1.ApplyButton.Enabled)
        Tray.Main.form1.Close()

        Tray.Main.form3 = New Tray.ImportExport()
        import = Tray.Main.form3
        import.Show()
        ' With no ImportFile set, choosing import opens a file dialog, which Cancel closes without
        ' a file.
        Answering(DialogResult.Cancel, Sub() import.RadioButton2.Checked = True) ' no file chosen yet
        Tray.Parameters.DiskThreshold = 55
        ' The name is set beforehand, so when Answering clicks the accept button of the dialog
        ' that Button1 opens, this file is the one taken.
        import.OpenFileDialog1.FileName = file ' chosen in the dialog that the button opens
        Assert.Contains("Import complete, please save the settings using Apply button", Answering(DialogResult.OK, AddressOf import.Button1.PerformClick))
        ' The threshold returns to the exported 10, so this path imports the same way as the one
        ' with a preset file.
        Assert.Equal(10.0, Tray.Parameters.DiskThreshold)
        Tray.Main.form1.Close()
    End Sub
End Class

<Collection("registry")>
Public Class UpdateTests
    ''' <summary>
    ''' Writes a release description; the "^" in Details becomes a line break in the dialog, as the
    ''' check of TextBox1 shows.
    ''' </summary>
    Private Shared Function WriteRelease(ByVal file As String, ByVal version As String) As String
        IO.File.WriteAllText(file, "<?xml version=""1.0""?><Release><ReleaseVersion>" & version & "</ReleaseVersion><Details>Faster checks^New rules</Details><URL>http://releases.example/hm.zip</URL></Release>")
        Return file
    End Function

    <Fact>
    Public Sub CheckForUpdateShowsANewerReleaseOnly()
        Tray.Parameters.Release = "1.0"
        Dim release As String = WriteRelease(IO.Path.GetTempFileName(), "9.9")
        ' A release server on port 80 serves the file; the Finally block kills it even when an
        ' assertion fails.
        Using server As Process = Settings.StartServer(80, "releaseserver", "80", release)
            Try
                ' A newer release opens VersionInfo as a non-modal form, so Answering sees no
                ' dialog and the form is found among the open forms.
                Assert.Empty(Answering(DialogResult.OK, Sub() Tray.CheckForUpdate.NeedUpdate(False)))
                Dim info As Tray.VersionInfo = Application.OpenForms.OfType(Of Tray.VersionInfo)().Single()
                Assert.EndsWith("9.9", info.Version.Text)
                Assert.Equal("Faster checks" & vbCrLf & "New rules", info.TextBox1.Text)
                Assert.Equal("http://releases.example/hm.zip", info.LinkLabel1.Text)
                info.Close()

                ' The same version as the installed one opens nothing; only NeedUpdate(True) tells
                ' the user with a message box.
                WriteRelease(release, "1.0")
                Assert.Empty(Answering(DialogResult.OK, Sub() Tray.CheckForUpdate.NeedUpdate(False)))
                Assert.Equal({"Your version is already updated"}, Answering(DialogResult.OK, Sub() Tray.CheckForUpdate.NeedUpdate(True)))
                Assert.Empty(Application.OpenForms.OfType(Of Tray.VersionInfo)())
            Finally
                server.Kill()
            End Try
        End Using
    End Sub
End Class

''' <summary>The tray program's own start-up defaults and menu.</summary>
<Collection("registry")>
Public Class TrayTests
    ''' <summary>
    ''' Builds a detached menu item with the given text and calls the menu handler directly, so the
    ''' handler acts on the item's text alone.
    ''' </summary>
    Private Shared Sub Click(ByVal item As String)
        Tray.Main.mnucntMenu(New MenuItem(item), EventArgs.Empty)
    End Sub

    <Fact>
    Public Sub FirstRunDefaultsListTheServicesFile()
        ' After the reset no parameters are stored, so readParameters returns False and the
        ' defaults are loaded instead.
        Settings.Reset()
        Assert.False(Tray.Parameters.readParameters())
        Tray.Parameters.loadDefaultParameters()
        ' Four services sit at indexes 0 to 3, the last being NumOfService.
        Assert.Equal(3, Tray.Parameters.NumOfService)
        ' Row 1 of ServiceArray holds the service name and row 0 its flag; the expected list is in
        ' alphabetical order.
        Dim services = Enumerable.Range(0, 4).Select(Function(i) Tray.Parameters.ServiceArray(1, i) & "=" & Tray.Parameters.ServiceArray(0, i)).ToArray()
        Assert.Equal({"Cron Daemon=1", "OpenSSH Server=1", "Print Spooler=0", "System Logging Service=1"}, services)
        ' The bookmark has the form of 14 date-time digits, a dot, 6 fraction digits, and a signed
        ' 3-digit offset in minutes, e.g. "+060".
        Assert.Matches("^\d{14}\.\d{6}[+-]\d{3}$", Tray.Parameters.EventCheckLastLog) ' the newest event 9999, just written
        Assert.True(Tray.Parameters.LoadedDefaultParameters)
    End Sub

    <Fact>
    Public Sub MenuStartsChecksAndStopsTheService()
        Settings.WriteAll()
        Settings.SetValue("CheckDisk", "DiskThreshold", "100") ' every disk with anything on it trips
        Environment.SetEnvironmentVariable("SERVICE_EXE_HEALTHMONITOR", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HealthMonitor.exe"))
        Tray.Main.myController = New ServiceController("HealthMonitor")
        ' The first Start opens no message box; the second one finds the service running and says
        ' so.
        Assert.Empty(Answering(DialogResult.OK, Sub() Click("Start")))
        Assert.Equal({"Service already started !"}, Answering(DialogResult.OK, Sub() Click("Start")))
        ' With the threshold of 100 the disk check fails, and the menu item reports that status.
        Assert.Equal({"Status is Error"}, Answering(DialogResult.OK, Sub() Click("Check Disk Status")))
        Assert.Empty(Answering(DialogResult.OK, Sub() Click("Stop")))
        Assert.Equal("Stopped", Tray.Main.myController.Status.ToString())
        Assert.Equal({"Service already stopped !"}, Answering(DialogResult.OK, Sub() Click("Stop")))
        Tray.Main.myController = New ServiceController("NotInstalled")
        ' A controller for a service that does not exist gets the not-installed message.
        Assert.Equal({"HealthMonitor service is not installed or the service is disbaled !"}, Answering(DialogResult.OK, Sub() Click("Start")))

        ' Seven blank items stand for the tray menu; ShowMenu enables or disables them by service
        ' state, and for the uninstalled service only Start stays enabled.
        Dim menu As New ContextMenu(Enumerable.Range(0, 7).Select(Function(i) New MenuItem()).ToArray())
        ' notifyIcon is a private shared field of Main, so it is read with the Static flag and
        ' Nothing as the target.
        Dim icon = CType(GetType(Tray.Main).GetField("notifyIcon", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), NotifyIcon)
        icon.ContextMenu = menu
        icon.Visible = True
        Tray.Main.ShowMenu(menu, EventArgs.Empty)
        Assert.True(menu.MenuItems(0).Enabled) ' Start, which tells that the service is not installed
        Assert.False(menu.MenuItems(1).Enabled)
        ' The text must match exactly, mnemonic ampersand included.
        Click("&Exit")
        Application.DoEvents() ' takes the quit message, which no message loop waits for here
        Assert.False(icon.Visible)
    End Sub

    <Fact>
    Public Sub HelpAndAboutOpenTheBrowser()
        ' The script named in BROWSER appends each URL it is given as a line of this file; the
        ' test expects Help and the About picture to open their pages through it.
        Dim opened As String = IO.Path.GetTempFileName()
        Dim browser As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(browser, "#!/bin/sh" & vbLf & "echo ""$1"" >> " & opened & vbLf)
        ' chmod makes the script executable, and WaitForExit ensures it is runnable before the
        ' first click.
        Process.Start("chmod", "+x " & browser).WaitForExit()
        Environment.SetEnvironmentVariable("BROWSER", browser)
        Try
            Click("Help")
            Using about As New Tray.About()
                about.Show()
                ' OnClick is protected, so it is invoked by reflection to click PictureBox2 as a
                ' user would.
                GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(about.PictureBox2, {EventArgs.Empty})
            End Using
            ' The browser runs in its own process, so the test waits until both URLs have been
            ' written.
            Settings.WaitFor(Function() IO.File.ReadAllLines(opened).Length = 2)
            Assert.Equal({"http://help.example/faq.html", "http://sourceforge.net/donate/index.php?group_id=88973"}, IO.File.ReadAllLines(opened))
        Finally
            ' Clears BROWSER so that no later test opens pages through the script.
            Environment.SetEnvironmentVariable("BROWSER", Nothing)
        End Try
    End Sub
End Class
