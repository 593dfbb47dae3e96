' STAND-IN for the xsp4 host program: Debian's mono-xsp4 4.2 stops at start under Mono 6.8, as
' its Mono.Security lacks the TLS types that xsp4.exe names. This plain host serves one ASP.NET
' application on 127.0.0.1 through HttpListener and the hosting API of System.Web.
' Usage: mono WebHost.exe <port> <virtual path> <physical folder>
Public Module WebHost

    Public Sub Main(ByVal args() As String)
        ' The application's domain is made with a host class from the GAC; the gateway is then
        ' loaded into it from this file, which is not in the application's bin folder.
        Dim domainHost As Mono.WebServer.BaseApplicationHost = ApplicationHost.CreateApplicationHost( _
            GetType(Mono.WebServer.BaseApplicationHost), args(1), IO.Path.GetFullPath(args(2)))
        Dim appGateway As Gateway = domainHost.Domain.CreateInstanceFromAndUnwrap( _
            GetType(Gateway).Assembly.Location, GetType(Gateway).FullName)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Listening on http://127.0.0.1:" & args(0) & args(1))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim request As HttpListenerRequest = context.Request
            Dim headers As New Collections.Generic.List(Of String)
            For Each name As String In request.Headers.AllKeys
                headers.Add(name)
                headers.Add(request.Headers(name))
            Next
            Dim body As New IO.MemoryStream()
            request.InputStream.CopyTo(body)
            Dim answer() As Object = appGateway.Process(request.HttpMethod, request.RawUrl, headers.ToArray(), body.ToArray())
            context.Response.StatusCode = answer(0)
            Dim answerHeaders() As String = answer(1)
            For index As Integer = 0 To answerHeaders.Length - 1 Step 2
                If answerHeaders(index) <> "Content-Length" AndAlso answerHeaders(index) <> "Transfer-Encoding" Then
                    context.Response.AppendHeader(answerHeaders(index), answerHeaders(index + 1))
                End If
            Next
            Dim output() As Byte = answer(2)
            context.Response.ContentLength64 = output.Length
            context.Response.OutputStream.Write(output, 0, output.Length)
            context.Response.Close()
        Loop
    End Sub

End Module

''' Runs in the application's domain and hands one request to the ASP.NET runtime.
Public Class Gateway
    Inherits MarshalByRefObject

    Public Function Process(ByVal verb As String, ByVal rawUrl As String, ByVal headers() As String, ByVal body() As Byte) As Object()
        Dim request As New ListenerWorkerRequest(verb, rawUrl, headers, body)
        HttpRuntime.ProcessRequest(request)
        request.Finished.WaitOne()
        Return New Object() {request.Status, request.AnswerHeaders.ToArray(), request.Output.ToArray()}
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

End Class

''' One request as the ASP.NET runtime reads it, with the answer collected in memory.
Public Class ListenerWorkerRequest
    Inherits SimpleWorkerRequest

    Private m_Verb, m_Path, m_Query As String
    Private m_Headers() As String
    Private m_Body() As Byte
    Public Status As Integer = 200
    Public AnswerHeaders As New Collections.Generic.List(Of String)
    Public Output As New IO.MemoryStream()
    Public Finished As New Threading.ManualResetEvent(False)

    Public Sub New(ByVal verb As String, ByVal rawUrl As String, ByVal headers() As String, ByVal body() As Byte)
        MyBase.New("", "", Nothing)
        Dim parts() As String = rawUrl.Split(New Char() {"?"c}, 2)
        m_Verb = verb
        m_Path = Uri.UnescapeDataString(parts(0))
        m_Query = If(parts.Length > 1, parts(1), "")
        m_Headers = headers
        m_Body = body
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return m_Verb
    End Function

    Public Overrides Function GetUriPath() As String
        Return m_Path
    End Function

    Public Overrides Function GetFilePath() As String
        Return m_Path
    End Function

    Public Overrides Function GetPathInfo() As String
        Return ""
    End Function

    Public Overrides Function GetQueryString() As String
        Return m_Query
    End Function

    Public Overrides Function GetRawUrl() As String
        Return m_Path & If(m_Query = "", "", "?" & m_Query)
    End Function

    Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
        For index As Integer = 0 To m_Headers.Length - 1 Step 2
            If String.Compare(m_Headers(index), name, True) = 0 Then Return m_Headers(index + 1)
        Next
        Return Nothing
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        Return GetUnknownRequestHeader(GetKnownRequestHeaderName(index))
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return m_Body
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        Status = statusCode
    End Sub

    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        AnswerHeaders.Add(name)
        AnswerHeaders.Add(value)
    End Sub

    Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
        Output.Write(data, 0, length)
    End Sub

    Public Overrides Sub SendResponseFromFile(ByVal filename As String, ByVal offset As Long, ByVal length As Long)
        Dim data() As Byte = IO.File.ReadAllBytes(filename)
        Output.Write(data, offset, If(length < 0, data.Length - offset, length))
    End Sub

    Public Overrides Sub EndOfRequest()
        Finished.Set()
    End Sub

End Class
