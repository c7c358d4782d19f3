' Runs a tray-icon front end that controls and queries a Windows service named "HealthMonitor".
' Main builds the release string, sets up the tray icon and its context menu through Init, binds a
' ServiceController and then either loads defaults and opens the settings form, when
' readParameters fails, or optionally checks for updates, before entering the message loop. Each
' time the menu pops up, ShowMenu enables items from the service's current status and the
' Parameters flags. mnucntMenu dispatches clicks by the item's text. Status checks send a custom
' command to the service, wait a fixed time and read results back through Parameters.ReadStatus.
' Each form is kept as a single instance in a field that its Closed handler resets.
Imports System.ServiceProcess
Imports SHDocVw

Module Main
    ''' <summary>
    ''' Shared by Main, ShowMenu and mnucntMenu. It is created before Application.Run, so it exists
    ''' before the menu can ever pop up.
    ''' </summary>
    Public myController As ServiceController
    '
    ' The NotifyIcon and its context menu.
    '
    Dim gMenu As New MsdnMag.GraphicMenu()
    Dim notifyIcon As New System.Windows.Forms.NotifyIcon()
    ''' <summary>
    ''' Declared WithEvents so ShowMenu can handle its Popup event.
    ''' </summary>
    Friend WithEvents cntMenu As System.Windows.Forms.ContextMenu
    ''' <summary>
    ''' The field numbers do not follow menu order and there is no mnuItem3. The order comes only
    ''' from the AddRange call in Init. The separators mnuItem4, 11, 6 and 9 have no Click handler.
    ''' </summary>
    Friend WithEvents mnuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItem8 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItem9 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItem10 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItem11 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItem12 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItem13 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItem14 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItem15 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItem16 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItem17 As System.Windows.Forms.MenuItem
    '
    ' The Initialize Structure.
    '
    <STAThread()> _
    Sub Main()
        Dim objShell As Object
        Try
            ' Late-bound WScript.Shell object, used only for the registry write in the first-run
            ' branch.
            objShell = CreateObject("Wscript.Shell")
            'Set the Release Number
            Parameters.Release = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major
            Parameters.Release = Parameters.Release & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor
            'Initialize The NotifyIcon Control
            Init()
            'Initialize Service Controller
            myController = New ServiceController("HealthMonitor")
            ' A False result from readParameters takes the first-run path. Defaults are loaded,
            ' EventCheckLastLog is written to the registry and the settings form opens. The update
            ' check runs only on the other path.
            If Not Parameters.readParameters() Then
                Parameters.loadDefaultParameters()
                objShell.RegWrite("HKLM\SOFTWARE\HealthMonitor\CheckEvent\EventCheckLastLog", Parameters.EventCheckLastLog, "REG_SZ")
                ' Assigning the WithEvents field means closing this form resets form1 through
                ' OnForm1_Closed.
                form1 = New SettingsFrm()
                form1.Show()
            Else
                If Parameters.CheckUpdateOnStartup = True Then
                    Call CheckForUpdate.NeedUpdate(False)
                End If
            End If

            ' No main form is passed, so closing forms never ends the loop. Only Application.Exit
            ' in the Exit case does.
            Application.Run()

        Catch ex As Exception
            ' Any startup failure shows the full exception text and End terminates the process at
            ' once.
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "HealthMonitor")
            End
        End Try
    End Sub

    Private Sub Init()
        Try
            'Customize the NotifyIcon component as needed
            notifyIcon.Icon = New Icon(Application.StartupPath & "\images\interface.ico")
            notifyIcon.Visible = True
        Catch ex As System.IO.IOException
            MsgBox(Application.StartupPath & "\images\interface.ico is not available", MsgBoxStyle.Critical, "Attention")
            End
        End Try
        notifyIcon.Text = "HealthMonitor " & Parameters.Release
        'Creating menu
        cntMenu = New ContextMenu

        mnuItem1 = New System.Windows.Forms.MenuItem
        mnuItem2 = New System.Windows.Forms.MenuItem
        mnuItem4 = New System.Windows.Forms.MenuItem
        mnuItem5 = New System.Windows.Forms.MenuItem
        mnuItem6 = New System.Windows.Forms.MenuItem
        mnuItem7 = New System.Windows.Forms.MenuItem
        mnuItem8 = New System.Windows.Forms.MenuItem
        mnuItem9 = New System.Windows.Forms.MenuItem
        mnuItem10 = New System.Windows.Forms.MenuItem
        mnuItem11 = New System.Windows.Forms.MenuItem
        mnuItem12 = New System.Windows.Forms.MenuItem
        mnuItem13 = New System.Windows.Forms.MenuItem
        mnuItem14 = New System.Windows.Forms.MenuItem
        mnuItem15 = New System.Windows.Forms.MenuItem
        mnuItem16 = New System.Windows.Forms.MenuItem
        mnuItem17 = New System.Windows.Forms.MenuItem
        mnuItem1.Text = "Start"
        mnuItem2.Text = "Stop"
        ' A MenuItem whose text is "-" is drawn by Windows Forms as a separator.
        mnuItem4.Text = "-"
        mnuItem12.Text = "Check Disk Status"
        mnuItem13.Text = "Check Services Status"
        mnuItem14.Text = "Check CPU Status"
        mnuItem15.Text = "Check Memory Status"
        mnuItem11.Text = "-"
        mnuItem5.Text = "Settings"
        mnuItem16.Text = "Import/Export"
        mnuItem6.Text = "-"
        mnuItem17.Text = "Check for update"
        mnuItem7.Text = "Help"
        mnuItem8.Text = "About"
        mnuItem9.Text = "-"
        mnuItem10.Text = "&Exit"
        ' This order fixes the indexes that ShowMenu relies on: 0 Start, 1 Stop, 2 separator, 3
        ' Disk, 4 Services, 5 CPU, 6 Memory. Inserting an item earlier in the list shifts them.
        cntMenu.MenuItems.AddRange(New MenuItem() {mnuItem1, mnuItem2, mnuItem4, mnuItem12, mnuItem13, mnuItem14, mnuItem15, mnuItem11, mnuItem5, mnuItem16, mnuItem6, mnuItem17, mnuItem7, mnuItem8, mnuItem9, mnuItem10})
        ' Init is called before any AddIcon. Exit and the separators are never given an icon.
        gMenu.Init(cntMenu)
        gMenu.BitmapBackColor = System.Drawing.Color.Empty
        gMenu.AddIcon(mnuItem1, Application.StartupPath & "\images\Start.ico")
        gMenu.AddIcon(mnuItem2, Application.StartupPath & "\images\Stop.ico")
        gMenu.AddIcon(mnuItem5, Application.StartupPath & "\images\settings.ico")
        gMenu.AddIcon(mnuItem7, Application.StartupPath & "\images\help.ico")
        gMenu.AddIcon(mnuItem8, Application.StartupPath & "\images\info.ico")
        gMenu.AddIcon(mnuItem12, Application.StartupPath & "\images\Disk.ico")
        gMenu.AddIcon(mnuItem13, Application.StartupPath & "\images\Services.ico")
        gMenu.AddIcon(mnuItem14, Application.StartupPath & "\images\CPU.ico")
        gMenu.AddIcon(mnuItem15, Application.StartupPath & "\images\Ram.ico")
        gMenu.AddIcon(mnuItem16, Application.StartupPath & "\images\export.ico")
        gMenu.AddIcon(mnuItem17, Application.StartupPath & "\images\update.ico")
        'Assign the menu to NotifyIcon
        notifyIcon.ContextMenu = cntMenu
    End Sub
    '
    ' The ShowMenu Function.
    '
    Public Sub ShowMenu(ByVal sender As Object, ByVal e As System.EventArgs) Handles cntMenu.Popup
        ' make sure the Service Monitor is enable before starting 
        ' A service that is not installed counts as stopped, so Start stays on to tell the user.
        Dim ServiceRunning As Boolean
        ' ServiceRunning starts False and stays False if the status query throws. Status is
        ' compared as text, so states such as StartPending also count as not running.
        Try
            ' ServiceController caches the status until Refresh, so each popup re-reads it.
            myController.Refresh()
            ServiceRunning = myController.Status.ToString = "Running"
        Catch ex As System.InvalidOperationException
        End Try
        If ServiceRunning Then
            ' While the service runs, Start is off and Stop is on. Each check item is on only if
            ' its Parameters flag is set. For example, CPUCheckEnabled False leaves item 5
            ' disabled.
            notifyIcon.ContextMenu.MenuItems(0).Enabled = False
            notifyIcon.ContextMenu.MenuItems(1).Enabled = True
            If Parameters.DiskCheckEnabled Then notifyIcon.ContextMenu.MenuItems(3).Enabled = True Else notifyIcon.ContextMenu.MenuItems(3).Enabled = False
            If Parameters.ServiceCheckEnabled Then notifyIcon.ContextMenu.MenuItems(4).Enabled = True Else notifyIcon.ContextMenu.MenuItems(4).Enabled = False
            If Parameters.CPUCheckEnabled Then notifyIcon.ContextMenu.MenuItems(5).Enabled = True Else notifyIcon.ContextMenu.MenuItems(5).Enabled = False
            If Parameters.MemoryCheckEnabled Then notifyIcon.ContextMenu.MenuItems(6).Enabled = True Else notifyIcon.ContextMenu.MenuItems(6).Enabled = False
        Else
            ' With the service not running, all four check items are disabled, since they send
            ' commands to the service.
            notifyIcon.ContextMenu.MenuItems(0).Enabled = True
            notifyIcon.ContextMenu.MenuItems(1).Enabled = False
            notifyIcon.ContextMenu.MenuItems(3).Enabled = False
            notifyIcon.ContextMenu.MenuItems(4).Enabled = False
            notifyIcon.ContextMenu.MenuItems(5).Enabled = False
            notifyIcon.ContextMenu.MenuItems(6).Enabled = False
        End If
    End Sub
    '
    ' The mnuCntMenu_Click Function.
    '
    Public Sub mnucntMenu(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuItem1.Click, mnuItem2.Click, mnuItem10.Click, mnuItem12.Click, mnuItem13.Click, mnuItem14.Click, mnuItem15.Click, mnuItem16.Click, mnuItem17.Click, mnuItem5.Click, mnuItem7.Click, mnuItem8.Click
        Dim menuTxt As String
        ' Dispatch depends on the clicked item's Text. Changing a menu text without changing its
        ' Case label, including the ampersand in "&Exit", silently makes the click do nothing.
        menuTxt = CType(sender, System.Windows.Forms.MenuItem).Text
        Select Case menuTxt
            Case "Start"
                Try
                    myController.Refresh()
                    If myController.Status.ToString = "Running" Then
                        MsgBox("Service already started !", MsgBoxStyle.Information, "HealthMonitor Interface Notification")
                    Else
                        ' Start returns without waiting, so the service may still be starting when
                        ' the next popup reads its status.
                        myController.Start()
                    End If
                Catch ex As System.InvalidOperationException
                    ' Exit Select leaves the dispatch right after the message. Other exceptions
                    ' get the generic message.
                    MsgBox("HealthMonitor service is not installed or the service is disbaled !", MsgBoxStyle.Exclamation, "HealthMonitor Interface Notification")
                    Exit Select
                Catch ex As Exception
                    MsgBox("Could not start service", MsgBoxStyle.Exclamation, "HealthMonitor Interface Notification")
                End Try
            Case "Stop"
                Try
                    myController.Refresh()
                    If myController.Status.ToString = "Stopped" Then
                        MsgBox("Service already stopped !", MsgBoxStyle.Information, "HealthMonitor Interface Notification")
                    Else
                        myController.Stop()
                    End If
                Catch ex As System.InvalidOperationException
                    MsgBox("HealthMonitor service is not installed on this computer !", MsgBoxStyle.Exclamation, "HealthMonitor Interface Notification")
                    Exit Select
                Catch ex As Exception
                    MsgBox("Could not stop service", MsgBoxStyle.Exclamation, "HealthMonitor Interface Notification")
                End Try
            Case "Check Disk Status"
                ' Sends custom command 128 and then blocks the UI thread for 1500 ms. The result
                ' shown is whatever Parameters.ReadStatus finds after that fixed delay. These
                ' check cases have no Try, so a failing ExecuteCommand propagates out of the
                ' handler.
                myController.ExecuteCommand(128)
                System.Threading.Thread.Sleep(1500)
                Parameters.ReadStatus()
                If Parameters.DiskCheckStatus Then
                    MsgBox("Status is OK", MsgBoxStyle.Information, "HealthMonitor Interface Notification")
                Else
                    MsgBox("Status is Error", MsgBoxStyle.Exclamation, "HealthMonitor Interface Notification")
                End If
            Case "Check Services Status"
                myController.ExecuteCommand(129)
                System.Threading.Thread.Sleep(1500)
                Parameters.ReadStatus()
                If Parameters.ServiceCheckStatus Then
                    MsgBox("Status is OK", MsgBoxStyle.Information, "HealthMonitor Interface Notification")
                Else
                    MsgBox("Status is Error", MsgBoxStyle.Exclamation, "HealthMonitor Interface Notification")
                End If
            Case "Check CPU Status"
                ' The message box is modal, so the command is sent only after the user dismisses
                ' it.
                MsgBox("This check could take some seconds, please wait ...")
                myController.ExecuteCommand(130)
                ' The wait follows CPUCheckType: Simple 1.5 s, Medium 6.5 s, Accurate 11.5 s. Any
                ' other value means no wait before ReadStatus.
                Select Case Parameters.CPUCheckType
                    Case "Simple"
                        System.Threading.Thread.Sleep(1500)
                    Case "Medium"
                        System.Threading.Thread.Sleep(6500)
                    Case "Accurate"
                        System.Threading.Thread.Sleep(11500)
                End Select
                Parameters.ReadStatus()
                If Parameters.CPUCheckStatus Then
                    MsgBox("Status is OK", MsgBoxStyle.Information, "HealthMonitor Interface Notification")
                Else
                    MsgBox("Status is Error", MsgBoxStyle.Exclamation, "HealthMonitor Interface Notification")
                End If
            Case "Check Memory Status"
                myController.ExecuteCommand(131)
                System.Threading.Thread.Sleep(1500)
                Parameters.ReadStatus()
                If Parameters.MemoryCheckStatus Then
                    MsgBox("Status is OK", MsgBoxStyle.Information, "HealthMonitor Interface Notification")
                Else
                    MsgBox("Status is Error", MsgBoxStyle.Exclamation, "HealthMonitor Interface Notification")
                End If
            Case "Settings"
                ' A form is created only when none is open; otherwise the existing one is restored
                ' from minimized and brought to the front.
                If form1 Is Nothing Then form1 = New SettingsFrm
                form1.WindowState = FormWindowState.Normal
                form1.Show()
                form1.Focus()
            Case "Import/Export"
                If form3 Is Nothing Then form3 = New ImportExport
                form3.WindowState = FormWindowState.Normal
                form3.Show()
                form3.Focus()
            Case "Check for update"
                ' Passes True, where the startup check in Main passes False.
                CheckForUpdate.NeedUpdate(True)
            Case "Help"
                OpenBrowser("http://help.example/faq.html")
            Case "About"
                If form2 Is Nothing Then form2 = New About
                form2.WindowState = FormWindowState.Normal
                form2.Show()
                form2.Focus()
            Case "&Exit"
                ' The program exits even when the service is not installed or does not stop.
                Try
                    ' The user is asked about stopping only when the status reads Running. Every
                    ' exception is swallowed.
                    myController.Refresh()
                    If myController.Status.ToString = "Running" Then
                        Dim rslt As MsgBoxResult
                        rslt = MsgBox("Do you want also to stop the HealthMonitor Service ?", MsgBoxStyle.YesNo, "HealthMonitor Interface Notification")
                        If rslt = MsgBoxResult.Yes Then
                            myController.Stop()
                        End If
                    End If
                Catch ex As Exception
                End Try
                ' Hiding the icon first removes it from the notification area immediately rather
                ' than leaving it until the mouse passes over.
                notifyIcon.Visible = False
                Application.Exit()
        End Select
    End Sub
    '
    ' The form1 Field and Event Handler.
    '
    Friend WithEvents form1 As SettingsFrm
    ''' <summary>
    ''' Closing a form shown with Show disposes it. Clearing the field makes the next menu click
    ''' build a new form instead of reusing the disposed one.
    ''' </summary>
    Private Sub OnForm1_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles form1.Closed
        form1 = Nothing
    End Sub
    '
    ' The form2 Field and Event Handler.
    '
    Friend WithEvents form2 As About
    Private Sub OnForm2_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles form2.Closed
        form2 = Nothing
    End Sub
    '
    ' The form3 Field and Event Handler.
    '
    Friend WithEvents form3 As ImportExport
    Private Sub OnForm3_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles form3.Closed
        form3 = Nothing
    End Sub
    '
    ' The Open Browser Function.
    '
    Public Sub OpenBrowser(ByVal url As String)
        Dim myBrowser As InternetExplorerClass
        Dim b As SHDocVw.IWebBrowserApp
        Dim emptyArgument As Object
        emptyArgument = Nothing
        ' Each call starts a new Internet Explorer instance through COM and makes it visible
        ' before navigating. Nothing fills the four optional Navigate arguments.
        myBrowser = New SHDocVw.InternetExplorerClass
        b = myBrowser
        b.Visible = True
        b.Navigate(url, emptyArgument, emptyArgument, emptyArgument, emptyArgument)
    End Sub
    '
    ' The Event Log Function.
    '
    Public Function EventLogNotification(ByVal MessageString, ByVal Priority)
        ' Priority is ignored. Every entry goes to source "HealthMonitor" as Information with
        ' event id 1111.
        System.Diagnostics.EventLog.WriteEntry("HealthMonitor", MessageString, EventLogEntryType.Information, 1111)
    End Function
    '
    ' The Text File Logging Function.
    '
    Public Function TextFileLogging(ByVal MessageString)
        Dim fs, f
        Try
            fs = CreateObject("Scripting.FileSystemObject")
            ' Mode 8 opens the file for appending and True creates it if missing, so each call
            ' adds one line to log.txt in the base directory.
            f = fs.OpenTextFile(System.AppDomain.CurrentDomain.BaseDirectory & "\log.txt", 8, True)
            f.writeline(MessageString)
            f.Close()
        Catch ex As Exception
            ' On failure, the error text replaces the message and goes to the event log. Its
            ' "high" priority has no effect.
            MessageString = ex.Message & vbCrLf & "-----------------" & vbCrLf & ex.ToString
            EventLogNotification(MessageString, "high")
        End Try
    End Function

End Module
