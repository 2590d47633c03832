' Builds an XML timetable of the course and service sessions that can be booked on the web for one
' client, date and time, and returns it as a string. One UNION query finds the timetable rows that
' match the date's weekday and validity period. For each row the method works out whether the
' client may book, reading subscriptions, add-on packages and the free-access rules. It then reads
' the activity's web-booking settings and computes the places and a status code from capacity,
' booking windows, block limits, the client's own bookings and holidays, before looking up the
' room and the operator. Everything is appended to one string, and the Finally block always adds
' ESITO and ERRMSG from the class-level TuttoOK and MsgErrore. The shared connection cnGlob is
' opened on entry if needed and closed on exit.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Xml
Imports MailKit.Security
Imports MailKit.Net.Pop3
Imports MailKit.Net.Imap
Imports MailKit.Net.Smtp
Imports MailKit
Imports MailKit.Search
Imports MimeKit
Imports System.Timers
Partial Public Class clsWebClass

    ''' <summary>
    ''' Returns the &lt;ORARI&gt; document as a string whether or not an exception occurs. op is
    ''' compared numerically: 1 keeps only courses with APrenotazione = -1, and 2 drops that filter;
    ''' services are filtered the same way in both. Datarif is ByRef and is reformatted in place, so
    ''' the caller's variable comes back as dd/MM/yyyy. OraRif hides sessions that end at or before
    ''' that time. An IDGruppo of "0" turns off the group filter, and an empty or "0" IDCentro turns
    ''' off the centre filter.
    ''' </summary>
    Public Function Caricamento_Calendario_Next(ByRef op As String, ByRef Cliente As String, ByRef Datarif As String, ByRef OraRif As String, ByRef IDGruppo As String, ByRef IDCentro As String) As String
        Dim RDR As SqlClient.SqlDataReader
        Dim RDR3 As SqlClient.SqlDataReader
        Dim RDR2 As SqlClient.SqlDataReader
        Dim sSQL As String
        ' Last date on which web booking is allowed for the current activity. It stays Nothing
        ' when no limit is configured, and then the date check further down is skipped.
        Dim Data_Calendario As String
        Dim Data_CalAdd As String
        ' Weekday numbers from 1 to 7, counted from Monday: wDayRif is for the requested date and
        ' wDayRif2 is for today. Both are compared with stored weekday columns.
        Dim wDayRif As Short
        Dim wDayRif2 As Short
        Dim Attivita As Object
        Dim DescAttiv As Object
        Dim DaOre As String
        Dim AOre As String
        Dim MaxClienti As Integer
        Dim Enrolled As Integer
        Dim PostiPren As Integer
        Dim PostiDisp As Integer
        Dim PostiPrenotabili As Integer
        Dim Prenotati As Integer
        Dim Prenotati_Online As Integer
        Dim IdAttivita As Integer
        ' Entitlement result written to ATTPREN. It is 1 when a subscription, package or
        ' free-access rule matches, and 2 when nothing matches and Pren_ADebito_Web is zero (or
        ' when a free activity is refused). Otherwise it stays 0.
        Dim Abilitazione As Object
        Dim AbilitaNext As Object
        ' Remaining sessions written to SEDISP. It becomes -1 as soon as a matching row has no
        ' session count or access is unlimited, and the numsgl >= 0 guards then keep it at -1.
        Dim numsgl As Object
        Dim Apertura As Short
        Dim Limite_Ore As Integer
        Dim Limite_Blocco As Object
        Dim Min_Pren_Blocco As Object
        Dim Tabella_Date_Attivita As String
        Dim Tabella_Anagrafica_Attivita As String
        Dim Tabella_Strutture_Attivita As String
        Dim Tabella_Personale_Attivita As String
        Dim Tabella_Anagrafica_Personale As String
        Dim Campo_Codice_Attivita As String
        Dim Campo_ID_Attivita As String
        Dim Tabella_Personale_Attivita_Next As Object
        Dim Campo_Codice_Personale_Next As String
        Dim Attivita_Pren As Short
        Dim Wk_Day_Inizio As String
        Dim Day_Add As Short
        Dim Durata_Prenotazione As Short
        Dim Tipopren As Short
        Dim OraInizio_Pren_Web As String
        Dim OraFine_Pren_Web As String
        Dim Start_Fascia_Web As String
        Dim Sost_Attivita_Pren As String
        Dim Lista_Web As Object
        Dim Perc_Pren_Web As Double
        Dim NoLista As Short
        Dim Fascia As Short
        Dim UnitaMisura As Object
        Dim Limite As Short
        Dim MinOre As Object
        Dim Visualizza_Addetto As Short
        Dim DataAggiunta As Object
        Dim Letto As Object
        Dim LinkCod_Sost As String
        Dim CodiceNL As String
        Dim Desc_Codice As String
        Dim Codice_Sala As Integer
        Dim Wk_Day As Object
        Dim CodServ As String
        Dim Festivita As Object
        Dim WAddetto As Object
        ' Status written to FLABIL. It starts at 1 for every session, and later steps overwrite it
        ' with 0, 2, 3, 4, 5 or 6. The last assignment wins, so the order of the checks below
        ' decides which status takes precedence.
        Dim Class_SalaVisi As Object
        Dim OraComp As Object
        Dim DiffComp As Object
        Dim DiffGiorni As Short
        Dim MinutiDiff As Object
        Dim DataLocale As String
        Dim OraLocale As String
        Dim Xml As String
        ' Used only to label the log line written by the Catch block.
        Dim NomeFunzione As String = "Caricamento_Calendario"

        ' The root element is opened before the Try, so the Finally block can always append ESITO,
        ' ERRMSG and the closing tag, even after an exception.
        Xml = "<ORARI>"
        Try
            ' cnGlob is opened only if it is closed, and the Finally block closes it again, so the
            ' connection does not stay open between calls.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            ' Today's date and the current HH:mm time are captured once, so every comparison in
            ' the loop uses the same moment. DataLocale is also the start date passed to
            ' Conta_Prenotazioni.
            DataLocale = Format(Today, "dd/MM/yyyy")
            OraLocale = Format(Now, "HH:mm")
            ' CDate throws on a date it cannot parse; control then jumps to the Catch block and
            ' the result carries ESITO 0.
            Datarif = Format(CDate(Datarif), "dd/MM/yyyy")
            ' The argument 2 is FirstDayOfWeek.Monday, so Monday is 1 and Sunday is 7. For
            ' example, a Thursday gives 4, which is matched against GiornoSettimana in the
            ' timetable queries.
            wDayRif = Weekday(CDate(Datarif), 2)
            wDayRif2 = Weekday(CDate(DataLocale), 2)
            ' TuttoOK and MsgErrore are class-level and are reset here. The Catch block sets them
            ' to 0 and the exception text, and Finally writes them into ESITO and ERRMSG.
            TuttoOK = 1
            MsgErrore = Nothing
            Dim WStato As Object
            ' The client's Stato is read once per call and is used only for free activities when
            ' Gratuito_Libero is zero.
            WStato = DLookUpQ("Stato", "Anagrafica_Clienti", "Codice_Cliente=" & CChrQ(Cliente))
            Dim GratuitoLibero As Short
            ' Read with the always-true condition (1=1). When it is nonzero, every client gets
            ' access to free activities regardless of Stato.
            GratuitoLibero = DLookUpQ("Gratuito_Libero", "Impostazioni_Funzionamento", "(1=1)")


            ' Both branches build the same UNION of courses (Tipo 2) and services (Tipo 3); op 1
            ' also keeps only courses with APrenotazione = -1. Each half keeps rows that are
            ' active, web-listed, not ended by Datarif and web-visible, whose period covers
            ' Datarif, whose weekday matches and whose end time is after OraRif.
            Select Case op
                Case 1
                    sSQL = "SELECT DISTINCT 2 AS Tipo, Anagrafica_Corsi.Codice_Corso AS Attivita, Anagrafica_Corsi.Descrizione, Anagrafica_Corsi.Gratuito, Anagrafica_Corsi.Mod_Scalo, Anagrafica_Corsi.SitoWeb, Anagrafica_Corsi.VideoLink, Anagrafica_Corsi.Pren_ADebito_Web, Anagrafica_Corsi.Codice_Area, Anagrafica_Corsi.APrenotazione, Orario_Istruttori_Corsi.ID, Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre, Orario_Istruttori_Corsi.Web, Orario_Istruttori_Corsi.MaxClienti, Orario_Istruttori_Corsi.Cd_LivNatatorio, Orario_Istruttori_Corsi.Cd_Fascia_Piscina "
                    sSQL = sSQL & " FROM Anagrafica_Corsi INNER JOIN Orario_Istruttori_Corsi ON Anagrafica_Corsi.Codice_Corso=Orario_Istruttori_Corsi.Codice_Corso INNER JOIN Corsi_Strutture ON Orario_Istruttori_Corsi.ID=Corsi_Strutture.ID_Corso "
                    sSQL = sSQL & " WHERE Anagrafica_Corsi.Attivo<>0 AND Anagrafica_Corsi.APrenotazione=-1 AND Anagrafica_Corsi.Web_List<>0 AND (Anagrafica_Corsi.Data_Fine Is Null OR Anagrafica_Corsi.Data_Fine>=" & Data_SqlQ(Datarif) & ") "
                    sSQL = sSQL & " AND Orario_Istruttori_Corsi.Web_Vis<>0 AND Orario_Istruttori_Corsi.DaData<=" & Data_SqlQ(Datarif) & " AND Orario_Istruttori_Corsi.AData>=" & Data_SqlQ(Datarif)
                    ' AOre > OraRif drops sessions that have already ended at the reference time.
                    ' A session already in progress (started before OraRif and ending after it) is
                    ' still listed.
                    sSQL = sSQL & " AND Orario_Istruttori_Corsi.GiornoSettimana=" & wDayRif & " AND Orario_Istruttori_Corsi.AOre>" & Ora_SqlQ(OraRif)
                    If IDGruppo <> "0" Then
                        ' Group filter: only activity codes listed in Gruppi_Dettaglio_Web for
                        ' that group are kept.
                        sSQL = sSQL & " AND Anagrafica_Corsi.Codice_Corso In (SELECT Codice FROM Gruppi_Dettaglio_Web WHERE Cd_Gruppo=" & Num_SqlQ(IDGruppo) & ") "
                    End If
                    ' An activity with Codice_Centro_Web 0 passes this filter for any centre.
                    If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                        sSQL = sSQL & " AND (Anagrafica_Corsi.Codice_Centro_Web=0 OR Anagrafica_Corsi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If
                    ' The service half mirrors the course half column by column so the UNION can
                    ' merge them. The literal Tipo column later chooses between the course and
                    ' service tables.
                    sSQL = sSQL & " UNION SELECT DISTINCT 3 AS Tipo, Anagrafica_Servizi.Codice_Servizio AS Attivita, Anagrafica_Servizi.Descrizione, Anagrafica_Servizi.Gratuito, Anagrafica_Servizi.Mod_Scalo, Anagrafica_Servizi.SitoWeb, Anagrafica_Servizi.VideoLink, Anagrafica_Servizi.Pren_ADebito_Web, Anagrafica_Servizi.Codice_Area, Anagrafica_Servizi.APrenotazione, Orario_Servizi.ID, Orario_Servizi.DaOre, Orario_Servizi.AOre, Orario_Servizi.Web, Orario_Servizi.MaxClienti, Orario_Servizi.Cd_LivNatatorio, Orario_Servizi.Cd_Fascia_Piscina "
                    sSQL = sSQL & " FROM Anagrafica_Servizi INNER JOIN Orario_Servizi ON Anagrafica_Servizi.Codice_Servizio=Orario_Servizi.Codice_Servizio INNER JOIN Servizi_Strutture_Righe ON Orario_Servizi.ID=Servizi_Strutture_Righe.ID_Servizio "
                    sSQL = sSQL & " WHERE Anagrafica_Servizi.Attivo<>0 AND Anagrafica_Servizi.Web_List<>0 AND (Anagrafica_Servizi.Data_Fine Is Null OR Anagrafica_Servizi.Data_Fine>=" & Data_SqlQ(Datarif) & ") "
                    sSQL = sSQL & " AND Orario_Servizi.Web_Vis<>0 AND Orario_Servizi.DaData<=" & Data_SqlQ(Datarif) & " AND Orario_Servizi.AData>=" & Data_SqlQ(Datarif)
                    sSQL = sSQL & " AND Orario_Servizi.GiornoSettimana=" & wDayRif & " AND Orario_Servizi.AOre>" & Ora_SqlQ(OraRif)
                    If IDGruppo <> "0" Then
                        sSQL = sSQL & " AND Anagrafica_Servizi.Codice_Servizio In (SELECT Codice FROM Gruppi_Dettaglio_Web WHERE Cd_Gruppo=" & Num_SqlQ(IDGruppo) & ") "
                    End If
                    If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                        sSQL = sSQL & " AND (Anagrafica_Servizi.Codice_Centro_Web=0 OR Anagrafica_Servizi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If
                    ' ORDER BY applies to the whole UNION, so courses and services are interleaved
                    ' by start time and then by description.
                    sSQL = sSQL & " ORDER BY DaOre, Descrizione"
                Case 2
                    sSQL = "SELECT DISTINCT 2 AS Tipo, Anagrafica_Corsi.Codice_Corso AS Attivita, Anagrafica_Corsi.Descrizione, Anagrafica_Corsi.Gratuito, Anagrafica_Corsi.Mod_Scalo, Anagrafica_Corsi.SitoWeb, Anagrafica_Corsi.VideoLink, Anagrafica_Corsi.Pren_ADebito_Web, Anagrafica_Corsi.Codice_Area, Anagrafica_Corsi.APrenotazione, Orario_Istruttori_Corsi.ID, Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre, Orario_Istruttori_Corsi.Web, Orario_Istruttori_Corsi.MaxClienti, Orario_Istruttori_Corsi.Cd_LivNatatorio, Orario_Istruttori_Corsi.Cd_Fascia_Piscina "
                    sSQL = sSQL & " FROM Anagrafica_Corsi INNER JOIN Orario_Istruttori_Corsi ON Anagrafica_Corsi.Codice_Corso=Orario_Istruttori_Corsi.Codice_Corso INNER JOIN Corsi_Strutture ON Orario_Istruttori_Corsi.ID=Corsi_Strutture.ID_Corso "
                    sSQL = sSQL & " WHERE Anagrafica_Corsi.Attivo<>0 AND Anagrafica_Corsi.Web_List<>0 AND (Anagrafica_Corsi.Data_Fine Is Null OR Anagrafica_Corsi.Data_Fine>=" & Data_SqlQ(Datarif) & ") "
                    sSQL = sSQL & " AND Orario_Istruttori_Corsi.Web_Vis<>0 AND Orario_Istruttori_Corsi.DaData<=" & Data_SqlQ(Datarif) & " AND Orario_Istruttori_Corsi.AData>=" & Data_SqlQ(Datarif)
                    sSQL = sSQL & " AND Orario_Istruttori_Corsi.GiornoSettimana=" & wDayRif & " AND Orario_Istruttori_Corsi.AOre>" & Ora_SqlQ(OraRif)
                    If IDGruppo <> "0" Then
                        sSQL = sSQL & " AND Anagrafica_Corsi.Codice_Corso In (SELECT Codice FROM Gruppi_Dettaglio_Web WHERE Cd_Gruppo=" & Num_SqlQ(IDGruppo) & ") "
                    End If
                    If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                        sSQL = sSQL & " AND (Anagrafica_Corsi.Codice_Centro_Web=0 OR Anagrafica_Corsi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If
                    sSQL = sSQL & " UNION SELECT DISTINCT 3 AS Tipo, Anagrafica_Servizi.Codice_Servizio AS Attivita, Anagrafica_Servizi.Descrizione, Anagrafica_Servizi.Gratuito, Anagrafica_Servizi.Mod_Scalo, Anagrafica_Servizi.SitoWeb, Anagrafica_Servizi.VideoLink, Anagrafica_Servizi.Pren_ADebito_Web, Anagrafica_Servizi.Codice_Area, Anagrafica_Servizi.APrenotazione, Orario_Servizi.ID, Orario_Servizi.DaOre, Orario_Servizi.AOre, Orario_Servizi.Web, Orario_Servizi.MaxClienti, Orario_Servizi.Cd_LivNatatorio, Orario_Servizi.Cd_Fascia_Piscina "
                    sSQL = sSQL & " FROM Anagrafica_Servizi INNER JOIN Orario_Servizi ON Anagrafica_Servizi.Codice_Servizio=Orario_Servizi.Codice_Servizio INNER JOIN Servizi_Strutture_Righe ON Orario_Servizi.ID=Servizi_Strutture_Righe.ID_Servizio "
                    sSQL = sSQL & " WHERE Anagrafica_Servizi.Attivo<>0 AND Anagrafica_Servizi.Web_List<>0 AND (Anagrafica_Servizi.Data_Fine Is Null OR Anagrafica_Servizi.Data_Fine>=" & Data_SqlQ(Datarif) & ") "
                    sSQL = sSQL & " AND Orario_Servizi.Web_Vis<>0 AND Orario_Servizi.DaData<=" & Data_SqlQ(Datarif) & " AND Orario_Servizi.AData>=" & Data_SqlQ(Datarif)
                    sSQL = sSQL & " AND Orario_Servizi.GiornoSettimana=" & wDayRif & " AND Orario_Servizi.AOre>" & Ora_SqlQ(OraRif)
                    If IDGruppo <> "0" Then
                        sSQL = sSQL & " AND Anagrafica_Servizi.Codice_Servizio In (SELECT Codice FROM Gruppi_Dettaglio_Web WHERE Cd_Gruppo=" & Num_SqlQ(IDGruppo) & ") "
                    End If
                    If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                        sSQL = sSQL & " AND (Anagrafica_Servizi.Codice_Centro_Web=0 OR Anagrafica_Servizi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If
                    sSQL = sSQL & " ORDER BY DaOre, Descrizione"
            End Select
            ' CICLO PER ATTIVITA'
            RDR = GetReaderFromSQL(sSQL, , 30)
            ' The outer reader stays open for the whole loop. SitoWeb and VideoLink are read from
            ' it again at the end of each iteration, after the inner readers have been opened and
            ' closed.
            If RDR.HasRows Then
                While RDR.Read
                    ' The entitlement state is reset for each session row, so one activity's
                    ' result never carries into the next.
                    Abilitazione = 0
                    AbilitaNext = 0
                    numsgl = 0
                    ' Tipo is 2 for course rows and 3 for service rows, as set by the two halves
                    ' of the UNION.
                    Tipopren = RDR("Tipo")
                    Attivita = RDR("Attivita")
                    DescAttiv = RDR("Descrizione")
                    IdAttivita = RDR("ID")
                    DaOre = RDR("DaOre")
                    AOre = RDR("AOre")
                    ' Capacity comes from Capienza_Attivita for this activity, timetable ID and
                    ' date, not from the MaxClienti column returned by the query.
                    MaxClienti = Capienza_Attivita(Attivita, IdAttivita, Datarif)
                    ' Web column of the timetable row. When it is zero, the session is later
                    ' forced to status 4 with no places.
                    Apertura = RDR("Web")
                    ' DataAggiunta holds Pren_ADebito_Web. When it is zero, a client with no
                    ' entitlement gets Abilitazione 2 instead of 0.
                    DataAggiunta = RDR("Pren_ADebito_Web")
                    Letto = RDR("Codice_Area")
                    ' A non-free activity goes through a chain of entitlement sources. Each later
                    ' source is tried only while Abilitazione is still 0.
                    If RDR("Gratuito") = 0 Then
                        sSQL = "SELECT ID, Codice_Abbonamento, Codice_Iscrizione, Codice_Struttura, Data_Inizio, Data_Fine, Sedute, SeduteFatte "
                        sSQL = sSQL & " FROM Iscrizioni_Strutture "
                        ' Subscriptions that are not expired and are tied directly to this exact
                        ' activity code.
                        sSQL = sSQL & " WHERE Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Codice_Struttura='" & Attivita & "' AND Scaduta=0"
                        RDR2 = GetReaderFromSQL(sSQL, , 30)
                        If RDR2.HasRows Then
                            ' Each row adds its remaining sessions (Sedute - SeduteFatte) and, for
                            ' bookable activities, subtracts the value from Conta_Prenotazioni.
                            ' Example: rows of 10/4 with 2 counted and 8/8 with 0 counted give 4 +
                            ' 0 = 4. A row with Sedute 0 sets -1, and the guard keeps it there for
                            ' the rows after it.
                            While RDR2.Read
                                Abilitazione = 1
                                AbilitaNext = 0
                                If numsgl >= 0 And RDR2("Sedute") > 0 Then
                                    numsgl = numsgl + RDR2("Sedute") - RDR2("SeduteFatte")
                                    ' Bookings are subtracted only when the activity is bookable;
                                    ' otherwise the plain remaining sessions stand.
                                    If RDR("APrenotazione") = -1 Then
                                        AbilitaNext = Conta_Prenotazioni(Cliente, DataLocale, BW_CStr(RDR2("Data_Fine")), BW_CStr(RDR2("Codice_Abbonamento")), 0, Attivita, CLng(RDR2("ID")), BW_CStr(RDR2("Codice_Iscrizione")), 0, 0, "", 1)
                                    End If
                                    numsgl = numsgl - AbilitaNext
                                Else
                                    numsgl = -1
                                End If
                            End While
                        End If
                        RDR2.Close()
                        ' Add-on packages are summed only while the count is still finite, so a -1
                        ' from the subscriptions is kept.
                        If numsgl >= 0 Then
                            sSQL = "SELECT ID, Codice_Pacchetto, Codice_PacchettoM, Codice_Struttura, Data_Inizio, Data_Fine, Sedute, ID_Pacchetto, SeduteFatte "
                            sSQL = sSQL & " FROM Gestione_Aggiunte "
                            ' Only add-ons whose three Singola flags add up to zero are
                            ' considered.
                            sSQL = sSQL & " WHERE Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Codice_Struttura='" & Attivita & "' AND Scaduta=0 AND (Singola+Singola_Corsi+Singola_Servizi=0)"
                            RDR2 = GetReaderFromSQL(sSQL, , 30)
                            If RDR2.HasRows Then
                                While RDR2.Read
                                    Abilitazione = 1
                                    AbilitaNext = 0
                                    If numsgl >= 0 And RDR2("Sedute") > 0 Then
                                        numsgl = numsgl + RDR2("Sedute") - RDR2("SeduteFatte")
                                        If RDR("APrenotazione") = -1 Then
                                            ' The code passed to Conta_Prenotazioni is
                                            ' Codice_Pacchetto when present, else
                                            ' Codice_PacchettoM, else empty. ID_Pacchetto is
                                            ' passed only in the first two cases.
                                            If Not Nullo_Vuoto(RDR2("Codice_Pacchetto")) Then
                                                AbilitaNext = Conta_Prenotazioni(Cliente, DataLocale, BW_CStr(RDR2("Data_Fine")), BW_CStr(RDR2("Codice_Pacchetto")), CLng(RDR2("ID")), Attivita, 0, "", CLng(RDR2("ID_Pacchetto")), 0, "", 1)
                                            Else
                                                If Not Nullo_Vuoto(RDR2("Codice_PacchettoM")) Then
                                                    AbilitaNext = Conta_Prenotazioni(Cliente, DataLocale, BW_CStr(RDR2("Data_Fine")), BW_CStr(RDR2("Codice_PacchettoM")), CLng(RDR2("ID")), Attivita, 0, "", CLng(RDR2("ID_Pacchetto")), 0, "", 1)
                                                Else
                                                    AbilitaNext = Conta_Prenotazioni(Cliente, DataLocale, BW_CStr(RDR2("Data_Fine")), "", CLng(RDR2("ID")), Attivita, 0, "", 0, 0, "", 1)
                                                End If
                                            End If
                                        End If
                                        numsgl = numsgl - AbilitaNext
                                    Else
                                        numsgl = -1
                                    End If
                                End While
                            End If
                            RDR2.Close()
                        End If
                        If Abilitazione = 0 Then     'Non   Abilitato -> Prova Jolly
                            sSQL = "SELECT Iscrizioni_Strutture.ID "
                            sSQL = sSQL & " FROM Iscrizioni_Strutture INNER JOIN Abbonamenti_Strutture_Attivita ON Iscrizioni_Strutture.Codice_Abbonamento=Abbonamenti_Strutture_Attivita.Codice_Abbonamento "
                            ' Matches a subscription whose package lists this activity with no
                            ' specific structure. Any such row grants access with numsgl -1.
                            sSQL = sSQL & " WHERE Iscrizioni_Strutture.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Abbonamenti_Strutture_Attivita.Codice='" & Attivita & "' AND (Abbonamenti_Strutture_Attivita.Codice_Struttura Is Null OR Abbonamenti_Strutture_Attivita.Codice_Struttura='') AND Iscrizioni_Strutture.Scaduta=0"
                            RDR2 = GetReaderFromSQL(sSQL, , 30)
                            If RDR2.HasRows Then
                                ' ABILITATO
                                Abilitazione = 1
                                numsgl = -1
                            End If
                            RDR2.Close()
                        End If
                        If Abilitazione = 0 Then         'Non   Abilitato -> Prova Next
                            sSQL = "SELECT Iscrizioni_Strutture.ID, Iscrizioni_Strutture.Codice_Abbonamento, Iscrizioni_Strutture.Codice_Iscrizione, Iscrizioni_Strutture.Codice_Struttura, Iscrizioni_Strutture.Data_Inizio, Iscrizioni_Strutture.Data_Fine, Iscrizioni_Strutture.Sedute, Iscrizioni_Strutture.SeduteFatte "
                            ' Here the package lists the activity under the structure stored in
                            ' the subscription's Codice_Struttura_Sost. Sessions are counted as
                            ' for direct subscriptions.
                            sSQL = sSQL & " FROM Gestione_Iscrizioni INNER JOIN Iscrizioni_Strutture ON Gestione_Iscrizioni.Codice_Iscrizione=Iscrizioni_Strutture.Codice_Iscrizione INNER JOIN Abbonamenti_Strutture_Attivita ON Iscrizioni_Strutture.Codice_Abbonamento=Abbonamenti_Strutture_Attivita.Codice_Abbonamento AND Iscrizioni_Strutture.Codice_Struttura_Sost=Abbonamenti_Strutture_Attivita.Codice_Struttura "
                            sSQL = sSQL & " WHERE Iscrizioni_Strutture.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Abbonamenti_Strutture_Attivita.Codice='" & Attivita & "' AND Iscrizioni_Strutture.Scaduta=0"
                            RDR2 = GetReaderFromSQL(sSQL, , 30)
                            If RDR2.HasRows Then
                                While RDR2.Read
                                    Abilitazione = 1
                                    AbilitaNext = 0
                                    If numsgl >= 0 And RDR2("Sedute") > 0 Then
                                        numsgl = numsgl + RDR2("Sedute") - RDR2("SeduteFatte")
                                        If RDR("APrenotazione") = -1 Then
                                            AbilitaNext = Conta_Prenotazioni(Cliente, DataLocale, BW_CStr(RDR2("Data_Fine")), BW_CStr(RDR2("Codice_Abbonamento")), 0, Attivita, CLng(RDR2("ID")), BW_CStr(RDR2("Codice_Iscrizione")), 0, 0, "", 1)
                                        End If
                                        numsgl = numsgl - AbilitaNext
                                    Else
                                        numsgl = -1
                                    End If
                                End While
                            End If
                            RDR2.Close()
                        End If
                        If Abilitazione = 0 Then
                            sSQL = "SELECT Gestione_Aggiunte.ID, Gestione_Aggiunte.Codice_Pacchetto, Gestione_Aggiunte.Codice_Struttura, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Fine, Gestione_Aggiunte.Sedute, Gestione_Aggiunte.ID_Pacchetto, Gestione_Aggiunte.SeduteFatte "
                            ' Add-ons whose Codice_Pacchetto is a package listing this activity,
                            ' counted the same way as the direct add-ons.
                            sSQL = sSQL & " FROM Gestione_Aggiunte INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Aggiunte.Codice_Pacchetto=Abbonamenti_Strutture_Attivita.Codice_Abbonamento "
                            sSQL = sSQL & " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Abbonamenti_Strutture_Attivita.Codice='" & Attivita & "' AND Gestione_Aggiunte.Scaduta=0"
                            RDR2 = GetReaderFromSQL(sSQL, , 30)
                            If RDR2.HasRows Then
                                While RDR2.Read
                                    Abilitazione = 1
                                    AbilitaNext = 0
                                    If numsgl >= 0 And RDR2("Sedute") > 0 Then
                                        numsgl = numsgl + RDR2("Sedute") - RDR2("SeduteFatte")
                                        If RDR("APrenotazione") = -1 Then
                                            AbilitaNext = Conta_Prenotazioni(Cliente, DataLocale, BW_CStr(RDR2("Data_Fine")), BW_CStr(RDR2("Codice_Pacchetto")), CLng(RDR2("ID")), Attivita, 0, "", CLng(RDR2("ID_Pacchetto")), 0, "", 1)
                                        End If
                                        numsgl = numsgl - AbilitaNext
                                    Else
                                        numsgl = -1
                                    End If
                                End While
                            End If
                            RDR2.Close()
                        End If
                        If Abilitazione = 0 Then     'Non   Abilitato -> Prova Jolly
                            sSQL = "SELECT Gestione_Aggiunte.ID "
                            sSQL = sSQL & " FROM Gestione_Aggiunte INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Aggiunte.Codice_PacchettoM=Abbonamenti_Strutture_Attivita.Codice_Abbonamento "
                            ' The same open-structure match as the subscription version, but
                            ' through Codice_PacchettoM. It also grants numsgl -1.
                            sSQL = sSQL & " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Abbonamenti_Strutture_Attivita.Codice='" & Attivita & "' AND (Abbonamenti_Strutture_Attivita.Codice_Struttura Is Null OR Abbonamenti_Strutture_Attivita.Codice_Struttura='') AND Gestione_Aggiunte.Scaduta=0"
                            RDR2 = GetReaderFromSQL(sSQL, , 30)
                            If RDR2.HasRows Then
                                ' ABILITATO
                                Abilitazione = 1
                                numsgl = -1
                            End If
                            RDR2.Close()
                        End If
                        If Abilitazione = 0 Then         'Non   Abilitato -> Prova Next
                            sSQL = "SELECT Gestione_Aggiunte.ID, Gestione_Aggiunte.Codice_PacchettoM, Gestione_Aggiunte.Codice_Struttura, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Fine, Gestione_Aggiunte.Sedute, Gestione_Aggiunte.ID_Pacchetto, Gestione_Aggiunte.SeduteFatte "
                            ' Codice_PacchettoM packages matched through the add-on's
                            ' Codice_Struttura_Sost, counted like the others.
                            sSQL = sSQL & " FROM Gestione_Aggiunte INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Aggiunte.Codice_PacchettoM=Abbonamenti_Strutture_Attivita.Codice_Abbonamento AND Gestione_Aggiunte.Codice_Struttura_Sost=Abbonamenti_Strutture_Attivita.Codice_Struttura "
                            sSQL = sSQL & " WHERE Gestione_Aggiunte.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' AND Abbonamenti_Strutture_Attivita.Codice='" & Attivita & "' AND Gestione_Aggiunte.Scaduta=0"
                            RDR2 = GetReaderFromSQL(sSQL, , 30)
                            If RDR2.HasRows Then
                                While RDR2.Read
                                    Abilitazione = 1
                                    AbilitaNext = 0
                                    If numsgl >= 0 And RDR2("Sedute") > 0 Then
                                        numsgl = numsgl + RDR2("Sedute") - RDR2("SeduteFatte")
                                        If RDR("APrenotazione") = -1 Then
                                            AbilitaNext = Conta_Prenotazioni(Cliente, DataLocale, BW_CStr(RDR2("Data_Fine")), BW_CStr(RDR2("Codice_PacchettoM")), CLng(RDR2("ID")), Attivita, 0, "", CLng(RDR2("ID_Pacchetto")), 0, "", 1)
                                        End If
                                        numsgl = numsgl - AbilitaNext
                                    Else
                                        numsgl = -1
                                    End If
                                End While
                            End If
                            RDR2.Close()
                        End If
                        ' For non-free activities, this is the only place 2 is produced: no source
                        ' matched and Pren_ADebito_Web is zero. When Pren_ADebito_Web is nonzero,
                        ' the result stays 0.
                        If Abilitazione = 0 AndAlso DataAggiunta = 0 Then
                            Abilitazione = 2
                        End If
                    Else
                        ' Free activities: with Gratuito_Libero zero, only clients whose Stato is
                        ' 1 or 2 get access, with numsgl -1. Other clients get 2 and SEDISP stays
                        ' 0. With Gratuito_Libero set, every client gets access.
                        If GratuitoLibero = 0 Then
                            If WStato = 1 Or WStato = 2 Then
                                Abilitazione = 1
                                numsgl = -1
                            Else
                                Abilitazione = 2
                            End If
                        Else
                            Abilitazione = 1
                            numsgl = -1
                        End If
                    End If

                    ' Each session produces one ORARIO element, which is closed at the end of the
                    ' iteration.
                    Xml = Xml & "<ORARIO>"
                    Xml = Xml + "<ATTIVITA>" + Attivita + "</ATTIVITA>"
                    Xml = Xml & "<DESCRIZI><![CDATA[" & StringaZeroSeNullo(DescAttiv) & "]]></DESCRIZI>"
                    Xml = Xml & "<ATTPREN>" & BW_CStr(Abilitazione) & "</ATTPREN>"
                    ' SEDISP is -1 for unlimited access, and 0 when no entitlement was found.
                    Xml = Xml & "<SEDISP>" & BW_CStr(numsgl) & "</SEDISP>"

                    ' The query returns only Tipo 2 or 3, so one of these branches always sets the
                    ' table and column names used by the dynamic queries that follow.
                    Select Case Tipopren
                        Case 2
                            Tabella_Date_Attivita = "Gestione_Prenotazioni_Corsi"
                            Tabella_Anagrafica_Attivita = "Anagrafica_Corsi"
                            Tabella_Strutture_Attivita = "Corsi_Strutture"
                            Tabella_Personale_Attivita = "Corsi_Personale"
                            Campo_Codice_Attivita = "Codice_Corso"
                            Campo_ID_Attivita = "ID_Corso"
                        Case 3
                            Tabella_Date_Attivita = "Gestione_Prenotazioni_Servizi"
                            Tabella_Anagrafica_Attivita = "Anagrafica_Servizi"
                            Tabella_Strutture_Attivita = "Servizi_Strutture_Righe"
                            Tabella_Personale_Attivita = "Servizi_Personale_Righe"
                            Campo_Codice_Attivita = "Codice_Servizio"
                            Campo_ID_Attivita = "ID_Servizio"
                    End Select
                    ' Reads the activity's web-booking settings from its master table. TOP 1
                    ' together with Exit While takes only the first row.
                    sSQL = "SELECT TOP 1 APrenotazione, Durata_Std, Web_List, OraInizio_Pren, OraFine_Pren, Giorni_Pren_Web, Limite_Web, " & " WDay_Inizio_Web, DayAdd_Web, StartFascia_Web, Perc_Pren_Web, NoLista_Web, Fascia_Web, OraInizio_Pren_Web, " & " OraFine_Pren_Web, Vis_Addetto_Web, UM_Blocco, Limite_Blocco, Min_Pren_Blocco1, Ora_Pren_Web, Intervallo_Pren " & " FROM " & Tabella_Anagrafica_Attivita & " WHERE " & Campo_Codice_Attivita & "='" & Attivita & "'"
                    RDR3 = GetReaderFromSQL(sSQL, , 30)
                    If RDR3.HasRows Then
                        While RDR3.Read
                            Attivita_Pren = RDR3("APrenotazione")
                            Durata_Prenotazione = RDR3("Durata_Std")
                            Lista_Web = RDR3("Web_List")
                            If Not Nullo_Vuoto(RDR3("OraInizio_Pren")) Then
                                Sost_Attivita_Pren = Format(RDR3("OraInizio_Pren"), "HH:mm")
                            End If
                            If Not Nullo_Vuoto(RDR3("OraFine_Pren")) Then
                                Sost_Attivita_Pren = Format(RDR3("OraFine_Pren"), "HH:mm")
                            End If
                            ' Limite_Ore is loaded from Giorni_Pren_Web and is used below as a
                            ' number of days.
                            Limite_Ore = RDR3("Giorni_Pren_Web")
                            Limite = RDR3("Limite_Web")
                            Wk_Day_Inizio = RDR3("WDay_Inizio_Web")
                            Day_Add = RDR3("DayAdd_Web")
                            If Not Nullo_Vuoto(RDR3("StartFascia_Web")) Then
                                Start_Fascia_Web = Format(RDR3("StartFascia_Web"), "HH:mm")
                            Else
                                Start_Fascia_Web = Nothing
                            End If
                            MinOre = RDR3("Intervallo_Pren")
                            Perc_Pren_Web = RDR3("Perc_Pren_Web")
                            NoLista = RDR3("NoLista_Web")
                            ' Fascia_Web nonzero makes the OraInizio_Pren_Web / OraFine_Pren_Web
                            ' band decide the booking hours. When it is zero, the Ora_Pren_Web
                            ' rule on the last bookable day applies instead.
                            Fascia = RDR3("Fascia_Web")
                            If Not Nullo_Vuoto(RDR3("OraInizio_Pren_Web")) Then
                                OraInizio_Pren_Web = Format(RDR3("OraInizio_Pren_Web"), "HH:mm")
                            Else
                                OraInizio_Pren_Web = Nothing
                            End If
                            If Not Nullo_Vuoto(RDR3("OraFine_Pren_Web")) Then
                                OraFine_Pren_Web = Format(RDR3("OraFine_Pren_Web"), "HH:mm")
                            Else
                                OraFine_Pren_Web = Nothing
                            End If
                            Visualizza_Addetto = RDR3("Vis_Addetto_Web")
                            ' Wk_Day holds Ora_Pren_Web as HH:mm. It is compared with the current
                            ' time on the last day of the rolling window.
                            If Not Nullo_Vuoto(RDR3("Ora_Pren_Web")) Then
                                Wk_Day = Format(RDR3("Ora_Pren_Web"), "HH:mm")
                            Else
                                Wk_Day = Nothing
                            End If
                            UnitaMisura = RDR3("UM_Blocco")
                            Limite_Blocco = RDR3("Limite_Blocco")
                            Min_Pren_Blocco = RDR3("Min_Pren_Blocco1")
                            Exit While
                        End While
                    End If
                    RDR3.Close()

                    Xml = Xml & "<CODLEZIONE>" & BW_CStr(IdAttivita) & "</CODLEZIONE>"
                    ' Builds the HH:mm-HH:mm range, for example 09:00-10:00. It is written into an
                    ' inner ORARIO element nested inside the session's ORARIO wrapper.
                    WAddetto = Format(CDate(DaOre), "HH:mm") & "-" & Format(CDate(AOre), "HH:mm")
                    Xml = Xml + "<ORARIO>" + WAddetto + "</ORARIO>"
                    ' The default status 1 survives only if no check below overrides it.
                    Class_SalaVisi = 1
                    ' Attivita_Pren chooses the calculation: -1 computes places and booking
                    ' windows, 0 counts enrolled clients, and 1 offers one open place.
                    Select Case Attivita_Pren
                        Case -1
                            ' Reset for each session, so an earlier activity's limit date does not
                            ' apply here.
                            Data_Calendario = Nothing
                            ' A nonzero Limite uses a weekly opening rule. The weekday, day offset
                            ' and start time must all be set; otherwise no date limit is applied.
                            If Limite <> 0 Then
                                If Not Nullo_Vuoto(Wk_Day_Inizio) And Not Nullo_Vuoto(Day_Add) And Not Nullo_Vuoto(Start_Fascia_Web) Then
                                    ' Worked examples with Day_Add 2: if today is Wednesday (3)
                                    ' and the start day is Friday (5), the limit is today + 5 - 3
                                    ' + 2, a Sunday. If today is Friday and the start day is
                                    ' Wednesday, the code steps back 2 days to Wednesday and then
                                    ' adds 7 + 2, giving the Friday of the following week.
                                    If wDayRif2 < CDbl(Wk_Day_Inizio) Then
                                        Data_Calendario = DateAdd("d", CDbl(Wk_Day_Inizio) - wDayRif2 + Day_Add, DataLocale)
                                    ElseIf wDayRif2 = CDbl(Wk_Day_Inizio) Then
                                        ' On the start day itself, once the current time reaches
                                        ' StartFascia_Web the limit moves a week ahead; before
                                        ' that time it is today + Day_Add.
                                        If DateTime.Compare(CDate(OraLocale), CDate(Start_Fascia_Web)) >= 0 Then
                                            Data_Calendario = DateAdd("d", 7 + Day_Add, DataLocale)
                                        Else
                                            Data_Calendario = DateAdd("d", Day_Add, DataLocale)
                                        End If
                                    Else
                                        Data_CalAdd = DateAdd("d", CDbl(Wk_Day_Inizio) - wDayRif2, DataLocale)
                                        Data_Calendario = DateAdd("d", 7 + Day_Add, Data_CalAdd)
                                    End If
                                End If
                            ElseIf Limite_Ore > 0 Then
                                ' Rolling window: Limite_Ore 3 gives today + 2, so today and the
                                ' next two days are bookable.
                                Data_Calendario = DateAdd("d", Limite_Ore - 1, DataLocale)
                            Else
                                Data_Calendario = Nothing
                            End If
                            ' The web share of capacity is truncated with Fix. For example, 25
                            ' places at 40% give 10, and 7 places at 50% give 3.5, which becomes
                            ' 3.
                            If Perc_Pren_Web = 0 Then
                                PostiPrenotabili = 0
                            Else
                                PostiPrenotabili = Fix(MaxClienti / 100 * Perc_Pren_Web)
                            End If
                            ' Enrolled counts bookings with Enroll nonzero for this session and
                            ' date, and Prenotati below counts those with Enroll zero. Enrolled is
                            ' also used by the block check further down.
                            Enrolled = DCountQ("*", Tabella_Date_Attivita, "Enroll<>0 And " & Campo_Codice_Attivita & "=" & CChrQ(Attivita) & " And " & Campo_ID_Attivita & "=" & IdAttivita & " And Data_Prenotazione=" & Data_SqlQ(Datarif), 0)
                            ' A MaxClienti of 0 or less skips the seat arithmetic. One place is
                            ' offered, and PostiDisp -1 marks the session as unlimited.
                            If MaxClienti > 0 Then
                                Prenotati = DCountQ("*", Tabella_Date_Attivita, "Enroll=0 And " & Campo_Codice_Attivita & "=" & CChrQ(Attivita) & " And " & Campo_ID_Attivita & "=" & IdAttivita & " And Data_Prenotazione=" & Data_SqlQ(Datarif), 0)
                                ' Free seats are clamped at 0, so overbooking never produces a
                                ' negative figure.
                                PostiDisp = MaxClienti - Enrolled
                                If PostiDisp < 0 Then
                                    PostiDisp = 0
                                End If
                                ' A full session gets status 5 when NoLista is -1, and 0
                                ' otherwise.
                                If PostiDisp <= 0 Then
                                    PostiPren = 0
                                    If NoLista = -1 Then
                                        Class_SalaVisi = 5
                                    Else
                                        Class_SalaVisi = 0
                                    End If
                                ElseIf Prenotati > 0 And NoLista = 0 Then
                                    PostiPren = 0
                                    Class_SalaVisi = 0
                                ElseIf PostiPrenotabili > 0 Then
                                    '
                                    'Verifica se già prenotato online
                                    '
                                    Prenotati_Online = DCountQ("*", Tabella_Date_Attivita, "Web_Pren<>0 And Enroll<>0 And " & Campo_Codice_Attivita & "=" & CChrQ(Attivita) & " And " & Campo_ID_Attivita & "=" & IdAttivita & " And Data_Prenotazione=" & Data_SqlQ(Datarif), 0)
                                    ' Example: capacity 20 with 12 enrolled gives PostiDisp 8; a
                                    ' 50% share gives 10, and with 6 online bookings PostiPren =
                                    ' 10 - 6 = 4, which is kept because it is below 8. With 18
                                    ' enrolled and 9 online, 1 is left, which the cap at PostiDisp
                                    ' 2 also keeps.
                                    If Prenotati_Online >= PostiPrenotabili Then
                                        PostiPren = 0
                                        If NoLista = -1 Then
                                            Class_SalaVisi = 5
                                        Else
                                            Class_SalaVisi = 0
                                        End If
                                    Else
                                        If Prenotati > 0 And NoLista = 0 Then
                                            PostiPren = 0
                                            Class_SalaVisi = 0
                                        Else
                                            PostiPren = PostiPrenotabili - Prenotati_Online
                                        End If
                                        ' Web places can never exceed the seats that are actually
                                        ' free.
                                        If PostiPren > PostiDisp Then
                                            PostiPren = PostiDisp
                                        End If
                                    End If
                                Else
                                    ' With no web share configured, no places are offered; the
                                    ' status changes to 0 only when Enroll-zero bookings exist and
                                    ' NoLista is 0.
                                    PostiPren = 0
                                    If Prenotati > 0 And NoLista = 0 Then
                                        Class_SalaVisi = 0
                                    End If
                                End If
                            Else
                                MaxClienti = 1
                                Prenotati = 0
                                PostiPren = 1
                                PostiDisp = -1
                            End If
                            ' Each window check that fails sets PostiPren to 0 and the status to
                            ' 4. These checks only lower availability and never restore it.
                            If Apertura = 0 Then
                                PostiPren = 0
                                Class_SalaVisi = 4
                            Else
                                ' With Fascia_Web set, booking is allowed only between
                                ' OraInizio_Pren_Web and OraFine_Pren_Web on the current clock;
                                ' either bound may be missing.
                                If Fascia <> 0 Then
                                    If Not Nullo_Vuoto(OraInizio_Pren_Web) Then
                                        If DateTime.Compare(CDate(OraLocale), CDate(OraInizio_Pren_Web)) < 0 Then
                                            PostiPren = 0
                                            Class_SalaVisi = 4
                                        End If
                                    End If
                                    If Not Nullo_Vuoto(OraFine_Pren_Web) Then
                                        If DateTime.Compare(CDate(OraLocale), CDate(OraFine_Pren_Web)) > 0 Then
                                            PostiPren = 0
                                            Class_SalaVisi = 4
                                        End If
                                    End If
                                Else
                                    ' Without a band, on the last day of the rolling window (today
                                    ' + Limite_Ore - 1 equals Datarif) booking opens only at
                                    ' Ora_Pren_Web. Example: with Limite_Ore 2, Datarif tomorrow
                                    ' and Ora_Pren_Web 14:00, the session is closed before 14:00
                                    ' today.
                                    If Limite_Ore > 0 Then
                                        If Not Nullo_Vuoto(Wk_Day) Then
                                            If DateAdd("d", Limite_Ore - 1, DataLocale) = CDate(Datarif) Then
                                                If DateTime.Compare(CDate(OraLocale), CDate(Wk_Day)) < 0 Then
                                                    PostiPren = 0
                                                    Class_SalaVisi = 4
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                '
                                '	Limite_Data - Se applicato: ci si può prenotare fino alla data in cui è applicato il limite (es. se il limite è il 17 luglio, le prenotazioni dovranno essere antecedenti o al max contemporanee al 17 luglio)
                                '
                                If Not Nullo_Vuoto(Data_Calendario) Then
                                    ' Skipped when Apertura is 0, because the session has already
                                    ' been closed with status 4.
                                    If DateTime.Compare(CDate(Datarif), CDate(Data_Calendario)) > 0 Then
                                        PostiPren = 0
                                        Class_SalaVisi = 4
                                    End If
                                End If
                            End If
                            '
                            '	Limite_Blocco - Se il limite è impostato, il primo blocco di attività può essere fissato solo in una certa finestra temporale 
                            '	(es. 30 minuti se l'unità di misura del limite è "minuti", le prime due lezioni di 60 minuti possono essere prenotate solo 30 minuti prima dell'orario di inizio della lezione). 
                            '	In questa tipologia di scadenza si andrà ad utilizzare sia il limite che il numero minimo di prenotazioni che devono essere effettuate.
                            '
                            If Limite_Blocco > 0 Then
                                ' The session start as a full date-time on Datarif. DiffComp is
                                ' the number of minutes from now to that start, and it is negative
                                ' once the session has begun.
                                OraComp = CDate(Format(CDate(Datarif), "dd/MM/yyyy") & " " & Format(CDate(DaOre), "HH:mm"))
                                DiffComp = DateDiff("n", Now, CDate(OraComp))
                                DiffGiorni = DateDiff("d", DataLocale, CDate(Datarif))
                                ' Unit 0 compares whole days, with DiffGiorni replacing DiffComp;
                                ' unit 1 turns hours into minutes; unit 2 uses minutes as they
                                ' are. Example: unit 1 with a limit of 2 gives 120, and an 18:00
                                ' session viewed at 16:30 has DiffComp 90, which is inside the
                                ' limit.
                                Select Case UnitaMisura
                                    Case 0
                                        MinutiDiff = Limite_Blocco
                                        DiffComp = DiffGiorni
                                    Case 1
                                        MinutiDiff = Limite_Blocco * 60
                                    Case 2
                                        MinutiDiff = Limite_Blocco
                                End Select
                                ' Inside the limit, or once started, the session closes unless
                                ' Min_Pren_Blocco is positive and Enrolled has reached it. For
                                ' example, a minimum of 3 with 2 enrolled closes it, while 3
                                ' enrolled leaves it open.
                                If DiffComp < 0 Or DiffComp < MinutiDiff Then
                                    If Min_Pren_Blocco > 0 Then
                                        If Enrolled < Min_Pren_Blocco Then
                                            PostiPren = 0
                                            Class_SalaVisi = 4
                                        End If
                                    Else
                                        PostiPren = 0
                                        Class_SalaVisi = 4
                                    End If
                                End If
                            End If
                            ' The client's own bookings override the earlier statuses: Enroll
                            ' nonzero gives 2 and Enroll zero gives 3. The Enroll-zero check runs
                            ' second, so 3 wins when both exist.
                            If DExistsQ("*", Tabella_Date_Attivita, "Enroll<>0 And " & Campo_Codice_Attivita & "=" & CChrQ(Attivita) & " And " & Campo_ID_Attivita & "=" & IdAttivita & " And Data_Prenotazione=" & Data_SqlQ(Datarif) & " And Codice_Cliente='" & Replace(Cliente, "'", "''") & "'") = 1 Then
                                Class_SalaVisi = 2
                            End If
                            If DExistsQ("*", Tabella_Date_Attivita, "Enroll=0 And " & Campo_Codice_Attivita & "=" & CChrQ(Attivita) & " And " & Campo_ID_Attivita & "=" & IdAttivita & " And Data_Prenotazione=" & Data_SqlQ(Datarif) & " And Codice_Cliente='" & Replace(Cliente, "'", "''") & "'") = 1 Then
                                Class_SalaVisi = 3
                            End If
                            ' The timetable ID goes in the course slot or the service slot
                            ' depending on Tipopren. A nonzero result overrides everything else:
                            ' it zeroes the counts and sets status 6.
                            Select Case Tipopren
                                Case 2
                                    Festivita = Giorno_Festivo(1, Datarif, Attivita, DaOre, IdAttivita, 0)
                                Case 3
                                    Festivita = Giorno_Festivo(1, Datarif, Attivita, DaOre, 0, IdAttivita)
                            End Select
                            If Festivita <> 0 Then
                                PostiPren = 0
                                Prenotati = 0
                                PostiDisp = 0
                                Class_SalaVisi = 6
                            End If
                        Case 0
                            ' For enrolment-based activities, Prenotati counts the Enroll-zero
                            ' rows in Clienti_Frequenze_Corsi for this course and timetable ID.
                            Prenotati = DCountQ("Codice_Cliente", "Clienti_Frequenze_Corsi", "Codice_Corso=" & CChrQ(Attivita) & " And ID_Corso=" & IdAttivita & " And Enroll=0", 1)
                            Enrolled = 0
                            ' Enrolled adds up four distinct-client counts over unexpired, in-use
                            ' enrolments with this structure code. Subscriptions and add-ons are
                            ' each split by Data_Inizio on or before Datarif and after it, so the
                            ' four queries together cover every start date.
                            sSQL = "SELECT COUNT(DISTINCT Clienti_Frequenze_Corsi.Codice_Cliente) AS Cont " & " FROM Clienti_Frequenze_Corsi INNER JOIN Iscrizioni_Strutture ON Clienti_Frequenze_Corsi.ID_Iscrizione=Iscrizioni_Strutture.ID " & " WHERE Clienti_Frequenze_Corsi.ID_Corso=" & IdAttivita & " AND Iscrizioni_Strutture.Codice_Struttura=" & CChrQ(Attivita) & " AND Iscrizioni_Strutture.Scaduta=0 AND Iscrizioni_Strutture.Data_Inizio<=" & Data_SqlQ(Datarif) & " AND Clienti_Frequenze_Corsi.Enroll<>0 AND Clienti_Frequenze_Corsi.InUso<>0"
                            RDR3 = GetReaderFromSQL(sSQL, , 30)
                            If RDR3.HasRows Then
                                While RDR3.Read
                                    Enrolled = Enrolled + RDR3("Cont")
                                    Exit While
                                End While
                            End If
                            RDR3.Close()
                            sSQL = "SELECT COUNT(DISTINCT Clienti_Frequenze_Corsi.Codice_Cliente) AS Cont " & " FROM Clienti_Frequenze_Corsi INNER JOIN Gestione_Aggiunte ON Clienti_Frequenze_Corsi.ID_Aggiunta=Gestione_Aggiunte.ID " & " WHERE Clienti_Frequenze_Corsi.ID_Corso=" & IdAttivita & " AND Gestione_Aggiunte.Codice_Struttura=" & CChrQ(Attivita) & " AND Gestione_Aggiunte.Scaduta=0 AND Gestione_Aggiunte.Data_Inizio<=" & Data_SqlQ(Datarif) & " AND Clienti_Frequenze_Corsi.Enroll<>0 AND Clienti_Frequenze_Corsi.InUso<>0"
                            RDR3 = GetReaderFromSQL(sSQL, , 30)
                            If RDR3.HasRows Then
                                While RDR3.Read
                                    Enrolled = Enrolled + RDR3("Cont")
                                    Exit While
                                End While
                            End If
                            RDR3.Close()
                            sSQL = "SELECT COUNT(DISTINCT Clienti_Frequenze_Corsi.Codice_Cliente) AS Cont " & " FROM Clienti_Frequenze_Corsi INNER JOIN Iscrizioni_Strutture ON Clienti_Frequenze_Corsi.ID_Iscrizione=Iscrizioni_Strutture.ID " & " WHERE Clienti_Frequenze_Corsi.ID_Corso=" & IdAttivita & " AND Iscrizioni_Strutture.Codice_Struttura=" & CChrQ(Attivita) & " AND Iscrizioni_Strutture.Scaduta=0 AND Iscrizioni_Strutture.Data_Inizio>" & Data_SqlQ(Datarif) & " AND Clienti_Frequenze_Corsi.Enroll<>0 AND Clienti_Frequenze_Corsi.InUso<>0"
                            RDR3 = GetReaderFromSQL(sSQL, , 30)
                            If RDR3.HasRows Then
                                While RDR3.Read
                                    Enrolled = Enrolled + RDR3("Cont")
                                    Exit While
                                End While
                            End If
                            RDR3.Close()
                            sSQL = "SELECT COUNT(DISTINCT Clienti_Frequenze_Corsi.Codice_Cliente) AS Cont " & " FROM Clienti_Frequenze_Corsi INNER JOIN Gestione_Aggiunte ON Clienti_Frequenze_Corsi.ID_Aggiunta=Gestione_Aggiunte.ID " & " WHERE Clienti_Frequenze_Corsi.ID_Corso=" & IdAttivita & " AND Gestione_Aggiunte.Codice_Struttura=" & CChrQ(Attivita) & " AND Gestione_Aggiunte.Scaduta=0 AND Gestione_Aggiunte.Data_Inizio>" & Data_SqlQ(Datarif) & " AND Clienti_Frequenze_Corsi.Enroll<>0 AND Clienti_Frequenze_Corsi.InUso<>0"
                            RDR3 = GetReaderFromSQL(sSQL, , 30)
                            If RDR3.HasRows Then
                                While RDR3.Read
                                    Enrolled = Enrolled + RDR3("Cont")
                                    Exit While
                                End While
                            End If
                            RDR3.Close()
                            ' This kind always gets status 4 unless the holiday check sets 6.
                            Class_SalaVisi = 4
                            If MaxClienti > 0 Then
                                ' Places are capacity minus enrolled clients. PostiDisp is -1 in
                                ' both branches.
                                PostiPren = MaxClienti - Enrolled
                                PostiDisp = -1
                            Else
                                PostiPren = 1
                                PostiDisp = -1
                            End If
                            Select Case Tipopren
                                Case 2
                                    Festivita = Giorno_Festivo(1, Datarif, Attivita, DaOre, IdAttivita, 0)
                                Case 3
                                    Festivita = Giorno_Festivo(1, Datarif, Attivita, DaOre, 0, IdAttivita)
                            End Select
                            If Festivita <> 0 Then
                                PostiPren = 0
                                Prenotati = 0
                                PostiDisp = 0
                                Class_SalaVisi = 6
                            End If
                            CodiceNL = "(" & PostiPren & " - " & Prenotati & ")"
                        ' This kind always offers exactly one place unless a holiday closes it.
                        Case 1
                            Class_SalaVisi = 4
                            MaxClienti = 1
                            Enrolled = 0
                            Prenotati = 0
                            PostiPren = 1
                            PostiDisp = -1
                            Select Case Tipopren
                                Case 2
                                    Festivita = Giorno_Festivo(1, Datarif, Attivita, DaOre, IdAttivita, 0)
                                Case 3
                                    Festivita = Giorno_Festivo(1, Datarif, Attivita, DaOre, 0, IdAttivita)
                            End Select
                            If Festivita <> 0 Then
                                PostiPren = 0
                                Prenotati = 0
                                PostiDisp = 0
                                Class_SalaVisi = 6
                            End If
                    End Select
                    ' Cerca Codice
                    Codice_Sala = 0
                    ' Room lookup: the default room comes from the structures table by timetable
                    ' ID. It is replaced by the Agenda_Struttura row for this date whose
                    ' Codice_Sostituto is that default, and is then resolved to a description.
                    Desc_Codice = Nothing
                    sSQL = "SELECT TOP 1 " & Tabella_Strutture_Attivita & ".Cd_SubStruttura " & " FROM " & Tabella_Strutture_Attivita & " WHERE " & Tabella_Strutture_Attivita & "." & Campo_ID_Attivita & "=" & IdAttivita
                    RDR3 = GetReaderFromSQL(sSQL, , 30)
                    If RDR3.HasRows Then
                        While RDR3.Read
                            Codice_Sala = RDR3("Cd_SubStruttura")
                            Exit While
                        End While
                    End If
                    RDR3.Close()
                    If Not Nullo_Vuoto(Codice_Sala) Then
                        ' The agenda row is matched on activity code, date, timetable ID (IDProv)
                        ' and the default room in Codice_Sostituto.
                        sSQL = "SELECT TOP 1 Cd_SubStruttura " & " FROM Agenda_Struttura " & " WHERE Codice2=" & CChrQ(Attivita) & " AND Data_Prenotazione=" & Data_SqlQ(Datarif) & " AND IDProv=" & IdAttivita & " AND Codice_Sostituto=" & Codice_Sala
                        RDR3 = GetReaderFromSQL(sSQL, , 30)
                        If RDR3.HasRows Then
                            While RDR3.Read
                                Codice_Sala = RDR3("Cd_SubStruttura")
                                Exit While
                            End While
                        End If
                        RDR3.Close()
                        ' Desc_Codice stays Nothing when no description row exists;
                        ' StringaZeroSeNullo then decides what DESCODICE carries.
                        sSQL = "SELECT TOP 1 Descrizione " & " FROM Anagrafica_SubStrutture" & " WHERE Cd_SubStruttura=" & Codice_Sala
                        RDR3 = GetReaderFromSQL(sSQL, , 30)
                        If RDR3.HasRows Then
                            While RDR3.Read
                                Desc_Codice = RDR3("Descrizione")
                                Exit While
                            End While
                        End If
                        RDR3.Close()
                    End If
                    ' Cerca Operatore
                    CodServ = Nothing
                    ' The operator is looked up only when Vis_Addetto_Web is nonzero. Otherwise
                    ' CodServ stays Nothing and only the place counts are shown.
                    If Visualizza_Addetto Then
                        sSQL = "SELECT TOP 1 " & Tabella_Personale_Attivita & ".Codice" & " FROM " & Tabella_Personale_Attivita & " WHERE " & Tabella_Personale_Attivita & "." & Campo_ID_Attivita & "=" & IdAttivita
                        RDR3 = GetReaderFromSQL(sSQL, , 30)
                        If RDR3.HasRows Then
                            While RDR3.Read
                                CodServ = RDR3("Codice")
                                Exit While
                            End While
                        End If
                        RDR3.Close()
                    End If

                    If Not Nullo_Vuoto(CodServ) Then
                        ' The first two characters of the staff code choose the staff master
                        ' table, the agenda table and the code column. For example, a code
                        ' starting with ME uses the Medici/Medico tables.
                        LinkCod_Sost = Left(CodServ, 2)
                        Select Case LinkCod_Sost
                            Case "IS"
                                Tabella_Anagrafica_Personale = "Anagrafica_Istruttori"
                                Tabella_Personale_Attivita_Next = "Agenda_Istruttore"
                                Campo_Codice_Personale_Next = "Codice_Istruttore"
                            Case "ME"
                                Tabella_Anagrafica_Personale = "Anagrafica_Medici"
                                Tabella_Personale_Attivita_Next = "Agenda_Medico"
                                Campo_Codice_Personale_Next = "Codice_Medico"
                            Case "FI"
                                Tabella_Anagrafica_Personale = "Anagrafica_Fisioterapisti"
                                Tabella_Personale_Attivita_Next = "Agenda_Fisioterapista"
                                Campo_Codice_Personale_Next = "Codice_Fisioterapista"
                            Case "ET"
                                Tabella_Anagrafica_Personale = "Anagrafica_Estetisti"
                                Tabella_Personale_Attivita_Next = "Agenda_Estetista"
                                Campo_Codice_Personale_Next = "Codice_Estetista"
                        End Select
                        ' An agenda entry for this date whose Codice_Sostituto is the default
                        ' operator replaces CodServ, so the substitute's name is shown.
                        sSQL = "SELECT TOP 1 " & Campo_Codice_Personale_Next & " AS Codice " & " FROM " & Tabella_Personale_Attivita_Next & " WHERE Codice2=" & CChrQ(Attivita) & " AND Data_Appuntamento=" & Data_SqlQ(Datarif) & " AND IDProv=" & IdAttivita & " AND Codice_Sostituto='" & CodServ & "'"
                        RDR3 = GetReaderFromSQL(sSQL, , 30)
                        If RDR3.HasRows Then
                            While RDR3.Read
                                CodServ = RDR3("Codice")
                                Exit While
                            End While
                        End If
                        RDR3.Close()

                        ' The counts-only text is set first and is kept when no name row is found.
                        ' When a name is found, the text becomes the name followed by the counts;
                        ' for example, PostiPren 4 and Prenotati 1 give "(4 - 1)" after the name.
                        CodiceNL = "(" & PostiPren & " - " & Prenotati & ")"
                        sSQL = "SELECT TOP 1 " & Tabella_Anagrafica_Personale & ".Nome " & " FROM " & Tabella_Anagrafica_Personale & " WHERE " & Tabella_Anagrafica_Personale & "." & Campo_Codice_Personale_Next & "='" & CodServ & "'"
                        RDR3 = GetReaderFromSQL(sSQL, , 30)
                        If RDR3.HasRows Then
                            While RDR3.Read
                                CodiceNL = RDR3("Nome") & " (" & PostiPren & " - " & Prenotati & ")"
                                Exit While
                            End While
                        End If
                        RDR3.Close()
                    Else
                        CodiceNL = "(" & PostiPren & " - " & Prenotati & ")"
                    End If
                    ' Suffixes mark the client's own booking, but only for bookable activities:
                    ' status 2 appends (P) and 3 appends (A). A holiday (status 6) adds no suffix.
                    If Attivita_Pren = -1 Then
                        Select Case Class_SalaVisi
                            Case 2
                                CodiceNL = CodiceNL & " (P)"
                            Case 3
                                CodiceNL = CodiceNL & " (A)"
                        End Select
                    End If
                    ' ISTRUTTORE carries the operator and places text, ISTRUTTORE2 carries
                    ' PostiDisp (-1 when there is no limit), and FLABIL carries the status.
                    Xml = Xml & "<ISTRUTTORE><![CDATA[" & StringaZeroSeNullo(CodiceNL) & "]]></ISTRUTTORE>"
                    Xml = Xml & "<ISTRUTTORE2>" & BW_CStr(PostiDisp) & "</ISTRUTTORE2>"
                    Xml = Xml & "<FLABIL>" & BW_CStr(Class_SalaVisi) & "</FLABIL>"
                    Xml = Xml & "<DATA>" & Datarif & "</DATA>"
                    ' CODICEP, CODICES and CODICEM are always written empty, which keeps the
                    ' element set the same for every session.
                    Xml = Xml & "<CODICEP></CODICEP>"
                    Xml = Xml & "<CODICES></CODICES>"
                    Xml = Xml & "<CODICEM></CODICEM>"
                    Xml = Xml & "<DESCODICE><![CDATA[" & StringaZeroSeNullo(Desc_Codice) & "]]></DESCODICE>"
                    ' The links come from the outer timetable reader, which is still positioned on
                    ' the current row.
                    Xml = Xml & "<SITOWEB><![CDATA[" & LinkZeroSeNullo(RDR("SitoWeb")) & "]]></SITOWEB>"
                    Xml = Xml & "<VIDEOLINK><![CDATA[" & LinkZeroSeNullo(RDR("VideoLink")) & "]]></VIDEOLINK>"
                    Xml = Xml & "</ORARIO>"
                End While
            Else
                'Nessun record da inviare

                Xml = Xml & "<ORARIO>"
                ' When no session matches, a single placeholder ORARIO with every element empty is
                ' sent, so the output always contains at least one ORARIO.
                Xml = Xml & "<ATTIVITA></ATTIVITA>"
                Xml = Xml & "<DESCRIZI></DESCRIZI>"
                Xml = Xml & "<ATTPREN></ATTPREN>"
                Xml = Xml & "<SEDISP></SEDISP>"
                Xml = Xml & "<CODLEZIONE></CODLEZIONE>"
                Xml = Xml & "<ORARIO></ORARIO>"
                Xml = Xml & "<ISTRUTTORE></ISTRUTTORE>"
                Xml = Xml & "<ISTRUTTORE2></ISTRUTTORE2>"
                Xml = Xml & "<FLABIL></FLABIL>"
                Xml = Xml & "<DATA></DATA>"
                Xml = Xml & "<CODICEP></CODICEP>"
                Xml = Xml & "<CODICES></CODICES>"
                Xml = Xml & "<CODICEM></CODICEM>"
                Xml = Xml & "<DESCODICE></DESCODICE>"
                Xml = Xml & "<SITOWEB></SITOWEB>"
                Xml = Xml & "<VIDEOLINK></VIDEOLINK>"
                Xml = Xml & "</ORARIO>"
            End If
            RDR.Close()
        Catch ex As Exception
            ' Any exception ends the loop. The ORARIO content appended so far stays in Xml,
            ' followed by ESITO 0 and the exception message.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            ' Err.Number is filled by Visual Basic from the caught exception.
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' Runs on both the normal and the error path, so the caller always receives ESITO,
            ' ERRMSG and the closing ORARI tag.
            Xml = Xml & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            Xml = Xml & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Xml = Xml & "</ORARI>"
            Caricamento_Calendario_Next = Xml
            RDR = Nothing
            RDR3 = Nothing
            RDR2 = Nothing
            ' The shared connection is closed on exit, including after an error.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try
    End Function

End Class
