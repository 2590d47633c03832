' Stands in for IIS: serves one ASP.NET site folder (.svc WCF services, .aspx pages, static files) over HTTP, as IIS
' would, for the web services 012_WcfBrineTec and 013_WcfAldelix2022 (Debian's xsp4 does not start on this Mono).
'
' Usage:  mono WebHost.exe <port> <site folder>
'   e.g.  mono stubs/WebHost/bin/Debug/net48/WebHost.exe 8013 013_WcfAldelix2022/src
'         mono stubs/WebHost/bin/Debug/net48/WebHost.exe 8012 012_WcfBrineTec/src
' The site folder is the application root: Web.config, Service.svc / Service1.svc, Default.aspx, and bin/ with the
' service's assemblies. Requests to http://127.0.0.1:<port>/ are handed to the ASP.NET runtime of an application
' domain made by ApplicationHost.CreateApplicationHost over that folder; the host copies its own exe into <site>/bin,
' where that domain loads it. Run it with LANG=it_IT.UTF-8 and MONO_IOMAP=all as the services expect.
' stubs/WebHost/up.sh starts 013 on 8013 (and 012 on 8012 once its site has a bin/WcfBrineTec.dll).

Public Module Program
    Public Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: WebHost.exe <port> <site folder>")
            Environment.Exit(2)
        End If
        Dim port As Integer = CInt(args(0))
        Dim site As String = Path.GetFullPath(args(1)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim self As String = GetType(Host).Assembly.Location
        Dim binSelf As String = Path.Combine(site, "bin", Path.GetFileName(self))
        Directory.CreateDirectory(Path.Combine(site, "bin"))
        If Not String.Equals(Path.GetFullPath(self), Path.GetFullPath(binSelf), StringComparison.Ordinal) Then File.Copy(self, binSelf, True)
        ' Programs the site starts from its bin folder by a Windows path ("<site>bin\X.exe") run under Mono with the site
        ' folder as their base directory: MONO_PATH lets them find the assemblies beside them in bin.
        Dim monoPath = Environment.GetEnvironmentVariable("MONO_PATH")
        Environment.SetEnvironmentVariable("MONO_PATH", Path.Combine(site, "bin") & If(String.IsNullOrEmpty(monoPath), "", Path.PathSeparator & monoPath))
        Dim h = CType(ApplicationHost.CreateApplicationHost(GetType(Host), "/", site), Host)
        h.Run(port)
    End Sub
End Module

''' <summary>Lives in the site's ASP.NET domain: listens and hands each request to HttpRuntime.</summary>
Public Class Host
    Inherits MarshalByRefObject

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Sub Run(port As Integer)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("serving " & HttpRuntime.AppDomainAppPath & " on http://127.0.0.1:" & port & "/")
        ' A service's first request is served alone: Mono's WCF hosting loses the requests that come in while it sets up
        ' that service's host, and their callers wait for their timeout.
        Dim started As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Do
            Dim ctx = listener.GetContext()
            Dim uriPath = ctx.Request.Url.AbsolutePath
            Dim svc = uriPath.IndexOf(".svc", StringComparison.OrdinalIgnoreCase)
            If svc > 0 AndAlso started.Add(uriPath.Substring(0, svc)) Then
                Serve(ctx)
            Else
                ThreadPool.QueueUserWorkItem(Sub(o) Serve(ctx))
            End If
        Loop
    End Sub

    Private Sub Serve(ctx As HttpListenerContext)
        Try
            Dim wr As New ListenerWorkerRequest(ctx)
            HttpRuntime.ProcessRequest(wr)
            wr.Done.WaitOne()
            wr.Finish()
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
            Try
                ctx.Response.StatusCode = 500
                ctx.Response.Close()
            Catch
            End Try
        End Try
    End Sub
End Class

''' <summary>One HTTP request as ASP.NET sees it; the reply is kept until the end, then sent whole.</summary>
Public Class ListenerWorkerRequest
    Inherits HttpWorkerRequest

    Private ReadOnly _ctx As HttpListenerContext
    Private ReadOnly _filePath As String
    Private ReadOnly _pathInfo As String
    Private ReadOnly _query As String
    Private ReadOnly _body As Byte()
    Private ReadOnly _out As New MemoryStream()
    Private ReadOnly _headers As New List(Of KeyValuePair(Of String, String))
    Private _status As Integer = 200
    Private _statusText As String = "OK"
    Public ReadOnly Done As New ManualResetEvent(False)

    Public Sub New(ctx As HttpListenerContext)
        _ctx = ctx
        Dim uriPath As String = ctx.Request.Url.AbsolutePath
        ' Split /Service.svc/Operation into the file path and the path info after it.
        _filePath = uriPath : _pathInfo = ""
        Dim parts = uriPath.Split("/"c)
        Dim acc As String = ""
        For i = 1 To parts.Length - 1
            acc &= "/" & parts(i)
            If i < parts.Length - 1 AndAlso File.Exists(Path.Combine(HttpRuntime.AppDomainAppPath, Uri.UnescapeDataString(acc.TrimStart("/"c)))) Then
                _filePath = acc
                _pathInfo = uriPath.Substring(acc.Length)
                Exit For
            End If
        Next
        ' An empty parameter (name=) goes to the service as the JSON empty string (name=""): Mono's WCF query-string
        ' converter fails on an empty value where IIS passes "".
        Dim q = ctx.Request.Url.Query
        If q.StartsWith("?") Then q = q.Substring(1)
        Dim pairs = q.Split("&"c)
        For i = 0 To pairs.Length - 1
            If pairs(i).EndsWith("=") Then pairs(i) &= "%22%22"
        Next
        _query = String.Join("&", pairs)
        Using ms As New MemoryStream()
            If ctx.Request.HasEntityBody Then ctx.Request.InputStream.CopyTo(ms)
            _body = ms.ToArray()
        End Using
    End Sub

    Public Sub Finish()
        Dim resp = _ctx.Response
        resp.StatusCode = _status
        resp.StatusDescription = _statusText
        For Each h In _headers
            Select Case h.Key.ToLowerInvariant()
                Case "content-length", "transfer-encoding", "connection", "keep-alive", "server", "date"
                Case "content-type"
                    resp.ContentType = h.Value
                Case Else
                    resp.AddHeader(h.Key, h.Value)
            End Select
        Next
        resp.ContentLength64 = _out.Length
        If _out.Length > 0 Then resp.OutputStream.Write(_out.GetBuffer(), 0, CInt(_out.Length))
        resp.Close()
    End Sub

    Public Overrides Function GetUriPath() As String
        Return _ctx.Request.Url.AbsolutePath
    End Function
    Public Overrides Function GetQueryString() As String
        Return _query
    End Function
    Public Overrides Function GetRawUrl() As String
        Return _ctx.Request.Url.AbsolutePath & If(_query = "", "", "?" & _query)
    End Function
    Public Overrides Function GetHttpVerbName() As String
        Return _ctx.Request.HttpMethod
    End Function
    Public Overrides Function GetHttpVersion() As String
        Return "HTTP/" & _ctx.Request.ProtocolVersion.ToString()
    End Function
    Public Overrides Function GetRemoteAddress() As String
        Return _ctx.Request.RemoteEndPoint.Address.ToString()
    End Function
    Public Overrides Function GetRemotePort() As Integer
        Return _ctx.Request.RemoteEndPoint.Port
    End Function
    Public Overrides Function GetLocalAddress() As String
        Return _ctx.Request.LocalEndPoint.Address.ToString()
    End Function
    Public Overrides Function GetLocalPort() As Integer
        Return _ctx.Request.LocalEndPoint.Port
    End Function
    Public Overrides Function GetServerName() As String
        Return _ctx.Request.Url.Host
    End Function
    Public Overrides Function GetAppPath() As String
        Return HttpRuntime.AppDomainAppVirtualPath
    End Function
    Public Overrides Function GetAppPathTranslated() As String
        Return HttpRuntime.AppDomainAppPath
    End Function
    Public Overrides Function GetFilePath() As String
        Return _filePath
    End Function
    Public Overrides Function GetFilePathTranslated() As String
        Return MapPath(_filePath)
    End Function
    Public Overrides Function GetPathInfo() As String
        Return _pathInfo
    End Function
    Public Overrides Function MapPath(virtualPath As String) As String
        Dim rel = If(virtualPath, "").TrimStart("/"c).Replace("/"c, Path.DirectorySeparatorChar)
        Return Path.Combine(HttpRuntime.AppDomainAppPath, rel)
    End Function
    Public Overrides Function GetKnownRequestHeader(index As Integer) As String
        Return _ctx.Request.Headers(GetKnownRequestHeaderName(index))
    End Function
    Public Overrides Function GetUnknownRequestHeader(name As String) As String
        Return _ctx.Request.Headers(name)
    End Function
    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Dim list As New List(Of String())
        For Each k As String In _ctx.Request.Headers.AllKeys
            If GetKnownRequestHeaderIndex(k) < 0 Then list.Add(New String() {k, _ctx.Request.Headers(k)})
        Next
        Return list.ToArray()
    End Function
    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return _body
    End Function
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function
    Public Overrides Function GetTotalEntityBodyLength() As Integer
        Return _body.Length
    End Function
    Public Overrides Function ReadEntityBody(buffer As Byte(), size As Integer) As Integer
        Return 0
    End Function
    Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
        _status = statusCode
        _statusText = statusDescription
    End Sub
    Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
        _headers.Add(New KeyValuePair(Of String, String)(GetKnownResponseHeaderName(index), value))
    End Sub
    Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
        _headers.Add(New KeyValuePair(Of String, String)(name, value))
    End Sub
    Public Overrides Sub SendResponseFromMemory(data As Byte(), length As Integer)
        _out.Write(data, 0, length)
    End Sub
    Public Overrides Sub SendResponseFromFile(filename As String, offset As Long, length As Long)
        Using fs = File.OpenRead(filename)
            fs.Position = offset
            Dim buf(CInt(If(length < 0, fs.Length - offset, length)) - 1) As Byte
            Dim n = fs.Read(buf, 0, buf.Length)
            _out.Write(buf, 0, n)
        End Using
    End Sub
    Public Overrides Sub SendResponseFromFile(handle As IntPtr, offset As Long, length As Long)
        Throw New NotSupportedException()
    End Sub
    Public Overrides Sub FlushResponse(finalFlush As Boolean)
    End Sub
    Public Overrides Sub EndOfRequest()
        Done.Set()
    End Sub
End Class
