''' <summary>
''' The library's own text log, as Notifications.TextFileLogging (service) and Main.TextFileLogging
''' (tray program) keep theirs.
''' </summary>
Public Module Generic
    Public Sub TextFileLogging(ByVal MessageString As String)
        System.IO.File.AppendAllText(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "log.txt"), MessageString & vbCrLf)
    End Sub
End Module
