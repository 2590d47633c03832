' The members the first commit calls and lacks, through the operations that reach them: the course calendar
' (Caricamento_Calendario with Verifica_Abbonamenti_Attivita), the web cart (Carrello_Vendite_Conferma) and
' on-demand viewings (OnDemand_VideoSel).

Partial Public Class ServiceTests

    <Fact>
    Public Sub Calendar_lists_the_slots_of_the_days_with_places_and_the_client_entitlement()
        Dim t = Tag(), cs = "CS" & t
        AddClient("CL" & t, "u" & t, "p" & t)
        AddClient("CX" & t, "x" & t, "p" & t)
        ' The course runs from 2026 to 2099, so the January 2027 days asked for below fall inside
        ' it.
        Exec(S.Db, "INSERT INTO Anagrafica_Corsi (Codice_Corso, Descrizione, NoLista_Web, Data_Inizio, Data_Fine, APrenotazione) VALUES ('" & cs & "', 'PILATES', 0, '2026-01-01', '2099-12-31', -1)")
        ' GiornoSettimana counts from Monday as 1, and 20/01/2027 is a Wednesday (3). So of the
        ' three days asked for, only that one carries the 18:00-19:00 slot. The slot holds at most
        ' 2 clients.
        Exec(S.Db, "INSERT INTO Orario_Istruttori_Corsi (Codice_Corso, DaData, AData, GiornoSettimana, DaOre, AOre, Web, Web_Vis, MaxClienti) VALUES ('" & cs & "', '2026-01-01', '2099-12-31', 3, '1900-01-01 18:00:00', '1900-01-01 19:00:00', -1, -1, 2)")
        Dim idOrario = CStr(Scalar(S.Db, "SELECT MAX(ID) FROM Orario_Istruttori_Corsi WHERE Codice_Corso='" & cs & "'"))
        Exec(S.Db, "INSERT INTO Corsi_Personale (ID_Corso, Codice, Tipologia) VALUES (" & idOrario & ", 'IS" & t & "', 2)")
        Exec(S.Db, "INSERT INTO Anagrafica_Istruttori (Codice_Istruttore, Nome, Cognome) VALUES ('IS" & t & "', 'LUCA', 'VERDI')")
        ' CL gets a plan row covering the course, with no booking on the slot.
        Exec(S.Db, "INSERT INTO Iscrizioni_Strutture (Codice_Cliente, Codice_Iscrizione, Codice_Abbonamento, Codice_Struttura, Data_Inizio, Data_Fine, Sedute, SeduteFatte, Scaduta) VALUES ('CL" & t & "', 'I" & t & "', 'AB" & t & "', '" & cs & "', '2026-01-01', '2099-12-31', 0, 0, 0)")
        ' CX gets a booking on the slot for 20/01/2027 and no plan row. The two calendar calls
        ' below compare a client entitled by a plan with a client who is already booked.
        Exec(S.Db, "INSERT INTO Gestione_Prenotazioni_Corsi (Codice_Cliente, Codice_Corso, ID_Corso, Data_Prenotazione, Enroll) VALUES ('CX" & t & "', '" & cs & "', " & idOrario & ", '2027-01-20', -1)")
        Dim cal = Function(cli As String) S.Xml("Caricamento_Calendario", "clienteId", cli, "corsoId", cs, "dataInizio", "19/01/2027", "dataFine", "21/01/2027", "codiceS", "", "codiceP", "")
        Dim r = cal("CL" & t)
        Assert.Equal("1", r.Element("ESITO").Value)
        ' There is one COLONNA per day from 19 to 21 January inclusive: 3 in all, although only
        ' the middle day has a lesson.
        Assert.Equal(3, r.Elements("COLONNA").Count())
        Dim slot = r.Descendants("LEZIONE").Single()
        Assert.Equal(idOrario, slot.Element("CODLEZIONE").Value)
        Assert.Equal("20/01/2027", slot.Element("DATA").Value)
        Assert.Equal("18:00-19:00", slot.Element("ORARIO").Value)
        Assert.Equal("LUCA (1)", slot.Element("ISTRUTTORE").Value)
        Assert.Equal("1", slot.Element("FLABIL").Value)
        Assert.Equal("1", slot.Element("ATTPREN").Value)
        Dim other = cal("CX" & t).Descendants("LEZIONE").Single()
        ' The booked client without a plan gets FLABIL 2 and ATTPREN -1, against 1 and 1 for CL on
        ' the same slot.
        Assert.Equal("2", other.Element("FLABIL").Value)
        Assert.Equal("-1", other.Element("ATTPREN").Value)
    End Sub

    <Fact>
    Public Sub Cart_takes_an_article_at_its_price_and_lists_it()
        Dim t = Tag()
        AddClient("CL" & t, "u" & t, "p" & t)
        Exec(S.Db, "INSERT INTO Anagrafica_Articoli (Codice_Articolo, Descrizione, Prezzo_Unitario, Attivo) VALUES ('AR" & t & "', 'BORRACCIA', 12.5, -1)")
        ' Importo is sent as text with a decimal comma, "12,50", while the article price is stored
        ' as 12.5; the cart listing below gives the amount back in the same comma form.
        Dim r = S.Xml("Carrello_Vendite_Conferma", "Tipo", "2", "Codice", "AR" & t, "Cliente", "CL" & t, "DataRif", "15/12/2026", "Importo", "12,50")
        Assert.Equal("1", r.Element("ESITO").Value)
        Dim row = Table(S.Db, "SELECT Prezzo_Unitario, Qta, Web_Pren, Fatto, Pagato FROM Gestione_Bar WHERE Codice_Cliente='CL" & t & "'").Rows.Cast(Of DataRow)().Single()
        Assert.Equal(12.5, Num(row("Prezzo_Unitario")))
        Assert.Equal(0, CInt(row("Fatto")))
        ' A non-zero Web_Pren with Fatto 0 marks the row as coming from the web cart and not yet
        ' done.
        Assert.NotEqual(0, CInt(row("Web_Pren")))
        Dim item = S.Xml("Carrello_Vendite_Visualizza", "Clienteid", "CL" & t).Descendants("OGGETTO").Single()
        Assert.Equal("AR" & t, item.Element("CODICE").Value)
        Assert.Equal("12,50", item.Element("IMPORTO").Value)
    End Sub

    <Fact>
    Public Sub Video_viewing_is_recorded_and_uses_one_entry_of_the_plan()
        Dim t = Tag()
        AddClient("CL" & t, "u" & t, "p" & t)
        ' Sedute 10 with SeduteFatte 2 leaves 8 entries, so the viewing below has room to take
        ' one.
        Exec(S.Db, "INSERT INTO Iscrizioni_Strutture (Codice_Cliente, Codice_Iscrizione, Codice_Abbonamento, Codice_Struttura, Data_Inizio, Data_Fine, Sedute, SeduteFatte, Scaduta) VALUES ('CL" & t & "', 'I" & t & "', 'AB" & t & "', 'VOD', '2026-01-01', '2099-12-31', 10, 2, 0)")
        Dim idIscr = CStr(Scalar(S.Db, "SELECT ID FROM Iscrizioni_Strutture WHERE Codice_Cliente='CL" & t & "'"))
        Dim r = S.Xml("OnDemand_VideoSel", "op", "1", "Cliente", "CL" & t, "Link_Folder", "http://video/", "Link_Video", "yoga.mp4", "Titolo_Video", "Yoga " & t,
                      "Addetto", "", "Abbonamento", "AB" & t, "Iscrizione", "I" & t, "IDIscrizione", idIscr, "ID_Pacchetto", "0", "ScaloP", "1")
        Assert.Equal("1", r.Element("ESITO").Value)
        ' One viewing with ScaloP 1 moves SeduteFatte from 2 to 3, with Sedute unchanged at 10.
        Assert.Equal(3, CInt(Scalar(S.Db, "SELECT SeduteFatte FROM Iscrizioni_Strutture WHERE ID=" & idIscr)))
        ' Single() fails if the history holds anything but the viewing just recorded for this
        ' client.
        Dim seen = S.Xml("OnDemand_Cronologia", "Cliente", "CL" & t, "IDRif", "999999", "op", "1").Descendants("VIDEO").Single()
        Assert.Equal("Yoga " & t, seen.Element("TITOLO").Value)
    End Sub

End Class
