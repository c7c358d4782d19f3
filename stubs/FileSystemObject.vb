' Stand-in for the Scripting Runtime's "Scripting.FileSystemObject": OpenTextFile and the
' text stream's WriteLine and Close, on System.IO. Backslashes in paths become slashes.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject
    ''' <summary>IOMode 8 appends, any other mode writes the file anew; create makes a missing file.</summary>
    Public Function OpenTextFile(ByVal path As String, Optional ByVal mode As Integer = 1, Optional ByVal create As Boolean = False) As TextStream
        path = path.Replace("\"c, "/"c)
        If Not create AndAlso Not File.Exists(path) Then Throw New FileNotFoundException("File not found", path)
        Return New TextStream(New StreamWriter(path, mode = 8))
    End Function
End Class

Public Class TextStream
    Private ReadOnly writer As StreamWriter

    Friend Sub New(ByVal writer As StreamWriter)
        Me.writer = writer
    End Sub

    Public Sub WriteLine(Optional ByVal text As String = "")
        writer.Write(text & vbCrLf)
    End Sub

    Public Sub Close()
        writer.Close()
    End Sub
End Class
