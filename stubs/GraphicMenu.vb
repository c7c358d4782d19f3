' Stand-in for the outside component MsdnMag.GraphicMenu: draws each item of a context menu itself
' (owner-drawn menu items), with the icon given by AddIcon beside the item's text.
Namespace MsdnMag
    Public Class GraphicMenu
        Private Const IconSize As Integer = 16
        Private ReadOnly icons As New Dictionary(Of MenuItem, Image)

        Public Property BitmapBackColor As Color = Color.Empty

        Public Sub Init(ByVal menu As Menu)
            For Each item As MenuItem In menu.MenuItems
                item.OwnerDraw = True
                AddHandler item.MeasureItem, AddressOf MeasureItem
                AddHandler item.DrawItem, AddressOf DrawItem
            Next
        End Sub

        Public Sub AddIcon(ByVal item As MenuItem, ByVal iconFile As String)
            Using icon As New Icon(iconFile, IconSize, IconSize)
                icons(item) = icon.ToBitmap()
            End Using
        End Sub

        Private Sub MeasureItem(ByVal sender As Object, ByVal e As MeasureItemEventArgs)
            Dim item As MenuItem = CType(sender, MenuItem)
            If item.Text = "-" Then
                e.ItemHeight = 5
            Else
                Dim size As SizeF = e.Graphics.MeasureString(item.Text.Replace("&", ""), SystemInformation.MenuFont)
                e.ItemHeight = Math.Max(IconSize + 4, CInt(size.Height) + 4)
                e.ItemWidth = IconSize + 12 + CInt(size.Width)
            End If
        End Sub

        Private Sub DrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs)
            Dim item As MenuItem = CType(sender, MenuItem)
            Dim selected As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected
            e.Graphics.FillRectangle(If(selected, SystemBrushes.Highlight, SystemBrushes.Menu), e.Bounds)
            If item.Text = "-" Then
                e.Graphics.DrawLine(SystemPens.ControlDark, e.Bounds.Left + 2, e.Bounds.Top + 2, e.Bounds.Right - 2, e.Bounds.Top + 2)
                Return
            End If
            Dim image As Image = Nothing
            If icons.TryGetValue(item, image) Then
                Dim place As New Rectangle(e.Bounds.Left + 2, e.Bounds.Top + (e.Bounds.Height - IconSize) \ 2, IconSize, IconSize)
                If BitmapBackColor <> Color.Empty Then
                    Using back As New SolidBrush(BitmapBackColor)
                        e.Graphics.FillRectangle(back, place)
                    End Using
                End If
                e.Graphics.DrawImage(image, place)
            End If
            Dim textColor As Color = If(Not item.Enabled, SystemColors.GrayText, If(selected, SystemColors.HighlightText, SystemColors.MenuText))
            TextRenderer.DrawText(e.Graphics, item.Text, SystemInformation.MenuFont, New Point(e.Bounds.Left + IconSize + 8, e.Bounds.Top + 2), textColor)
        End Sub
    End Class
End Namespace
