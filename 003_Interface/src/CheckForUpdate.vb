' Checks for a newer release by hand-building an HTTP request over a raw TCP socket. NeedUpdate is
' the entry point: it calls ParseResult, which loads the XML that GetPage returns, and GetPage
' opens its connection through ConnectSocket. GetPage sends the current Release as a query
' parameter to a fixed host on port 80 and cuts the XML out of the raw response. ParseResult reads
' three nodes from that XML, and NeedUpdate opens a VersionInfo window when the version differs.
' Each level catches its own errors and shows them in a modal message box.
Imports System.Net
Imports System.Net.Sockets

Module CheckForUpdate
    'Connect to the web server
    Private Function ConnectSocket(ByVal server As String, ByVal port As Integer) As Socket
        Try
            Dim s As Socket = Nothing
            Dim iphe As IPHostEntry = Nothing

            iphe = Dns.Resolve(server)

            Dim ipad As IPAddress
            ' Tries each resolved address in turn and keeps the first socket that reports it is
            ' connected; if none connects, s stays Nothing.
            For Each ipad In iphe.AddressList
                Dim ipe As New IPEndPoint(ipad, port)
                Dim tmps As New Socket(ipe.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
                tmps.Connect(ipe)
                If tmps.Connected Then
                    s = tmps
                    Exit For
                End If
            Next ipad
            ConnectSocket = s
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "Healthmonitor")
            Exit Function
        End Try
    End Function

    'Retrieve web page
    Private Function GetPage() As String
        Dim sock As Socket = Nothing
        Try
            Dim server As String
            Dim port As Integer
            Dim enc As System.Text.Encoding = System.Text.Encoding.ASCII
            Dim msg As String
            Dim msgBuff As Byte()

            server = "releases.example"
            port = 80

            ' The blank line after the headers ends the request, and Connection: Close makes the
            ' server close the socket after replying, which is what ends the receive loop below.
            msg = "GET /cgi-bin/lastrelease.cgi?version=" & Release & " HTTP/1.1" & vbCrLf & "Host: " & server & vbCrLf & "Connection: Close" & vbCrLf & vbCrLf

            msgBuff = enc.GetBytes(msg)

            Dim msgRecv(255) As Byte
            Dim bytesRecv As Integer
            Dim recvStr As String


            sock = ConnectSocket(server, port)

            ' The "Connection failed" text is not XML, so LoadXml in ParseResult throws on it and
            ' that call returns False.
            If (sock Is Nothing) Then
                GetPage = "Connection failed"
                Exit Function
            End If

            sock.Send(msgBuff, msgBuff.Length, 0)

            recvStr = ""

            ' Reads in 256-byte chunks until Receive returns 0, which happens once the server has
            ' closed the connection.
            Do
                bytesRecv = sock.Receive(msgRecv, msgRecv.Length, 0)
                recvStr = recvStr + System.Text.Encoding.ASCII.GetString(msgRecv, 0, bytesRecv)
            Loop While bytesRecv > 0

            ' Drops everything before "<?xml", which skips the HTTP headers. For example, if the
            ' tag starts at position 10 of a 100-character reply, Right keeps 100-10+1=91
            ' characters. If the tag is missing, InStr gives 0 and the whole string is kept.
            recvStr = Microsoft.VisualBasic.Right(recvStr, Len(recvStr) - InStr(recvStr, "<?xml") + 1)
            ' Keeps only the text before the closing body and html tags.
            recvStr = Microsoft.VisualBasic.Left(recvStr, InStr(recvStr, "</BODY></HTML>") - 1)
            GetPage = recvStr
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "Healthmonitor")
            Exit Function
        Finally
            If Not sock Is Nothing Then sock.Close()
        End Try

    End Function

    'Parse XML retreived from web page
    Private Function ParseResult(ByRef VersionNumber As String, ByRef Details As String, ByRef URL As String) As Boolean
        Try
            Dim doc As New Xml.XmlDocument
            doc.LoadXml(GetPage())
            Dim n As Xml.XmlNode

            n = doc.SelectSingleNode("//ReleaseVersion")
            VersionNumber = n.InnerText
            n = doc.SelectSingleNode("//Details")
            ' "^" in the Details text marks a line break.
            Details = n.InnerText.Replace("^", vbCrLf)
            n = doc.SelectSingleNode("//URL")
            URL = n.InnerText

            ParseResult = True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "Healthmonitor")
            ParseResult = False
        End Try
    End Function

    'Display the new release info if present
    Public Sub NeedUpdate(ByVal AlwaysShowMessage As Boolean)
        Try
            Dim details As String
            Dim url As String
            Dim VersionNumber As String
            Dim f As VersionInfo

            If ParseResult(VersionNumber, details, url) Then
                ' Any difference from Release opens the window, because this is a plain string
                ' comparison and not an ordering of versions.
                If Release <> VersionNumber Then
                    f = New VersionInfo
                    f.Show()
                    f.TextBox1.Text = details
                    f.LinkLabel1.Text = url
                    ' Appends the number to the label's existing text rather than replacing it.
                    f.Version.Text += VersionNumber
                Else
                    If AlwaysShowMessage Then
                        MsgBox("Your version is already updated", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Information, "Healthmonitor")
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, "Healthmonitor")
        End Try
    End Sub
End Module
