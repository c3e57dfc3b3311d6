' Stands in for IIS: hosts an ASP.NET (System.Web) application folder behind an HttpListener on 127.0.0.1.

Public Module Program
    ' args: physical folder of the web application (web.config, bin/), optional port (default 8080)
    Sub Main(args As String())
        Dim port = If(args.Length > 1, CInt(args(1)), 8080)
        Server.Start(If(args.Length > 0, args(0), "."), port)
        Console.WriteLine("listening on http://127.0.0.1:" & port & "/")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

Public Class Server
    Implements IDisposable

    Private listener As HttpListener
    Private app As AppBridge
    Private dir As String
    Private port As Integer

    ' The host's assembly must lie in <physicalDir>/bin: the application domain loads AppBridge from there.
    Public Shared Function Start(physicalDir As String, port As Integer) As Server
        Dim s As New Server With {.dir = Path.GetFullPath(physicalDir), .port = port}
        s.app = s.CreateApp()
        s.listener = New HttpListener()
        s.listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        s.listener.Start()
        s.listener.BeginGetContext(AddressOf s.OnContext, Nothing)
        Return s
    End Function

    Private Function CreateApp() As AppBridge
        Return CType(ApplicationHost.CreateApplicationHost(GetType(AppBridge), "/", dir), AppBridge)
    End Function

    Private Sub OnContext(ar As IAsyncResult)
        Dim c As HttpListenerContext
        Try
            c = listener.EndGetContext(ar)
            listener.BeginGetContext(AddressOf OnContext, Nothing)
        Catch ex As Exception
            Return ' listener closed
        End Try
        Try
            Handle(c)
        Catch ex As Exception
            Console.Error.WriteLine(ex)
            Try
                c.Response.StatusCode = 500
                c.Response.Close()
            Catch ' the client has gone
            End Try
        End Try
    End Sub

    Private Sub Handle(c As HttpListenerContext)
        Dim rq = c.Request
        Dim x As New Exchange With {.Verb = rq.HttpMethod, .RawUrl = rq.RawUrl, .Port = port,
            .Path = Uri.UnescapeDataString(rq.Url.AbsolutePath), .Query = rq.Url.Query.TrimStart("?"c),
            .Headers = rq.Headers.AllKeys.Select(Function(k) {k, rq.Headers(k)}).ToArray()}
        Using ms As New MemoryStream()
            rq.InputStream.CopyTo(ms)
            x.Body = ms.ToArray()
        End Using
        Try
            x = app.Process(x)
        Catch ex As AppDomainUnloadedException ' ASP.NET restarts the application after a change of web.config or bin/
            app = CreateApp()
            x = app.Process(x)
        End Try
        Dim rs = c.Response
        rs.StatusCode = x.Status
        If Not String.IsNullOrEmpty(x.Description) Then rs.StatusDescription = x.Description
        For Each h In x.ResponseHeaders
            Select Case h(0).ToLowerInvariant()
                Case "content-length", "transfer-encoding", "connection", "keep-alive" ' the listener writes these
                Case "content-type" : rs.ContentType = h(1)
                Case "location" : rs.RedirectLocation = h(1)
                Case Else : rs.Headers.Add(h(0), h(1))
            End Select
        Next
        rs.ContentLength64 = x.ResponseBody.Length
        rs.OutputStream.Write(x.ResponseBody, 0, x.ResponseBody.Length)
        rs.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class

' One request and its response, copied between the listener's domain and the application's domain.
<Serializable>
Public Class Exchange
    Public Verb, RawUrl, Path, Query, Description As String
    Public Port As Integer
    Public Status As Integer = 200
    Public Headers As String()()
    Public Body, ResponseBody As Byte()
    Public ResponseHeaders As New List(Of String())
End Class

' Lives in the application's domain and runs each request through HttpRuntime.
Public Class AppBridge
    Inherits MarshalByRefObject

    Public Function Process(x As Exchange) As Exchange
        Dim w As New Worker(x)
        HttpRuntime.ProcessRequest(w)
        w.Done.WaitOne()
        x.ResponseBody = w.Output.ToArray()
        Return x
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class

Friend Class Worker
    Inherits SimpleWorkerRequest

    Private x As Exchange
    Public Output As New MemoryStream()
    Public Done As New ManualResetEvent(False)

    Public Sub New(x As Exchange)
        ' Query is passed without its leading "?", as SimpleWorkerRequest expects. Response text
        ' written through the base class's writer is discarded; output comes only through the Send
        ' methods below.
        MyBase.New(x.Path.TrimStart("/"c), x.Query, TextWriter.Null)
        Me.x = x
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return x.Verb
    End Function

    Public Overrides Function GetUriPath() As String
        Return x.Path
    End Function

    Public Overrides Function GetFilePath() As String
        Return x.Path
    End Function

    ''' <summary>
    ''' Path info is always empty here, so a URL such as /x.ashx/more is handed over whole as the
    ''' file path. IIS would split off the part after the handler file as path info.
    ''' </summary>
    Public Overrides Function GetPathInfo() As String
        Return ""
    End Function

    Public Overrides Function GetRawUrl() As String
        Return x.RawUrl
    End Function

    Public Overrides Function GetLocalPort() As Integer
        Return x.Port
    End Function

    Public Overrides Function GetKnownRequestHeader(index As Integer) As String
        Return Header(GetKnownRequestHeaderName(index))
    End Function

    Public Overrides Function GetUnknownRequestHeader(name As String) As String
        Return Header(name)
    End Function

    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Return x.Headers.Where(Function(h) GetKnownRequestHeaderIndex(h(0)) < 0).ToArray()
    End Function

    Private Function Header(name As String) As String
        Return x.Headers.Where(Function(h) String.Equals(h(0), name, StringComparison.OrdinalIgnoreCase)).Select(Function(h) h(1)).FirstOrDefault()
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return x.Body
    End Function

    Public Overrides Function GetPreloadedEntityBodyLength() As Integer
        Return x.Body.Length
    End Function

    Public Overrides Function GetTotalEntityBodyLength() As Integer
        Return x.Body.Length
    End Function

    ''' <summary>
    ''' The whole body is read into memory before ASP.NET starts, and ReadEntityBody never supplies
    ''' more. IIS can instead hand a large body over in pieces.
    ''' </summary>
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Function ReadEntityBody(buffer As Byte(), size As Integer) As Integer
        Return 0
    End Function

    Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
        x.Status = statusCode
        x.Description = statusDescription
    End Sub

    Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
        x.ResponseHeaders.Add({GetKnownResponseHeaderName(index), value})
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
        x.ResponseHeaders.Add({name, value})
    End Sub

    Public Overrides Sub SendResponseFromMemory(data As Byte(), length As Integer)
        Output.Write(data, 0, length)
    End Sub

    Public Overrides Sub SendResponseFromFile(filename As String, offset As Long, length As Long)
        Using f = File.OpenRead(filename)
            Copy(f, offset, length)
        End Using
    End Sub

    Public Overrides Sub SendResponseFromFile(handle As IntPtr, offset As Long, length As Long)
        Using f As New FileStream(New Microsoft.Win32.SafeHandles.SafeFileHandle(handle, False), FileAccess.Read)
            Copy(f, offset, length)
        End Using
    End Sub

    Private Sub Copy(f As Stream, offset As Long, length As Long)
        If length < 0 Then length = f.Length - offset
        Dim buf(CInt(length) - 1) As Byte
        f.Position = offset
        Output.Write(buf, 0, f.Read(buf, 0, buf.Length))
    End Sub

    Public Overrides Sub EndOfRequest()
        Done.Set()
    End Sub
End Class
