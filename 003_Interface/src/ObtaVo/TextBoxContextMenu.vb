' Gives a text box right-click menu with Undo, Cut, Copy, Paste, Delete and Select All, each
' handler acting on the TextBox the menu was opened over. Before each display the Popup handler
' enables or disables items by position, from that box's undo state, selection and the clipboard.
' Every handler casts SourceControl with DirectCast, so the menu must only be attached to TextBox
' controls, or an InvalidCastException is raised.
Option Strict On
Option Explicit On 

Imports System.Windows.Forms

Namespace ObtaVo

    Public Class TextBoxContextMenu
        Inherits ContextMenu

        Public MenuItemUndo As MenuItem
        Public MenuItemCut As MenuItem
        Public MenuItemCopy As MenuItem
        Public MenuItemDelete As MenuItem
        Public MenuItemPaste As MenuItem
        Public MenuItemSelectAll As MenuItem

        Public Sub New()
            ' The add order fixes the positions ConfigureContextMenu relies on: Undo 0, separator
            ' 1, Cut 2, Copy 3, Paste 4, Delete 5, separator 6, Select All 7; reordering items
            ' here requires matching changes there.
            MenuItemUndo = MyBase.MenuItems.Add("Undo", AddressOf Me.TextBox_Undo)
            MyBase.MenuItems.Add("-")

            MenuItemCut = MyBase.MenuItems.Add("Cut", AddressOf Me.TextBox_Cut)
            MenuItemCopy = MyBase.MenuItems.Add("Copy", AddressOf Me.TextBox_Copy)
            MenuItemPaste = MyBase.MenuItems.Add("Paste", AddressOf Me.TextBox_Paste)
            MenuItemDelete = MyBase.MenuItems.Add("Delete", AddressOf Me.TextBox_Delete)
            MyBase.MenuItems.Add("-")
            MenuItemSelectAll = MyBase.MenuItems.Add("Select All", AddressOf Me.TextBox_SelectAll)
        End Sub

        ' Dynamically configures the context menu before it appears.
        Private Sub ConfigureContextMenu(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Popup
            Dim textbox As TextBox = DirectCast(Me.SourceControl, TextBox)
            MyBase.MenuItems(0).Enabled = textbox.CanUndo
            ' Select All is disabled when the selection already equals the whole text, which also
            ' covers an empty box: SelectedText "" equals Text "".
            MyBase.MenuItems(7).Enabled = Not (textbox.SelectedText = textbox.Text)
            MyBase.MenuItems(2).Enabled = (textbox.SelectionLength > 0)
            MyBase.MenuItems(3).Enabled = (textbox.SelectionLength > 0)
            ' Paste depends only on text being on the clipboard, not on the selection.
            MyBase.MenuItems(4).Enabled = Clipboard.ContainsText()
            MyBase.MenuItems(5).Enabled = (textbox.SelectionLength > 0)
        End Sub

        Private Sub TextBox_Undo(ByVal sender As Object, ByVal e As EventArgs)
            Dim textbox As TextBox = DirectCast(Me.SourceControl, TextBox)
            textbox.Undo()
            ' Clearing the undo buffer after undoing makes CanUndo false, so the next popup shows
            ' Undo disabled.
            textbox.ClearUndo()
        End Sub

        Private Sub TextBox_Cut(ByVal sender As Object, ByVal e As EventArgs)
            Dim textbox As TextBox = DirectCast(Me.SourceControl, TextBox)
            textbox.Cut()
        End Sub

        Private Sub TextBox_Copy(ByVal sender As Object, ByVal e As EventArgs)
            Dim textbox As TextBox = DirectCast(Me.SourceControl, TextBox)
            textbox.Copy()
        End Sub

        Private Sub TextBox_Paste(ByVal sender As Object, ByVal e As EventArgs)
            Dim textbox As TextBox = DirectCast(Me.SourceControl, TextBox)
            textbox.Paste()
        End Sub

        Private Sub TextBox_Delete(ByVal sender As Object, ByVal e As EventArgs)
            Dim textbox As TextBox = DirectCast(Me.SourceControl, TextBox)
            Dim selectedText As String = textbox.SelectedText
            Dim startPos As Integer = textbox.SelectionStart
            Dim fullText As String = textbox.Text
            ' Removes the selected span directly from Text; for "hello world" with start 6 and
            ' length 5, the result is "hello ".
            fullText = fullText.Remove(startPos, selectedText.Length)
            textbox.Text = fullText
            ' Replacing Text moves the caret, so it is put back at the start of the removed span.
            textbox.SelectionStart = startPos
        End Sub

        Private Sub TextBox_SelectAll(ByVal sender As Object, ByVal e As EventArgs)
            Dim textbox As TextBox = DirectCast(Me.SourceControl, TextBox)
            textbox.SelectAll()
        End Sub

    End Class

End Namespace
