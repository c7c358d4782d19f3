''' <summary>
''' Shows a newer release: CheckForUpdate.NeedUpdate appends its number to Version, puts the details in
''' TextBox1 and the download address in LinkLabel1.
''' </summary>
Public Class VersionInfo

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        OpenBrowser(LinkLabel1.Text)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
