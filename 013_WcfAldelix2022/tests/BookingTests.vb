' Groups D-F of the web service through the web host: activity catalogue and calendars, bookings, the waiting list and
' cancellations, make-up lessons, suspensions and the other member services.

Partial Public Class ServiceTests

    ''' <summary>The day every test books: a week from today, inside the 14 days the courses open to the web.</summary>
    Private Shared ReadOnly Giorno As Date = Today.AddDays(7)
    ''' <summary>
    ''' The service takes dates as dd/MM/yyyy text, so every request uses this form, while SQL
    ''' inserts use yyyy-MM-dd.
    ''' </summary>
    Private Shared ReadOnly GiornoTxt As String = Giorno.ToString("dd/MM/yyyy")

    ''' <summary>
    ''' Inserts each settings row only when its table is empty, so repeated calls from many tests
    ''' leave a single row each. The QR test later updates Impostazioni_Funzionamento in place.
    ''' </summary>
    Private Sub Impostazioni()
        If CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Impostazioni_Funzionamento")) = 0 Then
            Exec(S.Db, "INSERT INTO Impostazioni_Funzionamento (APIKey_ServicePay, SecretKey_ServicePay, DB_Unico, Vendite_Singole) VALUES ('', '', 0, 0)")
        End If
        If CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Impostazioni_Palestra")) = 0 Then
            Exec(S.Db, "INSERT INTO Impostazioni_Palestra (Palestra, Email) VALUES ('PALESTRA', 'centro@palestra.test')")
        End If
    End Sub

    ''' <summary>
    ''' Course CS&lt;t&gt; open to web booking, one entry taken from the plan per booking (Mod_Scalo 2), cancellable up to
    ''' 2 hours before, with a weekly 18:00-19:00 slot on the test day in room &lt;room&gt; with instructor IS&lt;t&gt;.
    ''' Returns the slot's ID.
    ''' </summary>
    Private Function Corso(t As String, places As Integer, Optional cols As String = "", Optional vals As String = "") As String
        Impostazioni()
        ' The room code is a random number from 1000 to 1001000. Each call creates its own room,
        ' so the room description SALA <t> ties back to this course.
        Dim cs = "CS" & t, room = CStr(CInt(Rnd() * 1000000) + 1000)
        ' cols and vals are appended straight after the last column and value, so each must start
        ' with ", ". For example, cols ", Perc_Pren_Web" with vals ", 50" adds one column.
        ' Time-of-day fields are datetimes on 1900-01-01. Giorni_Pren_Web 14 keeps Giorno, seven
        ' days ahead, inside the web booking range. UM_Disdetta_Web 1 with Limite_Disdetta_Web 2
        ' gives the 16:00 deadline the tests expect for an 18:00 slot.
        Exec(S.Db, "INSERT INTO Anagrafica_Corsi (Codice_Corso, Descrizione, Attivo, APrenotazione, Web_List, Data_Inizio, Data_Fine, MaxClienti, Mod_Scalo, " &
                   "OraInizio_Pren_Web, OraFine_Pren_Web, StartFascia_Web, Giorni_Pren_Web, Invio_Email_Cliente, Vis_Addetto_Web, UM_Disdetta_Web, Limite_Disdetta_Web" & cols &
                   ") VALUES ('" & cs & "', 'PILATES " & t & "', -1, -1, -1, '2020-01-01', '2099-12-31', " & places & ", 2, '1900-01-01 07:00:00', '1900-01-01 22:00:00', " &
                   "'1900-01-01 00:00:00', 14, -1, -1, 1, 2" & vals & ")")
        ' Weekday with Monday first gives 1-7, so the weekly slot lands on Giorno's weekday and
        ' never on the day before or after. The slot's MaxClienti repeats the course's places.
        Exec(S.Db, "INSERT INTO Orario_Istruttori_Corsi (Codice_Corso, DaData, AData, GiornoSettimana, DaOre, AOre, Web, Web_Vis, MaxClienti) VALUES ('" & cs &
                   "', '2020-01-01', '2099-12-31', " & Weekday(Giorno, FirstDayOfWeek.Monday) & ", '1900-01-01 18:00:00', '1900-01-01 19:00:00', -1, -1, " & places & ")")
        ' The course code is new for each t, so MAX(ID) over its rows is the slot just inserted.
        Dim id = CStr(Scalar(S.Db, "SELECT MAX(ID) FROM Orario_Istruttori_Corsi WHERE Codice_Corso='" & cs & "'"))
        ' The room sits under structure STPAL. It is then tied to the activity
        ' (Attivita_Strutture) and to this slot (Corsi_Strutture), which is where the calendars
        ' read SALA <t>.
        Exec(S.Db, "INSERT INTO Anagrafica_SubStrutture (Cd_SubStruttura, Codice_Struttura, Descrizione) VALUES (" & room & ", 'STPAL', 'SALA " & t & "')")
        Exec(S.Db, "INSERT INTO Attivita_Strutture (Codice, Cd_SubStruttura) VALUES ('" & cs & "', " & room & ")")
        Exec(S.Db, "INSERT INTO Corsi_Strutture (ID_Corso, Cd_SubStruttura) VALUES (" & id & ", " & room & ")")
        ' The instructor is linked twice: to the slot through Corsi_Personale (Tipologia 2), and
        ' to the activity through Attivita_Personale (Tipologia 1).
        Exec(S.Db, "INSERT INTO Anagrafica_Istruttori (Codice_Istruttore, Cognome, Nome, Attivo) VALUES ('IS" & t & "', 'NERI', 'LUCA', -1)")
        Exec(S.Db, "INSERT INTO Corsi_Personale (ID_Corso, Codice, Tipologia) VALUES (" & id & ", 'IS" & t & "', 2)")
        Exec(S.Db, "INSERT INTO Attivita_Personale (Codice, Codice_Personale, Tipologia) VALUES ('" & cs & "', 'IS" & t & "', 1)")
        Return id
    End Function

    ''' <summary>Client &lt;cli&gt; with subscription I&lt;cli&gt; (plan AB&lt;cli&gt;) covering &lt;cs&gt; until 30/06 next year; returns Iscrizioni_Strutture.ID.</summary>
    Private Function Piano(cli As String, cs As String, sedute As Integer, Optional fatte As Integer = 0) As String
        AddClient(cli, "u" & cli, "p" & cli)
        ' The plan ends on 30 June of the year after Giorno, so it always covers Giorno. For
        ' example, Giorno 2026-03-10 gives 2027-06-30.
        Dim fine = New Date(Giorno.Year + 1, 6, 30).ToString("yyyy-MM-dd")
        Exec(S.Db, "INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, Descrizione, Attivo) VALUES ('AB" & cli & "', 'OPEN " & cli & "', -1)")
        ' Gestione_Iscrizioni holds the subscription header. Iscrizioni_Strutture, below, holds
        ' the per-activity row with the Sedute and SeduteFatte counters that bookings consume.
        ' Data_Fine_Orig starts equal to Data_Fine.
        Exec(S.Db, "INSERT INTO Gestione_Iscrizioni (Codice_Iscrizione, Codice_Cliente, Codice_Abbonamento, Data_Inizio, Data_Fine, Descrizione, Fatto) VALUES ('I" & cli & "', '" & cli &
                   "', 'AB" & cli & "', '2020-01-01', '" & fine & "', 'OPEN', 1)")
        Exec(S.Db, "INSERT INTO Iscrizioni_Strutture (Codice_Cliente, Codice_Iscrizione, Codice_Abbonamento, Codice_Struttura, Data_Inizio, Data_Fine, Data_Fine_Orig, Sedute, SeduteFatte, Scaduta, Prog_Riga) " &
                   "VALUES ('" & cli & "', 'I" & cli & "', 'AB" & cli & "', '" & cs & "', '2020-01-01', '" & fine & "', '" & fine & "', " & sedute & ", " & fatte & ", 0, 1)")
        ' The lookup is by client only. Each Piano call adds its own client, so there is one plan
        ' row per client.
        Return CStr(Scalar(S.Db, "SELECT ID FROM Iscrizioni_Strutture WHERE Codice_Cliente='" & cli & "'"))
    End Function

    ''' <summary>RiepilogoPrenotazione / ConfermaPrenotazione of the test day's 18:00 slot.</summary>
    Private Function Pren(op As String, cli As String, cs As String, idOrario As String) As XElement
        ' The times are fixed at 18:00-19:00 to match the slot Corso creates. Empty codiceP,
        ' codiceS and codiceM leave instructor, room and the third code unchosen.
        Return S.Xml(op, "clienteId", cli, "corsoId", cs, "orarioId", idOrario, "data", GiornoTxt, "oraInizio", "18:00", "oraFine", "19:00", "codiceP", "", "codiceS", "", "codiceM", "")
    End Function

    Private Function Prenotazione(cli As String) As DataRow
        ' SingleOrDefault gives Nothing when the client has no booking, which the cancellation
        ' tests assert with Assert.Null; it throws if there are two.
        Return Table(S.Db, "SELECT ID, Enroll, Ingresso_Scalato, ID_Iscrizione FROM Gestione_Prenotazioni_Corsi WHERE Codice_Cliente='" & cli & "'").Rows.Cast(Of DataRow)().SingleOrDefault()
    End Function

    Private Function Fatte(cli As String) As Integer
        Return CInt(Scalar(S.Db, "SELECT SeduteFatte FROM Iscrizioni_Strutture WHERE Codice_Cliente='" & cli & "'"))
    End Function

    <Fact>
    Public Sub Catalogue_lists_the_bookable_course_its_staff_and_web_parameters()
        Dim t = Tag(), cs = "CS" & t
        Corso(t, 5)
        ' SeekStr t narrows the list to this test's course among those other tests leave in the
        ' database.
        Dim corsi = S.Xml("ElencoAttivita", "op", "1", "clienteId", "", "IDGruppo", "", "SeekStr", t, "IDCentro", "")
        Assert.Equal("1", corsi.Element("ESITO").Value)
        Assert.Equal(cs, corsi.Element("CORSO").Element("IDCORSO").Value)
        Assert.Equal(cs, corsi.Element("CORSO").Descendants("ATTIVITA").Single().Value)
        ' op 3 is called with the instructor's code in clienteId and returns the course the
        ' instructor is linked to.
        Dim propri = S.Xml("ElencoAttivita", "op", "3", "clienteId", "IS" & t, "IDGruppo", "", "SeekStr", "", "IDCentro", "")
        Assert.Equal(cs, propri.Element("CORSO").Element("IDCORSO").Value)
        Assert.Contains(S.Xml("Elenco_Gruppi_Web", "op", "1", "Cliente", "", "IDCentro", "").Descendants("CODICE"), Function(c) c.Value = cs)
        Assert.Equal("PILATES " & t, S.Xml("SceltaAttivita", "attivitaId", cs).Element("VOCE").Element("DESCRIZI").Value)
        Dim par = S.Xml("ParamAttivita", "attivitaId", cs)
        Assert.Equal("1", par.Element("ESITO").Value)
        ' ORAINIZIO and ORAFINE come back as HH:mm from OraInizio_Pren_Web and OraFine_Pren_Web,
        ' 07:00 and 22:00. EMAILCLIENTE echoes Invio_Email_Cliente, -1.
        Assert.Equal("07:00", par.Element("ORAINIZIO").Value)
        Assert.Equal("22:00", par.Element("ORAFINE").Value)
        Assert.Equal("-1", par.Element("EMAILCLIENTE").Value)
    End Sub

    <Fact>
    Public Sub Calendars_show_the_slot_with_the_client_entitlement_and_the_public_timetable()
        Dim t = Tag(), cs = "CS" & t
        Dim id = Corso(t, 5)
        ' The plan has 10 entries with 3 used, so 7 remain, which SEDISP reports below.
        Piano("CL" & t, cs, 10, 3)
        AddClient("CX" & t, "ux" & t, "p")
        ' The range is the day before Giorno to Giorno: two ORARIO days. Only Giorno's weekday has
        ' a slot, so it alone gets FLAG 1.
        Dim giorni = S.Xml("Caricamento_Giorni", "Cliente", "CL" & t, "Attivita", cs, "Data1", Giorno.AddDays(-1).ToString("dd/MM/yyyy"), "Data2", GiornoTxt, "codiceS", "", "codiceP", "")
        Assert.Equal("1", giorni.Elements("ORARIO").Single(Function(o) o.Element("DATA").Value = GiornoTxt).Element("FLAG").Value)
        Assert.Equal("0", giorni.Elements("ORARIO").First().Element("FLAG").Value)
        Assert.Equal("1", giorni.Element("ATTPREN").Value)
        Assert.Equal("7", giorni.Element("SEDISP").Value)
        ' Single() on ATTIVITA picks this test's course out of all the slots of that day from
        ' 08:00 on.
        Dim nextSlot = Function(cli As String) S.Xml("Caricamento_Calendario_Next", "op", "1", "Cliente", cli, "DataRif", GiornoTxt, "OraRif", "08:00", "IDGruppo", "0", "IDCentro", "0").
                           Elements("ORARIO").Single(Function(o) o.Element("ATTIVITA").Value = cs)
        Dim mio = nextSlot("CL" & t)
        Assert.Equal(id, mio.Element("CODLEZIONE").Value)
        Assert.Equal("18:00-19:00", mio.Element("ORARIO").Value)
        Assert.Equal("1", mio.Element("ATTPREN").Value)
        Assert.Equal("SALA " & t, mio.Element("DESCODICE").Value)
        ' CX has no plan for the course and gets ATTPREN 2, where CL with entries left gets 1.
        Assert.Equal("2", nextSlot("CX" & t).Element("ATTPREN").Value)
        Dim live = S.Xml("Caricamento_Calendario_Live", "Data1", GiornoTxt, "Data2", GiornoTxt, "IDCentro", "")
        Assert.Equal("1", live.Element("ESITO").Value)
        Dim lezione = live.Descendants("LEZIONE").Single(Function(l) l.Element("CODATTIVITA").Value = cs)
        Assert.Equal("SALA " & t, lezione.Element("STRUTTURA").Value)
        ' ADDETTO is surname then name, from Cognome NERI and Nome LUCA.
        Assert.Equal("NERI LUCA", lezione.Element("ADDETTO").Value)
        Assert.Contains(S.Xml("Caricamento_Calendario_Live_Filtri", "op", "2", "IDCentro", "").Descendants("CODATTIVITA"), Function(c) c.Value = cs)
    End Sub

    <Fact>
    Public Sub Day_list_opens_a_room_with_no_start_hour_and_answers_an_empty_activity()
        Dim t = Tag()
        Impostazioni()
        AddClient("CL" & t, "u" & t, "p" & t)
        ' A room (Anagrafica_Strutture) rather than a course: it has a 60-minute standard
        ' duration, a 21:00 booking end, and no start hour given.
        Exec(S.Db, "INSERT INTO Anagrafica_Strutture (Codice_Struttura, Descrizione, Attivo, APrenotazione, Web_List, Durata_Std, OraFine_Pren, Giorni_Pren_Web) " &
                   "VALUES ('ST" & t & "', 'SALA PESI', -1, -1, -1, 60, '1900-01-01 21:00:00', 14)")
        ' The span is Giorno and the six days after it. Giorno must come back open (FLAG 1) even
        ' though no start hour is set.
        Dim giorni = S.Xml("Caricamento_Giorni", "Cliente", "CL" & t, "Attivita", "ST" & t, "Data1", GiornoTxt, "Data2", Giorno.AddDays(6).ToString("dd/MM/yyyy"), "codiceS", "", "codiceP", "")
        Assert.Equal("1", giorni.Elements("ORARIO").Single(Function(o) o.Element("DATA").Value = GiornoTxt).Element("FLAG").Value)
        ' An empty Attivita still answers ESITO 1 instead of an error.
        Dim vuota = S.Xml("Caricamento_Giorni", "Cliente", "CL" & t, "Attivita", "", "Data1", GiornoTxt, "Data2", GiornoTxt, "codiceS", "", "codiceP", "")
        Assert.Equal("1", vuota.Element("ESITO").Value)
    End Sub

    <Fact>
    Public Sub Web_quota_offers_no_place_in_a_slot_filled_at_the_desk()
        Dim t = Tag(), cs = "CS" & t, cli = "CL" & t
        ' There are 2 places, with Perc_Pren_Web 50 appended to the course.
        Dim id = Corso(t, 2, ", Perc_Pren_Web", ", 50")
        Piano(cli, cs, 10)
        ' Two desk bookings (Web_Pren 0) on Giorno take both places before the web client asks.
        For Each other In {"CA" & t, "CB" & t}
            Exec(S.Db, "INSERT INTO Gestione_Prenotazioni_Corsi (Codice_Cliente, Codice_Corso, ID_Corso, Data_Prenotazione, Enroll, Web_Pren) VALUES ('" & other & "', '" & cs & "', " & id & ", '" & Giorno.ToString("yyyy-MM-dd") & "', -1, 0)")
        Next
        Dim riep = Pren("RiepilogoPrenotazione", cli, cs, id)
        Assert.Equal("1", riep.Element("ESITO").Value)
        ' No place is free (DISP 0), and the waiting list is offered (ATTESA 1).
        Assert.Equal("0", riep.Element("DISP").Value)
        Assert.Equal("1", riep.Element("ATTESA").Value)
    End Sub

    <Fact>
    Public Sub Booking_a_slot_takes_an_entry_of_the_plan_and_is_listed_with_its_cancel_deadline()
        Dim t = Tag(), cs = "CS" & t, cli = "CL" & t
        Dim id = Corso(t, 5)
        Dim idIscr = Piano(cli, cs, 10)
        Dim riep = Pren("RiepilogoPrenotazione", cli, cs, id)
        Assert.Equal("1", riep.Element("ESITO").Value)
        ' With no bookings, all 5 places are free. IMPORTO 0,00 because the entry comes from the
        ' plan rather than being paid.
        Assert.Equal("5", riep.Element("DISP").Value)
        Assert.Equal("0", riep.Element("ATTESA").Value)
        Assert.Equal("0,00", riep.Element("IMPORTO").Value)
        Dim conf = Pren("ConfermaPrenotazione", cli, cs, id)
        Assert.Equal("1", conf.Element("ESITO").Value)
        ' The expected address is the client code lower-cased at cliente.test.
        Assert.Equal(cli.ToLower() & "@cliente.test", conf.Element("EMAILCLIENTE").Value)
        Dim row = Prenotazione(cli)
        Assert.NotEqual(0, CInt(row("Enroll")))
        Assert.Equal(idIscr, CStr(row("ID_Iscrizione")))
        ' One booking takes one entry (Mod_Scalo 2): SeduteFatte goes from 0 to 1. It also writes
        ' one Log_Operatore row with Op 9.
        Assert.Equal(1, Fatte(cli))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Log_Operatore WHERE Op=9 AND Codice_Cliente='" & cli & "'")))
        Dim lista = S.Xml("PrenotazioniCliente", "clienteId", cli)
        Assert.Equal("1", lista.Element("ESITO").Value)
        Dim att = lista.Descendants("ATTIVITA").Single()
        Assert.Equal(CStr(row("ID")), att.Element("IDPREN").Value)
        Assert.Equal("1", att.Element("FLAGCANC").Value)
        ' The deadline is 2 hours before the 18:00 start: 16:00 on Giorno. FLAGCANC 1 shows the
        ' booking can still be cancelled.
        Assert.Equal("16:00 del " & GiornoTxt, att.Element("ORADISD").Value)
        ' A second summary for the same client and slot is refused (ESITO 0), since the client is
        ' already booked.
        Assert.Equal("0", Pren("RiepilogoPrenotazione", cli, cs, id).Element("ESITO").Value)
    End Sub

    <Fact>
    Public Sub Full_slot_puts_the_next_client_on_the_waiting_list_and_a_cancellation_promotes_him()
        Dim t = Tag(), cs = "CS" & t
        ' One place only, so CA fills the slot and CB can only wait.
        Dim id = Corso(t, 1)
        Piano("CA" & t, cs, 10)
        Piano("CB" & t, cs, 10)
        Assert.Equal("1", Pren("ConfermaPrenotazione", "CA" & t, cs, id).Element("ESITO").Value)
        Dim riep = Pren("RiepilogoPrenotazione", "CB" & t, cs, id)
        Assert.Equal("0", riep.Element("DISP").Value)
        Assert.Equal("1", riep.Element("ATTESA").Value)
        ' CB's confirmation succeeds, but as a waiting-list row: Enroll 0 and no entry taken.
        Assert.Equal("1", Pren("ConfermaPrenotazione", "CB" & t, cs, id).Element("ESITO").Value)
        Assert.Equal(0, CInt(Prenotazione("CB" & t)("Enroll")))
        Assert.Equal(0, Fatte("CB" & t))
        ' op 2 cancels CA's booking by its ID. The reply names the promoted client in CODLISTA and
        ' EMAILLISTA, with LISTA 1.
        Dim canc = S.Xml("CancellaPrenotazione", "Clienteid", "CA" & t, "op", "2", "Prenid", CStr(Prenotazione("CA" & t)("ID")), "Orarioid", id)
        Assert.Equal("1", canc.Element("ESITO").Value)
        Assert.Equal("ca" & t.ToLower() & "@cliente.test", canc.Element("EMAILCLIENTE").Value)
        Assert.Equal("1", canc.Element("LISTA").Value)
        Assert.Equal("CB" & t, canc.Element("CODLISTA").Value)
        Assert.Equal("cb" & t.ToLower() & "@cliente.test", canc.Element("EMAILLISTA").Value)
        ' CA's row is deleted and its entry given back (SeduteFatte 1 to 0). CB becomes enrolled,
        ' takes an entry, and gets a Clienti_WebCom message containing "confermata".
        Assert.Null(Prenotazione("CA" & t))
        Assert.Equal(0, Fatte("CA" & t))
        Assert.NotEqual(0, CInt(Prenotazione("CB" & t)("Enroll")))
        Assert.Equal(1, Fatte("CB" & t))
        Assert.Contains("confermata", CStr(Scalar(S.Db, "SELECT Testo_WebCom FROM Clienti_WebCom WHERE Codice_Cliente='CB" & t & "'")))
    End Sub

    <Fact>
    Public Sub Waiting_list_client_paying_each_lesson_is_promoted_at_the_course_price()
        Dim t = Tag(), cs = "CS" & t
        ' The course charges 12.5 per lesson (Costo_Corso), with Pren_ADebito_Web -1. CB has no
        ' plan, so promotion cannot take an entry.
        Dim id = Corso(t, 1, ", Costo_Corso, Pren_ADebito_Web", ", 12.5, -1")
        Piano("CA" & t, cs, 10)
        AddClient("CB" & t, "ub" & t, "p")
        Assert.Equal("1", Pren("ConfermaPrenotazione", "CA" & t, cs, id).Element("ESITO").Value)
        Assert.Equal("1", Pren("ConfermaPrenotazione", "CB" & t, cs, id).Element("ESITO").Value)
        Assert.Equal(0, CInt(Prenotazione("CB" & t)("Enroll")))
        Dim canc = S.Xml("CancellaPrenotazione", "Clienteid", "CA" & t, "op", "2", "Prenid", CStr(Prenotazione("CA" & t)("ID")), "Orarioid", id)
        Assert.Equal("CB" & t, canc.Element("CODLISTA").Value)
        Dim row = Table(S.Db, "SELECT Enroll, Costo_Prenotazione FROM Gestione_Prenotazioni_Corsi WHERE Codice_Cliente='CB" & t & "'").Rows(0)
        Assert.NotEqual(0, CInt(row("Enroll")))
        ' The promoted booking carries the course price as Costo_Prenotazione instead of using a
        ' plan entry.
        Assert.Equal(12.5, Num(row("Costo_Prenotazione")))
    End Sub

    <Fact>
    Public Sub Cancelling_gives_back_the_last_entry_and_reopens_the_plan_but_not_inside_the_cancel_window()
        Dim t = Tag(), cs = "CS" & t, cli = "CL" & t
        Dim id = Corso(t, 5)
        ' A one-entry plan closed by the booking that used its entry (as a waiting-list confirmation leaves it).
        Dim idIscr = Piano(cli, cs, 1, 1)
        ' Scaduta -1 with Data_Scadenza today marks the plan as closed today.
        Exec(S.Db, "UPDATE Iscrizioni_Strutture SET Scaduta=-1, Data_Scadenza='" & Today.ToString("yyyy-MM-dd") & "' WHERE ID=" & idIscr)
        ' The existing booking is enrolled (Enroll 1), has taken its entry (Ingresso_Scalato 1),
        ' and is linked to the plan by ID_Iscrizione.
        Exec(S.Db, "INSERT INTO Gestione_Prenotazioni_Corsi (Codice_Cliente, Codice_Corso, ID_Corso, Data_Prenotazione, Enroll, Ingresso_Scalato, ID_Iscrizione, Codice_Iscrizione, Codice_Abbonamento, Web_Pren) " &
                   "VALUES ('" & cli & "', '" & cs & "', " & id & ", '" & Giorno.ToString("yyyy-MM-dd") & "', 1, 1, " & idIscr & ", 'I" & cli & "', 'AB" & cli & "', 1)")
        ' The lambda reads the booking ID at each call, so the second attempt uses the row that
        ' survived the first.
        Dim canc = Function() S.Xml("CancellaPrenotazione", "Clienteid", cli, "op", "2", "Prenid", CStr(Prenotazione(cli)("ID")), "Orarioid", id)
        ' 8 × 24 = 192 hours is 8 days, and Giorno is only 7 days away, so the deadline has
        ' already passed.
        Exec(S.Db, "UPDATE Anagrafica_Corsi SET Limite_Disdetta_Web=" & (8 * 24) & " WHERE Codice_Corso='" & cs & "'")
        Dim tardi = canc()
        ' The late cancellation is refused with a "non è più" message, and the booking stays.
        Assert.Equal("0", tardi.Element("ESITO").Value)
        Assert.Contains("non è più", tardi.Element("ERRMSG").Value)
        Assert.NotNull(Prenotazione(cli))
        ' Back to 2 hours, the cancellation goes through. The entry is returned (1 to 0) and
        ' Scaduta is reset to 0, reopening the plan.
        Exec(S.Db, "UPDATE Anagrafica_Corsi SET Limite_Disdetta_Web=2 WHERE Codice_Corso='" & cs & "'")
        Assert.Equal("1", canc().Element("ESITO").Value)
        Assert.Null(Prenotazione(cli))
        Assert.Equal(0, Fatte(cli))
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT Scaduta FROM Iscrizioni_Strutture WHERE Codice_Cliente='" & cli & "'")))
    End Sub

    <Fact>
    Public Sub Cancel_deadline_holds_with_a_cancel_window_without_end_and_for_a_booking_not_yet_paid()
        Dim t = Tag(), cs = "CS" & t, cli = "CL" & t
        ' Fascia_Web -1 with OraInizio_Can_Web 07:00 sets a cancel window opening at 07:00, with
        ' no end column given.
        Dim id = Corso(t, 5, ", Fascia_Web, OraInizio_Can_Web", ", -1, '1900-01-01 07:00:00'")
        Piano(cli, cs, 10)
        Assert.Equal("1", Pren("ConfermaPrenotazione", cli, cs, id).Element("ESITO").Value)
        ' The cancel window opens at 07:00 and has no end: the 2-hour deadline stands.
        Dim lista = S.Xml("PrenotazioniCliente", "clienteId", cli)
        Assert.Equal("1", lista.Element("ESITO").Value)
        Assert.Equal("16:00 del " & GiornoTxt, lista.Descendants("ATTIVITA").Single().Element("ORADISD").Value)
        ' Its single entry still unpaid in the cart does not lift the deadline.
        Dim idPren = CStr(Prenotazione(cli)("ID"))
        ' Gestione_Aggiunte is used as a cart line tied to the booking by Singola_Corsi: 1 entry,
        ' cost 10, Fatto 0, Web_Pren 1.
        Exec(S.Db, "INSERT INTO Gestione_Aggiunte (Codice_Cliente, Codice_Struttura, Tipologia, Singola_Corsi, Sedute, Costo_Aggiunta, Fatto, Web_Pren) VALUES ('" & cli & "', '" & cs & "', 2, " & idPren & ", 1, 10, 0, 1)")
        ' 192 hours again puts the deadline before today.
        Exec(S.Db, "UPDATE Anagrafica_Corsi SET Limite_Disdetta_Web=" & (8 * 24) & " WHERE Codice_Corso='" & cs & "'")
        Dim tardi = S.Xml("CancellaPrenotazione", "Clienteid", cli, "op", "2", "Prenid", idPren, "Orarioid", id)
        Assert.Equal("0", tardi.Element("ESITO").Value)
        Assert.Contains("non è più", tardi.Element("ERRMSG").Value)
        Assert.NotNull(Prenotazione(cli))
    End Sub

    <Fact>
    Public Sub Booking_refused_for_a_full_slot_releases_the_booking_lock()
        Dim t = Tag(), cs = "CS" & t
        ' NoLista_Web -1 with one place: once CA is booked, CB gets no waiting list and is
        ' refused.
        Dim id = Corso(t, 1, ", NoLista_Web", ", -1")
        Piano("CA" & t, cs, 10)
        Piano("CB" & t, cs, 10)
        ' Counts booking-lock rows (Cd_Semaforo 101) in Semafori.
        Dim locks = Function() CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Semafori WHERE Cd_Semaforo=101"))
        Assert.Equal("1", Pren("ConfermaPrenotazione", "CA" & t, cs, id).Element("ESITO").Value)
        Dim before = locks()
        Dim pieno = Pren("ConfermaPrenotazione", "CB" & t, cs, id)
        Assert.Equal("0", pieno.Element("ESITO").Value)
        Assert.Contains("posti disponibili", pieno.Element("ERRMSG").Value)
        ' The count after the refused booking equals the count before it, so the refusal leaves no
        ' lock row behind.
        Assert.Equal(before, locks())
    End Sub

    <Fact>
    Public Sub Free_time_booking_reserves_the_room_and_the_instructor_and_takes_an_entry()
        Dim t = Tag(), cs = "CS" & t, cli = "CL" & t
        Corso(t, 5)
        Dim idIscr = Piano(cli, cs, 10)
        Dim room = CStr(Scalar(S.Db, "SELECT Cd_SubStruttura FROM Attivita_Strutture WHERE Codice='" & cs & "'"))
        ' orarioId is empty and 10:00-11:00 is outside the course slot. This is a booking at a
        ' free time, on an explicit room (codiceS) and instructor (codiceP).
        Dim r = S.Xml("ConfermaPrenotazione", "clienteId", cli, "corsoId", cs, "orarioId", "", "data", GiornoTxt, "oraInizio", "10:00", "oraFine", "11:00",
                      "codiceP", "IS" & t, "codiceS", room, "codiceM", "")
        Assert.Equal("1", r.Element("ESITO").Value)
        ' The booking is written as a Gestione_Prenotazioni row on the room at 10:00, with a
        ' Booking_Clienti row tying client and plan to it. There is also one Agenda_Struttura row
        ' for the room and one Agenda_Istruttore row for the instructor.
        Dim pivot = Table(S.Db, "SELECT ID, Cd_SubStruttura, DaOre FROM Gestione_Prenotazioni WHERE Codice2='" & cs & "'").Rows.Cast(Of DataRow)().Single()
        Assert.Equal(room, CStr(pivot("Cd_SubStruttura")))
        Assert.Equal("10:00", CDate(pivot("DaOre")).ToString("HH:mm"))
        Dim booking = Table(S.Db, "SELECT Codice_Cliente, ID_Iscrizione FROM Booking_Clienti WHERE ID_PivotPrenotazione=" & CStr(pivot("ID"))).Rows.Cast(Of DataRow)().Single()
        Assert.Equal(cli, CStr(booking("Codice_Cliente")))
        Assert.Equal(idIscr, CStr(booking("ID_Iscrizione")))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Agenda_Struttura WHERE Codice2='" & cs & "' AND Cd_SubStruttura=" & room)))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Agenda_Istruttore WHERE Codice2='" & cs & "' AND Codice_Istruttore='IS" & t & "'")))
        Assert.Equal(1, Fatte(cli))
    End Sub

    <Fact>
    Public Sub Booking_needs_a_plan_with_entries_left_when_the_course_is_not_sold_on_the_web()
        Dim t = Tag(), cs = "CS" & t
        Dim id = Corso(t, 5)
        AddClient("CX" & t, "ux" & t, "p")
        ' CX has no plan for the course, so the summary is refused with "non è abilitato".
        Dim senza = Pren("RiepilogoPrenotazione", "CX" & t, cs, id)
        Assert.Equal("0", senza.Element("ESITO").Value)
        Assert.Contains("non è abilitato", senza.Element("ERRMSG").Value)
        ' All 10 of 10 entries are used, so the confirmation fails and no booking row is written.
        Piano("CL" & t, cs, 10, 10)
        Dim finito = Pren("ConfermaPrenotazione", "CL" & t, cs, id)
        Assert.Equal("0", finito.Element("ESITO").Value)
        Assert.Null(Prenotazione("CL" & t))
    End Sub

    <Fact>
    Public Sub Staff_confirms_a_waiting_list_client_only_where_the_course_lets_the_slot_overflow()
        Dim t = Tag(), cs = "CS" & t
        Dim id = Corso(t, 1)
        Piano("CA" & t, cs, 10)
        Piano("CB" & t, cs, 10)
        Pren("ConfermaPrenotazione", "CA" & t, cs, id)
        Pren("ConfermaPrenotazione", "CB" & t, cs, id)
        ' Depending on op, the call lists, checks or confirms a waiting client on the 18:00 slot,
        ' scoped by Attivita, IDOrario and the times.
        Dim lista = Function(op As String, cli As String) S.Xml("Clienti_Attivita_Lista", "op", op, "Cliente", cli, "DataRif", GiornoTxt, "Attivita", cs, "TipoAttivita", "1",
                                                               "IDOrario", id, "DaOre", "18:00", "AOre", "19:00")
        ' op 1 with the instructor's code lists CB as the client waiting on the slot.
        Assert.Equal("CB" & t, lista("1", "IS" & t).Element("CLIENTE").Element("CODICE").Value)
        ' While the course does not allow it, op 3 refuses to confirm CB over the single place
        ' ("superare la disponibilità"), and CB stays unenrolled.
        Dim pieno = lista("3", "CB" & t)
        Assert.Equal("0", pieno.Element("ESITO").Value)
        Assert.Contains("superare la disponibilità", pieno.Element("ERRMSG").Value)
        Assert.Equal(0, CInt(Prenotazione("CB" & t)("Enroll")))
        ' Verifica_Capienza_Web -1 is set on the course. After it, op 2 reports LISTA 1 and
        ' IMPORTO 0,00 without enrolling, and op 3 then enrols CB and takes one entry.
        Exec(S.Db, "UPDATE Anagrafica_Corsi SET Verifica_Capienza_Web=-1 WHERE Codice_Corso='" & cs & "'")
        Dim verifica = lista("2", "CB" & t)
        Assert.Equal("1", verifica.Element("LISTA").Value)
        Assert.Equal("0,00", verifica.Element("IMPORTO").Value)
        Assert.Equal(0, CInt(Prenotazione("CB" & t)("Enroll")))
        Assert.Equal("1", lista("3", "CB" & t).Element("ESITO").Value)
        Assert.NotEqual(0, CInt(Prenotazione("CB" & t)("Enroll")))
        Assert.Equal(1, Fatte("CB" & t))
        ' Once CB is confirmed, the instructor's waiting list is empty.
        Assert.Empty(lista("1", "IS" & t).Elements("CLIENTE"))
    End Sub

    <Fact>
    Public Sub Make_up_lesson_on_another_course_is_booked_listed_for_its_client_and_cancelled_with_its_add_on()
        Dim t = Tag(), cli = "CL" & t
        Corso(t, 5)
        ' A second Tag gives a second course, which is the one the make-up is taken on.
        Dim t2 = Tag(), cs2 = "CS" & t2
        Dim id2 = Corso(t2, 5)
        Dim idIscr = Piano(cli, "CS" & t, 10)
        ' The make-up uses the plan of the first course. ID_Aggiunta is "0" for op 1 (insert) and
        ' empty for op 2 (delete).
        Dim rec = Function(op As String) S.Xml("Ins_Canc_Recupero", "op", op, "Cliente", cli, "Attivita", cs2, "Datarif", GiornoTxt, "IDOrario", id2, "ID_Iscrizione", idIscr,
                                              "ID_Aggiunta", If(op = "1", "0", ""), "Data1", GiornoTxt, "Data2", GiornoTxt)
        Assert.Equal("1", rec("1").Element("ESITO").Value)
        ' The make-up row points through ID_Aggiunta2 to an add-on on the second course, bought
        ' today.
        Dim idAgg = CInt(Scalar(S.Db, "SELECT ID_Aggiunta2 FROM Clienti_Recuperi_Corsi WHERE Codice_Cliente='" & cli & "'"))
        Dim agg = Table(S.Db, "SELECT Codice_Struttura, Data_Acquisto FROM Gestione_Aggiunte WHERE ID=" & idAgg).Rows(0)
        Assert.Equal(cs2, CStr(agg("Codice_Struttura")))
        Assert.Equal(Today, CDate(agg("Data_Acquisto")))
        Dim log = Table(S.Db, "SELECT Descrizi, Data_Log FROM Log_Operatore WHERE Op=56 AND Codice_Cliente='" & cli & "'").Rows(0)
        ' The Op 56 log text joins the course description, the day and the 18:00 start.
        Assert.Equal("Recupero su PILATES " & t2 & " del " & GiornoTxt & " alle 18:00", CStr(log("Descrizi")))
        Assert.Equal(Today, CDate(log("Data_Log")))
        ' Another client's make-up stays out of this client's list.
        Exec(S.Db, "INSERT INTO Clienti_Recuperi_Corsi (Codice_Corso, ID_Corso, Codice_Cliente, Data_Inizio, Data_Fine) VALUES ('" & cs2 & "', " & id2 & ", 'CX" & t & "', '" &
                   Giorno.ToString("yyyy-MM-dd") & "', '" & Giorno.ToString("yyyy-MM-dd") & "')")
        Dim elenco = S.Xml("Elenco_Attivita_Rec", "Cliente", cli, "ID_Iscrizione", idIscr, "ID_Aggiunta", "0")
        Assert.Equal("PILATES " & t2, elenco.Elements("RECUPERO").Single().Element("DESATTIVITA").Value)
        ' op 2 deletes the make-up row and its add-on, and logs one Op 57 row.
        Assert.Equal("1", rec("2").Element("ESITO").Value)
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Clienti_Recuperi_Corsi WHERE Codice_Cliente='" & cli & "'")))
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Gestione_Aggiunte WHERE ID=" & idAgg)))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Log_Operatore WHERE Op=57 AND Codice_Cliente='" & cli & "'")))
    End Sub

    <Fact>
    Public Sub Make_up_on_another_course_after_the_plan_end_keeps_to_the_make_up_days_of_the_plan_course()
        Dim t = Tag(), cli = "CL" & t
        Corso(t, 5)
        Dim t2 = Tag(), cs2 = "CS" & t2
        Dim id2 = Corso(t2, 5)
        Dim idIscr = Piano(cli, "CS" & t, 10)
        ' The plan ended three days before the make-up; its course allows make-ups up to 30 days after the end.
        Exec(S.Db, "UPDATE Iscrizioni_Strutture SET Data_Fine='" & Giorno.AddDays(-3).ToString("yyyy-MM-dd") & "' WHERE ID=" & idIscr)
        Exec(S.Db, "INSERT INTO Abbonamenti_Strutture (Codice_Abbonamento, Codice_Struttura, Limite_Rec, Max_Rec) VALUES ('AB" & cli & "', 'CS" & t & "', 30, 5)")
        Dim rec = Function(dr As String) S.Xml("Ins_Canc_Recupero", "op", "1", "Cliente", cli, "Attivita", cs2, "Datarif", dr, "IDOrario", id2, "ID_Iscrizione", idIscr,
                                                   "ID_Aggiunta", "0", "Data1", dr, "Data2", dr)
        ' Giorno+28 is 31 days after the end, past the 30-day limit: "superato la data limite".
        Assert.Contains("superato la data limite", rec(Giorno.AddDays(28).ToString("dd/MM/yyyy")).Element("ERRMSG").Value)
        ' Giorno is 3 days after the end, inside the limit. The refused attempt wrote nothing, so
        ' one make-up row results.
        Assert.Equal("1", rec(GiornoTxt).Element("ESITO").Value)
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Clienti_Recuperi_Corsi WHERE Codice_Cliente='" & cli & "'")))
    End Sub

    <Fact>
    Public Sub Suspension_moves_the_plan_end_drops_its_bookings_and_is_limited_and_undone()
        Dim t = Tag(), cs = "CS" & t, cli = "CL" & t
        Dim id = Corso(t, 5)
        Piano(cli, cs, 10)
        Pren("ConfermaPrenotazione", cli, cs, id)
        ' Max_Num_Sosp 1 allows one suspension on this plan.
        Exec(S.Db, "UPDATE Anagrafica_Abbonamenti SET Max_Num_Sosp=1 WHERE Codice_Abbonamento='AB" & cli & "'")
        Dim fine = New Date(Giorno.Year + 1, 6, 30)
        Dim sosp = Function(op As String, da As Date, id0 As String) S.Xml("Inserisci_Sospensione_Attiva", "op", op, "Cliente", cli, "DataRif", da.ToString("dd/MM/yyyy"), "NDay", "10",
                                                                            "DesSosp", "VACANZA", "Iscrizione", "I" & cli, "ID_Aggiunta", "0", "ID_Pacchetto", "0", "ID", id0)
        Dim fineOra = Function() CDate(Scalar(S.Db, "SELECT Data_Fine FROM Iscrizioni_Strutture WHERE Codice_Cliente='" & cli & "'"))
        ' A 10-day suspension from Giorno-1 pushes Data_Fine 10 days later in both
        ' Iscrizioni_Strutture and Gestione_Iscrizioni. The booking on Giorno, inside the
        ' suspension, is deleted.
        Assert.Equal("1", sosp("3", Giorno.AddDays(-1), "0").Element("ESITO").Value)
        Assert.Equal(fine.AddDays(10), fineOra())
        Assert.Equal(fine.AddDays(10), CDate(Scalar(S.Db, "SELECT Data_Fine FROM Gestione_Iscrizioni WHERE Codice_Iscrizione='I" & cli & "'")))
        Assert.Null(Prenotazione(cli))
        ' A suspension starting on Giorno overlaps the first and is refused as "già inserito".
        Assert.Contains("già inserito", sosp("3", Giorno, "0").Element("ERRMSG").Value)
        ' Giorno+30 does not overlap, but would be a second suspension over the limit of 1:
        ' "superato il numero".
        Assert.Contains("superato il numero", sosp("3", Giorno.AddDays(30), "0").Element("ERRMSG").Value)
        Dim elenco = sosp("1", Giorno, "0")
        Dim riga = elenco.Element("SOSPENSIONE")
        Assert.Equal(Giorno.AddDays(-1).ToString("dd/MM/yyyy"), riga.Element("DATAINI").Value)
        ' op 1 lists the suspension; op 2 with its ID removes it and puts Data_Fine back to the
        ' original end.
        Assert.Equal("1", sosp("2", Giorno, riga.Element("ID").Value).Element("ESITO").Value)
        Assert.Equal(fine, fineOra())
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Log_Operatore WHERE Op=51 AND Codice_Cliente='" & cli & "'")))
    End Sub

    <Fact>
    Public Sub Suspension_overlapping_a_closure_moves_the_plan_end_once_for_each_day()
        Dim t = Tag(), cli = "CL" & t
        Piano(cli, "CS" & t, 10)
        ' The centre is closed for 8 days, the first 4 of them inside the 10-day suspension: 14 days in all.
        Dim chiuso = "'" & Giorno.AddDays(5).ToString("yyyy-MM-dd") & "', '" & Giorno.AddDays(12).ToString("yyyy-MM-dd") & "'"
        ' Periodi_Esclusi is shared by every test, so the Finally below deletes this closure even
        ' if an assertion fails.
        Exec(S.Db, "INSERT INTO Periodi_Esclusi (Inizio_Periodo, Fine_Periodo) VALUES (" & chiuso & ")")
        Try
            Dim r = S.Xml("Inserisci_Sospensione_Attiva", "op", "3", "Cliente", cli, "DataRif", Giorno.AddDays(-1).ToString("dd/MM/yyyy"), "NDay", "10", "DesSosp", "VACANZA",
                          "Iscrizione", "I" & cli, "ID_Aggiunta", "0", "ID_Pacchetto", "0", "ID", "0")
            Assert.Equal("1", r.Element("ESITO").Value)
            ' The suspension runs Giorno-1 to Giorno+8, and the closure Giorno+5 to Giorno+12.
            ' Their overlap is Giorno+5 to Giorno+8, 4 days, so the end moves 10 + 4 = 14 days.
            Assert.Equal(New Date(Giorno.Year + 1, 6, 30).AddDays(14), CDate(Scalar(S.Db, "SELECT Data_Fine FROM Iscrizioni_Strutture WHERE Codice_Cliente='" & cli & "'")))
        Finally
            Exec(S.Db, "DELETE FROM Periodi_Esclusi WHERE Inizio_Periodo='" & Giorno.AddDays(5).ToString("yyyy-MM-dd") & "'")
        End Try
    End Sub

    <Fact>
    Public Sub Suspending_a_package_moves_its_end_no_later_than_the_package_fixed_expiry()
        Dim t = Tag(), cli = "CL" & t
        AddClient(cli, "u" & t, "p")
        Dim inizio = Giorno.AddDays(-1), cap = inizio.AddDays(60)
        ' Scadenza_Fissa keeps only month and day, on year 1900, of a date 60 days after the
        ' package start.
        Exec(S.Db, "INSERT INTO Anagrafica_Pacchetti (Codice_Pacchetto, Descrizione, Scadenza_Fissa) VALUES ('PK" & t & "', 'PACCHETTO', '" & New Date(1900, cap.Month, cap.Day).ToString("yyyy-MM-dd") & "')")
        Exec(S.Db, "INSERT INTO Gestione_Aggiunte (Codice_Cliente, Codice_Pacchetto, Codice_Struttura, Tipologia, Data_Inizio, Data_Fine, Data_Fine_Orig, Sedute, Prog_Riga) VALUES ('" & cli &
                   "', 'PK" & t & "', 'CS" & t & "', 2, '" & inizio.ToString("yyyy-MM-dd") & "', '" & inizio.AddDays(50).ToString("yyyy-MM-dd") & "', '" & inizio.AddDays(50).ToString("yyyy-MM-dd") & "', 0, 1)")
        Dim idAgg = CStr(Scalar(S.Db, "SELECT ID FROM Gestione_Aggiunte WHERE Codice_Cliente='" & cli & "'"))
        Dim r = S.Xml("Inserisci_Sospensione_Attiva", "op", "3", "Cliente", cli, "DataRif", GiornoTxt, "NDay", "30", "DesSosp", "VIAGGIO", "Iscrizione", "", "ID_Aggiunta", idAgg, "ID_Pacchetto", "0", "ID", "0")
        Assert.Equal("1", r.Element("ESITO").Value)
        ' The package ends at start+50; 30 days of suspension would reach start+80. That is past
        ' the fixed expiry at start+60, so Data_Fine stops at start+60.
        Assert.Equal(cap, CDate(Scalar(S.Db, "SELECT Data_Fine FROM Gestione_Aggiunte WHERE ID=" & idAgg)))
    End Sub

    <Fact>
    Public Sub Renewing_a_fixed_deadline_puts_it_in_the_cart_and_numbers_the_member()
        Dim t = Tag(), cli = "CL" & t
        AddClient(cli, "u" & t, "p")
        ' The random Tipo_Scadenza is from 100 to 100100.
        Dim tipo = CStr(CInt(Rnd() * 100000) + 100)
        ' Durata_Std 12 with UM_Durata 1, price 25, and Prog_Soci -1, which leads to the
        ' member-number row checked below.
        Exec(S.Db, "INSERT INTO Tabella_ScadenzeFisse (Tipo_Scadenza, Scadenza, Durata_Std, Importo, UM_Durata, Prog_Soci, UnaTantum, Validita_Nucleo) VALUES (" & tipo &
                   ", 'TESSERA " & t & "', 12, 25, 1, -1, 0, 0)")
        Dim r = S.Xml("Rinnovo_ScadenzeFisse", "cliente", cli, "tipos", tipo, "tipoid", "0", "datarif", Today.ToString("dd/MM/yyyy"))
        Assert.Equal("1", r.Element("ESITO").Value)
        Assert.Contains("TESSERA " & t, r.Element("MSG").Value)
        Dim row = Table(S.Db, "SELECT Data_Rinnovo, Data_Scadenza, Costo_Certificato, Web_Pren, Fatto FROM AnagraficaC_Clienti WHERE Codice_Cliente='" & cli & "'").Rows(0)
        Assert.Equal(Today.AddDays(1), CDate(row("Data_Rinnovo")))
        ' The renewal starts tomorrow and lasts 12 months less a day. For example, today
        ' 2026-03-10 gives 2026-03-11 to 2027-03-10.
        Assert.Equal(Today.AddDays(1).AddMonths(12).AddDays(-1), CDate(row("Data_Scadenza")))
        Assert.Equal(25.0, Num(row("Costo_Certificato")))
        Assert.Equal(1, CInt(row("Web_Pren")))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Gestione_ProgSoci WHERE Tipo_Scadenza=" & tipo & " AND Codice_Cliente='" & cli & "'")))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Log_Operatore WHERE Op=4 AND Codice_Cliente='" & cli & "'")))
    End Sub

    <Fact>
    Public Sub Loyalty_points_count_the_visits_of_the_running_campaign_and_list_the_prizes()
        Dim t = Tag(), cli = "CL" & t
        AddClient(cli, "u" & t, "p", "Punti_Fedelta=-1")
        ' Deleting every campaign leaves this one as the only running campaign.
        Exec(S.Db, "DELETE FROM PF_Campagne")
        Exec(S.Db, "INSERT INTO PF_Campagne (Data_Inizio, Data_Fine) VALUES ('2020-01-01', '2099-12-31')")
        Dim camp = CStr(Scalar(S.Db, "SELECT MAX(ID) FROM PF_Campagne"))
        ' The rule is 2 visits for 5 points, with no points limit.
        Exec(S.Db, "INSERT INTO PF_Punti_Presenze (ID_PF_Campagna, Presenze, Da_Data, A_Data, Punti, Limite_Punti_PF) VALUES (" & camp & ", 2, '2020-01-01', '2099-12-31', 5, 0)")
        Exec(S.Db, "INSERT INTO PF_Catalogo_Premi (ID_PF_Campagna, Premio, DesPremio, Punti, Attivo) VALUES (" & camp & ", 'BORRACCIA', 'Borraccia', 10, -1)")
        For d = 1 To 5
            ' Five visits on the five days before today, each with a distinct ID_Presenza.
            Exec(S.Db, "INSERT INTO Presenze (Codice_Cliente, Data_Presenza, Ora_Presenza, ID_Presenza) VALUES ('" & cli & "', '" & Today.AddDays(-d).ToString("yyyy-MM-dd") & "', '1900-01-01 10:00:00', " & d & ")")
        Next
        Dim r = S.Xml("Calcola_PuntiFedelta", "clienteId", cli)
        Assert.Equal("1", r.Element("ESITO").Value)
        ' 5 visits make 2 full groups of 2, and 2 × 5 = 10 points. The 10-point prize is
        ' affordable and listed, and the 10 points are written to PF_Resoconto_Punti.
        Assert.Equal("10", r.Element("PUNTIFEDELTA").Value)
        Assert.Equal("BORRACCIA", r.Descendants("CODPREMIO").Single().Value)
        Assert.Equal(10.0, Num(Scalar(S.Db, "SELECT SUM(Punti) FROM PF_Resoconto_Punti WHERE Codice_Cliente='" & cli & "'")))
        AddClient("CX" & t, "ux" & t, "p")
        ' A client added without the Punti_Fedelta setting gets ESITO 0.
        Assert.Equal("0", S.Xml("Calcola_PuntiFedelta", "clienteId", "CX" & t).Element("ESITO").Value)
    End Sub

    <Fact>
    Public Sub Swim_levels_are_listed_added_and_removed()
        Dim t = Tag(), cli = "CL" & t
        AddClient(cli, "u" & t, "p")
        Exec(S.Db, "INSERT INTO Anagrafica_Livelli_Natatori (Cd_LivNatatorio, Descrizione) VALUES (" & (CInt(Rnd() * 100000) + 10) & ", 'DELFINO " & t & "')")
        Assert.Contains(S.Xml("Gestione_Livelli_Natatori", "op", "1", "Cliente", cli, "ID", "", "Datarif", "", "IDLivello", "", "Notes", "").Descendants("DESCRIZI"), Function(d) d.Value = "DELFINO " & t)
        ' op 3 adds level 4 dated today with note BRAVO.
        Assert.Equal("1", S.Xml("Gestione_Livelli_Natatori", "op", "3", "Cliente", cli, "ID", "", "Datarif", Today.ToString("dd/MM/yyyy"), "IDLivello", "4", "Notes", "BRAVO").Element("ESITO").Value)
        Dim row = Table(S.Db, "SELECT ID, Cd_LivNatatorio, [Note] FROM Clienti_Livelli_Natatori WHERE Codice_Cliente='" & cli & "'").Rows(0)
        Assert.Equal(4, CInt(row("Cd_LivNatatorio")))
        Assert.Equal("BRAVO", CStr(row("Note")))
        ' The same op 3 with an empty Datarif is refused, and no second row is added.
        Assert.Equal("0", S.Xml("Gestione_Livelli_Natatori", "op", "3", "Cliente", cli, "ID", "", "Datarif", "", "IDLivello", "4", "Notes", "").Element("ESITO").Value)
        ' op 2 removes the level row by its ID.
        S.Xml("Gestione_Livelli_Natatori", "op", "2", "Cliente", cli, "ID", CStr(row("ID")), "Datarif", "", "IDLivello", "", "Notes", "")
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Clienti_Livelli_Natatori WHERE Codice_Cliente='" & cli & "'")))
    End Sub

    <Fact>
    Public Sub Training_plan_lists_its_workouts_exercises_and_series()
        Dim t = Tag(), cli = "CL" & t
        AddClient(cli, "u" & t, "p")
        ' n serves as plan, session, exercise-row and series link at once, so each WO_ insert
        ' points to the one before it.
        Dim n = CInt(Rnd() * 100000) + 10
        Exec(S.Db, "INSERT INTO WO_Piani_Lavoro (Cd_Piano, Codice_Cliente, Descrizione, Data_Inizio, Data_Fine, Scheda_Semplice) VALUES (" & n & ", '" & cli & "', 'TONIFICAZIONE', '2020-01-01', '2099-12-31', 1)")
        Exec(S.Db, "INSERT INTO WO_Sedute (Cd_Piano, Cd_Seduta, Descrizione, NRiga) VALUES (" & n & ", " & n & ", 'GIORNO A', 1)")
        Exec(S.Db, "INSERT INTO Anagrafica_Esercizi (Codice_Esercizio, Descrizione) VALUES ('EX" & t & "', 'PANCA PIANA')")
        Exec(S.Db, "INSERT INTO WO_Esercizi (Cd_Seduta, ID_Esercizio, Codice_Esercizio, NRiga, Suggerimenti) VALUES (" & n & ", " & n & ", 'EX" & t & "', 1, 'SCHIENA DRITTA')")
        Exec(S.Db, "INSERT INTO WO_Serie (IDRiga_Esercizio, NSerie, Ripetizioni, Peso) VALUES (" & n & ", 1, 12, 40)")
        Dim r = S.Xml("Piani_Lavoro_Cliente", "clienteId", cli, "data", Today.ToString("dd/MM/yyyy"))
        Assert.Equal("1", r.Element("ESITO").Value)
        Dim piano = r.Element("PIANO")
        Assert.Equal("TONIFICAZIONE", piano.Element("DESC").Value)
        Assert.Equal("GIORNO A", piano.Descendants("SEDUTA").Single().Element("DESC").Value)
        Dim es = piano.Descendants("ESERCIZIO").Single()
        Assert.Equal("PANCA PIANA", es.Element("DESC").Value)
        ' The series is checked through the element's text, which must include "Ripetizioni: 12".
        Assert.Contains("Ripetizioni: 12", es.ToString())
    End Sub

    <Fact>
    Public Sub QR_code_is_registered_and_opens_the_turnstile_of_this_centre_only()
        Dim t = Tag(), cli = "CL" & t
        Impostazioni()
        AddClient(cli, "u" & t, "p")
        ' The centre's Codice_Impianto is Q013, and terminal 7 has address 7.
        Exec(S.Db, "UPDATE Impostazioni_Funzionamento SET Codice_Impianto='Q013'")
        Exec(S.Db, "INSERT INTO Dettaglio_Terminali (ID, Indirizzo) VALUES (7, 7)")
        Dim qr = Function(op As String, code As String) S.Xml("Generazione_QRCode", "op", op, "Cliente", cli, "QRCode", code, "CodiceUID", "DEV" & t, "sValidita", "30")
        ' op 1 reports RESIDUI 10 before any code is registered.
        Assert.Equal("10", qr("1", "").Element("RESIDUI").Value)
        ' The code Q013007 starts with this centre's Codice_Impianto. op 2 registers it as an
        ' unused Tipo 0 row, and op 3 deletes it.
        Assert.Equal("1", qr("2", "Q013007").Element("ESITO").Value)
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Gestione_QR_Code WHERE Tipo=0 AND Usato=0 AND Codice_Cliente='" & cli & "'")))
        qr("3", "")
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT COUNT(*) FROM Gestione_QR_Code WHERE Tipo=0 AND Codice_Cliente='" & cli & "'")))
        ' The same ending under another prefix, X999, is refused (ESITO 0).
        Dim altrove = qr("4", "X999007")
        Assert.Equal("0", altrove.Element("ESITO").Value)
        Assert.Equal("1", qr("4", "Q013007").Element("ESITO").Value)
        ' Opening writes a Stato_Terminali row for address 7 with Stato 500 and the client code as
        ' Messaggio.
        Assert.Equal(7, CInt(Scalar(S.Db, "SELECT Indirizzo FROM Stato_Terminali WHERE Stato=500 AND Messaggio='" & cli & "'")))
    End Sub

End Class
