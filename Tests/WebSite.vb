' Serves one part's web root through the host in stubs/WebHost while a test class runs.
Public MustInherit Class WebSite
    Implements IDisposable

    Public Shared ReadOnly RepoRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Private m_Host As Diagnostics.Process
    Public ReadOnly BaseUrl As String

    Protected Sub New(ByVal port As Integer, ByVal virtualPath As String, ByVal webRoot As String)
        ServicePointManager.DefaultConnectionLimit = 20
        BaseUrl = "http://127.0.0.1:" & port & virtualPath.TrimEnd("/"c) & "/"
        Dim hostExe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WebHost.exe")
        m_Host = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", """" & hostExe & """ " & port & " " & virtualPath & " """ & webRoot & """") With {.UseShellExecute = False})
        For attempt As Integer = 1 To 100
            Try
                Using client As New Sockets.TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As Sockets.SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next
    End Sub

    ''' Requests the page, following redirects, and returns the last response.
    Public Function [Get](ByVal page As String, Optional ByVal language As String = Nothing, Optional ByVal cookies As CookieContainer = Nothing) As HttpWebResponse
        Dim request As HttpWebRequest = WebRequest.Create(BaseUrl & page)
        request.Timeout = 120000
        request.CookieContainer = If(cookies, New CookieContainer())
        If language IsNot Nothing Then request.Headers.Add("Accept-Language", language)
        Try
            Return request.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            Return ex.Response
        End Try
    End Function

    Public Shared Function Body(ByVal response As HttpWebResponse) As String
        Using reader As New StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_Host.HasExited Then m_Host.Kill()
        m_Host.WaitForExit()
    End Sub

End Class
