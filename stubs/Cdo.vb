' Stand-in for Windows' CDO for Windows 2000 mail objects, "CDO.Message" and "CDO.Configuration", handed on
' to System.Net.Mail.SmtpClient. The configuration fields the code sets give the server (smtpserver, as
' "host" or "host:port"), the port (smtpserverport, else 25), authentication (smtpauthenticate = 1 with
' sendusername and sendpassword) and the timeout in seconds (smtpconnectiontimeout).
Imports System.Net
Imports System.Net.Mail
Imports System.Runtime.InteropServices

<ProgId("CDO.Configuration")>
Public Class CdoConfiguration
    Public ReadOnly Property Fields As New CdoFields()
End Class

''' <summary>Configuration fields by name (names compare without case); Update keeps them.</summary>
Public Class CdoFields
    Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Default Public Property Item(ByVal name As String) As Object
        Get
            Dim value As Object = Nothing
            Return If(values.TryGetValue(name.Substring(name.LastIndexOf("/"c) + 1), value), value, Nothing)
        End Get
        Set(ByVal value As Object)
            values(name.Substring(name.LastIndexOf("/"c) + 1)) = value
        End Set
    End Property

    Public Sub Update()
    End Sub
End Class

<ProgId("CDO.Message")>
Public Class CdoMessage
    Public Property Configuration As CdoConfiguration = New CdoConfiguration()
    Public Property [To] As String
    Public Property From As String
    Public Property Sender As String
    Public Property Subject As String
    Public Property HTMLBody As String

    Public Sub Send()
        Dim f As CdoFields = Configuration.Fields
        Dim server As String = CStr(f("smtpserver"))
        Dim port As Integer = If(f("smtpserverport") Is Nothing, 25, CInt(f("smtpserverport")))
        If server.Contains(":") Then
            port = CInt(server.Substring(server.LastIndexOf(":"c) + 1))
            server = server.Substring(0, server.LastIndexOf(":"c))
        End If
        ' A From without an address (the code sends the bare name) is the display name of Sender.
        Dim fromAddress As MailAddress = If(From IsNot Nothing AndAlso From.Contains("@"), New MailAddress(From), New MailAddress(Sender, From))
        Using message As New MailMessage() With {.From = fromAddress, .Sender = New MailAddress(Sender), .Subject = Subject, .Body = HTMLBody, .IsBodyHtml = True}
            message.To.Add([To].Replace(";"c, ","c))
            Using client As New SmtpClient(server, port)
                If f("smtpconnectiontimeout") IsNot Nothing Then client.Timeout = CInt(f("smtpconnectiontimeout")) * 1000
                If f("smtpauthenticate") IsNot Nothing AndAlso CInt(f("smtpauthenticate")) = 1 Then
                    client.Credentials = New NetworkCredential(CStr(f("sendusername")), CStr(f("sendpassword")))
                End If
                client.Send(message)
            End Using
        End Using
    End Sub
End Class
