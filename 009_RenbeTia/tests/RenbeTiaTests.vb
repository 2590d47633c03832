' Runs RenbeTia.exe (mode 1 through FormProbe, to read its popup; mode 2 as it is, stopped after its first check) against
' a fresh database with appointments due at the first check, about 60 s after the start.
Public Class RenbeTiaTests

    ''' <summary>
    ''' The program writes this log beside its executable, so every run of every test appends to one
    ''' file; the mode-2 tests read it after the run, and the no-settings test skips the lines that
    ''' were there before.
    ''' </summary>
    Private Shared ReadOnly Log As String = Path.Combine(Path.GetDirectoryName(Exe("009_RenbeTia", "RenbeTia")), "RenbeTia.log")

    ''' <summary>
    ''' Waits until the first check (start + 60 s) falls well inside a minute and returns the minute it falls in.
    ''' </summary>
    Private Shared Function MinutoPrimoControllo() As Date
        ' The program's first check comes about 60 s after it starts, and the start comes a little
        ' after this returns, hence 63 s. The loop waits until that moment lands between second 5
        ' and second 50, so a check a few seconds early or late stays in the same minute. Example:
        ' at 10:00:50, now+63 is 10:01:53 (over 50), so it sleeps; at 10:01:02 it is 10:02:05 and
        ' the loop ends.
        Do While (Now.AddSeconds(63).Second < 5) Or (Now.AddSeconds(63).Second > 50)
            Thread.Sleep(1000)
        Loop
        ' The minute is taken again after the wait and cut to whole minutes. With the example
        ' above, 10:02:05 gives 10:02:00, the minute the appointments below are timed from.
        Dim t As Date = Now.AddSeconds(63)
        Return New Date(t.Year, t.Month, t.Day, t.Hour, t.Minute, 0)
    End Function

    ''' <summary>An appointment starting Tempo_Prom (+ ritardo) minutes after the given minute: with no ritardo its reminder is due then.</summary>
    Private Shared Sub Appuntamento(db As String, ruolo As String, codice As String, minuto As Date, prom As Integer, descrizione As String,
                                    cliente As String, Optional attiva As Integer = 1, Optional ritardo As Integer = 0)
        ' The start is minuto + prom + ritardo, while Tempo_Prom stores prom alone. With no
        ' ritardo the reminder falls due at minuto. With ritardo 1 it falls due a minute after the
        ' check, which is why "Un minuto dopo" is not among the expected pushes. Example: minuto
        ' 10:02, prom 15 gives a start of 10:17 and an end (AOre) of 10:47. The date goes into
        ' Data_Appuntamento at midnight and the times onto 1900-01-01. Only the description has
        ' its quotes doubled for the SQL literal.
        Dim inizio As Date = minuto.AddMinutes(prom + ritardo)
        Exec(db, "INSERT INTO Agenda_" & ruolo & " (Codice_" & ruolo & ", Data_Appuntamento, DaOre, AOre, Descrizione, Codice_Cliente, Attiva_Prom, Tempo_Prom) VALUES ('" &
                 codice & "', '" & inizio.ToString("yyyy-MM-ddT00:00:00") & "', '1900-01-01T" & inizio.ToString("HH:mm") & ":00', '1900-01-01T" &
                 inizio.AddMinutes(30).ToString("HH:mm") & ":00', '" & descrizione.Replace("'", "''") & "', '" & cliente & "', " & attiva & ", " & prom & ")")
    End Sub

    ''' <summary>
    ''' Builds the reminder text the program is expected to produce for a row from Appuntamento with
    ''' no ritardo. It joins the description, the start date (dd-MM-yyyy), "dalle" with the start,
    ''' "alle" with start + 30, and the C1 customer that NuovoDb inserts. Example: minuto 10:02 and
    ''' prom 15 give "... dalle 10:17 alle 10:47 utente Bianchi Mario".
    ''' </summary>
    Private Shared Function Testo(minuto As Date, prom As Integer, descrizione As String) As String
        Dim inizio As Date = minuto.AddMinutes(prom)
        Return descrizione & " " & inizio.ToString("dd-MM-yyyy") & " dalle " & inizio.ToString("HH:mm") & " alle " & inizio.AddMinutes(30).ToString("HH:mm") & " utente Bianchi Mario"
    End Function

    ''' <summary>
    ''' Each test gets its own database. Customer C1 is what the "utente Bianchi Mario" ending of
    ''' Testo depends on.
    ''' </summary>
    Private Shared Function NuovoDb() As String
        Dim db As String = NewDb("t009")
        Exec(db, "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome) VALUES ('C1', 'Bianchi', 'Mario')")
        Return db
    End Function

    <Fact>
    Public Sub Modo1_PopupDegliAppuntamentiDelPersonale()
        Dim db As String = NuovoDb()
        Dim minuto As Date = MinutoPrimoControllo()
        ' Only this row matches both the staff code passed on the command line (IS001) and the
        ' Istruttore agenda. The next two rows differ in code and in agenda, respectively.
        Appuntamento(db, "Istruttore", "IS001", minuto, 15, "Lezione di prova", "C1")
        Appuntamento(db, "Istruttore", "IS002", minuto, 15, "Altro istruttore", "C1")
        Appuntamento(db, "Consulente", "IS001", minuto, 15, "Altra agenda", "C1")
        Dim outFile As String = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("PROBE_EXE", Exe("009_RenbeTia", "RenbeTia"))
        Environment.SetEnvironmentVariable("PROBE_OUT", outFile)
        ' 70 s keeps FormProbe watching past the first check, which comes about 60 s after the
        ' start.
        Environment.SetEnvironmentVariable("PROBE_SECONDS", "70")
        ' The arguments are server,port, database, mode 1 and the staff code.
        Assert.Equal(0, Harness.Run(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FormProbe.exe"), "127.0.0.1,14330 " & db & " 1 IS001"))
        Dim viste As String = File.ReadAllText(outFile)
        File.Delete(outFile)
        Assert.Contains("frmMessage visible=True", viste)
        ' The text must directly follow "text=" and end at a newline, so the label's first line is
        ' exactly the IS001 reminder.
        Assert.Contains("frmMessage.lblMessaggio visible=True back=Control text=" & Testo(minuto, 15, "Lezione di prova") & vbLf, viste)
    End Sub

    <Fact>
    Public Sub Modo2_PushDegliAppuntamentiDiTuttoIlPersonale()
        Dim db As String = NuovoDb()
        Dim centro As String = "Centro " & db
        ' Centro_Push holds the database name, and push.json is shared by every run, so the test
        ' below keeps only the pushes carrying this centre.
        Exec(db, "INSERT INTO Impostazioni_Funzionamento (IP_Push, Centro_Push) VALUES ('127.0.0.1:18000', '" & centro & "')")
        Dim minuto As Date = MinutoPrimoControllo()
        ' The apostrophe, ampersand and non-ASCII character check that the message reaches the
        ' push service unaltered.
        Appuntamento(db, "Consulente", "CO001", minuto, 10, "Colloquio d'ingresso & rinnovo (1°)", "C1")
        Appuntamento(db, "Medico", "ME001", minuto, 30, "Visita medica", "C1")
        ' With ritardo 1 it is due a minute late, and with attiva 0 in the next row reminders are
        ' off; neither may be pushed.
        Appuntamento(db, "Estetista", "ET001", minuto, 30, "Un minuto dopo", "C1", ritardo:=1)
        Appuntamento(db, "Fisioterapista", "FI001", minuto, 10, "Promemoria spento", "C1", attiva:=0)
        ' Without an end time or a client: its push carries none of the row read before it (CO001's).
        Appuntamento(db, "Istruttore", "IS001", minuto, 10, "Prova libera", "C1")
        ' The expected IS001 push ends after "dalle HH:mm", with no "alle" part or "utente" part.
        Exec(db, "UPDATE Agenda_Istruttore SET AOre = NULL, Codice_Cliente = NULL")
        ' A tray program: it runs until stopped, so the run is stopped after the first check.
        Assert.Throws(Of TimeoutException)(Sub() Harness.Run(Exe("009_RenbeTia", "RenbeTia"), "127.0.0.1,14330 " & db & " 2", 70000))
        Dim stato = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(File.ReadAllText(Path.Combine(RunDir("services"), "push.json")))
        ' The pushes are read as "UserCode|Msg" and sorted, so the order CO001, IS001, ME001 below
        ' matches no matter which order they were sent in.
        Dim ricevuti = DirectCast(stato("pushes"), ArrayList).Cast(Of Dictionary(Of String, Object)).Where(Function(p) CStr(p("NomeCentro")) = centro).
                       Select(Function(p) p("UserCode") & "|" & p("Msg")).OrderBy(Function(s) s).ToList()
        Assert.Equal({"CO001|" & Testo(minuto, 10, "Colloquio d'ingresso & rinnovo (1°)"),
                      "IS001|Prova libera " & minuto.AddMinutes(10).ToString("dd-MM-yyyy") & " dalle " & minuto.AddMinutes(10).ToString("HH:mm"),
                      "ME001|" & Testo(minuto, 30, "Visita medica")}, ricevuti)
        ' The log records the URL-encoded message, where URLEncode turns each space into %20.
        Assert.Contains("Invio push utente: ME001 - Visita%20medica%20", File.ReadAllText(Log))
    End Sub

    <Fact>
    Public Sub MenuTray_InformazioniMostraChiudiTermina()
        Dim outFile As String = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("PROBE_EXE", Exe("009_RenbeTia", "RenbeTia"))
        Environment.SetEnvironmentVariable("PROBE_OUT", outFile)
        Environment.SetEnvironmentVariable("PROBE_SECONDS", "60")
        ' Clicks the tray item ToolStripShouUI at 3 s and ToolStripChiudiApp at 6 s.
        Environment.SetEnvironmentVariable("PROBE_CLICK", "ToolStripShouUI@3,ToolStripChiudiApp@6")
        Try
            Dim db As String = NuovoDb()
            Dim inizio As Date = Now
            Assert.Equal(0, Harness.Run(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FormProbe.exe"), "127.0.0.1,14330 " & db & " 1 IS001"))
            ' At least 6 s, because the closing click comes at 6 s; under 30, well before
            ' PROBE_SECONDS (60), so the program ended on that click and not because the probe ran
            ' out.
            Assert.InRange((Now - inizio).TotalSeconds, 6, 30)
            ' FormProbe separates its snapshots with "----" lines. The first must show the form
            ' hidden, and a later one visible after the first click.
            Dim viste As String() = File.ReadAllText(outFile).Split(New String() {"----" & vbLf}, StringSplitOptions.None)
            Assert.StartsWith("frmMain visible=False", viste(0))
            Assert.Contains(viste, Function(v) v.StartsWith("frmMain visible=True"))
        Finally
            ' Environment variables are process-wide; clearing this keeps later FormProbe runs in
            ' this test process from clicking.
            Environment.SetEnvironmentVariable("PROBE_CLICK", Nothing)
            File.Delete(outFile)
        End Try
    End Sub

    <Fact>
    Public Sub Modo2_SenzaImpostazioniPushEsceEScriveNelLog()
        ' This database has no Impostazioni_Funzionamento row, so mode 2 has no push settings.
        Dim db As String = NuovoDb()
        Dim prima As Integer = If(File.Exists(Log), File.ReadAllLines(Log).Length, 0)
        ' Mode 2 exits by itself with 0 here, inside 30 s, rather than staying in the tray.
        Assert.Equal(0, Harness.Run(Exe("009_RenbeTia", "RenbeTia"), "127.0.0.1,14330 " & db & " 2", 30000))
        Assert.Contains("Inserire le impostazioni per l'invio delle notifiche push", String.Join(vbLf, File.ReadAllLines(Log).Skip(prima)))
    End Sub

End Class
