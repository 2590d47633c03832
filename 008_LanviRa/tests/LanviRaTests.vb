' Runs LanviRa.exe against the print-queue stand-in (stubs/Services/lanvira.py on 18000) and the receipt-printer
' stand-in (stubs/Devices, 127.0.0.1:9100). Each test runs its own copy of the program with its own ID_Centro, queues
' one job, waits for the status the program reports back, checks what reached the printer, then ends the program.
Public Class LanviRaTests
    Implements IDisposable

    Private Const QUEUE As String = "http://127.0.0.1:18000/LanviRa/jobs"

    ' This test's centre; its program copy and work folder live in %TEMP%/lanvira_<centre>.
    Private ReadOnly centre As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly home As String = Path.Combine(Path.GetTempPath(), "lanvira_" & centre)
    Private ReadOnly work As String = Directory.CreateDirectory(Path.Combine(home, "work")).FullName

    ' The system tray a test started, if any.
    Private trayer As Process

    Public Sub Dispose() Implements IDisposable.Dispose
        If trayer IsNot Nothing Then trayer.Kill()
        Directory.Delete(home, True)
    End Sub

    ''' <summary>A copy of the built program with ID_Centro (and other appSettings) set for this test.</summary>
    Private Function Program(Optional settings As Dictionary(Of String, String) = Nothing) As String
        Dim built As String = Path.GetDirectoryName(Exe("008_LanviRa", "LanviRa"))
        For Each f In Directory.GetFiles(built)
            File.Copy(f, Path.Combine(home, Path.GetFileName(f)), True)
        Next
        Dim config As String = Path.Combine(home, "LanviRa.exe.config")
        Dim doc = XDocument.Load(config)
        If settings Is Nothing Then settings = New Dictionary(Of String, String)
        settings("ID_Centro") = centre
        For Each add In doc.Root.Element("appSettings").Elements("add")
            If settings.ContainsKey(add.@key) Then add.@value = settings(add.@key)
        Next
        doc.Save(config)
        Return Path.Combine(home, "LanviRa.exe")
    End Function

    Private Function AddJob(command As String, printer As Dictionary(Of String, Object)) As String
        Dim job As New Dictionary(Of String, Object) From {
            {"ID_Centro", centre}, {"PcName", Environment.MachineName}, {"PrintingCommand", command}, {"PrinterInfo", printer}}
        Using wc As New WebClient
            Return wc.UploadString(QUEUE, New JavaScriptSerializer().Serialize(job))
        End Using
    End Function

    Private Function Job(id As String) As Dictionary(Of String, Object)
        Using wc As New WebClient
            Return New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(wc.DownloadString(QUEUE & "/" & id))
        End Using
    End Function

    ''' <summary>Starts the program, waits until the job is printed (3) or failed (4), ends the program by its id.</summary>
    Private Function RunUntilDone(exePath As String, id As String) As Dictionary(Of String, Object)
        Dim psi As New ProcessStartInfo("mono", """" & exePath & """")
        psi.UseShellExecute = False
        psi.WorkingDirectory = home
        psi.EnvironmentVariables("TMPDIR") = home        ' the program's temp receipts go with the copy
        Using p = Process.Start(psi)
            Try
                Dim limit = DateTime.Now.AddSeconds(60)
                Do
                    Threading.Thread.Sleep(500)
                    Dim j = Job(id)
                    If CInt(j("Status")) >= 3 Then Return j
                Loop Until DateTime.Now > limit OrElse p.HasExited
                Throw New TimeoutException("job " & id & " not done")
            Finally
                If Not p.HasExited Then p.Kill()
                p.WaitForExit()
            End Try
        End Using
    End Function

    <Fact>
    Public Sub Type2_DitronControl_PrintsScriptAndReportsItsLog()
        Dim id = AddJob("VENDITA 1,00" & vbCrLf & "CHIUSURA" & vbCrLf,
                        New Dictionary(Of String, Object) From {{"PrinterType", 2}, {"PrinterCOMPort", 3}, {"PrinterWorkPath", work}})
        Dim j = RunUntilDone(Program(), id)

        Assert.Equal(3, CInt(j("Status")))
        Assert.Equal(2, CInt(j("History")(0)(0)))
        Dim receipt = Directory.GetFiles(work, "Scontr_*.txt").Single()
        Assert.Equal("PORT 3 " & Path.GetFileName(receipt) & vbCrLf & "VENDITA 1,00" & vbCrLf & "CHIUSURA" & vbCrLf,
                     File.ReadAllText(Path.Combine(work, "AxCoEcrCom.journal")))
        Assert.Equal(File.ReadAllText(Path.ChangeExtension(receipt, ".log")), j("LogMsg"))
    End Sub

    <Fact>
    Public Sub Type3_EpsonFolder_ReceiptAndControlFileWithMd5_UnderTheConfiguredExtension()
        Dim id = AddJob("SCONTRINO EPSON" & vbCrLf & "TOTALE 5,00" & vbCrLf,
                        New Dictionary(Of String, Object) From {{"PrinterType", 3}, {"PrinterWorkPath", work}})
        Dim j = RunUntilDone(Program(New Dictionary(Of String, String) From {{"EPSON_EstensioneFileControllo", "ok"}}), id)

        Assert.Equal(3, CInt(j("Status")))
        Dim receipt = Directory.GetFiles(work, "Scontr_*.txt").Single()
        Assert.Equal("SCONTRINO EPSON" & vbCrLf & "TOTALE 5,00" & vbCrLf, File.ReadAllText(receipt))
        Dim md5 = String.Concat(Security.Cryptography.MD5.Create().ComputeHash(File.ReadAllBytes(receipt)).Select(Function(b) b.ToString("X2")))
        Assert.Equal(md5, File.ReadAllText(Path.ChangeExtension(receipt, ".ok")).TrimStart(ChrW(&HFEFF)))
        Assert.Empty(Directory.GetFiles(work, "*.on"))
    End Sub

    <Fact>
    Public Sub Type4_ReceiptPrinterOverTcp_PingAndOneFramePerLine()
        Dim id = AddJob("L1" & centre & vbCrLf & "L2" & centre & vbCrLf & "L3" & centre,
                        New Dictionary(Of String, Object) From {{"PrinterType", 4}, {"PrinterAddressFtp", "127.0.0.1"}})
        Dim j = RunUntilDone(Program(), id)

        Assert.Equal(3, CInt(j("Status")))
        Dim frames = File.ReadAllLines(Path.Combine(RunDir("devices"), "printer.jsonl")).
            Select(Function(l) New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(l)).ToList()
        For Each line In {"L1", "L2"}
            Dim sent = frames.Single(Function(f) CStr(f("command")) = line & centre)
            Dim conn = frames.Where(Function(f) f("conn").Equals(sent("conn"))).ToList()
            Assert.Equal(2, conn.Count)              ' the Ping, then the line
            Assert.True(conn.All(Function(f) CBool(f("ok"))))
        Next
        Assert.DoesNotContain(frames, Function(f) CStr(f("frame")).Contains("L3" & centre))   ' text after the last CRLF
    End Sub

    <Fact>
    Public Sub Type4_PrinterDown_ReportsErrorStatus()
        Dim id = AddJob("L1" & centre & vbCrLf,
                        New Dictionary(Of String, Object) From {{"PrinterType", 4}, {"PrinterAddressFtp", "127.0.0.2"}})
        Dim j = RunUntilDone(Program(), id)

        Assert.Equal(4, CInt(j("Status")))
        Assert.Equal("ERRORE: 201", j("LogMsg"))
    End Sub

    ''' <summary>With a system tray the icon is docked in it, and has to leave it as the program ends.</summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub TrayMenu_InformazioniShowsTheForm_ChiudiEndsTheProgram(withTray As Boolean)
        If withTray Then trayer = Tray()
        ' FormProbe (004's test aid) runs the program in its own process: it sits beside the copy, with the copy's config.
        Dim exePath = Program()
        Dim probe = Path.Combine(home, "FormProbe.exe")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FormProbe.exe"), probe, True)
        File.Copy(exePath & ".config", probe & ".config", True)
        Dim outFile = Path.Combine(home, "forms.txt")
        Environment.SetEnvironmentVariable("PROBE_EXE", exePath)
        Environment.SetEnvironmentVariable("PROBE_OUT", outFile)
        Environment.SetEnvironmentVariable("PROBE_SECONDS", "60")
        Environment.SetEnvironmentVariable("PROBE_CLICK", "ToolStripShouUI@3,ToolStripChiudiApp@6")
        Dim start = DateTime.Now
        Assert.Equal(0, Harness.Run(probe, ""))
        Assert.InRange((DateTime.Now - start).TotalSeconds, 6, 40)     ' ended by "Chiudi LanviRa", not by the probe
        Dim states As New List(Of String)
        For Each shot In File.ReadAllText(outFile).Split({"----" & vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim state = shot.Split(CChar(vbLf))(0)
            If states.Count = 0 OrElse states.Last() <> state Then states.Add(state)
        Next
        Assert.Equal({"frmMain visible=False", "frmMain visible=True"}, states)
    End Sub

End Class
