' Stand-in for the outside tray-icon component ZalveNia.Windows.Forms.NotifyIcon: hands on to
' System.Windows.Forms.NotifyIcon (Icon, Visible, Text, ContextMenu).
Namespace ZalveNia.Windows.Forms
    Public Class NotifyIcon
        Private ReadOnly trayIcon As New System.Windows.Forms.NotifyIcon()

        Public Property Icon As System.Drawing.Icon
            Get
                Return trayIcon.Icon
            End Get
            Set(ByVal value As System.Drawing.Icon)
                trayIcon.Icon = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return trayIcon.Visible
            End Get
            Set(ByVal value As Boolean)
                trayIcon.Visible = value
            End Set
        End Property

        Public Property Text As String
            Get
                Return trayIcon.Text
            End Get
            Set(ByVal value As String)
                trayIcon.Text = value
            End Set
        End Property

        Public Property ContextMenu As System.Windows.Forms.ContextMenu
            Get
                Return trayIcon.ContextMenu
            End Get
            Set(ByVal value As System.Windows.Forms.ContextMenu)
                trayIcon.ContextMenu = value
            End Set
        End Property
    End Class
End Namespace
