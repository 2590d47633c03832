''' <summary>
''' The service as IIS would serve it: a site folder (Service1.svc, a Web.config naming this fixture's own fresh
''' database, bin with the built service) under the WebHost stand-in on a free port.
''' </summary>
Public Class Sito
    Implements IDisposable

    Public ReadOnly Db As String = NewDb("BT012")
    Public ReadOnly Url As String
    Private ReadOnly _host As Process
    Private ReadOnly _dir As String

    Public Sub New()
        Dim src = Path.Combine(Root(), "012_WcfBrineTec", "src")
        _dir = Path.Combine(Path.GetTempPath(), Db)
        Directory.CreateDirectory(Path.Combine(_dir, "bin"))
        For Each f In Directory.GetFiles(Path.Combine(src, "bin"), "*.dll")
            File.Copy(f, Path.Combine(_dir, "bin", Path.GetFileName(f)), True)
        Next
        File.Copy(Path.Combine(src, "Service1.svc"), Path.Combine(_dir, "Service1.svc"), True)
        File.WriteAllText(Path.Combine(_dir, "Web.config"),
            File.ReadAllText(Path.Combine(src, "Web.config")).Replace("Database=BRINETEC", "Database=" & Db))

        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Url = "http://127.0.0.1:" & port & "/Service1.svc"

        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(Root(), "stubs", "WebHost", "bin", "Debug", "net48", "WebHost.exe") & """ " & port & " """ & _dir & """")
        psi.UseShellExecute = False
        _host = Process.Start(psi)
        For i = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next
    End Sub

    ''' <summary>006's generated client, set up as 006 sets it up (binding in code).</summary>
    Public Function Client() As Service1Client
        Return New Service1Client(New BasicHttpBinding(), New EndpointAddress(Url))
    End Function

    ''' <summary>Runs each statement on this site's database.</summary>
    Public Sub Seed(ParamArray sql() As String)
        For Each s In sql
            Exec(Db, s)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not _host.HasExited Then _host.Kill()
        Catch
        End Try
    End Sub
End Class
