' Builds an XML-style text for a client and an activity that reports, for each of the seven days
' starting at Data1, whether the activity can be booked (FLAG 0 or 1), followed by the client's
' entitlement state (ATTPREN) and remaining sessions (SEDISP). The two-letter prefix of the
' activity code selects a structure, course or service settings table. Entitlement is then worked
' out by querying subscriptions and packages in a fixed order, counting future bookings through
' Conta_Prenotazioni. Day availability comes either from weekly timetable rows (courses or
' services that have them) or from the configured booking hours and slot length. The shared cnGlob
' connection and the class-level TuttoOK, MsgErrore and ID_Sessione are read and written here, and
' the connection is closed in Finally.
Imports MailKit.Net.Smtp
Imports MailKit
Imports System.Net.Security
Imports MimeKit
Imports MimeKit.Text
Imports System.Security.Cryptography.X509Certificates


Partial Public Class clsWebClass

    ''' <summary>
    ''' Data1 and Data2 must convert to dates. Data1 is the first of the seven reported days, and
    ''' Data2 only bounds the validity checks in the timetable query. CodiceP's prefix (IS, ME, FI,
    ''' ET) picks a professional's agenda, and CodiceS is a numeric substructure id that overrides
    ''' hours and duration in the slot path.
    ''' </summary>
    Function Caricamento_Giorni(ByRef Cliente As String, ByRef Attivita As String, ByRef Data1 As String, ByRef Data2 As String, ByRef CodiceS As String, ByRef CodiceP As String) As String

        Dim Ritorno As String
        Dim DaOra, AOra, EXS, TOT
        Dim i As Integer
        Dim GiorniTempChiusura
        Dim GiornoSettimana2, GiornoSettimana1, GiornoSettimanaOggi As Short
        Dim FlTab As Short
        Dim CheckC As Short
        Dim FasciaMin As Short
        Dim StrutturaFasce, ServizioFasce, CorsoFasce As String
        Dim DataOK As String
        Dim Durata As Short
        Dim DataPOK As String
        Dim OraPOK As String
        Dim Disponibile
        Dim Tabella, TabellaAnagrafica, TabellaDisp, TabellaAppunt, CampoAttivita, CampoIDAttivita As String
        Dim GiornoIni
        Dim OraGiorno
        Dim OraIniD, OraFinD
        Dim OraGiornoI, OraInizioFP As Date
        Dim OraFineFP As Date
        Dim GiornoW As Object, NumCliInCorso As Integer
        Dim GiornoWP As Integer
        Dim ValidoP As Short
        Dim Flag_Chiusura As Boolean
        Dim DataP, OraP, CodiceI
        Dim NomeTabella As String
        Dim NomeCampo As String
        Dim AppuntamentoWebOK As Short
        Dim TipoEnte As Short
        Dim PrenAttuali As Short
        Dim SenzaLimitiPren As Short
        Dim SedutePiano As Short
        Dim NPrenotatePrec As Short
        Dim NonGestiti As Short
        Dim FlagPart2 As Boolean
        Dim GiorniTemp As Double
        Dim Convenzionato As Short

        Dim NomeFunzione As String = "Caricamento_Giorni"

        ' A new random session id is stored in the class-level ID_Sessione on each call.
        ID_Sessione = Genera_Random()

        EXS = " ID_Sessione=" & ID_Sessione



        Dim rdTemp As SqlClient.SqlDataReader
        Dim rdGiorni As SqlClient.SqlDataReader
        ' The root tag is opened here and closed in Finally, so both the early empty-activity exit
        ' and the error path return a closed ORARI element.
        Ritorno = "<ORARI>"
        Try

            ' The class-wide connection is reused and opened only when needed. Finally closes it,
            ' so it is not left open for the caller after this method returns.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Today's date as a dd/MM/yyyy string; it is converted back with CDate so days before
            ' today skip their availability checks and report FLAG 0.
            Dim StrOraOdierna = Format(Today, "dd/MM/yyyy")


            ' The current time as HH:mm, used only in the timetable path to decide whether a row
            ' for today has not yet ended.
            Dim StrOraCorrente = Format(Now, "HH:mm")


            Dim TempChiusura As Short

            ' These class-level result fields are reset for this call; Catch sets them on failure
            ' and Finally writes them into ESITO and ERRMSG.
            TuttoOK = 1
            MsgErrore = Nothing

            Dim rdEsterno As SqlClient.SqlDataReader

            ' The client's Stato value matters only for free activities, where 1 or 2 counts as
            ' entitled.
            TempChiusura = DLookUpQ("Stato", "Anagrafica_Clienti", "Codice_Cliente=" & CChrQ(Cliente))

            ' An empty activity code ends the work at once. Because GoTo leaves the Try block,
            ' Finally still runs, appends ESITO, ERRMSG and the closing tag, and sets the full
            ' string as the result.
            If Nullo_Vuoto(Attivita) Then
                Caricamento_Giorni = Ritorno
                GoTo EscidalBK
            End If

            ' vbMonday numbers Monday as 1 through Sunday as 7, the same convention the
            ' GiornoSettimana filter uses later.
            GiornoSettimanaOggi = Weekday(Today, vbMonday)
            GiornoSettimana1 = Weekday(Data1, vbMonday)
            GiornoSettimana2 = Weekday(Data2, vbMonday)


            ' CodiceI becomes 1 only for a course or service that has rows in its timetable table.
            ' It chooses the timetable-based availability path instead of the hour-slot walk.
            CodiceI = 0


            ' Global setting read from the first settings row; it is consulted only when the
            ' activity itself is free (Gratuito not 0).
            Dim SenzaLimitiGenerali As Short = DLookUpQ("Gratuito_Libero", "Impostazioni_Funzionamento", "(1=1)")
            Dim StipulaGratuito As Short


            ' The first two characters choose the entity type (1 structure, 2 course, 3 service)
            ' and its settings table. The structure query returns constant 0 for NoLista_Web and
            ' Vis_Addetto_Web so all three queries share one column list.
            Select Case Left(Attivita, 2)

                Case "ST"
                    TipoEnte = 1

                    Tabella = "SELECT TOP 1 APrenotazione, Durata_Std, Web_List, OraInizio_Pren, OraFine_Pren, Giorni_Pren_Web, Limite_Web, " &
                        " WDay_Inizio_Web, DayAdd_Web, StartFascia_Web, MaxClienti_Web, Perc_Pren_Web, 0 AS NoLista_Web, Fascia_Web, OraInizio_Pren_Web, " &
                        " OraFine_Pren_Web, 0 AS Vis_Addetto_Web, UM_Blocco, Limite_Blocco, Min_Pren_Blocco1, Ora_Pren_Web, Intervallo_Pren, Gratuito, Pren_ADebito_Web " &
                        " FROM Anagrafica_Strutture " &
                        " WHERE Codice_Struttura=" & CChrQ(Attivita)
                Case "CS"
                    TipoEnte = 2

                    Tabella = "SELECT TOP 1 APrenotazione, Durata_Std, Web_List, OraInizio_Pren, OraFine_Pren, Giorni_Pren_Web, Limite_Web, " &
                        " WDay_Inizio_Web, DayAdd_Web, StartFascia_Web, MaxClienti_Web, Perc_Pren_Web, NoLista_Web, Fascia_Web, OraInizio_Pren_Web, " &
                        " OraFine_Pren_Web, Vis_Addetto_Web, UM_Blocco, Limite_Blocco, Min_Pren_Blocco1, Ora_Pren_Web, Intervallo_Pren, Gratuito, Pren_ADebito_Web " &
                        " FROM Anagrafica_Corsi " &
                        " WHERE Codice_Corso=" & CChrQ(Attivita)

                    ' Only courses with instructor timetable rows switch to the timetable path.
                    If DExistsQ("*", "Orario_Istruttori_Corsi", "Codice_Corso=" & CChrQ(Attivita)) = 1 Then
                        CodiceI = 1
                    End If


                Case "SE"
                    TipoEnte = 3
                    Tabella = "SELECT TOP 1 APrenotazione, Durata_Std, Web_List, OraInizio_Pren, OraFine_Pren, Giorni_Pren_Web, Limite_Web, " &
                        " WDay_Inizio_Web, DayAdd_Web, StartFascia_Web, MaxClienti_Web, Perc_Pren_Web, NoLista_Web, Fascia_Web, OraInizio_Pren_Web, " &
                        " OraFine_Pren_Web, Vis_Addetto_Web, UM_Blocco, Limite_Blocco, Min_Pren_Blocco1, Ora_Pren_Web, Intervallo_Pren, Gratuito, Pren_ADebito_Web " &
                        " FROM Anagrafica_Servizi " &
                        " WHERE Codice_Servizio=" & CChrQ(Attivita)

                    ' Only services with timetable rows switch to the timetable path.
                    If DExistsQ("*", "Orario_Servizi", "Codice_Servizio=" & CChrQ(Attivita)) = 1 Then
                        CodiceI = 1
                    End If

            End Select
            ' At most one row is read (TOP 1 plus Exit Do). After the loop, only the values stored
            ' in method-level variables are used: AppuntamentoWebOK, StipulaGratuito, Durata,
            ' Convenzionato, DaOra, AOra and TOT.
            rdTemp = GetReaderFromSQL(Tabella, Nothing, 30)
            If rdTemp.HasRows Then
                Do While rdTemp.Read
                    ' When this equals -1 (True), bookings already made are subtracted from the
                    ' remaining sessions further down.
                    AppuntamentoWebOK = rdTemp("APrenotazione")
                    StipulaGratuito = rdTemp("Gratuito")

                    Durata = rdTemp("Durata_Std")
                    GiorniTempChiusura = rdTemp("Web_List")
                    Convenzionato = rdTemp("Pren_ADebito_Web")
                    ' Booking hours are kept as HH:mm strings, or Nothing when missing; the slot
                    ' path reloads them before use.
                    If Not Nullo_Vuoto(rdTemp("OraInizio_Pren")) Then
                        DaOra = Format(rdTemp("OraInizio_Pren"), "HH:mm")
                    Else
                        DaOra = Nothing
                    End If

                    If Not Nullo_Vuoto(rdTemp("OraFine_Pren")) Then
                        AOra = Format(rdTemp("OraFine_Pren"), "HH:mm")
                    Else
                        AOra = Nothing
                    End If

                    Dim GiorniTempPrenotabili = rdTemp("Giorni_Pren_Web")
                    Dim LimiteWebTemp = rdTemp("Limite_Web")
                    Dim WDayIniziazoWebTemp = rdTemp("WDay_Inizio_Web")
                    Dim DayAddWebTemp = rdTemp("DayAdd_Web")
                    Dim OraIniFascTemp As String
                    If Not Nullo_Vuoto(rdTemp("StartFascia_Web")) Then
                        OraIniFascTemp = Format(rdTemp("StartFascia_Web"), "HH:mm")
                    End If

                    Dim MaxCliPrenWebTemp = rdTemp("MaxClienti_Web")
                    ' Intervallo_Pren is the step used by the slot walk; 0 there means the slot
                    ' duration is used instead.
                    TOT = rdTemp("Intervallo_Pren")
                    Dim PercTemp = rdTemp("Perc_Pren_Web")
                    Dim NoLista = rdTemp("NoLista_Web")
                    Dim Fascia = rdTemp("Fascia_Web")
                    Dim OraInizioPW
                    If Not Nullo_Vuoto(rdTemp("OraInizio_Pren_Web")) Then
                        OraInizioPW = Format(rdTemp("OraInizio_Pren_Web"), "HH:mm")
                    End If

                    Dim OraFinePW
                    If Not Nullo_Vuoto(rdTemp("OraFine_Pren_Web")) Then
                        OraFinePW = Format(rdTemp("OraFine_Pren_Web"), "HH:mm")
                    End If


                    Dim VisAddetto = rdTemp("Vis_Addetto_Web")
                    Dim Sedute = rdTemp("UM_Blocco")
                    Dim Limite_Blocco = rdTemp("Limite_Blocco")
                    Dim Disponibili_da_Liberare = rdTemp("Min_Pren_Blocco1")
                    Dim OraPrenWeb As String
                    If Not Nullo_Vuoto(rdTemp("Ora_Pren_Web")) Then
                        OraPrenWeb = Format(rdTemp("Ora_Pren_Web"), "HH:mm")
                    End If

                    Exit Do
                Loop
            End If
            rdTemp.Close()

            ' PrenAttuali ends as 1 when an entitlement is found, 2 when none is found and booking
            ' on debit is off, and 0 otherwise. SedutePiano holds the remaining sessions, with -1
            ' meaning unlimited or no longer counted.
            PrenAttuali = 0
            NPrenotatePrec = 0
            SedutePiano = 0

            ' For a non-free activity, entitlement sources are searched in a fixed order. Each
            ' later source is tried only while PrenAttuali is still 0, except packages, which are
            ' added to direct subscriptions while sessions remain countable.
            If StipulaGratuito = 0 Then

                'se ho delle sedute nello stesso piano di studi, accetto in ogni caso la prenotazione
                Tabella = "SELECT ID, Codice_Abbonamento, Codice_Iscrizione, Codice_Struttura, Data_Inizio, Data_Fine, Sedute, SeduteFatte " &
                " FROM Iscrizioni_Strutture " &
                " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Codice_Struttura=" & CChrQ(Attivita) & " AND Scaduta=0"

                ' Direct, non-expired subscriptions of this client whose structure code equals the
                ' activity code.
                rdTemp = GetReaderFromSQL(Tabella, Nothing, 30)

                If rdTemp.HasRows Then
                    Do While rdTemp.Read
                        PrenAttuali = 1
                        NPrenotatePrec = 0

                        ' Each counted row adds Sedute minus SeduteFatte minus future bookings.
                        ' For example, 10 sessions, 4 used and 2 booked leaves 4. A row with
                        ' Sedute 0 sets -1, and the >= 0 test then keeps it at -1 for the
                        ' remaining rows.
                        If SedutePiano >= 0 And rdTemp("Sedute") > 0 Then
                            SedutePiano = SedutePiano + rdTemp("Sedute") - rdTemp("SeduteFatte")

                            If AppuntamentoWebOK = -1 Then
                                ' Conta_Prenotazioni counts bookings from today up to the
                                ' subscription's end date. Subscriptions pass their code, ID and
                                ' enrollment code, while the package calls below pass the package
                                ' ID and ID_Pacchetto instead.
                                NPrenotatePrec = Conta_Prenotazioni(Cliente, StrOraOdierna, BW_CStr(rdTemp("Data_Fine")), BW_CStr(rdTemp("Codice_Abbonamento")), 0, Attivita, CLng(rdTemp("ID")), BW_CStr(rdTemp("Codice_Iscrizione")), 0, 0, "", 1)

                            End If


                            ' NPrenotatePrec is 0 here unless the count above ran for this row.
                            SedutePiano = SedutePiano - NPrenotatePrec
                        Else
                            SedutePiano = -1
                        End If
                    Loop
                End If
                rdTemp.Close()

                ' Packages are counted only while the total is still a finite session count. The
                ' Singola filter leaves out rows flagged as single-entry for structures, courses
                ' or services.
                If SedutePiano >= 0 Then

                    Tabella = "SELECT ID, Codice_Pacchetto, Codice_PacchettoM, Codice_Struttura, Data_Inizio, Data_Fine, Sedute, ID_Pacchetto, SeduteFatte " &
                        " FROM Gestione_Aggiunte " &
                        " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Codice_Struttura=" & CChrQ(Attivita) & " AND Scaduta=0" &
                        " AND (Singola+Singola_Corsi+Singola_Servizi=0)"

                    rdTemp = GetReaderFromSQL(Tabella, Nothing, 30)

                    If rdTemp.HasRows Then
                        Do While rdTemp.Read
                            PrenAttuali = 1
                            NPrenotatePrec = 0

                            If SedutePiano >= 0 And rdTemp("Sedute") > 0 Then
                                SedutePiano = SedutePiano + rdTemp("Sedute") - rdTemp("SeduteFatte")

                                If AppuntamentoWebOK = -1 Then
                                    ' The package's code source decides the call. Codice_Pacchetto
                                    ' and Codice_PacchettoM pass that code with ID_Pacchetto, and
                                    ' when both are empty the code is blank and ID_Pacchetto is 0.
                                    If Not Nullo_Vuoto(rdTemp("Codice_Pacchetto")) Then
                                        'Stessa struttura
                                        NPrenotatePrec = Conta_Prenotazioni(Cliente, StrOraOdierna, BW_CStr(rdTemp("Data_Fine")), BW_CStr(rdTemp("Codice_Pacchetto")), CLng(rdTemp("ID")), Attivita, 0, "", CLng(rdTemp("ID_Pacchetto")), 0, "", 1)

                                    Else
                                        If Not Nullo_Vuoto(rdTemp("Codice_PacchettoM")) Then

                                            NPrenotatePrec = Conta_Prenotazioni(Cliente, StrOraOdierna, BW_CStr(rdTemp("Data_Fine")), BW_CStr(rdTemp("Codice_PacchettoM")), CLng(rdTemp("ID")), Attivita, 0, "", CLng(rdTemp("ID_Pacchetto")), 0, "", 1)

                                        Else
                                            'Convenzionato
                                            NPrenotatePrec = Conta_Prenotazioni(Cliente, StrOraOdierna, BW_CStr(rdTemp("Data_Fine")), "", CLng(rdTemp("ID")), Attivita, 0, "", 0, 0, "", 1)
                                        End If
                                    End If

                                End If
                                ' The remaining total is reduced by this package's future
                                ' bookings.
                                SedutePiano = SedutePiano - NPrenotatePrec


                            Else
                                SedutePiano = -1
                            End If

                        Loop
                    End If
                    rdTemp.Close()

                End If

                If PrenAttuali = 0 Then
                    ' No direct entitlement: a subscription whose activity list contains this code
                    ' with no structure attached grants the activity with unlimited sessions.
                    Tabella = "SELECT Iscrizioni_Strutture.ID " &
                    " FROM Iscrizioni_Strutture INNER JOIN Abbonamenti_Strutture_Attivita ON Iscrizioni_Strutture.Codice_Abbonamento=Abbonamenti_Strutture_Attivita.Codice_Abbonamento " &
                    " WHERE Iscrizioni_Strutture.Codice_Cliente=" & CChrQ(Cliente) & " AND Abbonamenti_Strutture_Attivita.Codice=" & CChrQ(Attivita) &
                    " AND (Abbonamenti_Strutture_Attivita.Codice_Struttura Is Null OR Abbonamenti_Strutture_Attivita.Codice_Struttura='')" &
                    " AND Iscrizioni_Strutture.Scaduta=0"

                    rdTemp = GetReaderFromSQL(Tabella, Nothing, 30)

                    If rdTemp.HasRows Then
                        PrenAttuali = 1
                        ' -1 marks sessions as unlimited.
                        SedutePiano = -1 'Mi serve per dirgli che non deve più ciclare sedute phitness
                    End If
                    rdTemp.Close()
                End If


                'se ho prese app con il corso lo faccio sempre

                If PrenAttuali = 0 Then
                    ' The subscription's activity list ties this code to the subscription's
                    ' substitute structure, and sessions are counted exactly as for direct
                    ' subscriptions.
                    Tabella = "SELECT Iscrizioni_Strutture.ID, Iscrizioni_Strutture.Codice_Abbonamento, Iscrizioni_Strutture.Codice_Iscrizione," &
                    " Iscrizioni_Strutture.Codice_Struttura, Iscrizioni_Strutture.Data_Inizio, Iscrizioni_Strutture.Data_Fine, Iscrizioni_Strutture.Sedute," &
                    " Iscrizioni_Strutture.SeduteFatte " &
                    " FROM Iscrizioni_Strutture INNER JOIN Abbonamenti_Strutture_Attivita ON Iscrizioni_Strutture.Codice_Abbonamento=Abbonamenti_Strutture_Attivita.Codice_Abbonamento AND Iscrizioni_Strutture.Codice_Struttura_Sost=Abbonamenti_Strutture_Attivita.Codice_Struttura " &
                    " WHERE Iscrizioni_Strutture.Codice_Cliente=" & CChrQ(Cliente) & " AND Abbonamenti_Strutture_Attivita.Codice=" & CChrQ(Attivita) &
                    " AND Iscrizioni_Strutture.Scaduta=0"
                    rdTemp = GetReaderFromSQL(Tabella, Nothing, 30)

                    If rdTemp.HasRows Then
                        Do While rdTemp.Read
                            PrenAttuali = 1
                            NPrenotatePrec = 0

                            ' Same accumulation rule as for direct subscriptions: a row with no
                            ' session limit switches the total to -1.
                            If SedutePiano >= 0 And rdTemp("Sedute") > 0 Then
                                SedutePiano = SedutePiano + rdTemp("Sedute") - rdTemp("SeduteFatte")

                                If AppuntamentoWebOK = -1 Then
                                    NPrenotatePrec = Conta_Prenotazioni(Cliente, StrOraOdierna, BW_CStr(rdTemp("Data_Fine")), BW_CStr(rdTemp("Codice_Abbonamento")), 0, Attivita, CLng(rdTemp("ID")), BW_CStr(rdTemp("Codice_Iscrizione")), 0, 0, "", 1)

                                End If

                                SedutePiano = SedutePiano - NPrenotatePrec

                            Else
                                SedutePiano = -1
                            End If

                        Loop
                    End If
                    rdTemp.Close()

                End If

                If PrenAttuali = 0 Then
                    ' Packages by Codice_Pacchetto whose activity list has this code with no
                    ' structure give unlimited access.
                    Tabella = "SELECT Gestione_Aggiunte.ID " &
                    " FROM Gestione_Aggiunte INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Aggiunte.Codice_Pacchetto=Abbonamenti_Strutture_Attivita.Codice_Abbonamento " &
                    " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Abbonamenti_Strutture_Attivita.Codice=" & CChrQ(Attivita) &
                    " AND (Abbonamenti_Strutture_Attivita.Codice_Struttura Is Null OR Abbonamenti_Strutture_Attivita.Codice_Struttura='')" &
                    " AND Gestione_Aggiunte.Scaduta=0"

                    rdTemp = GetReaderFromSQL(Tabella, Nothing, 30)

                    If rdTemp.HasRows Then
                        PrenAttuali = 1
                        SedutePiano = -1 'Mi serve per dirgli che non deve più ciclare sedute phitness
                    End If
                    rdTemp.Close()
                End If

                'se ho prese app con il corso lo faccio sempre
                If PrenAttuali = 0 Then
                    ' Packages by Codice_Pacchetto tied through the substitute structure; their
                    ' sessions are counted.
                    Tabella = "SELECT Gestione_Aggiunte.ID, Gestione_Aggiunte.Codice_Pacchetto, Gestione_Aggiunte.Codice_Struttura, Gestione_Aggiunte.Data_Inizio," &
                    " Gestione_Aggiunte.Data_Fine, Gestione_Aggiunte.Sedute, Gestione_Aggiunte.ID_Pacchetto, Gestione_Aggiunte.SeduteFatte " &
                    " FROM Gestione_Aggiunte INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Aggiunte.Codice_Pacchetto=Abbonamenti_Strutture_Attivita.Codice_Abbonamento AND Gestione_Aggiunte.Codice_Struttura_Sost=Abbonamenti_Strutture_Attivita.Codice_Struttura " &
                    " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Abbonamenti_Strutture_Attivita.Codice=" & CChrQ(Attivita) &
                    " AND Gestione_Aggiunte.Scaduta=0"

                    rdTemp = GetReaderFromSQL(Tabella, Nothing, 30)

                    If rdTemp.HasRows Then
                        Do While rdTemp.Read
                            PrenAttuali = 1
                            NPrenotatePrec = 0

                            If SedutePiano >= 0 And rdTemp("Sedute") > 0 Then
                                SedutePiano = SedutePiano + rdTemp("Sedute") - rdTemp("SeduteFatte")

                                If AppuntamentoWebOK = -1 Then
                                    NPrenotatePrec = Conta_Prenotazioni(Cliente, StrOraOdierna, BW_CStr(rdTemp("Data_Fine")), BW_CStr(rdTemp("Codice_Pacchetto")), CLng(rdTemp("ID")), Attivita, 0, "", CLng(rdTemp("ID_Pacchetto")), 0, "", 1)

                                End If

                                SedutePiano = SedutePiano - NPrenotatePrec
                            Else
                                SedutePiano = -1
                            End If

                            ' Only the first matching package row is counted here, unlike the
                            ' subscription loops above, which sum every row.
                            Exit Do
                        Loop
                    End If
                    rdTemp.Close()
                End If

                If PrenAttuali = 0 Then
                    ' Same unlimited check as above, matched through Codice_PacchettoM.
                    Tabella = "SELECT Gestione_Aggiunte.ID " &
                    " FROM Gestione_Aggiunte INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Aggiunte.Codice_PacchettoM=Abbonamenti_Strutture_Attivita.Codice_Abbonamento " &
                    " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Abbonamenti_Strutture_Attivita.Codice=" & CChrQ(Attivita) &
                    " AND (Abbonamenti_Strutture_Attivita.Codice_Struttura Is Null OR Abbonamenti_Strutture_Attivita.Codice_Struttura='')" &
                    " AND Gestione_Aggiunte.Scaduta=0"

                    rdTemp = GetReaderFromSQL(Tabella, Nothing, 30)

                    If rdTemp.HasRows Then
                        PrenAttuali = 1
                        SedutePiano = -1 'Mi serve per dirgli che non deve più ciclare sedute phitness
                    End If
                    rdTemp.Close()
                End If

                'se ho prese app con il corso lo faccio sempre

                If PrenAttuali = 0 Then
                    ' Same counted lookup as above, matched through Codice_PacchettoM.
                    Tabella = "SELECT Gestione_Aggiunte.ID, Gestione_Aggiunte.Codice_PacchettoM, Gestione_Aggiunte.Codice_Struttura, Gestione_Aggiunte.Data_Inizio," &
                    " Gestione_Aggiunte.Data_Fine, Gestione_Aggiunte.Sedute, Gestione_Aggiunte.ID_Pacchetto, Gestione_Aggiunte.SeduteFatte " &
                    " FROM Gestione_Aggiunte INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Aggiunte.Codice_PacchettoM=Abbonamenti_Strutture_Attivita.Codice_Abbonamento AND Gestione_Aggiunte.Codice_Struttura_Sost=Abbonamenti_Strutture_Attivita.Codice_Struttura " &
                    " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Abbonamenti_Strutture_Attivita.Codice=" & CChrQ(Attivita) &
                    " AND Gestione_Aggiunte.Scaduta=0"


                    rdTemp = GetReaderFromSQL(Tabella, Nothing, 30)

                    If rdTemp.HasRows Then
                        Do While rdTemp.Read
                            PrenAttuali = 1
                            NPrenotatePrec = 0

                            If SedutePiano >= 0 And rdTemp("Sedute") > 0 Then
                                SedutePiano = SedutePiano + rdTemp("Sedute") - rdTemp("SeduteFatte")

                                If AppuntamentoWebOK = -1 Then
                                    NPrenotatePrec = Conta_Prenotazioni(Cliente, StrOraOdierna, BW_CStr(rdTemp("Data_Fine")), BW_CStr(rdTemp("Codice_PacchettoM")), CLng(rdTemp("ID")), Attivita, 0, "", CLng(rdTemp("ID_Pacchetto")), 0, "", 1)

                                End If

                                SedutePiano = SedutePiano - NPrenotatePrec
                            Else
                                SedutePiano = -1
                            End If

                            ' As before, only the first matching row contributes.
                            Exit Do
                        Loop
                    End If
                    rdTemp.Close()
                End If

                If PrenAttuali = 0 Then
                    ' With no entitlement found, 2 is returned only when booking on debit
                    ' (Pren_ADebito_Web) is off; 0 means no entitlement but debit booking allowed.
                    If Convenzionato = 0 Then
                        PrenAttuali = 2 'Mi serve per distinguere la convenzione dalla mancanza di appuntamento
                    End If

                End If

            Else

                'Strutture a gratuito devono essere sempre prenotabili a qualsiasi giorno della settimana

                'Se non Vuole visualizzare le solutini anche quando è oltre il gratuito fermiamoci qui:
                If SenzaLimitiGenerali = 0 Then

                    'Se NO gratis
                    'Vai avanti con i controlli e se gratis SI non facciamo entrare oltre
                    If TempChiusura = 1 Or TempChiusura = 2 Then
                        ' Free activity with the global setting off: a client whose Stato is 1 or
                        ' 2 counts as entitled with unlimited sessions, and any other Stato yields
                        ' 2.
                        PrenAttuali = 1
                        SedutePiano = -1
                    Else
                        PrenAttuali = 2
                    End If
                Else
                    'Se vuole farci prenotare in fascia gratuita anche se superati i limiti, allora non blocchiamo e facciamoli passare.
                    'ATTENZIONE!!!!'
                    PrenAttuali = 1
                    ' Free activity with the global setting on: every client passes as entitled
                    ' with unlimited sessions.
                    SedutePiano = -1
                End If

            End If


            ' Timetable path. Only types 2 and 3 can set CodiceI, so a structure always takes the
            ' slot path below.
            If CodiceI = 1 Then
                Select Case TipoEnte
                    Case 2
                        TabellaAnagrafica = "Anagrafica_Corsi"
                        TabellaDisp = "Orario_Istruttori_Corsi"
                        TabellaAppunt = "Corsi_Strutture"
                        CampoAttivita = "Codice_Corso"
                        CampoIDAttivita = "ID_Corso"
                    Case 3
                        TabellaAnagrafica = "Anagrafica_Servizi"
                        TabellaDisp = "Orario_Servizi"
                        TabellaAppunt = "Servizi_Strutture_Righe"
                        CampoAttivita = "Codice_Servizio"
                        CampoIDAttivita = "ID_Servizio"
                End Select


                ' Always seven ORARIO entries, for Data1 through Data1 plus six days. Days before
                ' today report FLAG 0 without any query.
                For GiornoIni = 0 To 6
                    GiorniTemp = GiorniTemp + 1
                    Disponibile = 0 'Azzero il valore della disponibilità per poi aggiornarlo qui sotto.
                    OraIniD = 0
                    OraFinD = 0
                    ' DataOK is a String holding the shifted date, so it is converted with CDate
                    ' wherever it is compared or formatted.
                    DataOK = DateAdd("d", GiornoIni, CDate(Data1))
                    GiornoW = Weekday(CDate(DataOK), vbMonday)
                    DataPOK = Format(CDate(DataOK), "dd/MM/yyyy")


                    If CDate(DataOK) >= CDate(StrOraOdierna) Then

                        ' Timetable rows for this activity and weekday that are shown on the web.
                        ' Their validity, and the activity's own validity, must overlap the whole
                        ' Data1 to Data2 range rather than the single day. The inner join keeps
                        ' only rows that have linked entries in the appointment table, DISTINCT
                        ' removes duplicates the join creates, and rows are ordered by start hour.
                        Tabella = "SELECT DISTINCT " & TabellaDisp & ".ID, " & TabellaDisp & ".DaOre, " & TabellaDisp & ".AOre " &
                            " FROM " & TabellaAnagrafica & " INNER JOIN " & TabellaDisp & " ON " & TabellaAnagrafica & "." & CampoAttivita & "=" & TabellaDisp & "." & CampoAttivita &
                            " INNER JOIN " & TabellaAppunt & " ON " & TabellaDisp & ".ID=" & TabellaAppunt & "." & CampoIDAttivita &
                            " WHERE " & TabellaDisp & "." & CampoAttivita & "=" & CChrQ(Attivita) &
                            " AND " & TabellaDisp & ".DaData<=" & Data_SqlQ(Data2) &
                            " AND " & TabellaDisp & ".AData>=" & Data_SqlQ(Data1) &
                            " AND " & TabellaDisp & ".GiornoSettimana=" & GiornoW &
                            " AND " & TabellaDisp & ".Web_Vis<>0 " &
                            " AND (" & TabellaAnagrafica & ".Data_Inizio<=" & Data_SqlQ(Data2) &
                            " AND " & TabellaAnagrafica & ".Data_Fine>=" & Data_SqlQ(Data1) & ") " &
                            " ORDER BY " & TabellaDisp & ".DaOre"

                        rdTemp = GetReaderFromSQL(Tabella, Nothing, 30)
                        If rdTemp.HasRows Then
                            ' Rows are scanned until one makes the day available.
                            Do While rdTemp.Read And Disponibile = 0

                                ' For today, a row counts only if it ends after the current time.
                                ' For example, at 18:30 a row ending at 12:00 is skipped and one
                                ' ending at 20:00 makes the day available.
                                If CDate(DataOK) = CDate(StrOraOdierna) Then
                                    If CDate(Format(rdTemp("AOre"), "HH:mm")) > CDate(StrOraCorrente) Then
                                        Disponibile = 1
                                    End If
                                Else
                                    Disponibile = 1
                                End If

                                ' With a professional code, the row also needs an agenda entry for
                                ' that professional on that date, for this activity and this
                                ' timetable row (IDProv), not marked as a substitute. Otherwise
                                ' the flag is reset and the next row is tried.
                                If Disponibile = 1 And Not Nullo_Vuoto(CodiceP) Then
                                    Select Case Left(CodiceP, 2)
                                        Case "IS"
                                            NomeTabella = "Agenda_Istruttore"
                                            NomeCampo = "Codice_Istruttore"
                                        Case "ME"
                                            NomeTabella = "Agenda_Medico"
                                            NomeCampo = "Codice_Medico"
                                        Case "FI"
                                            NomeTabella = "Agenda_Fisioterapista"
                                            NomeCampo = "Codice_Fisioterapista"
                                        Case "ET"
                                            NomeTabella = "Agenda_Estetista"
                                            NomeCampo = "Codice_Estetista"
                                    End Select

                                    Tabella = "SELECT TOP 1 " & NomeTabella & ".ID " &
                                        " FROM " & NomeTabella &
                                        " WHERE " & NomeTabella & "." & NomeCampo & "=" & CChrQ(CodiceP) &
                                        " AND " & NomeTabella & ".Data_Appuntamento=" & Data_SqlQ(DataOK) &
                                        " AND " & NomeTabella & ".Codice2=" & CChrQ(Attivita) &
                                        " AND " & NomeTabella & ".IDProv=" & Num_SqlQ(rdTemp("ID")) &
                                        " AND " & NomeTabella & ".Sostituto=0"

                                    rdGiorni = GetReaderFromSQL(Tabella, Nothing, 30)
                                    If Not rdGiorni.HasRows Then
                                        Disponibile = 0
                                    End If
                                    rdGiorni.Close()
                                End If
                            Loop
                        End If
                        rdTemp.Close()
                    End If

                    ' Each day adds its date and its 0 or 1 flag.
                    Ritorno = Ritorno & "<ORARIO>"
                    Ritorno = Ritorno & "<DATA>" & DataPOK & "</DATA>"
                    Ritorno = Ritorno & "<FLAG>" & BW_CStr(Disponibile) & "</FLAG>"
                    Ritorno = Ritorno & "</ORARIO>"
                Next GiornoIni
            Else
                ' Slot path: the settings are read again from the entity's table, so Durata,
                ' DaOra, AOra and TOT come from this query.
                Select Case TipoEnte
                    Case 1
                        TabellaAnagrafica = "Anagrafica_Strutture"
                        CampoAttivita = "Codice_Struttura"
                    Case 2
                        TabellaAnagrafica = "Anagrafica_Corsi"
                        CampoAttivita = "Codice_Corso"
                    Case 3
                        TabellaAnagrafica = "Anagrafica_Servizi"
                        CampoAttivita = "Codice_Servizio"
                End Select


                Tabella = "Select TOP 1 Durata_Std, OraInizio_Pren, OraFine_Pren, Giorni_Pren_Web, Limite_Web, WDay_Inizio_Web, DayAdd_Web, " &
                          " StartFascia_Web, MaxClienti_Web, Intervallo_Pren, Perc_Pren_Web, Ora_Pren_Web " &
                          " FROM " & TabellaAnagrafica &
                          " WHERE " & CampoAttivita & "=" & CChrQ(Attivita)

                ' Of the fields read here, only Durata, DaOra, AOra and TOT are used afterwards.
                rdTemp = GetReaderFromSQL(Tabella, Nothing, 30)
                If rdTemp.HasRows Then
                    Do While rdTemp.Read
                        Durata = rdTemp("Durata_Std")

                        If Not Nullo_Vuoto(rdTemp("OraInizio_Pren")) Then
                            DaOra = Format(rdTemp("OraInizio_Pren"), "HH:mm")
                        Else
                            DaOra = Nothing
                        End If

                        If Not Nullo_Vuoto(rdTemp("OraFine_Pren")) Then
                            AOra = Format(rdTemp("OraFine_Pren"), "HH:mm")
                        Else
                            AOra = Nothing
                        End If

                        Dim GiorniTempPrenotabili = rdTemp("Giorni_Pren_Web")
                        Dim LimiteDaWebTemp = rdTemp("Limite_Web")
                        Dim WDayInizioTemp = rdTemp("WDay_Inizio_Web")
                        Dim DayAddTemp = rdTemp("DayAdd_Web")
                        Dim OraIniFascTemp As String
                        If Not Nullo_Vuoto(rdTemp("StartFascia_Web")) Then
                            OraIniFascTemp = Format(rdTemp("StartFascia_Web"), "HH:mm")
                        End If

                        Dim MaxCliPrenTemp = rdTemp("MaxClienti_Web")
                        TOT = rdTemp("Intervallo_Pren")
                        Dim Perc = rdTemp("Perc_Pren_Web")
                        Dim OraPrenW
                        If Not Nullo_Vuoto(rdTemp("Ora_Pren_Web")) Then
                            OraPrenW = Format(rdTemp("Ora_Pren_Web"), "HH:mm")
                        End If
                    Loop
                End If
                rdTemp.Close()


                'Recupero gli orari e la durata per l'eventuale substruttura, se specificato.
                If Not Nullo_Vuoto(CodiceS) Then
                    ' A substructure overrides duration only when its value is non-zero, and each
                    ' hour only when present.
                    Tabella = "SELECT TOP 1 Durata_Std, OraInizio_Pren, OraFine_Pren " &
                      " FROM Anagrafica_SubStrutture " &
                      " WHERE Cd_SubStruttura=" & Num_SqlQ(CodiceS)

                    rdTemp = GetReaderFromSQL(Tabella, Nothing, 30)
                    If rdTemp.HasRows Then
                        Do While rdTemp.Read

                            If rdTemp("Durata_Std") <> 0 Then
                                Durata = rdTemp("Durata_Std")
                            End If

                            If Not Nullo_Vuoto(rdTemp("OraInizio_Pren")) Then
                                DaOra = Format(rdTemp("OraInizio_Pren"), "HH:mm")
                            End If

                            If Not Nullo_Vuoto(rdTemp("OraFine_Pren")) Then
                                AOra = Format(rdTemp("OraFine_Pren"), "HH:mm")
                            End If
                        Loop
                    End If
                    rdTemp.Close()
                End If


                'Controllo che non siano visualizzate date ed orari già superati.
                If Nullo_Vuoto(Durata) Or Durata = 0 Then
                    ' Defaults apply when values are missing: a 60-minute duration, and a
                    ' whole-day window from 00:00:01 to 23:59:59.
                    Durata = 60
                End If
                If Nullo_Vuoto(DaOra) Then DaOra = CDate("00:00:01")
                If Nullo_Vuoto(AOra) Then AOra = CDate("23:59:59")


                ' Same seven-day iteration as the timetable path, but today is treated like later
                ' days and the current time is not consulted.
                For GiornoIni = 0 To 6
                    GiorniTemp = GiorniTemp + 1
                    Disponibile = 0
                    DataOK = DateAdd("d", GiornoIni, Data1)
                    DataP = DataOK
                    DataPOK = Format(CDate(DataOK), "dd/MM/yyyy")
                    ' The walk starts at the first bookable hour.
                    OraPOK = DaOra


                    If CDate(DataOK) >= CDate(StrOraOdierna) Then

                        ' Each pass either marks the day available or moves OraPOK to AOra, so the
                        ' body runs at most once. A day is available when DaOra is before AOra and
                        ' adding the step does not wrap past midnight.
                        Do While CDate(OraPOK) < CDate(AOra) And Disponibile = 0


                            'Se la Durata è minore dell'Orario di fine, allora visualizzo il flag orario
                            If CDate(Format(DateAdd("n", Durata, CDate(OraPOK)), "HH:mm")) <= CDate(AOra) Then
                                ' The slot text, start to end in HH:mm, is built only when the
                                ' slot ends by AOra; it stays local to this block.
                                Dim VARTEMP1 As String
                                VARTEMP1 = Format(CDate(OraPOK), "HH:mm") & "-" & Format(DateAdd("n", Durata, CDate(OraPOK)), "HH:mm")

                            End If

                            ' With no interval the slot duration is the step. For example, 08:00
                            ' plus 60 minutes gives 09:00, later than 08:00, so the flag is 1;
                            ' 23:30 plus 60 gives 00:30, not later, so the day stays 0.
                            If TOT = 0 Then
                                If CDate(Format(DateAdd("n", Durata, CDate(OraPOK)), "HH:mm")) <= CDate(OraPOK) Then
                                    OraPOK = AOra
                                Else
                                    Disponibile = 1
                                End If
                            ElseIf CDate(Format(DateAdd("n", TOT, CDate(OraPOK)), "HH:mm")) <= CDate(OraPOK) Then
                                OraPOK = AOra
                            Else
                                Disponibile = 1
                            End If


                        Loop
                    End If

                    ' One entry per day, as in the timetable path.
                    Ritorno = Ritorno & "<ORARIO>"
                    Ritorno = Ritorno & "<DATA>" & DataPOK & "</DATA>"
                    Ritorno = Ritorno & "<FLAG>" & BW_CStr(Disponibile) & "</FLAG>"
                    Ritorno = Ritorno & "</ORARIO>"
                Next GiornoIni
            End If


            ' The entitlement flag and remaining sessions come after the days. They are written
            ' only when no exception occurred, since they are inside Try.
            Ritorno = Ritorno & "<ATTPREN>" & BW_CStr(PrenAttuali) & "</ATTPREN>"
            Ritorno = Ritorno & "<SEDISP>" & BW_CStr(SedutePiano) & "</SEDISP>"

        Catch ex As Exception
            ' Day entries appended before the failure stay in the output. The log line records the
            ' function name, Err.Number and the message.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString()

            Dim Descrizione As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(Descrizione)
        Finally
            ' ESITO is 1 on success and 0 after an exception. The error text is wrapped in CDATA
            ' so markup characters do not break the structure.
            Ritorno = Ritorno & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            Ritorno = Ritorno & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"

            Ritorno = Ritorno & "</ORARI>"
            Caricamento_Giorni = Ritorno


            ' The reader references are dropped, and the shared connection is closed only if it is
            ' still open.
            rdTemp = Nothing
            rdGiorni = Nothing

            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try

' Target of the empty-activity exit. Finally has already set the function result by the time
' control reaches this point.
EscidalBK:

    End Function

End Class
