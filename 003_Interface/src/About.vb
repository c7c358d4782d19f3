' About dialog: when the form loads, it fills the version label from Release and sets the
' licensing and support text. Clicking the second picture box passes a fixed donation link to
' OpenBrowser. Hovering over that picture box switches the cursor to a hand, so it reads as
' clickable.
Partial Public Class About

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub About_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Version.Text = "HealthMonitor  Release " + Release
        Label1.Text = "This software is distributed with Open Source Licensing    (http://www.opensource.org)" + vbCrLf + vbCrLf + "If you want to join the project or get support, please go to the following link."

    End Sub

    Private Sub PictureBox2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox2.Click
        OpenBrowser("http://sourceforge.net/donate/index.php?group_id=88973")
    End Sub

    Private Sub PictureBox2_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox2.MouseEnter
        PictureBox2.Cursor = Cursors.Hand
    End Sub
End Class
