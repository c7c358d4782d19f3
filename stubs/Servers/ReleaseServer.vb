' Stand-in for the maker's release server: a small HTTP server that answers
' GET /cgi-bin/lastrelease.cgi?version=<release> with an HTML page wrapping the XML of the newest
' release, read anew for each request from the release file (see stubs/release.xml).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module ReleaseServer
    Function Run(ByVal port As Integer, ByVal releaseFile As String) As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Release server on 127.0.0.1:" & port & ", release file " & releaseFile)
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Answer(client.GetStream(), releaseFile)
                Catch ex As IOException
                    Console.Error.WriteLine(ex.Message)
                End Try
            End Using
        Loop
    End Function

    Private Sub Answer(ByVal stream As NetworkStream, ByVal releaseFile As String)
        Dim reader As New StreamReader(stream, Encoding.ASCII)
        Dim requestLine As String = reader.ReadLine()
        Do While reader.ReadLine() <> "" ' the headers
        Loop
        Dim status As String = "200 OK"
        Dim body As String
        If requestLine IsNot Nothing AndAlso requestLine.StartsWith("GET /cgi-bin/lastrelease.cgi") Then
            body = "<HTML><BODY>" & File.ReadAllText(releaseFile).Trim() & "</BODY></HTML>"
        Else
            status = "404 Not Found"
            body = "<HTML><BODY>Not found</BODY></HTML>"
        End If
        Console.WriteLine(requestLine & " -> " & status)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
        Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Type: text/html" & vbCrLf & "Content-Length: " & bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(head, 0, head.Length)
        stream.Write(bytes, 0, bytes.Length)
    End Sub
End Module
