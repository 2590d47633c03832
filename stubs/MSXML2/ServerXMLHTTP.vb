' Stands in for the COM object MSXML2.ServerXMLHTTP (Windows' MSXML), which Mono cannot create.
' Compiled by link into the part that calls CreateObject("MSXML2.ServerXMLHTTP"): Mono's CreateObject finds a class by its
' ProgId among the assemblies beside the caller. Only the members the callers use: Open, setRequestHeader, Send,
' ReadyState, waitForResponse, ResponseText. Send does the HTTP request synchronously.

<Global.System.Runtime.InteropServices.ComVisible(True), Global.System.Runtime.InteropServices.ProgId("MSXML2.ServerXMLHTTP")>
Public Class ServerXMLHTTP
    Private _method As String
    Private _url As String
    Private _user As String
    Private _password As String
    Private ReadOnly _headers As New List(Of KeyValuePair(Of String, String))
    Private _readyState As Integer = 0
    Private _responseText As String = ""

    ''' <summary>
    ''' varAsync is ignored here: in MSXML, True makes Send return at once, but this Send always
    ''' waits for the whole reply.
    ''' </summary>
    Public Sub Open(ByVal bstrMethod As String, ByVal bstrUrl As String, Optional ByVal varAsync As Object = Nothing,
                    Optional ByVal bstrUser As Object = Nothing, Optional ByVal bstrPassword As Object = Nothing)
        _method = bstrMethod
        _url = bstrUrl
        _user = If(bstrUser Is Nothing, Nothing, CStr(bstrUser))
        _password = If(bstrPassword Is Nothing, Nothing, CStr(bstrPassword))
        _headers.Clear()
        _responseText = ""
        _readyState = 1
    End Sub

    Public Sub setRequestHeader(ByVal bstrHeader As String, ByVal bstrValue As String)
        _headers.Add(New KeyValuePair(Of String, String)(bstrHeader, bstrValue))
    End Sub

    Public Sub Send(Optional ByVal varBody As Object = Nothing)
        Dim req = CType(Global.System.Net.WebRequest.Create(_url), Global.System.Net.HttpWebRequest)
        req.Method = _method
        If _user IsNot Nothing Then req.Credentials = New Global.System.Net.NetworkCredential(_user, _password)
        For Each h In _headers
            If String.Equals(h.Key, "Content-Type", StringComparison.OrdinalIgnoreCase) Then
                req.ContentType = h.Value
            Else
                req.Headers(h.Key) = h.Value
            End If
        Next
        Dim body As String = If(varBody Is Nothing, "", CStr(varBody))
        If body <> "" AndAlso Not String.Equals(_method, "GET", StringComparison.OrdinalIgnoreCase) Then
            Dim bytes = Global.System.Text.Encoding.UTF8.GetBytes(body)
            req.ContentLength = bytes.Length
            Using s = req.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim resp As Global.System.Net.HttpWebResponse
        Try
            resp = CType(req.GetResponse(), Global.System.Net.HttpWebResponse)
        Catch ex As Global.System.Net.WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, Global.System.Net.HttpWebResponse)
        End Try
        Using resp
            Using r As New Global.System.IO.StreamReader(resp.GetResponseStream(), Global.System.Text.Encoding.UTF8)
                _responseText = r.ReadToEnd()
            End Using
        End Using
        _readyState = 4
    End Sub

    Public ReadOnly Property ReadyState As Integer
        Get
            Return _readyState
        End Get
    End Property

    Public ReadOnly Property ResponseText As String
        Get
            Return _responseText
        End Get
    End Property

    ''' <summary>
    ''' The timeout is ignored and nothing waits: the result is only whether Send has already
    ''' finished, whereas MSXML waits up to the timeout for the reply.
    ''' </summary>
    Public Function waitForResponse(Optional ByVal timeoutInSeconds As Object = Nothing) As Boolean
        Return _readyState = 4
    End Function
End Class
