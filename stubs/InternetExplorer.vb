' Stand-in for Internet Explorer's automation objects (SHDocVw). A browser is a host program: Navigate
' hands the URL to the program that the BROWSER environment variable names, else writes "Navigate <url>"
' to standard output.
Namespace SHDocVw
    Public Interface IWebBrowserApp
        Property Visible As Boolean
        Sub Navigate(ByVal URL As String, Optional ByRef Flags As Object = Nothing, Optional ByRef TargetFrameName As Object = Nothing, Optional ByRef PostData As Object = Nothing, Optional ByRef Headers As Object = Nothing)
    End Interface

    Public Class InternetExplorerClass
        Implements IWebBrowserApp

        Public Property Visible As Boolean Implements IWebBrowserApp.Visible

        Public Sub Navigate(ByVal URL As String, Optional ByRef Flags As Object = Nothing, Optional ByRef TargetFrameName As Object = Nothing, Optional ByRef PostData As Object = Nothing, Optional ByRef Headers As Object = Nothing) Implements IWebBrowserApp.Navigate
            Dim browser As String = Environment.GetEnvironmentVariable("BROWSER")
            If String.IsNullOrEmpty(browser) Then
                Console.WriteLine("Navigate " & URL)
            Else
                Process.Start(New ProcessStartInfo(browser, """" & URL & """") With {.UseShellExecute = False})
            End If
        End Sub
    End Class
End Namespace
