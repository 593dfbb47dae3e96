' Serves both parts through Apache + mod_mono with the project's apache.conf while the web tests run.
<CollectionDefinition("Web")>
Public Class WebCollection
    Implements ICollectionFixture(Of WebSite)
End Class

Public Class WebSite
    Implements IDisposable

    ''' <summary>
    ''' Four directories up from the test output directory is taken as the repository root.
    ''' </summary>
    Public Shared ReadOnly RepoRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Public Shared ReadOnly ConsoleRoot As String = Path.Combine(RepoRoot, "001_MicrosoftGrooveManagementServerU", "src")
    ''' <summary>
    ''' Both ports must match the CONSOLE_PORT and EXAMPLE_PORT values that Apache passes to
    ''' apache.conf.
    ''' </summary>
    Public Const ConsoleUrl As String = "http://127.0.0.1:18080/GMS/"
    Public Const ExampleUrl As String = "http://127.0.0.1:18081/"

    Public Sub New()
        ' A fresh data file, so Application_Start finds the default domain still to be localized.
        File.Delete(Path.Combine(ConsoleRoot, "App_Data", "GMSData.xml"))
        ' The server starts when the fixture is created, before any test of the collection runs.
        Apache("start")
    End Sub

    Private Shared Sub Apache(ByVal command As String)
        ' -f selects the config file, each -C line defines ROOT or a port for it to use, and -k
        ' passes the start or stop command.
        Dim Arguments As String = "-f """ & Path.Combine(RepoRoot, "apache.conf") & """ -C ""Define ROOT " & RepoRoot & """ -C ""Define CONSOLE_PORT 18080"" -C ""Define EXAMPLE_PORT 18081"" -k " & command
        Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("apache2", Arguments) With {.UseShellExecute = False}).WaitForExit()
    End Sub

    ''' Requests the page, following redirects, and returns the last response.
    Public Function [Get](ByVal url As String, Optional ByVal language As String = Nothing, Optional ByVal cookies As CookieContainer = Nothing) As HttpWebResponse
        Dim request As HttpWebRequest = WebRequest.Create(url)
        ' Two minutes allows for a slow first request.
        request.Timeout = 120000
        ' Without a given container each request gets its own, so no session is shared, yet
        ' cookies still travel across the redirects.
        request.CookieContainer = If(cookies, New CookieContainer())
        If language IsNot Nothing Then request.Headers.Add("Accept-Language", language)
        Try
            Return request.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            Return ex.Response
        End Try
    End Function

    Public Shared Function Body(ByVal response As HttpWebResponse) As String
        ' Disposing the reader also closes the response stream.
        Using reader As New StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped once, after every test of the collection has run.
        Apache("stop")
    End Sub

End Class
