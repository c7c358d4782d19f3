Imports System.Windows.Forms

''' <summary>Test helper: answers the modal dialogs (message boxes, file dialogs) that an action opens.</summary>
Public Module Dialogs
    ''' <summary>Runs the action; each modal dialog it opens is closed with the answer (OK clicks a file dialog's accept button). Returns the message boxes' texts.</summary>
    Public Function Answering(ByVal answer As DialogResult, ByVal action As Action) As List(Of String)
        Dim seen As New List(Of String)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If Not f.Modal Then Continue For
                    Dim text = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    seen.Add(If(text Is Nothing, f.Text, CStr(text.GetValue(f))))
                    If answer = DialogResult.OK AndAlso TypeOf f.AcceptButton Is Button Then
                        CType(f.AcceptButton, Button).PerformClick() ' a file dialog takes the file name it holds
                    Else
                        f.DialogResult = answer
                    End If
                Next
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return seen
    End Function

    Public Sub SetPrivate(ByVal target As Object, ByVal field As String, ByVal value As Object)
        target.GetType().GetField(field, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(target, value)
    End Sub
End Module
