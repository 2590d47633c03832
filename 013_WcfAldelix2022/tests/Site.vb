' The service as its callers reach it: the web host (stubs/WebHost) over a copy of the site whose Web.config names a
' fresh database, on a port of its own; Call does an HTTP GET of one operation and returns the XML inside {"d": ...}.

Public Class Site
    Implements IDisposable

    Public ReadOnly Db As String = NewDb("t013")
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "site013_" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Private ReadOnly _port As Integer
    Private ReadOnly _host As Process

    Public Sub New()
        Me.New("127.0.0.1,14330")
    End Sub

    ''' <summary>The site with its database on the given server (one where nothing answers stands for a database down).</summary>
    Friend Sub New(server As String)
        Dim src = Path.Combine(Root(), "013_WcfAldelix2022", "src")
        Directory.CreateDirectory(Path.Combine(_folder, "bin"))
        For Each f In {"Service.svc", "Default.aspx"}
            File.Copy(Path.Combine(src, f), Path.Combine(_folder, f))
        Next
        File.WriteAllText(Path.Combine(_folder, "Web.config"),
                          File.ReadAllText(Path.Combine(src, "Web.config")).Replace("Initial Catalog=ALDELIX", "Initial Catalog=" & Db).Replace("Server=127.0.0.1,14330", "Server=" & server))
        For Each f In Directory.GetFiles(Path.Combine(src, "bin"))
            File.Copy(f, Path.Combine(_folder, "bin", Path.GetFileName(f)))
        Next
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start() : _port = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(Root(), "stubs", "WebHost", "bin", "Debug", "net48", "WebHost.exe") & """ " & _port & " """ & _folder & """")
        psi.UseShellExecute = False
        psi.EnvironmentVariables("LANG") = "it_IT.UTF-8"
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        _host = Process.Start(psi)
        Dim t = Date.Now
        Do
            Try
                If CallOp("TestConnectionWCF_NEW").Contains("YES") Then Exit Do
            Catch ex As WebException
                If Date.Now - t > TimeSpan.FromSeconds(90) Then Throw
                Threading.Thread.Sleep(500)
            End Try
        Loop
    End Sub

    ''' <summary>GET /Service.svc/op?name=value&amp;... and the string reply.</summary>
    Public Function CallOp(op As String, ParamArray nameValues As String()) As String
        Dim q As New List(Of String)
        For i = 0 To nameValues.Length - 2 Step 2
            q.Add(nameValues(i) & "=" & Uri.EscapeDataString(nameValues(i + 1)))
        Next
        Using wc As New WebClient()
            wc.Encoding = Text.Encoding.UTF8
            Dim json = wc.DownloadString("http://127.0.0.1:" & _port & "/Service.svc/" & op & If(q.Count > 0, "?" & String.Join("&", q), ""))
            Return CStr(New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(json)("d"))
        End Using
    End Function

    ''' <summary>The reply of an operation as XML.</summary>
    Public Function Xml(op As String, ParamArray nameValues As String()) As XElement
        Return XElement.Parse(CallOp(op, nameValues))
    End Function

    ''' <summary>Mails the SMTP stand-in kept for an address (text of each .eml).</summary>
    Public Shared Function MailsTo(address As String) As List(Of String)
        Dim found As New List(Of String)
        Dim dir = RunDir("mail")
        If Directory.Exists(dir) Then
            For Each f In Directory.GetFiles(dir, "*.eml")
                Dim text = File.ReadAllText(f)
                If text.Split({vbCrLf, vbLf}, StringSplitOptions.None)(1).Contains(address) Then found.Add(text)
            Next
        End If
        Return found
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not _host.HasExited Then _host.Kill()
        Catch
        End Try
        Try
            Directory.Delete(_folder, True)
        Catch
        End Try
    End Sub
End Class
