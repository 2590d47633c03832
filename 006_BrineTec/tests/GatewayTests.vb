''' <summary>
''' The gateway end to end: BrineTec.exe (with its own copy and config) between the reader stand-ins of stubs/Devices and
''' 012 under the web host. A badge read at a reader reaches 012, whose effects land in the database, and 012's queued
''' relay and text commands come back to the reader. Then the start's configuration check, the day's log and the tray menu.
''' </summary>
Public Class GatewayTests

    ''' <summary>A copy of the built program in dir, its config changed by the (old, new) text pairs; returns the copy's path.</summary>
    Private Shared Function Copia(dir As String, ParamArray modifiche() As String) As String
        Directory.CreateDirectory(dir)
        Dim bin = Path.GetDirectoryName(Exe("006_BrineTec", "BrineTec"))
        For Each f In Directory.GetFiles(bin)
            File.Copy(f, Path.Combine(dir, Path.GetFileName(f)), True)
        Next
        Dim config = File.ReadAllText(Path.Combine(bin, "BrineTec.exe.config"))
        For i = 0 To modifiche.Length - 1 Step 2
            config = config.Replace(modifiche(i), modifiche(i + 1))
        Next
        File.WriteAllText(Path.Combine(dir, "BrineTec.exe.config"), config)
        Return Path.Combine(dir, "BrineTec.exe")
    End Function

    ''' <summary>
    ''' FormProbe (004's test aid) set to run the copy at exePath in its own process for at most secondi, clicking clic and
    ''' writing what the forms show to forms.txt beside it: the probe goes beside the copy, with the copy's config.
    ''' </summary>
    Private Shared Function Sonda(exePath As String, secondi As Integer, clic As String) As String
        Dim dir = Path.GetDirectoryName(exePath)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FormProbe.exe"), Path.Combine(dir, "FormProbe.exe"), True)
        File.Copy(exePath & ".config", Path.Combine(dir, "FormProbe.exe.config"), True)
        Environment.SetEnvironmentVariable("PROBE_EXE", exePath)
        Environment.SetEnvironmentVariable("PROBE_OUT", Path.Combine(dir, "forms.txt"))
        Environment.SetEnvironmentVariable("PROBE_SECONDS", secondi.ToString())
        Environment.SetEnvironmentVariable("PROBE_CLICK", clic)
        Return Path.Combine(dir, "FormProbe.exe")
    End Function

    Private Shared Function Avvia(s As Sito, tipo As Integer, lettori As String) As Process
        Dim exePath = Copia(Path.Combine(Path.GetTempPath(), s.Db & "_gw" & tipo),
                            "key=""Tipo_Dispositivo"" value=""1""", "key=""Tipo_Dispositivo"" value=""" & tipo & """",
                            "key=""Lettori_Collegati"" value=""""", "key=""Lettori_Collegati"" value=""" & lettori & """",
                            "http://127.0.0.1:8012/Service1.svc", s.Url)
        Dim psi As New ProcessStartInfo("mono", """" & exePath & """")
        psi.UseShellExecute = False
        psi.WorkingDirectory = Path.GetDirectoryName(exePath)
        Return Process.Start(psi)
    End Function

    Private Shared Function Lettore(porta As Integer, query As String) As String
        Using w As New WebClient()
            Return w.DownloadString("http://127.0.0.1:" & porta & "/" & query)
        End Using
    End Function

    ''' <summary>What the reader stand-in got since it had n entries in the list: reply bodies (SP) or commands (PW1000).</summary>
    Private Shared Function Ricevuti(porta As Integer, lista As String, n As Integer) As String
        Dim st = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(Lettore(porta, "state"))
        Dim voci = CType(st(lista), ArrayList)
        Dim testo As String = ""
        For i = n To voci.Count - 1
            testo &= If(TypeOf voci(i) Is String, CStr(voci(i)), CStr(voci(i)("body"))) & "#"
        Next
        Return testo
    End Function

    Private Shared Function Conta(porta As Integer, lista As String) As Integer
        Return CType(New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(Lettore(porta, "state"))(lista), ArrayList).Count
    End Function

    Private Shared Function Attendi(cond As Func(Of Boolean), secondi As Integer) As Boolean
        For i = 1 To secondi * 4
            If cond() Then Return True
            Thread.Sleep(250)
        Next
        Return cond()
    End Function

    Private Shared Sub Seme(s As Sito, codiceBis As String)
        Dati.Base(s)
        s.Seed("INSERT INTO Dettaglio_Terminali (Indirizzo, Descrizione, Codice_Struttura, Indirizzo_IP, Tipo_Terminale, Uscita, Segnale_Vai, Segnale_Stop) VALUES (3, 'LETTORE PW', 'ST001', '10.212.0.2', 1, 0, -1, -1)")
        Dati.Cliente(s, "CL20001", "AB001", codiceBis)
    End Sub

    <Fact>
    Public Sub Lettore_SP_badge_ingresso_relay_e_testo()
        Using s As New Sito()
            Seme(s, "0000020001")
            Dim gw = Avvia(s, 1, "1")
            Try
                Assert.True(Attendi(Function() Scalar(s.Db, "SELECT Count(*) FROM Stato_Terminali WHERE Indirizzo=1 AND Messaggio Is Null").ToString() = "1", 60), "reader 1 not reported reachable")
                Dim n = Conta(9013, "received")
                ' the gateway listens once start-up is over: a batch push is answered ack=1
                Assert.True(Attendi(Function()
                                        Lettore(9013, "push?kind=batch&id=1")
                                        Thread.Sleep(500)
                                        Return Ricevuti(9013, "received", n).Contains("ack=1")
                                    End Function, 60), "batch not acknowledged")
                Lettore(9013, "push?kind=online&id=1&code=0000020001")
                Assert.True(Attendi(Function() Scalar(s.Db, "SELECT Count(*) FROM Presenze WHERE Codice_Cliente='CL20001'").ToString() = "1", 90), "no presence")
                Assert.True(Attendi(Function() Ricevuti(9013, "received", n).Contains("screen=" & Chr(12) & "OK|ABILITATO"), 90), "text not delivered")
                Assert.Contains("screen=" & Chr(24) & "RAPERTURA DISPOSITIVO" & vbCrLf & "relay=1" & vbCrLf & "beep=1", Ricevuti(9013, "received", n))
                Assert.True(Attendi(Function() Scalar(s.Db, "SELECT Count(*) FROM Stato_Terminali WHERE Indirizzo=1 AND Not Messaggio Is Null AND Inviato=0").ToString() = "0", 10))
            Finally
                If Not gw.HasExited Then gw.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Lettore_SP_porta_occupata_ferma_l_avvio_letture_incomplete_non_fermano_il_gateway()
        Using s As New Sito()
            Seme(s, "0000020001")
            ' the listener's port already taken: the gateway ends instead of running without hearing the readers
            Dim occupata As New TcpListener(IPAddress.Any, 8080)
            occupata.Start()
            Dim gw = Avvia(s, 1, "1")
            Try
                Assert.True(gw.WaitForExit(60000), "gateway running without its listener")
            Finally
                If Not gw.HasExited Then gw.Kill()
                occupata.Stop()
            End Try
            gw = Avvia(s, 1, "1")
            Try
                Dim n = Conta(9013, "received")
                Assert.True(Attendi(Function()
                                        Lettore(9013, "push?kind=batch&id=1")
                                        Thread.Sleep(500)
                                        Return Ricevuti(9013, "received", n).Contains("ack=1")
                                    End Function, 60), "batch not acknowledged")
                ' an online request without the badge field: the gateway still answers the next request
                Lettore(9013, "push?kind=online&query=" & Uri.EscapeDataString("trsn=0,0,0&id=1&"))
                Thread.Sleep(1000)
                n = Conta(9013, "received")
                Lettore(9013, "push?kind=batch&id=1")
                Assert.True(Attendi(Function() Ricevuti(9013, "received", n).Contains("ack=1"), 10), "gateway no longer listening")
                ' an online request with no badge is held; the reader's next one releases it with an empty reply
                Lettore(9013, "push?kind=online&id=1")
                Thread.Sleep(1000)
                n = Conta(9013, "received")
                ' the reader's id as the last parameter, with no "&" after it
                Lettore(9013, "push?kind=online&query=" & Uri.EscapeDataString("trsn=0,0,0,0,0000020001&id=1"))
                Assert.True(Attendi(Function() ("#" & Ricevuti(9013, "received", n)).Contains("##"), 10), "held reply not released")
                Assert.True(Attendi(Function() Scalar(s.Db, "SELECT Count(*) FROM Presenze WHERE Codice_Cliente='CL20001'").ToString() = "1", 90), "no presence")
                Assert.True(Attendi(Function() Ricevuti(9013, "received", n).Contains("screen=" & Chr(12) & "OK|ABILITATO"), 90), "text not delivered")
            Finally
                If Not gw.HasExited Then gw.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Lettore_PW1000_badge_ingresso_relay_e_testo()
        Using s As New Sito()
            ' "FFEEDDCC" read by the reader is byte-reversed to CCDDEEFF, i.e. 3437096703
            Seme(s, "3437096703")
            Dim gw = Avvia(s, 2, "3")
            Try
                Assert.True(Attendi(Function() Scalar(s.Db, "SELECT Count(*) FROM Stato_Terminali WHERE Indirizzo=3 AND Messaggio Is Null").ToString() = "1", 60), "reader 3 not reported reachable")
                ' the gateway's own listener on 10001 is up once start-up is over
                Assert.True(Attendi(Function()
                                        Try
                                            Using c As New Net.Sockets.TcpClient("10.212.0.1", 10001)
                                            End Using
                                            Return True
                                        Catch ex As Net.Sockets.SocketException
                                            Return False
                                        End Try
                                    End Function, 20), "gateway not listening")
                Dim n = Conta(9014, "commands")
                Lettore(9014, "push?code=FFEEDDCC")
                Assert.True(Attendi(Function() Scalar(s.Db, "SELECT Count(*) FROM Presenze WHERE Codice_Cliente='CL20001' AND IndTerminale=3").ToString() = "1", 90), "no presence")
                Assert.True(Attendi(Function() Ricevuti(9014, "commands", n).Contains(Chr(12) & "OK|ABILITATO"), 90), "text not delivered")
                Assert.Equal("relay=1#" & Chr(12) & "OK|ABILITATO#", Ricevuti(9014, "commands", n))
            Finally
                If Not gw.HasExited Then gw.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Configurazione_chiave_mancante_ferma_l_avvio_valore_non_valido_nel_log_del_giorno()
        Dim dir = Path.Combine(Path.GetTempPath(), "brinetec_" & Guid.NewGuid().ToString("N").Substring(0, 8))
        ' ID_Centro missing: start-up stops at a box (nothing answers it here) before the version is shown.
        Dim probe = Sonda(Copia(Path.Combine(dir, "a"), "key=""ID_Centro"" value=""001""", "key=""ID_Centro"" value="""""), 5, "")
        Assert.Equal(0, Harness.Run(probe, "", 60000))
        Dim viste = File.ReadAllText(Path.Combine(dir, "a", "forms.txt"))
        Assert.Contains(" visible=True" & vbLf & ". visible=True back=Control text=OK" & vbLf, viste)
        Assert.Contains("frmMain.LabelVersion visible=False back=Control text=LabelVersion" & vbLf, viste)
        Assert.DoesNotContain("text=Ver. ", viste)
        ' Tipo_Dispositivo not a number: the error goes to the day's log beside the program, which then ends by itself.
        Dim exePath = Copia(Path.Combine(dir, "b"), "key=""Tipo_Dispositivo"" value=""1""", "key=""Tipo_Dispositivo"" value=""SP""")
        Assert.Equal(0, Harness.Run(exePath, "", 60000))
        Dim log = File.ReadAllText(Path.Combine(dir, "b", "BrineTec_" & DateTime.Today.ToString("ddMMyyyy") & ".log"))
        Assert.Matches("^\uFEFF?\d\d/\d\d/\d{4} \d\d:\d\d:\d\d > ERROR:Conversion from string ""SP"" to type 'Integer' is not valid\.", log)
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub Menu_tray_Informazioni_mostra_la_finestra_Chiudi_termina()
        Using s As New Sito()
            Seme(s, "0000020001")
            Dim probe = Sonda(Copia(Path.Combine(Path.GetTempPath(), s.Db & "_tray"), "http://127.0.0.1:8012/Service1.svc", s.Url),
                              170, "ToolStripShouUI@20,ToolStripChiudiApp@85")
            Dim inizio = DateTime.Now
            Assert.Equal(0, Harness.Run(probe, "", 240000))
            ' ended by "Chiudi BrineTec" (clicked at 85 s), not by the probe (at 170 s)
            Assert.InRange((DateTime.Now - inizio).TotalSeconds, 85, 160)
            Dim stati As New List(Of String)
            For Each vista In File.ReadAllText(Path.Combine(Path.GetDirectoryName(probe), "forms.txt")).Split({"----" & vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim stato = vista.Split(CChar(vbLf))(0)
                If stati.Count = 0 OrElse stati.Last() <> stato Then stati.Add(stato)
            Next
            Assert.Equal({"frmMain visible=False", "frmMain visible=True"}, stati)
            ' showing the window sets nothing up again: no second listener on the port (the day's log is named after the
            ' entry assembly, here the probe)
            Assert.DoesNotContain("Prefix already in use", File.ReadAllText(Path.Combine(Path.GetDirectoryName(probe), "FormProbe_" & DateTime.Today.ToString("ddMMyyyy") & ".log")))
        End Using
    End Sub

End Class
