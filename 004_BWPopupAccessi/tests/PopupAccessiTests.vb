' Runs BWPopupAccessi.exe through FormProbe (its own start, its own arguments) against a fresh database, adds check-ins
' while it runs and reads what its forms showed.
Public Class PopupAccessiTests

    ''' <summary>
    ''' Used as the Foto of check-ins so that the program finds a real file and loads a picture into
    ''' ImgFoto.
    ''' </summary>
    Private Shared ReadOnly Foto As String = Path.Combine(Root(), "res", "blank.png")

    ''' <summary>Starts the program with args for the given seconds; returns the run and the file of what the forms showed.</summary>
    Private Shared Function Avvia(args As String, seconds As Integer, Optional click As String = "") As Tuple(Of Task(Of Integer), String)
        ' GetTempFileName already creates the file, so the wait below depends on its content, not
        ' on whether it exists.
        Dim outFile As String = Path.GetTempFileName()
        ' FormProbe reads these four variables to find the program, the output file, its run time
        ' and the clicks. An empty PROBE_CLICK splits into one entry with no "@", so no clicker
        ' starts.
        Environment.SetEnvironmentVariable("PROBE_EXE", Exe("004_BWPopupAccessi", "BWPopupAccessi"))
        Environment.SetEnvironmentVariable("PROBE_OUT", outFile)
        Environment.SetEnvironmentVariable("PROBE_SECONDS", CStr(seconds))
        Environment.SetEnvironmentVariable("PROBE_CLICK", click)
        Dim probe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FormProbe.exe")
        ' The probe ends itself after the given seconds; 30 s more allows for start and exit. For
        ' example, 10 s gives a 40,000 ms limit.
        Dim run As Task(Of Integer) = Task.Run(Function() Harness.Run(probe, args, (seconds + 30) * 1000))
        ' Load sets the version label first and then reads the last ID: wait until it has passed.
        Dim limit As Date = Now.AddSeconds(30)
        ' After 30 s the wait gives up and the test goes on without having seen the label.
        Do Until (File.Exists(outFile) AndAlso File.ReadAllText(outFile).Contains("Ver.")) OrElse Now > limit
            Thread.Sleep(200)
        Loop
        ' Seeing "Ver." only shows that the label is set; the fixed 2 s also covers the ID read
        ' that follows it.
        Thread.Sleep(2000)
        Return Tuple.Create(run, outFile)
    End Function

    Private Shared Function LeggiViste(outFile As String) As String()
        Dim testo As String = File.ReadAllText(outFile)
        File.Delete(outFile)
        ' Watch ends each snapshot with "----" and a line feed. Each element is one view of all
        ' open forms, and RemoveEmptyEntries drops the empty piece after the last separator.
        Return testo.Split(New String() {"----" & vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' terminale fills both columns: for example, 2 gives 'Tornello 2' as Struttura_Ingresso and 2
    ''' as Terminale. Sem1 and Sem3 are always 0, so sem2 alone sets the flag sum, and the
    ''' consultant is always CO1. A foto of Nothing is written as NULL.
    ''' </summary>
    Private Shared Sub Accesso(db As String, codice As String, cognome As String, nome As String, Optional sem2 As Integer = 0,
                               Optional terminale As Integer = 1, Optional foto As String = Nothing)
        Exec(db, "INSERT INTO wTmp_DatiAccessi_SQL (Codice, Cognome, Nome, Foto, DesAbbonamento, Sem1, Sem2, Sem3, Struttura_Ingresso, TestoIrr, Codice_Consulente, Terminale) " &
                 "VALUES ('" & codice & "', '" & cognome & "', '" & nome & "', " & If(foto Is Nothing, "NULL", "'" & foto & "'") &
                 ", 'Open scadenza 31/12/2026', 0, " & sem2 & ", 0, 'Tornello " & terminale & "', 'Certificato scaduto', 'CO1', " & terminale & ")")
    End Sub

    ''' <summary>
    ''' tempo becomes Tempo_Attesa, the seconds the mode 1 popup stays open. CO1 is the consultant
    ''' of the check-ins, and CO2 is the one the filter test puts in client records.
    ''' </summary>
    Private Shared Function NuovoDb(tempo As Integer) As String
        Dim db As String = NewDb("t004")
        Exec(db, "INSERT INTO Impostazioni_Funzionamento (Tempo_Attesa) VALUES (" & tempo & ")")
        Exec(db, "INSERT INTO Anagrafica_Consulenti (Codice_Consulente, Cognome, Nome) VALUES ('CO1', 'Neri', 'Luca')")
        Exec(db, "INSERT INTO Anagrafica_Consulenti (Codice_Consulente, Cognome, Nome) VALUES ('CO2', 'Gialli', 'Anna')")
        Return db
    End Function

    <Fact>
    Public Sub Modo2_AggiornaLaFinestraPerOgniNuovoAccesso()
        Dim db As String = NuovoDb(1)
        ' Inserted before the start, so this check-in comes before the last ID that Load reads and
        ' must never appear (see the last assert).
        Accesso(db, "C0", "Rossi", "Prima")
        Dim r = Avvia("127.0.0.1,14330 " & db & " ------- 2", 10)
        Accesso(db, "C1", "Bianchi", "Mario", foto:=Foto)
        Accesso(db, "C2", "Verdi", "Carla", sem2:=1, terminale:=2)
        Assert.Equal(0, r.Item1.Result)
        Dim viste As String() = LeggiViste(r.Item2)
        ' The first view comes before any new check-in: the client label is empty and the lamp is
        ' hidden.
        Assert.Contains(viste, Function(v) v.Contains("frmAccessi1 visible=True") And v.Contains("ShpSemaforo visible=False") And v.Contains("LblCliente visible=True back=Black text=" & vbLf))
        Assert.Contains(viste, Function(v) v.Contains("LblCliente visible=True back=Black text=Bianchi Mario") And v.Contains("LblIngresso visible=True back=Black text=Tornello 1") And
                                           v.Contains("ShpSemaforo visible=True back=Green") And v.Contains("ImgFoto visible=True back=Black image=True"))
        ' The second check-in has no photo: the first one's stays.
        Assert.Contains(viste, Function(v) v.Contains("text=Verdi Carla") And v.Contains("text=Tornello 2") And v.Contains("ShpSemaforo visible=True back=Red") And v.Contains("image=True"))
        Assert.DoesNotContain(viste, Function(v) v.Contains("Rossi"))
    End Sub

    <Fact>
    Public Sub Modo1_MostraUnPopupPerAccessoPerTempoAttesa()
        Dim db As String = NuovoDb(2)
        ' A 9 s run with Tempo_Attesa at 2 leaves time for the popup to be shown and closed before
        ' the probe ends the process.
        Dim r = Avvia("127.0.0.1,14330 " & db & " ------- 1", 9)
        Accesso(db, "C1", "Bianchi", "Mario", sem2:=1, foto:=Foto)
        Assert.Equal(0, r.Item1.Result)
        Dim viste As String() = LeggiViste(r.Item2)
        Dim popup As String = viste.FirstOrDefault(Function(v) v.Contains("frmAccessi visible=True"))
        Assert.NotNull(popup)
        Assert.Contains("frmAccessi.LblCliente visible=True back=Black text=Bianchi Mario" & vbLf, popup)
        ' The program shows the text split after "Open ". Snapshot drops CR and writes each LF as
        ' the two characters \n.
        Assert.Contains("frmAccessi.LblAbbonamento visible=True back=Black text=Open \nscadenza 31/12/2026" & vbLf, popup)
        Assert.Contains("frmAccessi.LblIngresso visible=True back=Black text=Tornello 1" & vbLf, popup)
        Assert.Contains("frmAccessi.LblTesto visible=True back=Black text=Certificato scaduto" & vbLf, popup)
        Assert.Contains("frmAccessi.LblConsulente visible=True back=Black text=Neri Luca" & vbLf, popup)
        ' sem2 = 1 makes the flag sum nonzero, hence red.
        Assert.Contains("frmAccessi.ShpSemaforo visible=True back=Red", popup)
        Assert.Contains("frmAccessi.ImgFoto visible=True back=Black image=True", popup)
        ' Closed after Tempo_Attesa seconds.
        Assert.DoesNotContain("frmAccessi ", viste.Last())
    End Sub

    <Fact>
    Public Sub Filtri_PersonaleETerminaliDelPC()
        Dim db As String = NuovoDb(1)
        ' C1 belongs to instructor IS001 and C2 to IS002. Terminal ID 5, at address 3, is tied to
        ' PC1, which CLIENTNAME names below.
        Exec(db, "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Codice_Istruttore, Codice_Consulente) VALUES ('C1', 'IS001', 'CO2')")
        Exec(db, "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Codice_Istruttore, Codice_Consulente) VALUES ('C2', 'IS002', 'CO2')")
        Exec(db, "INSERT INTO Dettaglio_Terminali (ID, Indirizzo) VALUES (5, 3)")
        Exec(db, "INSERT INTO Dettaglio_Terminali_PC (Nome_PC, ID_Terminale) VALUES ('PC1', 5)")
        ' This is a process-wide variable, so the Finally clears it for the tests that follow.
        Environment.SetEnvironmentVariable("CLIENTNAME", "PC1")
        Try
            Dim r = Avvia("127.0.0.1,14330 " & db & " IS001 1", 9)
            ' The first check-in is filtered out by instructor and the second by terminal (4 is
            ' not PC1's). Only the third passes both filters.
            Accesso(db, "C2", "Altro", "Istruttore", terminale:=3)
            Accesso(db, "C1", "Altro", "Tornello", terminale:=4)
            Accesso(db, "C1", "Bianchi", "Mario", terminale:=3)
            Assert.Equal(0, r.Item1.Result)
            Dim viste As String() = LeggiViste(r.Item2)
            Assert.DoesNotContain(viste, Function(v) v.Contains("Altro"))
            ' With a staff code the consultant comes from the client record (CO2), not from the check-in (CO1).
            Assert.Contains(viste, Function(v) v.Contains("LblCliente visible=True back=Black text=Bianchi Mario") And v.Contains("LblConsulente visible=True back=Black text=Gialli Anna"))
        Finally
            Environment.SetEnvironmentVariable("CLIENTNAME", Nothing)
        End Try
    End Sub

    ''' <summary>With a system tray the icon is docked in it, and has to leave it as the program ends.</summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub MenuTray_ChiudiTerminaIlProgramma(vassoio As Boolean)
        ' With vassoio set, a system tray runs for the whole test and is killed in the Finally.
        Dim trayer As Process = If(vassoio, Tray(), Nothing)
        Try
            Dim db As String = NuovoDb(1)
            Dim inizio As Date = Now
            ' The menu item is clicked at 4 s, while the probe would only end the process at 60 s,
            ' so a time under 30 s shows that the click ended the program.
            Dim r = Avvia("127.0.0.1,14330 " & db & " ------- 2", 60, "ToolStripMenuItem1@4")
            Assert.Equal(0, r.Item1.Result)
            Assert.True((Now - inizio).TotalSeconds < 30)
        Finally
            If trayer IsNot Nothing Then trayer.Kill()
        End Try
    End Sub

End Class
