Imports System.Web
Imports System.Web.HttpContext
Imports System.Xml.Serialization
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web.Script.Serialization
Imports System.ServiceModel.Activation
Imports MailKit
Imports MimeKit
Imports MailKit.Net.Smtp
Imports System.Data.SqlClient

Partial Public Class clsWebClass

    ''' <summary>
    ''' Builds the XML summary for one booking request. Checks run in sequence and set TuttoOK to 0
    ''' with MsgErrore on the first refusal, and later checks mostly run only while TuttoOK is
    ''' nonzero. The ESITO, deadline, payment, amount, points and message tags are always appended
    ''' in Finally.
    ''' </summary>
    Function Riepilogo_Prenotazione(ByRef Cliente As String, ByRef Attivita As String, ByRef IDOrario As String,
                                        ByRef DataPren As String, ByRef DaOre As String, ByRef AOre As String,
                                        ByRef CodiceP As String, ByRef CodiceS As String, ByRef CodiceM As String) As String
        ' These settings come from Impostazioni_Funzionamento and are kept as Object so the raw
        ' field values can be compared with 0 later. When Consid_Attesa_Web is 0, the
        ' active-booking counts skip waiting-list rows (Enroll=0) on the timetable path, for both
        ' the activity limit and the plan limit.
        Dim Consid_Attesa_Web As Object
        ' Holds the client's Stato, read from Anagrafica_Clienti by DLookUpQ. Only the values 1
        ' and 2 allow a free booking when Gratuito_Libero is 0. Any other Stato gets the
        ' not-enabled message on a free activity.
        Dim Recordset_Clienti As Object
        ' Receives the text returned by Verifica_Attivita_NonConsentite. Any non-empty text
        ' becomes MsgErrore as it stands and sets TuttoOK to 0, on both the timetable path and the
        ' free-slot path.
        Dim Tot_Prenotazioni As Object
        ' Limit on unsettled sales, passed to Verifica_Carrello_Vendite near the end of each path.
        ' It stays 0 when the settings table has no row, and 0 or less skips that cart check
        ' entirely.
        Dim Limite_Web As Integer
        Dim Gratuito_Libero As Object
        Dim APIKey_ServicePay As Object
        Dim SecretKey_ServicePay As Object
        ' Starts at 1 and drops to 0 when either payment key is empty. Only when it is 1 are the
        ' client's sales staged into wTmp_VenditeIncas_SQL and checked for status 1.
        Dim Test_UserAgent As Integer
        ' Holds the text " ID_Sessione=" followed by the random number. It is appended as it
        ' stands as a SQL condition when the staged sales rows are read back, so the space and
        ' equals sign are part of the filter.
        Dim DataLogDB As String
        Dim StrSql As String
        Dim RsGen As SqlDataReader
        ' The table and column names below are chosen from the two-letter activity prefix and
        ' concatenated straight into the SQL. They must be set before any query that uses them, or
        ' that query fails and the Catch reports it.
        Dim Tabella_Attivita As String
        Dim Tabella_Corsi As String
        Dim Tabella_Orario As String
        Dim Tabella_Strutture As String
        Dim Tabella_Personale As String
        Dim Tabella_Istruttori As String
        Dim CampoAttivita As String
        Dim CampoID As String
        ' There are two staff-column variables. Campo_Codice is used for staff found through the
        ' timetable, and CampoCodice for the CodiceP staff code on the free-slot path.
        Dim Campo_Codice As Object
        Dim CampoCodice As String
        ' Set to 1 for ST, 2 for CS and 3 for SE codes. It is passed to Imposta_Prezzo_Aggiunta
        ' and Gestione_Credito_MoneyCard together with the activity code.
        Dim ID_Attivita As Short
        Dim Attivita_Descrizione As String
        Dim Gratuito As Object
        ' Giorni_Pren_Web is the booking horizon in days. A value of 0 or less turns off both the
        ' horizon check and the opening-hour check for the farthest day.
        Dim Giorni_Pren_Web As Integer
        Dim Limite_Pren_Web As Integer
        ' Capacity of the chosen slot on the chosen date, from Capienza_Attivita. A capacity of 0
        ' or less sends empty DISP and ATTESA tags instead of seat counts.
        Dim Cap_Res As Integer
        ' Number of places reserved for web bookings, derived from Perc_Pren_Web and the slot
        ' capacity. A value of 0 means that no web quota limits the places offered.
        Dim Spazi_Attivita As Object
        Dim Vis_Addetto_Web As Short
        ' Debit mode for priced bookings. -2 goes through money-card credit, 0 refuses the web
        ' booking, and any other value accepts a payable booking.
        Dim Pren_ADebito_Web As Short
        ' Unit (1 for hours, 2 for minutes) and size of the cancellation limit. They are used only
        ' to compute DISD and ORADISD on the free-slot path.
        Dim UM_Disdetta_Web As Short
        Dim Limite_Disdetta_Web As Short
        ' The Fascia_Web switch and the window start and end times, kept as "HH:mm" text or
        ' Nothing. When the switch is nonzero, these times can move the cancellation deadline.
        Dim Attivita_Fascia As Object
        Dim Mostra_In_Lista As Object
        Dim Attivita_OraI As Object
        Dim Attivita_OraF As Object
        ' The late-booking block. Limite_Blocco is its size, um_blocco its unit, and
        ' Min_Pren_Blocco the count of enrolled bookings that lifts the block, used only on the
        ' timetable path.
        Dim Limite_Blocco As Object
        Dim um_blocco As Object
        Dim Min_Pren_Blocco As Object
        ' Time of day, as "HH:mm" text, at which the farthest bookable day opens. It is Nothing
        ' when the field is empty, and then the opening-hour check is skipped.
        Dim Ora_Pren_Web As Object
        ' A Pren_Mul of 0 means the client may not hold overlapping bookings.
        ' Verifica_Prenotazioni_Contemporanee checks this on both paths.
        Dim Pren_Mul As Object
        Dim Orario_Prenotazione As String
        ' Area holds the activity's area code from Q_Attivita_Aree. Solo_Area is the parenthesised
        ' OR clause of the codes that closure periods may match.
        Dim Area As Object
        Dim Solo_Area As Object
        ' Day position of the booking date counted from today, where today is day 1.
        Dim Differenza1 As Integer
        Dim Rif_Pren As Object
        ' Minuti and Giorni are the distance to the slot start in minutes and in calendar days.
        ' Scadenza is the block size expressed in whichever of the two units is compared.
        Dim Minuti As Object
        Dim Giorni As Object
        Dim Scadenza As Object
        ' ID_Scad is the Giornale Modalita mapped from a fixed-deadline type.
        Dim ID_Scad As Object
        ' Abbon is the result of Verifica_Abbonamenti_Attivita and selects the pricing branch.
        Dim Abbon As Short
        ' Sent as PAGATO. It is 0 for a payable booking and -1 for a free or plan-covered one, and
        ' it stays unassigned when no pricing branch runs.
        Dim Pren_Abbon As Object
        ' Price sent as IMPORTO. As a Double it starts at 0 and changes only inside the priced
        ' branches.
        Dim PrezzoHold As Double
        Dim ValoreSconto As Object
        Dim Rit As Double
        Dim Descr_Abbon As Object
        ' Posti_Occ counts enrolled rows, Posti_List waiting-list rows, Posti_Disp the places
        ' offered, and Posti_Web the enrolled web bookings on the slot.
        Dim Posti_Occ As Integer
        Dim Posti_List As Integer
        Dim Posti_Disp As Integer
        Dim Posti_Web As Object
        ' Staff code found for the slot. Its first two letters pick the staff registry that
        ' supplies the name.
        Dim Card_Id As Object
        Dim CodAtt As String
        ' Date text for the DATA tag. On the free-slot path it is later reused as the
        ' date-plus-time base for the cancellation deadline.
        Dim Riferimento As String
        ' Disdetta and Ora_Disdetta are assigned only on the path without a timetable ID. On the
        ' timetable path they reach Finally without ever being assigned.
        Dim Disdetta As Object
        Dim Ora_Disdetta As String
        ' Punti_Prog and Punti hold the two Conteggio_Punti_Prenotazione modes, which Finally
        ' compares before writing PUNTI.
        Dim Punti_Prog As Object
        Dim Punti As Object
        Dim DataLog As String

        ' Method name written into the log line when an exception is caught.
        Dim Riga_Chiamante As String = "Riepilogo_Prenotazione"
        ' The random session ID tags rows staged in wTmp_VenditeIncas_SQL by this call.
        ID_Sessione = Genera_Random()
        DataLogDB = " ID_Sessione=" & ID_Sessione


        ' The result is built by appending to the function's own return variable. The opening tag
        ' is set before Try, so even an immediate failure still yields a LEZIONE element that
        ' Finally closes.
        Riepilogo_Prenotazione = "<LEZIONE>"
        Try

            ' The shared connection is given strConnection and opened only when it is not already
            ' open. Finally closes it on every path, so in the normal flow each call finds it
            ' closed again.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Every check below signals refusal by setting TuttoOK to 0, and ESITO reports this
            ' value. Because the field is shared, it is reset here before anything can read it.
            TuttoOK = 1

            ' Riferimento holds just the date for the DATA tag. The free-slot path later reuses it
            ' for date plus time.
            Riferimento = Format(CDate(DataPren), "dd/MM/yyyy")
            ' With vbMonday, Monday is 1 and Sunday is 7, which is the scale GiornoSettimana uses.
            ' 0 there means every day.
            Dim Giorno_Settimana As Short = Weekday(CDate(DataPren), vbMonday)
            ' Today's date and the current time are captured once as text. These strings feed the
            ' SQL date and time helpers and the opening-hour comparison, so those checks share one
            ' reference moment.
            Dim Data_Oggi As String = Format(Today, "dd/MM/yyyy")
            Dim Ora_Adesso As String = Format(Now, "HH:mm")
            ' Cleared so a message left on this shared field by an earlier call is not returned
            ' again.
            MsgErrore = Nothing
            ' Only the first settings row is read before the loop exits. With no row the three
            ' values stay unassigned, and Limite_Web, being an Integer, stays 0.
            StrSql = "SELECT Considera_Attesa_Web, Gratuito_Libero, Limite_Web " &
                " FROM Impostazioni_Funzionamento"
            RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
            If RsGen.HasRows Then
                While RsGen.Read()
                    Consid_Attesa_Web = RsGen("Considera_Attesa_Web")
                    Gratuito_Libero = RsGen("Gratuito_Libero")
                    Limite_Web = CInt(RsGen("Limite_Web"))
                    Exit While
                End While
            End If
            RsGen.Close()

            ' Assumed on until the key test below turns it off.
            Test_UserAgent = 1
            ' Reads the same three settings again together with the payment keys. The values read
            ' here replace those from the first query, so this query's values are the ones in
            ' force.
            StrSql = "SELECT Considera_Attesa_Web, Gratuito_Libero, Limite_Web, APIKey_ServicePay, Merchant_ServicePay, SecretKey_ServicePay " &
                " FROM Impostazioni_Funzionamento"
            RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
            If RsGen.HasRows Then
                While RsGen.Read()
                    Consid_Attesa_Web = RsGen("Considera_Attesa_Web")
                    Gratuito_Libero = RsGen("Gratuito_Libero")
                    Limite_Web = CInt(RsGen("Limite_Web"))
                    APIKey_ServicePay = RsGen("APIKey_ServicePay")
                    SecretKey_ServicePay = RsGen("SecretKey_ServicePay")
                    Exit While
                End While
            End If
            RsGen.Close()

            ' Both payment keys must be set; if either is missing, the staged-sales check is
            ' skipped.
            If Nullo_Vuoto(APIKey_ServicePay) Or Nullo_Vuoto(SecretKey_ServicePay) Then
                ' With this flag at 0, both the staging insert and the status-1 lookup are
                ' skipped, so missing keys never lead to a payment refusal.
                Test_UserAgent = 0
            End If

            ' The client's Stato decides free bookings when Gratuito_Libero is 0.
            Recordset_Clienti = DLookUpQ("Stato", "Anagrafica_Clienti", "Codice_Cliente=" & CChrQ(Cliente))

            'LEZIONE
            Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<CODLEZIONE>" & IDOrario & "</CODLEZIONE>"

            'CONTROLLO PAGAMENTI ED ESISTENZA PRENOTAZIONI 
            If Test_UserAgent = 1 Then
                ' Stages this client's sales with status 1 or 5, tagged with the random
                ' ID_Sessione, so concurrent calls read only their own rows. Tipologia holds the
                ' sale status.
                StrSql = "INSERT INTO wTmp_VenditeIncas_SQL (Codice_Cliente, Cd_Transazione, IDRif, Tipologia, ID_Sessione) " &
                    " SELECT Gestione_Vendite.Codice_Cliente, Gestione_Vendite.Cd_Transazione, Gestione_Vendite.ID_ServicePay, Gestione_Vendite.Stato_ServicePay, " & ID_Sessione &
                    " FROM Gestione_Vendite " &
                    " WHERE Gestione_Vendite.Codice_Cliente=" & CChrQ(Cliente) &
                    " AND Gestione_Vendite.Stato_ServicePay IN (1,5) " &
                    " GROUP BY Gestione_Vendite.Codice_Cliente, Gestione_Vendite.Cd_Transazione, Gestione_Vendite.ID_ServicePay, Gestione_Vendite.Stato_ServicePay"
                ' The insert runs with a 30-second timeout. GROUP BY collapses repeated rows to
                ' one per client, transaction, ServicePay ID and status for this session.
                RunCommandFromSQL(StrSql, Nothing, 30)

                ' The call below and the status check run only when this session staged at least
                ' one sale.
                If DCountQ("*", "wTmp_VenditeIncas_SQL", "Codice_Cliente=" & CChrQ(Cliente) & " And ID_Sessione=" & ID_Sessione, 0) > 0 Then
                    ' Gestione_ServicePay_New is called with 8 only when this session staged at
                    ' least one sale. The status-1 lookup below reads the staged table after it
                    ' returns.
                    Ritorno = Gestione_ServicePay_New(8)
                    ' DataLogDB supplies the "ID_Sessione=" filter. Only staged sales with status
                    ' 1 refuse the booking, while status 5 rows are staged but do not block here.
                    StrSql = "SELECT TOP 1 ID " &
                        " FROM wTmp_VenditeIncas_SQL " &
                        " WHERE Codice_Cliente=" & CChrQ(Cliente) &
                        " AND Tipologia=1 AND " & DataLogDB
                    ' A single row is enough to refuse, so TOP 1 keeps the lookup to one record.
                    RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                    If RsGen.HasRows Then
                        TuttoOK = 0
                        MsgErrore = "Attenzione! Utente non in regola con i pagamenti registrati con Easy Pay. Per chiarimenti rivolgersi alla reception."
                    End If
                    RsGen.Close()
                End If
            End If

            ' Any unpaid web-booked addition bought before today, with a cost and not yet done,
            ' refuses the booking whatever the activity. This check runs regardless of TuttoOK, so
            ' its message replaces the one from the sales check.
            StrSql = "SELECT TOP 1 Gestione_Aggiunte.ID " &
                " FROM Gestione_Aggiunte " &
                " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) &
                " AND Gestione_Aggiunte.Data_Acquisto<" & Data_SqlQ(Data_Oggi) &
                " AND Gestione_Aggiunte.Costo_Aggiunta>0" &
                " AND Gestione_Aggiunte.Web_Pren<>0" &
                " AND Gestione_Aggiunte.Fatto=0" &
                " AND (Gestione_Aggiunte.Singola+Gestione_Aggiunte.Singola_Corsi+Gestione_Aggiunte.Singola_Servizi>0)"
            ' Only whether a row exists matters here. The row's ID is never read.
            RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
            If RsGen.HasRows Then
                While RsGen.Read()
                    TuttoOK = 0
                    MsgErrore = "Attenzione! Utente con prenotazioni registrate non ancora saldate. Aprire il carrello vendite per verifiche."
                    Exit While
                End While
            End If
            RsGen.Close()

            ' With a timetable ID, the slot comes from the CS or SE timetable. Without one, the
            ' client picks free times in DaOre/AOre, and ST structures are accepted too.
            If Not Nullo_Vuoto(IDOrario) Then

                ' Any other prefix leaves the table names unset, so the query below is invalid and
                ' the Catch reports it.
                Select Case Left(Attivita, 2)
                    ' CS picks the course tables and SE the service tables. ID_Attivita follows
                    ' the same numbering used later for pricing and credit.
                    Case "CS"
                        ID_Attivita = 2
                        Tabella_Attivita = "Gestione_Prenotazioni_Corsi"
                        Tabella_Corsi = "Anagrafica_Corsi"
                        Tabella_Orario = "Orario_Istruttori_Corsi"
                        Tabella_Strutture = "Corsi_Strutture"
                        Tabella_Personale = "Corsi_Personale"
                        CampoAttivita = "Codice_Corso"
                        CampoID = "ID_Corso"
                    Case "SE"
                        ID_Attivita = 3
                        Tabella_Attivita = "Gestione_Prenotazioni_Servizi"
                        Tabella_Corsi = "Anagrafica_Servizi"
                        Tabella_Orario = "Orario_Servizi"
                        Tabella_Strutture = "Servizi_Strutture_Righe"
                        Tabella_Personale = "Servizi_Personale_Righe"
                        CampoAttivita = "Codice_Servizio"
                        CampoID = "ID_Servizio"
                End Select

                ' Only the first matching row is read. With no row, the description and limits
                ' stay at their defaults.
                StrSql = "SELECT TOP 1 " & Tabella_Corsi & ".Descrizione, " & Tabella_Corsi & ".Gratuito, " & Tabella_Corsi & ".Giorni_Pren_Web, " & Tabella_Corsi & ".Vis_Addetto_Web, " & Tabella_Corsi & ".Limite_Pren_Web, " & Tabella_Corsi & ".Pren_ADebito_Web, " &
                        Tabella_Corsi & ".UM_Disdetta_Web, " & Tabella_Corsi & ".Limite_Disdetta_Web, " & Tabella_Corsi & ".Perc_Pren_Web, " & Tabella_Corsi & ".Fascia_Web, " & Tabella_Corsi & ".OraInizio_Can_Web, " & Tabella_Corsi & ".OraFine_Can_Web, " &
                        Tabella_Corsi & ".NoLista_Web, " & Tabella_Corsi & ".UM_Blocco, " & Tabella_Corsi & ".Limite_Blocco, " & Tabella_Corsi & ".Min_Pren_Blocco1, " & Tabella_Corsi & ".Ora_Pren_Web, " & Tabella_Corsi & ".Pren_Mul " &
                        " FROM " & Tabella_Corsi & " WHERE " & CampoAttivita & "=" & CChrQ(Attivita)
                ' Fields are taken from the first row only, and then the loop exits.
                RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                If RsGen.HasRows Then
                    While RsGen.Read
                        Attivita_Descrizione = RsGen("Descrizione")
                        Gratuito = RsGen("Gratuito")
                        Giorni_Pren_Web = CInt(RsGen("Giorni_Pren_Web"))
                        ' Capacity is computed per slot and date rather than read from the
                        ' activity row, so two slots of the same activity can differ.
                        Cap_Res = Capienza_Attivita(Attivita, IDOrario, DataPren)
                        ' A web percentage of 100 sets the quota to 0, which switches off the
                        ' web-quota rule below. A percentage of 0 gives 0 as well.
                        If RsGen("Perc_Pren_Web") = 100 Then
                            Spazi_Attivita = 0
                        Else
                            ' Fix truncates the quota. Example: capacity 25 at 40% gives 10, and
                            ' capacity 7 at 50% gives 3.
                            Spazi_Attivita = Fix(Cap_Res / 100 * RsGen("Perc_Pren_Web"))
                        End If
                        ' A Vis_Addetto_Web of 0 hides the staff name. A Limite_Pren_Web of 0 or
                        ' less turns off the active-booking limit for the activity.
                        Vis_Addetto_Web = RsGen("Vis_Addetto_Web")
                        Limite_Pren_Web = CInt(RsGen("Limite_Pren_Web"))
                        Pren_ADebito_Web = RsGen("Pren_ADebito_Web")
                        UM_Disdetta_Web = RsGen("UM_Disdetta_Web")
                        Limite_Disdetta_Web = RsGen("Limite_Disdetta_Web")
                        Attivita_Fascia = RsGen("Fascia_Web")
                        Mostra_In_Lista = RsGen("NoLista_Web")
                        ' Window times are kept as "HH:mm" text, or Nothing when the field is
                        ' empty, so later Nullo_Vuoto tests can tell a set window from none.
                        If Not Nullo_Vuoto(RsGen("OraInizio_Can_Web")) Then
                            Attivita_OraI = Format(RsGen("OraInizio_Can_Web"), "HH:mm")
                        Else
                            Attivita_OraI = Nothing
                        End If
                        If Not Nullo_Vuoto(RsGen("OraFine_Can_Web")) Then
                            Attivita_OraF = Format(RsGen("OraFine_Can_Web"), "HH:mm")
                        Else
                            Attivita_OraF = Nothing
                        End If
                        um_blocco = RsGen("UM_Blocco")
                        Limite_Blocco = RsGen("Limite_Blocco")
                        Min_Pren_Blocco = RsGen("Min_Pren_Blocco1")
                        ' The opening time of the farthest bookable day gets the same handling:
                        ' "HH:mm" text, or Nothing when empty.
                        If Not Nullo_Vuoto(RsGen("Ora_Pren_Web")) Then
                            Ora_Pren_Web = Format(RsGen("Ora_Pren_Web"), "HH:mm")
                        Else
                            Ora_Pren_Web = Nothing
                        End If
                        Pren_Mul = RsGen("Pren_Mul")
                        Exit While
                    End While
                End If
                RsGen.Close()

                ' The slot must belong to the requested activity. With no match,
                ' Orario_Prenotazione stays unassigned and the ORARIO tag comes out empty.
                StrSql = "SELECT TOP 1 " & Tabella_Orario & "." & CampoAttivita & ", " & Tabella_Orario & ".DaOre, " & Tabella_Orario & ".AOre, " & Tabella_Orario & ".MaxClienti " &
                        " FROM " & Tabella_Orario & " WHERE ID=" & Num_SqlQ(IDOrario) & " AND " & CampoAttivita & "=" & CChrQ(Attivita)
                RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                If RsGen.HasRows Then
                    While RsGen.Read
                        ' Example: DaOre 09:00 and AOre 10:30 give "09:00-10:30".
                        Orario_Prenotazione = Format(RsGen("DaOre"), "HH:mm") & "-" & Format(RsGen("AOre"), "HH:mm")
                        Exit While
                    End While
                End If
                RsGen.Close()

                ' A non-empty result refuses the booking. This check and the closure check below
                ' run regardless of TuttoOK, so their messages replace earlier ones.
                Tot_Prenotazioni = Nothing
                ' Mode 5 is passed together with the client and activity codes, and the returned
                ' text is used as it stands.
                Tot_Prenotazioni = Verifica_Attivita_NonConsentite(5, Cliente, Attivita)
                If Tot_Prenotazioni <> "" Then
                    MsgErrore = Tot_Prenotazioni
                    TuttoOK = 0
                End If

                ' Recomputed on the same vbMonday scale, so the closure query compares against
                ' Monday as 1 through Sunday as 7.
                Giorno_Settimana = Weekday(CDate(DataPren), vbMonday)

                ' A null or empty area leaves only the activity code and '00000' in the closure
                ' clause.
                Area = DLookUpQ("Codice_Area", "Q_Attivita_Aree", "Attivita=" & CChrQ(Attivita))

                'CONTROLLO PERIODI DI NON PRENOTABILITA	
                If Nullo_Vuoto(Area) Then
                    ' Without an area, only activity-level and '00000' closures apply.
                    Solo_Area = "(Codice=" & CChrQ(Attivita) & " OR Codice='00000')"
                Else
                    ' With an area, closures set on the whole area also apply to this activity.
                    Solo_Area = "(Codice=" & CChrQ(Attivita) & " OR Codice='00000' OR Codice=" & CChrQ(Area) & ")"
                End If

                ' Closures match the activity, its area, or code '00000' (every activity). They
                ' also match this slot or ID 0, this weekday or 0, and a date range containing the
                ' day. Only the start time is tested. Example: a 12:00-14:00 closure blocks a
                ' 13:30 start but not an 11:30-12:30 slot.
                StrSql = "SELECT TOP 1 Motivo FROM Periodi_NonPrenotabili " &
                         " WHERE " & Solo_Area &
                         " AND (" & CampoID & "=0 OR " & CampoID & "=" & Num_SqlQ(IDOrario) & ") AND (GiornoSettimana=0 OR GiornoSettimana=" & Giorno_Settimana & ") AND Data_Inizio<=" & Data_SqlQ(DataPren) &
                         " AND Data_Fine>=" & Data_SqlQ(DataPren) & " AND Ora_Inizio<=" & Ora_SqlQ(DaOre) & " AND Ora_Fine>" & Ora_SqlQ(DaOre)
                ' Only the first matching closure is used, and it supplies the reason in the
                ' message.
                RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                If RsGen.HasRows Then
                    While RsGen.Read
                        ' An empty Motivo gives the generic "motivo non specificato" text.
                        ' Otherwise Motivo is placed after "per" in the message.
                        If Nullo_Vuoto(RsGen("Motivo")) Then
                            MsgErrore = "Attenzione! Impossibile prenotare l'attività " & Attivita_Descrizione & " in data " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle ore " & Format(CDate(DaOre), "HH:mm") & " per motivo non specificato."
                        Else
                            MsgErrore = "Attenzione! Impossibile prenotare l'attività " & Attivita_Descrizione & " in data " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle ore " & Format(CDate(DaOre), "HH:mm") & " per " & RsGen("Motivo") & "."
                        End If
                        TuttoOK = 0
                        Exit While
                    End While
                End If
                RsGen.Close()

                ' The same client may not book the same slot on the same date twice.
                If TuttoOK <> 0 And DExistsQ("*", Tabella_Attivita, "Codice_Cliente=" & CChrQ(Cliente) & " And " & CampoID & "=" & Num_SqlQ(IDOrario) & " And Data_Prenotazione=" & Data_SqlQ(DataPren)) = 1 Then
                    ' The condition uses And, not AndAlso, so DExistsQ runs even when TuttoOK is
                    ' already 0. Only a result of exactly 1 marks the booking as a duplicate.
                    MsgErrore = "Attenzione! Utente già prenotato per l'attività " & Attivita_Descrizione & " in data " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle ore " & Format(CDate(DaOre), "HH:mm")
                    TuttoOK = 0
                End If

                'PRENOTAZIONE MULTIPLA
                If TuttoOK <> 0 AndAlso Pren_Mul = 0 Then
                    ' The returned text goes straight into MsgErrore, and an empty result leaves
                    ' TuttoOK at 1. TuttoOK is still nonzero here, so no earlier refusal message
                    ' is lost by the overwrite.
                    MsgErrore = Verifica_Prenotazioni_Contemporanee(Cliente, DataPren, DaOre, AOre)
                    If Not Nullo_Vuoto(MsgErrore) Then TuttoOK = 0
                End If

                If TuttoOK <> 0 AndAlso Giorni_Pren_Web > 0 Then
                    ' The +1 counts today as day one. Example: Giorni_Pren_Web 7 accepts up to
                    ' today+6, and today+7 gives 8 and is refused. Past dates give 0 or less and
                    ' pass this check.
                    Differenza1 = DateDiff("d", Today, DataPren) + 1
                    If Differenza1 > 0 And Differenza1 > Giorni_Pren_Web Then
                        ' The message shows DataPren exactly as received, without reformatting.
                        MsgErrore = "Attenzione! Non è possibile utilizzare l'applicazione Mobile per prenotare l'attività " & Attivita_Descrizione & " in data " & DataPren & "."
                        TuttoOK = 0
                    End If
                End If

                If TuttoOK <> 0 AndAlso Giorni_Pren_Web > 0 AndAlso Not Nullo_Vuoto(Ora_Pren_Web) Then
                    ' The farthest bookable day (today + Giorni_Pren_Web - 1) opens only at
                    ' Ora_Pren_Web. Example: with 7 days and 20:00, the day at today+6 can be
                    ' booked only from 20:00 today.
                    If DateAdd("d", Giorni_Pren_Web - 1, Data_Oggi) = CDate(DataPren) Then
                        ' The two times of day are compared as Date values built from "HH:mm"
                        ' text. Example: at 19:30 with Ora_Pren_Web 20:00 the booking is refused,
                        ' and from 20:00 it passes.
                        If CDate(Ora_Adesso) < CDate(Ora_Pren_Web) Then
                            MsgErrore = "Attenzione! Non è possibile utilizzare l'applicazione Mobile per prenotare l'attività " & Attivita_Descrizione & " prima delle ore " & Ora_Pren_Web & " di oggi."
                            TuttoOK = 0
                        End If
                    End If
                End If

                'CONTROLLO BLOCCO PRENOTAZIONI
                If TuttoOK <> 0 AndAlso Limite_Blocco > 0 Then
                    ' Date and time are joined as text and read back with CDate, so this relies on
                    ' a culture that reads day before month.
                    Rif_Pren = CDate(Format(CDate(DataPren), "dd/MM/yyyy") & " " & Format(CDate(DaOre), "HH:mm"))

                    ' Example: at 16:30, a slot at 18:00 gives 90, and a slot that started at
                    ' 16:00 gives -30.
                    Minuti = DateDiff("n", Now, CDate(Rif_Pren))

                    ' Whole calendar days between today and the booking date, used only when the
                    ' unit is 0. Example: tomorrow gives 1.
                    Giorni = DateDiff("d", Today, CDate(DataPren))

                    ' UM_Blocco picks the unit. 0 compares whole days, because Minuti is replaced
                    ' by Giorni. 1 is hours, converted to minutes. 2 is minutes. Example:
                    ' Limite_Blocco 2 with unit 1 gives Scadenza 120, so a slot starting in 90
                    ' minutes is inside the block.
                    Select Case um_blocco
                        ' Example for unit 0: Limite_Blocco 1 blocks today (Giorni 0) and allows
                        ' tomorrow (Giorni 1).
                        Case 0
                            Scadenza = Limite_Blocco
                            Minuti = Giorni
                        Case 1
                            Scadenza = Limite_Blocco * 60
                        ' A unit outside 0 to 2 leaves Scadenza unassigned when it is compared
                        ' below.
                        Case 2
                            Scadenza = Limite_Blocco
                    End Select

                    ' A slot already started (negative distance) or inside the block window is
                    ' refused.
                    If Minuti < 0 Or Minuti < Scadenza Then

                        ' With Min_Pren_Blocco set, a late booking is still accepted once enough
                        ' enrolled bookings exist. Example: minimum 3 with 2 enrolled is refused;
                        ' with 3 enrolled it is accepted.
                        If Min_Pren_Blocco > 0 Then
                            If DCountQ("*", Tabella_Attivita, CampoAttivita & "=" & CChrQ(Attivita) & " And " & CampoID & "=" & Num_SqlQ(IDOrario) &
                                                      " And Data_Prenotazione=" & Data_SqlQ(DataPren) & " And Enroll<>0", 0) < Min_Pren_Blocco Then
                                MsgErrore = "Attenzione! Non è più possibile registrare prenotazioni per l'orario selezionato."
                                TuttoOK = 0
                            End If
                        Else
                            ' Without a minimum, any slot that has started or falls inside the
                            ' window is refused.
                            MsgErrore = "Attenzione! Non è più possibile registrare prenotazioni per l'orario selezionato."
                            TuttoOK = 0
                        End If
                    End If
                End If

                'CONTROLLO PRENOTAZIONI MASSIME
                If TuttoOK <> 0 AndAlso Limite_Pren_Web > 0 Then

                    ' Active means later than today, or today with an end time still ahead. When
                    ' Considera_Attesa_Web is 0, waiting-list rows (Enroll=0) are excluded.
                    ' Example: limit 3 with 3 active bookings refuses the booking.
                    StrSql = "SELECT Count(" & Tabella_Attivita & ".ID) AS PrenAtt " &
                            " FROM " & Tabella_Attivita & " INNER JOIN " & Tabella_Orario & " ON " & Tabella_Attivita & "." & CampoID & "=" & Tabella_Orario & ".ID " &
                            " WHERE " & Tabella_Attivita & ".Codice_Cliente=" & CChrQ(Cliente) & " AND " & Tabella_Attivita & "." & CampoAttivita & "=" & CChrQ(Attivita) &
                            " AND ((" & Tabella_Attivita & ".Data_Prenotazione=" & Data_SqlQ(Data_Oggi) & " AND " & Tabella_Orario & ".AOre>" & Ora_SqlQ(Now) & ")" &
                            " OR " & Tabella_Attivita & ".Data_Prenotazione>" & Data_SqlQ(Data_Oggi) & ")"

                    ' The Enroll filter is added only when Considera_Attesa_Web is 0. Otherwise
                    ' waiting-list rows count toward the limit too.
                    If Consid_Attesa_Web = 0 Then
                        StrSql = StrSql & " AND " & Tabella_Attivita & ".Enroll<>0"
                    End If

                    RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                    If RsGen.HasRows Then
                        While RsGen.Read
                            ' The count arrives as one aggregate row and is compared with the
                            ' limit before this booking is added. Example: limit 3 with 2 active
                            ' bookings passes.
                            If RsGen("PrenAtt") >= Limite_Pren_Web Then
                                MsgErrore = "Attenzione! E' stato raggiunto il limite di prenotazioni attive (" & Limite_Pren_Web & ") utilizzando My iClub impostato sull'attività " & Attivita_Descrizione & "."
                                TuttoOK = 0
                            End If
                            Exit While
                        End While
                    End If
                    RsGen.Close()

                End If

                'CONTROLLO BLOCCO PRENOTAZIONI PER SCADENZA
                If TuttoOK <> 0 Then
                    ' Codice_Struttura matches this activity, or '00000' for every activity. A
                    ' block ending today still applies because the date test uses >=.
                    StrSql = "SELECT TOP 1 Data_Scadenza " &
                            " FROM Blocco_Prenotazioni_Clienti " &
                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND (Codice_Struttura=" & CChrQ(Attivita) & " OR Codice_Struttura='00000')" &
                            " AND Data_Scadenza>=" & Data_SqlQ(Data_Oggi)
                    RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                    If RsGen.HasRows Then
                        While RsGen.Read
                            ' Only the first block found is reported, with its end date as
                            ' dd/MM/yyyy.
                            MsgErrore = "Attenzione! L'utente ha le prenotazioni bloccate fino al " & Format(RsGen("Data_Scadenza"), "dd/MM/yyyy")
                            TuttoOK = 0
                            Exit While
                        End While
                    End If
                    RsGen.Close()
                End If

                'CONTROLLO SCADENZE FISSE OBBLIGATORIE
                If TuttoOK <> 0 Then
                    ' Each managed fixed deadline that blocks bookings is mapped to a Giornale
                    ' Modalita, and any Giornale row for the client with that Modalita refuses the
                    ' booking. The loop stops after the first failure.
                    StrSql = "SELECT Tipo_Scadenza FROM Tabella_ScadenzeFisse " &
                                 " WHERE Gestisci<>0 AND Blocco_Pren<>0"
                    RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                    If RsGen.HasRows Then
                        ' Read is evaluated before the TuttoOK test on each pass. The loop ends at
                        ' the first refusal or when the rows run out.
                        While RsGen.Read And TuttoOK <> 0
                            ' A Tipo_Scadenza outside 1 to 6 keeps the ID_Scad of the previous
                            ' row, or an unassigned value on the first row.
                            Select Case RsGen("Tipo_Scadenza")
                                Case 1
                                    ID_Scad = 2
                                Case 2
                                    ID_Scad = 3
                                Case 3
                                    ID_Scad = 14
                                Case 4
                                    ID_Scad = 19
                                Case 5
                                    ID_Scad = 20
                                Case 6
                                    ID_Scad = 21
                            End Select
                            If DCountQ("ID", "Giornale", "Codice_Cliente=" & CChrQ(Cliente) & " And Modalita=" & ID_Scad, 0) > 0 Then
                                TuttoOK = 0
                                MsgErrore = "Attenzione! Per proseguire è necessario che l'utente sia in regola con le scadenze fisse obbligatorie che abilitano le prenotazioni."
                            End If
                        End While
                    End If
                    RsGen.Close()
                End If

                'CONTROLLO ABBONAMENTI POSSEDUTI 
                If TuttoOK <> 0 Then
                    ' Verifica_Abbonamenti_Attivita decides the branch. -1, 0 and 2 are handled by
                    ' price or free rules, and any other value means the booking is covered by the
                    ' plan in Pren_Abbonamento. This method never assigns Pren_Abbonamento or
                    ' PrenID_Pacchetto.
                    Abbon = Verifica_Abbonamenti_Attivita(Cliente, DataPren, Attivita, DaOre, AOre)

                    ' Each branch either sets Pren_Abbon and PrezzoHold or refuses. A refusal
                    ' inside a branch, such as missing credit, can leave them already set.
                    Select Case Abbon
                        Case -1
                            ' Gratuito 0 means the booking is priced and PAGATO is 0. Otherwise it
                            ' is free (PAGATO -1, amount 0): for every client when Gratuito_Libero
                            ' is nonzero, and only for clients with Stato 1 or 2 when it is 0.
                            If Gratuito = 0 Then
                                Pren_Abbon = 0
                                ' A promo row for this client and activity lowers the price. A
                                ' nonzero Importo_Sconto is a fixed amount; otherwise Sconto is a
                                ' percentage. Example: price 20 with 15% gives 17.
                                PrezzoHold = Imposta_Prezzo_Aggiunta(ID_Attivita, Attivita, Cliente, DataPren, DaOre, AOre, 0, 1)
                                StrSql = "SELECT TOP 1 Tipologia, Codice, Sconto, Importo_Sconto, Notes " &
                                             " FROM wTmp_PromoWeb_SQL " &
                                             " WHERE Modalita=2 AND Codice_Cliente=" & CChrQ(Cliente) &
                                             " AND Codice=" & CChrQ(Attivita)
                                RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                                If RsGen.HasRows Then
                                    While RsGen.Read
                                        ' Only the first promo row is applied. Example of a fixed
                                        ' discount: price 20 with Importo_Sconto 5 gives 15 before
                                        ' Conversione_Euro_Dett.
                                        ValoreSconto = RsGen("Importo_Sconto")
                                        If ValoreSconto <> 0 Then
                                            PrezzoHold = Conversione_Euro_Dett(PrezzoHold - ValoreSconto)
                                        Else
                                            PrezzoHold = Conversione_Euro_Dett(PrezzoHold - ((PrezzoHold / 100) * RsGen("Sconto")))
                                        End If
                                        Exit While
                                    End While
                                End If
                                RsGen.Close()

                                ' Pren_ADebito_Web -2 requires enough money-card credit, and a
                                ' return of 0 refuses. 0 refuses the web booking. Any other value
                                ' accepts a payable booking.
                                Select Case Pren_ADebito_Web
                                    Case -2
                                        ' The computed price is passed as the amount together with
                                        ' the client and activity. A return of 0 refuses, and any
                                        ' other value lets the booking proceed.
                                        Rit = Gestione_Credito_MoneyCard(0, Cliente, PrezzoHold, 0, ID_Attivita, Attivita, 0)
                                        If Rit = 0 Then
                                            TuttoOK = 0
                                            MsgErrore = "Attenzione! Credito insufficiente o money card non abilitata."
                                        End If
                                    Case 0
                                        MsgErrore = "Attenzione! L'utente non è abilitato alla prenotazione dell'attività " & Attivita_Descrizione & " in data " & Format(CDate(DataPren), "dd/MM/yyyy")
                                        TuttoOK = 0
                                    Case Else
                                End Select
                            ElseIf Gratuito_Libero = 0 Then
                                ' Only clients whose Stato is 1 or 2 book a free activity here.
                                ' Any other client is refused with the not-enabled message.
                                If Recordset_Clienti = 1 Or Recordset_Clienti = 2 Then
                                    Pren_Abbon = -1
                                    PrezzoHold = 0
                                Else
                                    MsgErrore = "Attenzione! L'utente non è abilitato alla prenotazione dell'attività " & Attivita_Descrizione & " in data " & Format(CDate(DataPren), "dd/MM/yyyy")
                                    TuttoOK = 0
                                End If
                            Else
                                ' With Gratuito_Libero nonzero, every client books a free activity
                                ' at amount 0 and is marked paid.
                                Pren_Abbon = -1
                                PrezzoHold = 0
                            End If
                        ' The 0 and 2 results share the -1 rules, except that debit mode 0 reports
                        ' the plan limit instead of the not-enabled message.
                        Case 0, 2
                            If Gratuito = 0 Then
                                Pren_Abbon = 0
                                ' Same pricing and promo steps as in the -1 branch.
                                PrezzoHold = Imposta_Prezzo_Aggiunta(ID_Attivita, Attivita, Cliente, DataPren, DaOre, AOre, 0, 1)
                                StrSql = "SELECT TOP 1 Tipologia, Codice, Sconto, Importo_Sconto, Notes " &
                                             " FROM wTmp_PromoWeb_SQL " &
                                             " WHERE Modalita=2 AND Codice_Cliente=" & CChrQ(Cliente) &
                                             " AND Codice=" & CChrQ(Attivita)
                                RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                                If RsGen.HasRows Then
                                    While RsGen.Read
                                        ValoreSconto = RsGen("Importo_Sconto")
                                        If ValoreSconto <> 0 Then
                                            PrezzoHold = Conversione_Euro_Dett(PrezzoHold - ValoreSconto)
                                        Else
                                            PrezzoHold = Conversione_Euro_Dett(PrezzoHold - ((PrezzoHold / 100) * RsGen("Sconto")))
                                        End If
                                        Exit While
                                    End While
                                End If
                                RsGen.Close()

                                Select Case Pren_ADebito_Web
                                    Case -2
                                        Rit = Gestione_Credito_MoneyCard(0, Cliente, PrezzoHold, 0, ID_Attivita, Attivita, 0)
                                        If Rit = 0 Then
                                            TuttoOK = 0
                                            MsgErrore = "Attenzione! Credito insufficiente o money card non abilitata."
                                        End If
                                    ' Here the refusal message names the plan found through
                                    ' Pren_Abbonamento. With no plan code, Descr_Abbon stays empty
                                    ' and the message ends without a name.
                                    Case 0
                                        If Not Nullo_Vuoto(Pren_Abbonamento) Then
                                            If PrenID_Pacchetto > 0 Then
                                                ' A result of 1 means the code exists among single
                                                ' packages. Otherwise it is looked up in
                                                ' Anagrafica_Pacchetti_Multipli by
                                                ' Codice_PacchettoM.
                                                If DExistsQ("*", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(Pren_Abbonamento)) = 1 Then
                                                    StrSql = "SELECT TOP 1 Descrizione, Limite_Pren_Web " &
                                                            " FROM Anagrafica_Pacchetti " &
                                                            " WHERE Codice_Pacchetto=" & CChrQ(Pren_Abbonamento)
                                                    RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                                                    If RsGen.HasRows Then
                                                        While RsGen.Read
                                                            Descr_Abbon = RsGen("Descrizione")
                                                            ' Limite_Pren_Web is overwritten here, but this
                                                            ' branch refuses the booking anyway, and only
                                                            ' Descr_Abbon reaches the message.
                                                            Limite_Pren_Web = CInt(RsGen("Limite_Pren_Web"))
                                                            Exit While
                                                        End While
                                                    End If
                                                    RsGen.Close()
                                                Else
                                                    StrSql = "SELECT TOP 1 Descrizione, Limite_Pren_Web " &
                                                            " FROM Anagrafica_Pacchetti_Multipli " &
                                                            " WHERE Codice_PacchettoM=" & CChrQ(Pren_Abbonamento)
                                                    RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                                                    If RsGen.HasRows Then
                                                        While RsGen.Read
                                                            Descr_Abbon = RsGen("Descrizione")
                                                            Limite_Pren_Web = CInt(RsGen("Limite_Pren_Web"))
                                                            Exit While
                                                        End While
                                                    End If
                                                    RsGen.Close()
                                                End If
                                            Else
                                                StrSql = "SELECT TOP 1 Descrizione, Limite_Pren_Web " &
                                                        " FROM Anagrafica_Abbonamenti " &
                                                        " WHERE Codice_Abbonamento=" & CChrQ(Pren_Abbonamento)
                                                RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                                                If RsGen.HasRows Then
                                                    While RsGen.Read
                                                        Descr_Abbon = RsGen("Descrizione")
                                                        Limite_Pren_Web = CInt(RsGen("Limite_Pren_Web"))
                                                        Exit While
                                                    End While
                                                End If
                                                RsGen.Close()
                                            End If
                                        End If
                                        ' The plan description is appended after "formula di
                                        ' abbonamento", so an unknown plan leaves the sentence
                                        ' ending at that phrase.
                                        MsgErrore = "Attenzione! L'utente ha raggiunto il limite prenotazioni consentite dalla formula di abbonamento " & Descr_Abbon
                                        TuttoOK = 0
                                    Case Else
                                End Select
                            ElseIf Gratuito_Libero = 0 Then
                                If Recordset_Clienti = 1 Or Recordset_Clienti = 2 Then
                                    Pren_Abbon = -1
                                    PrezzoHold = 0
                                Else
                                    MsgErrore = "Attenzione! L'utente non è abilitato alla prenotazione dell'attività " & Attivita_Descrizione & " in data " & Format(CDate(DataPren), "dd/MM/yyyy")
                                    TuttoOK = 0
                                End If
                            Else
                                Pren_Abbon = -1
                                PrezzoHold = 0
                            End If
                        Case Else
                            ' The activity limit is cleared so that only the plan's own limit
                            ' applies on this path.
                            Limite_Pren_Web = 0
                            If Not Nullo_Vuoto(Pren_Abbonamento) Then
                                If PrenID_Pacchetto > 0 Then
                                    ' PrenID_Pacchetto > 0 means a package code, looked up in
                                    ' single packages first and then in multiple ones. Otherwise
                                    ' the code is looked up in plain subscriptions.
                                    If DExistsQ("*", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(Pren_Abbonamento)) = 1 Then
                                        ' Descrizione is kept for the limit message, and
                                        ' Limite_Pren_Web takes over from the cleared activity
                                        ' limit.
                                        StrSql = "SELECT TOP 1 Descrizione, Limite_Pren_Web " &
                                                " FROM Anagrafica_Pacchetti " &
                                                " WHERE Codice_Pacchetto=" & CChrQ(Pren_Abbonamento)
                                        RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                                        If RsGen.HasRows Then
                                            While RsGen.Read
                                                Descr_Abbon = RsGen("Descrizione")
                                                Limite_Pren_Web = CInt(RsGen("Limite_Pren_Web"))
                                                Exit While
                                            End While
                                        End If
                                        RsGen.Close()
                                    Else
                                        StrSql = "SELECT TOP 1 Descrizione, Limite_Pren_Web " &
                                                " FROM Anagrafica_Pacchetti_Multipli " &
                                                " WHERE Codice_PacchettoM=" & CChrQ(Pren_Abbonamento)
                                        RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                                        If RsGen.HasRows Then
                                            While RsGen.Read
                                                Descr_Abbon = RsGen("Descrizione")
                                                Limite_Pren_Web = CInt(RsGen("Limite_Pren_Web"))
                                                Exit While
                                            End While
                                        End If
                                        RsGen.Close()
                                    End If
                                Else
                                    ' Plain subscriptions are matched on Codice_Abbonamento.
                                    StrSql = "SELECT TOP 1 Descrizione, Limite_Pren_Web " &
                                            " FROM Anagrafica_Abbonamenti " &
                                            " WHERE Codice_Abbonamento=" & CChrQ(Pren_Abbonamento)
                                    RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                                    If RsGen.HasRows Then
                                        While RsGen.Read
                                            Descr_Abbon = RsGen("Descrizione")
                                            Limite_Pren_Web = CInt(RsGen("Limite_Pren_Web"))
                                            Exit While
                                        End While
                                    End If
                                    RsGen.Close()
                                End If

                                ' This counts active bookings made with this plan across all
                                ' activities, not just this one.
                                If Limite_Pren_Web > 0 Then
                                    ' Unlike the activity count, this one filters by
                                    ' Codice_Abbonamento and compares end times with the
                                    ' Ora_Adesso captured at the start.
                                    StrSql = "SELECT Count(" & Tabella_Attivita & ".ID) AS PrenAtt " &
                                            " FROM " & Tabella_Attivita & " INNER JOIN " & Tabella_Orario & " ON " & Tabella_Attivita & "." & CampoID & "=" & Tabella_Orario & ".ID " &
                                            " WHERE " & Tabella_Attivita & ".Codice_Cliente=" & CChrQ(Cliente) & " AND " & Tabella_Attivita & ".Codice_Abbonamento=" & CChrQ(Pren_Abbonamento) &
                                            " AND ((" & Tabella_Attivita & ".Data_Prenotazione=" & Data_SqlQ(Data_Oggi) & " AND " & Tabella_Orario & ".AOre>" & Ora_SqlQ(Ora_Adesso) & ")" &
                                            " OR " & Tabella_Attivita & ".Data_Prenotazione>" & Data_SqlQ(Data_Oggi) & ")"
                                    If Consid_Attesa_Web = 0 Then
                                        StrSql = StrSql & " AND " & Tabella_Attivita & ".Enroll<>0"
                                    End If
                                    RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                                    If RsGen.HasRows Then
                                        While RsGen.Read
                                            ' Example: plan limit 5 with 5 active bookings on this
                                            ' plan refuses the booking. The message names the
                                            ' plan's description.
                                            If RsGen("PrenAtt") >= Limite_Pren_Web Then
                                                MsgErrore = "Attenzione! E' stato raggiunto il limite di prenotazioni attive (" & Limite_Pren_Web & ") utilizzando My iClub con la formula di abbonamento " & Descr_Abbon & "."
                                                TuttoOK = 0
                                            End If
                                            Exit While
                                        End While
                                    End If
                                    RsGen.Close()
                                End If
                            End If
                            ' A plan-covered booking is always marked paid with amount 0, even
                            ' when the plan limit refuses it.
                            Pren_Abbon = -1
                            PrezzoHold = 0
                    End Select
                End If

                ' This runs even when an earlier check failed, so its message can replace the
                ' earlier one. It applies only to payable bookings with a positive price.
                If Limite_Web > 0 AndAlso Pren_Abbon = 0 And PrezzoHold > 0 AndAlso Verifica_Carrello_Vendite(Cliente, Limite_Web) = 0 Then
                    ' Verifica_Carrello_Vendite returns 0 to refuse. PrezzoHold stays 0 unless a
                    ' priced branch ran, so free and plan-covered bookings never reach this call.
                    TuttoOK = 0
                    MsgErrore = "Attenzione! E' stato raggiunto il limite di vendite non ancora regolarizzate (" & Limite_Web & "). Riprovare la prenotazione dopo aver verificato il carrello vendite."
                End If

                If TuttoOK <> 0 Then
                    ' The summary tags are written only when every check passed. A refusal leaves
                    ' them out, and the caller relies on ESITO and ERRMSG.
                    Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<CORSO><![CDATA[" & StringaZeroSeNullo(Attivita_Descrizione) & "]]></CORSO>"
                    Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<DATA><![CDATA[" & StringaZeroSeNullo(Riferimento) & "]]></DATA>"
                    Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<ORARIO><![CDATA[" & StringaZeroSeNullo(Orario_Prenotazione) & "]]></ORARIO>"
                    ' Without a positive capacity, DISP and ATTESA are sent empty.
                    If Cap_Res > 0 Then
                        ' Both counts come from one pass over the slot's rows for that date. Sum
                        ' over no rows is NULL, which ZeroSeNullo turns into 0.
                        StrSql = "SELECT Sum(CASE WHEN Enroll<>0 THEN 1 ELSE 0 END) AS POcc, Sum(CASE WHEN Enroll=0 THEN 1 ELSE 0 END) AS PList " &
                            " FROM " & Tabella_Attivita & " WHERE " & CampoAttivita & "=" & CChrQ(Attivita) & " And " & CampoID & "=" & Num_SqlQ(IDOrario) & " And Data_Prenotazione=" & Data_SqlQ(DataPren)
                        RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                        If RsGen.HasRows Then
                            While RsGen.Read
                                Posti_Occ = CInt(ZeroSeNullo(RsGen("POcc")))
                                Posti_List = CInt(ZeroSeNullo(RsGen("PList")))
                                Exit While
                            End While
                        End If
                        RsGen.Close()
                        ' Enrolled bookings (Enroll<>0) occupy seats. Enroll=0 rows count as
                        ' waiting list. Overbooking is clamped to 0.
                        Posti_Disp = Cap_Res - Posti_Occ
                        ' Example: capacity 20 with 22 enrolled gives -2, which is clamped to 0.
                        If Posti_Disp < 0 Then
                            Posti_Disp = 0
                        End If
                        ' A full slot refuses the booking only when Pren_Punti is positive.
                        ' Otherwise the client gets DISP 0 and a waiting-list position.
                        If Posti_Disp <= 0 And Pren_Punti > 0 Then
                            ' Pren_Punti is a class field. When it is positive, the booking needs
                            ' a free seat, and no waiting-list place is offered.
                            MsgErrore = "Attenzione! Non ci sono posti disponibili per la prenotazione. Impossibile proseguire!"
                            TuttoOK = 0
                        End If
                        ' With a web quota, the free places are also limited to the quota minus
                        ' enrolled web bookings. This caps the value from the capacity above.
                        ' Example: quota 10 with 4 web bookings gives at most 6.
                        If Spazi_Attivita > 0 Then
                            ' Counts only web bookings that are enrolled on this slot and date.
                            ' Waiting-list web rows do not use up the quota.
                            Posti_Web = DCountQ("*", Tabella_Attivita, "Web_Pren<>0 And Enroll<>0 And " & CampoAttivita & "=" & CChrQ(Attivita) & " And " & CampoID & "=" & Num_SqlQ(IDOrario) & " And Data_Prenotazione=" & Data_SqlQ(DataPren), 0)
                            ' Example: 8 seats left by capacity, with quota 10 and 4 web bookings,
                            ' give Math.Min(8, 6) = 6.
                            Posti_Disp = Math.Min(Posti_Disp, CInt(Spazi_Attivita - Posti_Web))
                            If Posti_Disp < 0 Then
                                Posti_Disp = 0
                            End If
                        End If
                        ' While anyone is on the waiting list and NoLista_Web is 0, no place is
                        ' offered, even if seats are free.
                        If Posti_List > 0 And Mostra_In_Lista = 0 Then
                            ' A nonzero NoLista_Web lets free seats be offered even while someone
                            ' is on the waiting list.
                            Posti_Disp = 0
                        End If
                        ' With no place free, ATTESA becomes the waiting-list position this
                        ' booking would take. Example: 3 waiting gives 4.
                        If Posti_Disp = 0 Then
                            ' Posti_List goes up by one only when DISP is 0. Otherwise ATTESA
                            ' shows the current waiting count.
                            Posti_List = Posti_List + 1
                        End If
                        ' BW_CStr turns both counts into text for the tags.
                        Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<DISP>" & BW_CStr(Posti_Disp) & "</DISP>"
                        Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<ATTESA>" & BW_CStr(Posti_List) & "</ATTESA>"
                    Else
                        Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<DISP></DISP>"
                        Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<ATTESA></ATTESA>"
                    End If
                    If Vis_Addetto_Web = 0 Then
                        ' With a Vis_Addetto_Web of 0 no staff lookup runs, and the ISTRUTTORE tag
                        ' is written empty.
                        Card_Id = Nothing
                    Else
                        ' Only the first staff row of the slot is shown.
                        StrSql = "SELECT TOP 1 " & Tabella_Personale & ".Codice " &
                         " FROM " & Tabella_Personale & " " &
                         " WHERE " & Tabella_Personale & "." & CampoID & "=" & CLng(IDOrario)
                        ' IDOrario goes through CLng before concatenation, so non-numeric text
                        ' throws and is reported by the Catch.
                        RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                        If RsGen.HasRows Then
                            While RsGen.Read
                                Card_Id = RsGen("Codice")
                                Exit While
                            End While
                        Else
                            Card_Id = Nothing
                        End If
                        RsGen.Close()
                    End If
                    If Not Nullo_Vuoto(Card_Id) Then
                        ' The two-letter prefix of the staff code picks the registry table. With
                        ' any other prefix the query is invalid.
                        CodAtt = Left(Card_Id, 2)
                        ' Four prefixes are recognised, each with its own registry table and code
                        ' column.
                        Select Case CodAtt
                            Case "IS"
                                Tabella_Istruttori = "Anagrafica_Istruttori"
                                Campo_Codice = "Codice_Istruttore"
                            Case "ME"
                                Tabella_Istruttori = "Anagrafica_Medici"
                                Campo_Codice = "Codice_Medico"
                            Case "FI"
                                Tabella_Istruttori = "Anagrafica_Fisioterapisti"
                                Campo_Codice = "Codice_Fisioterapista"
                            Case "ET"
                                Tabella_Istruttori = "Anagrafica_Estetisti"
                                Campo_Codice = "Codice_Estetista"
                        End Select
                        ' Only the Nome column is read from the chosen registry.
                        StrSql = "SELECT TOP 1 " & Tabella_Istruttori & ".Nome " &
                         " FROM " & Tabella_Istruttori &
                         " WHERE " & Tabella_Istruttori & "." & Campo_Codice & "=" & CChrQ(Card_Id)
                        RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                        If RsGen.HasRows Then
                            While RsGen.Read
                                ' When the registry has no row for the code, no ISTRUTTORE tag is
                                ' written at all.
                                Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<ISTRUTTORE><![CDATA[" & StringaZeroSeNullo(RsGen("Nome")) & "]]></ISTRUTTORE>"
                                Exit While
                            End While
                        End If
                        RsGen.Close()
                    Else
                        ' Without a staff code, an empty tag is still written so the element is
                        ' present.
                        Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<ISTRUTTORE></ISTRUTTORE>"
                    End If

                    ' The room comes from the first sub-structure linked to the slot, and the tag
                    ' is empty when there is none.
                    StrSql = "SELECT TOP 1 " & Tabella_Strutture & "." & CampoID & ", Anagrafica_SubStrutture.Descrizione " &
                     " FROM " & Tabella_Strutture & " INNER JOIN Anagrafica_SubStrutture ON " & Tabella_Strutture & ".Cd_SubStruttura=Anagrafica_SubStrutture.Cd_SubStruttura " &
                     " WHERE " & Tabella_Strutture & "." & CampoID & "=" & CLng(IDOrario)
                    ' The room is joined through Cd_SubStruttura and filtered by the slot ID
                    ' converted with CLng.
                    RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                    If RsGen.HasRows Then
                        While RsGen.Read
                            Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<SALA><![CDATA[" & StringaZeroSeNullo(RsGen("Descrizione")) & "]]></SALA>"
                            Exit While
                        End While
                    Else
                        Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<SALA></SALA>"
                    End If
                    RsGen.Close()
                End If

            Else

                ' Any other prefix leaves the table names unset, so the query below is invalid and
                ' the Catch reports it.
                Select Case Left(Attivita, 2)
                    ' ST structures can be booked only here, as free slots. No timetable, staff or
                    ' structure tables are set for them.
                    Case "ST"
                        ID_Attivita = 1
                        Tabella_Corsi = "Anagrafica_Strutture"
                        CampoAttivita = "Codice_Struttura"
                    Case "CS"
                        ID_Attivita = 2
                        Tabella_Corsi = "Anagrafica_Corsi"
                        CampoAttivita = "Codice_Corso"
                    Case "SE"
                        ID_Attivita = 3
                        Tabella_Corsi = "Anagrafica_Servizi"
                        CampoAttivita = "Codice_Servizio"
                End Select

                ' Unlike the timetable path, this query reads no web percentage, no list rule and
                ' no opening hour, so those values keep their defaults here.
                StrSql = "SELECT TOP 1 " & Tabella_Corsi & ".Descrizione, " & Tabella_Corsi & ".Gratuito, " &
                         Tabella_Corsi & ".Giorni_Pren_Web, " & Tabella_Corsi & ".Invio_Email_Cliente, " & Tabella_Corsi & ".Invio_Email_Centro, " &
                         Tabella_Corsi & ".Limite_Pren_Web, " & Tabella_Corsi & ".Pren_ADebito_Web, " & Tabella_Corsi & ".UM_Disdetta_Web, " &
                         Tabella_Corsi & ".Limite_Disdetta_Web, " & Tabella_Corsi & ".Fascia_Web, " & Tabella_Corsi & ".OraInizio_Can_Web, " &
                         Tabella_Corsi & ".OraFine_Can_Web, " & Tabella_Corsi & ".Limite_Blocco, " & Tabella_Corsi & ".UM_Blocco, " &
                         Tabella_Corsi & ".Min_Pren_Blocco1, " & Tabella_Corsi & ".Pren_Mul " &
                     " FROM " & Tabella_Corsi &
                     " WHERE " & CampoAttivita & "=" & CChrQ(Attivita)
                RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                If RsGen.HasRows Then
                    While RsGen.Read
                        Attivita_Descrizione = RsGen("Descrizione")
                        Gratuito = RsGen("Gratuito")
                        ' The time range comes from the caller's DaOre and AOre. Example: "9:00"
                        ' and "10:30" give "09:00-10:30".
                        Orario_Prenotazione = Format(CDate(DaOre), "HH:mm") & "-" & Format(CDate(AOre), "HH:mm")
                        Giorni_Pren_Web = CInt(RsGen("Giorni_Pren_Web"))
                        Limite_Pren_Web = CInt(RsGen("Limite_Pren_Web"))
                        Pren_ADebito_Web = RsGen("Pren_ADebito_Web")
                        UM_Disdetta_Web = RsGen("UM_Disdetta_Web")
                        Limite_Disdetta_Web = RsGen("Limite_Disdetta_Web")
                        Attivita_Fascia = RsGen("Fascia_Web")
                        If Not Nullo_Vuoto(RsGen("OraInizio_Can_Web")) Then
                            Attivita_OraI = Format(RsGen("OraInizio_Can_Web"), "HH:mm")
                        Else
                            Attivita_OraI = Nothing
                        End If
                        If Not Nullo_Vuoto(RsGen("OraFine_Can_Web")) Then
                            Attivita_OraF = Format(RsGen("OraFine_Can_Web"), "HH:mm")
                        Else
                            Attivita_OraF = Nothing
                        End If
                        ' On this path the staff name is always shown when CodiceP is given.
                        Vis_Addetto_Web = -1
                        Limite_Blocco = RsGen("Limite_Blocco")
                        um_blocco = RsGen("UM_Blocco")
                        Min_Pren_Blocco = RsGen("Min_Pren_Blocco1")
                        Pren_Mul = RsGen("Pren_Mul")
                        Exit While
                    End While
                End If
                RsGen.Close()

                Tot_Prenotazioni = Nothing
                ' Same check of activities not allowed as on the timetable path. It runs whatever
                ' TuttoOK holds, so its message can replace an earlier one.
                Tot_Prenotazioni = Verifica_Attivita_NonConsentite(5, Cliente, Attivita)
                If Tot_Prenotazioni <> "" Then
                    MsgErrore = Tot_Prenotazioni
                    TuttoOK = 0
                End If

                Area = DLookUpQ("Codice_Area", "Q_Attivita_Aree", "Attivita=" & CChrQ(Attivita))

                'CONTROLLO PERIODI DI NON PRENOTABILITA	
                If Nullo_Vuoto(Area) Then
                    ' Without an area, only the activity code and '00000' can match closures.
                    Solo_Area = "(Codice=" & CChrQ(Attivita) & " OR Codice='00000')"
                Else
                    Solo_Area = "(Codice=" & CChrQ(Attivita) & " OR Codice='00000' OR Codice=" & CChrQ(Area) & ")"
                End If

                ' Same closure rule as the timetable path, without the slot ID filter.
                StrSql = "SELECT TOP 1 Motivo FROM Periodi_NonPrenotabili " &
                         " WHERE " & Solo_Area &
                         " AND (GiornoSettimana=0 OR GiornoSettimana=" & Giorno_Settimana &
                         ") AND Data_Inizio<=" & Data_SqlQ(DataPren) & " AND Data_Fine>=" & Data_SqlQ(DataPren) &
                         " AND Ora_Inizio<=" & Ora_SqlQ(DaOre) & " AND Ora_Fine>" & Ora_SqlQ(DaOre)
                ' There is no slot-ID filter because no timetable row exists. Activity, area,
                ' weekday, date and start time decide the match.
                RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                If RsGen.HasRows Then
                    While RsGen.Read
                        If Nullo_Vuoto(RsGen("Motivo")) Then
                            MsgErrore = "Attenzione! Impossibile prenotare l'attività " & Attivita_Descrizione & " in data " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle ore " & Format(CDate(DaOre), "HH:mm") & " per motivo non specificato."
                        Else
                            MsgErrore = "Attenzione! Impossibile prenotare l'attività " & Attivita_Descrizione & " in data " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle ore " & Format(CDate(DaOre), "HH:mm") & " per " & RsGen("Motivo") & "."
                        End If
                        TuttoOK = 0
                        Exit While
                    End While
                End If
                RsGen.Close()

                'PRENOTAZIONE MULTIPLA
                If TuttoOK <> 0 AndAlso Pren_Mul = 0 Then
                    ' Same overlap check as on the timetable path. It uses the caller's DaOre and
                    ' AOre as the booked range.
                    MsgErrore = Verifica_Prenotazioni_Contemporanee(Cliente, DataPren, DaOre, AOre)
                    If Not Nullo_Vuoto(MsgErrore) Then TuttoOK = 0
                End If

                If TuttoOK <> 0 AndAlso Giorni_Pren_Web > 0 Then
                    Differenza1 = DateDiff("d", Today, DataPren) + 1
                    If Differenza1 > 0 And Differenza1 > Giorni_Pren_Web Then
                        ' The message here gives the horizon in days rather than naming the date.
                        MsgErrore = "Attenzione! Non è possibile utilizzare My IClub per prenotare l'attività " & Attivita_Descrizione & " con oltre " & Giorni_Pren_Web & " giorni di anticipo."
                        TuttoOK = 0
                    End If
                End If

                'CONTROLLO BLOCCO PRENOTAZIONI
                If TuttoOK <> 0 AndAlso Limite_Blocco > 0 Then
                    ' The unit rule is the same as on the timetable path: 0 compares days, 1
                    ' compares hours as minutes, and 2 compares minutes.
                    Rif_Pren = CDate(Format(CDate(DataPren), "dd/MM/yyyy") & " " & Format(CDate(DaOre), "HH:mm"))
                    Minuti = DateDiff("n", Now, CDate(Rif_Pren))
                    Giorni = DateDiff("d", Today, CDate(DataPren))

                    Select Case um_blocco
                        Case 0
                            Scadenza = Limite_Blocco
                            Minuti = Giorni
                        Case 1
                            Scadenza = Limite_Blocco * 60
                        Case 2
                            Scadenza = Limite_Blocco
                    End Select

                    ' On this path the block is absolute. Min_Pren_Blocco is read but not used
                    ' here.
                    If Minuti < 0 Or Minuti < Scadenza Then
                        MsgErrore = "Attenzione! Non è più possibile registrare prenotazioni per l'orario selezionato."
                        TuttoOK = 0
                    End If
                End If

                'CONTROLLO PRENOTAZIONI MASSIME
                If TuttoOK <> 0 AndAlso Limite_Pren_Web > 0 Then

                    ' For free slots, bookings are counted through Booking_Clienti by activity
                    ' code in Codice2, and waiting-list rows are not filtered out.
                    StrSql = "SELECT Count(Booking_Clienti.ID) AS PrenAtt " &
                            " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione " &
                            " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni.Codice2=" & CChrQ(Attivita) &
                            " AND ((Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(Data_Oggi) & " AND Gestione_Prenotazioni.AOre>" & Ora_SqlQ(Ora_Adesso) & ")" &
                            " OR Gestione_Prenotazioni.Data_Prenotazione>" & Data_SqlQ(Data_Oggi) & ")"
                    ' Example: a limit of 2 with 2 future bookings for this activity refuses the
                    ' booking.
                    RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                    If RsGen.HasRows Then
                        While RsGen.Read
                            If RsGen("PrenAtt") >= Limite_Pren_Web Then
                                MsgErrore = "Attenzione! E' stato raggiunto il limite di prenotazioni attive (" & Limite_Pren_Web & ") utilizzando My iClub impostato sull'attività " & Attivita_Descrizione & "."
                                TuttoOK = 0
                            End If
                            Exit While
                        End While
                    End If
                    RsGen.Close()

                End If

                'CONTROLLO BLOCCO PRENOTAZIONI PER SCADENZA
                If TuttoOK <> 0 Then
                    ' Same client block check, matching this activity or '00000' with an end date
                    ' not before today.
                    StrSql = "SELECT TOP 1 Data_Scadenza " &
                            " FROM Blocco_Prenotazioni_Clienti " &
                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND (Codice_Struttura=" & CChrQ(Attivita) & " OR Codice_Struttura='00000')" &
                            " AND Data_Scadenza>=" & Data_SqlQ(Data_Oggi)
                    RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                    If RsGen.HasRows Then
                        While RsGen.Read
                            MsgErrore = "Attenzione! L'utente ha le prenotazioni bloccate fino al " & Format(RsGen("Data_Scadenza"), "dd/MM/yyyy")
                            TuttoOK = 0
                            Exit While
                        End While
                    End If
                    RsGen.Close()
                End If

                ' These tags are written even when a check has failed, and DISP/ATTESA are fixed
                ' at 1 and 0. The fixed-deadline and plan checks below run after them, so a later
                ' refusal still leaves these tags in place.
                Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<CORSO><![CDATA[" & StringaZeroSeNullo(Attivita_Descrizione) & "]]></CORSO>"
                Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<DATA><![CDATA[" & StringaZeroSeNullo(Riferimento) & "]]></DATA>"
                Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<ORARIO><![CDATA[" & StringaZeroSeNullo(Orario_Prenotazione) & "]]></ORARIO>"
                ' These values are fixed at one place and no waiting list, because no capacity is
                ' counted for free slots.
                Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<DISP>1</DISP>"
                Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<ATTESA>0</ATTESA>"

                'CONTROLLO SCADENZE FISSE OBBLIGATORIE
                If TuttoOK <> 0 Then
                    ' This uses the same fixed-deadline mapping and rule as the timetable path.
                    StrSql = "SELECT Tipo_Scadenza FROM Tabella_ScadenzeFisse " &
                                 " WHERE Gestisci<>0 AND Blocco_Pren<>0"
                    ' Only fixed deadlines that are both managed and blocking are read.
                    RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                    If RsGen.HasRows Then
                        While RsGen.Read And TuttoOK <> 0
                            Select Case RsGen("Tipo_Scadenza")
                                Case 1
                                    ID_Scad = 2
                                Case 2
                                    ID_Scad = 3
                                Case 3
                                    ID_Scad = 14
                                Case 4
                                    ID_Scad = 19
                                Case 5
                                    ID_Scad = 20
                                Case 6
                                    ID_Scad = 21
                            End Select
                            If DCountQ("ID", "Giornale", "Codice_Cliente=" & CChrQ(Cliente) & " And Modalita=" & ID_Scad, 0) > 0 Then
                                TuttoOK = 0
                                MsgErrore = "Attenzione! Per proseguire è necessario che l'utente sia in regola con le scadenze fisse obbligatorie che abilitano le prenotazioni."
                            End If
                        End While
                    End If
                    RsGen.Close()
                End If

                'CONTROLLO ABBONAMENTI POSSEDUTI 
                If TuttoOK <> 0 Then
                    ' Same branch values as on the timetable path: -1, 0 and 2 follow the price or
                    ' free rules, and any other value means plan coverage.
                    Abbon = Verifica_Abbonamenti_Attivita(Cliente, DataPren, Attivita, DaOre, AOre)

                    Select Case Abbon
                        Case -1
                            If Gratuito = 0 Then
                                Pren_Abbon = 0
                                ' A non-empty CodiceS is passed to pricing as a sub-structure. A
                                ' non-numeric value makes CLng throw.
                                If Not Nullo_Vuoto(CodiceS) Then
                                    PrezzoHold = Imposta_Prezzo_Aggiunta(ID_Attivita, Attivita, Cliente, DataPren, DaOre, AOre, CLng(CodiceS), 1)
                                Else
                                    PrezzoHold = Imposta_Prezzo_Aggiunta(ID_Attivita, Attivita, Cliente, DataPren, DaOre, AOre, 0, 1)
                                End If
                                StrSql = "SELECT TOP 1 Tipologia, Codice, Sconto, Importo_Sconto, Notes " &
                                         " FROM wTmp_PromoWeb_SQL " &
                                         " WHERE Modalita=2 AND Codice_Cliente=" & CChrQ(Cliente) &
                                         " AND Codice=" & CChrQ(Attivita)
                                RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                                If RsGen.HasRows Then
                                    While RsGen.Read
                                        ValoreSconto = RsGen("Importo_Sconto")
                                        If ValoreSconto <> 0 Then
                                            PrezzoHold = Conversione_Euro_Dett(PrezzoHold - ValoreSconto)
                                        Else
                                            PrezzoHold = Conversione_Euro_Dett(PrezzoHold - ((PrezzoHold / 100) * RsGen("Sconto")))
                                        End If
                                        Exit While
                                    End While
                                End If
                                RsGen.Close()

                                Select Case Pren_ADebito_Web
                                    Case -2
                                        Rit = Gestione_Credito_MoneyCard(0, Cliente, PrezzoHold, 0, ID_Attivita, Attivita, 0)
                                        If Rit = 0 Then
                                            TuttoOK = 0
                                            MsgErrore = "Attenzione! Credito insufficiente o money card non abilitata."
                                        End If
                                    Case 0
                                        ' The wording here differs from the timetable path but has
                                        ' the same meaning.
                                        MsgErrore = "Attenzione! L'utente non è abilitato alla prenotazione a " & Attivita_Descrizione & " nel giorno " & Format(CDate(DataPren), "dd/MM/yyyy")
                                        TuttoOK = 0
                                    Case Else
                                End Select
                            ElseIf Gratuito_Libero = 0 Then
                                If Recordset_Clienti = 1 Or Recordset_Clienti = 2 Then
                                    Pren_Abbon = -1
                                    PrezzoHold = 0
                                Else
                                    MsgErrore = "Attenzione! L'utente non è abilitato alla prenotazione dell'attività " & Attivita_Descrizione & " in data " & Format(CDate(DataPren), "dd/MM/yyyy")
                                    TuttoOK = 0
                                End If
                            Else
                                Pren_Abbon = -1
                                PrezzoHold = 0
                            End If
                        Case 0, 2
                            If Gratuito = 0 Then
                                Pren_Abbon = 0
                                ' A non-empty CodiceS is passed to pricing as a sub-structure. A
                                ' non-numeric value makes CLng throw.
                                If Not Nullo_Vuoto(CodiceS) Then
                                    PrezzoHold = Imposta_Prezzo_Aggiunta(ID_Attivita, Attivita, Cliente, DataPren, DaOre, AOre, CLng(CodiceS), 1)
                                Else
                                    PrezzoHold = Imposta_Prezzo_Aggiunta(ID_Attivita, Attivita, Cliente, DataPren, DaOre, AOre, 0, 1)
                                End If
                                StrSql = "SELECT TOP 1 Tipologia, Codice, Sconto, Importo_Sconto, Notes " &
                                         " FROM wTmp_PromoWeb_SQL " &
                                         " WHERE Modalita=2 AND Codice_Cliente=" & CChrQ(Cliente) &
                                         " AND Codice=" & CChrQ(Attivita)
                                RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                                If RsGen.HasRows Then
                                    While RsGen.Read
                                        ValoreSconto = RsGen("Importo_Sconto")
                                        If ValoreSconto <> 0 Then
                                            PrezzoHold = Conversione_Euro_Dett(PrezzoHold - ValoreSconto)
                                        Else
                                            PrezzoHold = Conversione_Euro_Dett(PrezzoHold - ((PrezzoHold / 100) * RsGen("Sconto")))
                                        End If
                                        Exit While
                                    End While
                                End If
                                RsGen.Close()

                                Select Case Pren_ADebito_Web
                                    Case -2
                                        Rit = Gestione_Credito_MoneyCard(0, Cliente, PrezzoHold, 0, ID_Attivita, Attivita, 0)
                                        If Rit = 0 Then
                                            TuttoOK = 0
                                            MsgErrore = "Attenzione! Credito insufficiente o money card non abilitata."
                                        End If
                                    Case 0
                                        If Not Nullo_Vuoto(Pren_Abbonamento) Then
                                            If PrenID_Pacchetto > 0 Then
                                                If DExistsQ("*", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(Pren_Abbonamento)) = 1 Then
                                                    StrSql = "SELECT TOP 1 Descrizione, Limite_Pren_Web " &
                                                            " FROM Anagrafica_Pacchetti " &
                                                            " WHERE Codice_Pacchetto=" & CChrQ(Pren_Abbonamento)
                                                    RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                                                    If RsGen.HasRows Then
                                                        While RsGen.Read
                                                            Descr_Abbon = RsGen("Descrizione")
                                                            Limite_Pren_Web = CInt(RsGen("Limite_Pren_Web"))
                                                            Exit While
                                                        End While
                                                    End If
                                                    RsGen.Close()
                                                Else
                                                    StrSql = "SELECT TOP 1 Descrizione, Limite_Pren_Web " &
                                                            " FROM Anagrafica_Pacchetti_Multipli " &
                                                            " WHERE Codice_PacchettoM=" & CChrQ(Pren_Abbonamento)
                                                    RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                                                    If RsGen.HasRows Then
                                                        While RsGen.Read
                                                            Descr_Abbon = RsGen("Descrizione")
                                                            Limite_Pren_Web = CInt(RsGen("Limite_Pren_Web"))
                                                            Exit While
                                                        End While
                                                    End If
                                                    RsGen.Close()
                                                End If
                                            Else
                                                StrSql = "SELECT TOP 1 Descrizione, Limite_Pren_Web " &
                                                        " FROM Anagrafica_Abbonamenti " &
                                                        " WHERE Codice_Abbonamento=" & CChrQ(Pren_Abbonamento)
                                                RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                                                If RsGen.HasRows Then
                                                    While RsGen.Read
                                                        Descr_Abbon = RsGen("Descrizione")
                                                        Limite_Pren_Web = CInt(RsGen("Limite_Pren_Web"))
                                                        Exit While
                                                    End While
                                                End If
                                                RsGen.Close()
                                            End If
                                        End If
                                        MsgErrore = "Attenzione! L'utente ha raggiunto il limite prenotazioni consentite dalla formula di abbonamento " & Descr_Abbon
                                        TuttoOK = 0
                                    Case Else
                                End Select
                            ElseIf Gratuito_Libero = 0 Then
                                If Recordset_Clienti = 1 Or Recordset_Clienti = 2 Then
                                    Pren_Abbon = -1
                                    PrezzoHold = 0
                                Else
                                    MsgErrore = "Attenzione! L'utente non è abilitato alla prenotazione dell'attività " & Attivita_Descrizione & " in data " & Format(CDate(DataPren), "dd/MM/yyyy")
                                    TuttoOK = 0
                                End If
                            Else
                                Pren_Abbon = -1
                                PrezzoHold = 0
                            End If
                        Case Else
                            ' The activity limit is cleared so only the plan's limit is checked
                            ' below.
                            Limite_Pren_Web = 0
                            If Not Nullo_Vuoto(Pren_Abbonamento) Then
                                If PrenID_Pacchetto > 0 Then
                                    If DExistsQ("*", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(Pren_Abbonamento)) = 1 Then
                                        ' Here the limit comes from DLookUpQ alone, so Descr_Abbon
                                        ' is not read, and the message below names no plan.
                                        Limite_Pren_Web = DLookUpQ("Limite_Pren_Web", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(Pren_Abbonamento))
                                    Else
                                        Limite_Pren_Web = DLookUpQ("Limite_Pren_Web", "Anagrafica_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(Pren_Abbonamento))
                                    End If
                                Else
                                    Limite_Pren_Web = DLookUpQ("Limite_Pren_Web", "Anagrafica_Abbonamenti", "Codice_Abbonamento=" & CChrQ(Pren_Abbonamento))
                                End If
                                If Limite_Pren_Web > 0 Then
                                    ' The plan limit here is counted per plan code across all
                                    ' free-slot bookings.
                                    StrSql = "SELECT Count(Booking_Clienti.ID) AS PrenAtt " &
                                            " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione " &
                                            " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " AND Booking_Clienti.Codice_Abbonamento=" & CChrQ(Pren_Abbonamento) &
                                            " AND ((Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(Data_Oggi) & " AND Gestione_Prenotazioni.AOre>" & Ora_SqlQ(Ora_Adesso) & ")" &
                                            " OR Gestione_Prenotazioni.Data_Prenotazione>" & Data_SqlQ(Data_Oggi) & ")"
                                    RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                                    If RsGen.HasRows Then
                                        While RsGen.Read
                                            If RsGen("PrenAtt") >= Limite_Pren_Web Then
                                                ' The limit message on this path is generic and
                                                ' names neither the limit nor the plan.
                                                MsgErrore = "Attenzione! E' stato raggiunto il limite di prenotazioni attive."
                                                TuttoOK = 0
                                            End If
                                            Exit While
                                        End While
                                    End If
                                    RsGen.Close()
                                End If
                            End If
                            Pren_Abbon = -1
                            PrezzoHold = 0
                    End Select
                End If

                ' This runs even when an earlier check failed, so its message can replace the
                ' earlier one. It applies only to payable bookings with a positive price.
                If Limite_Web > 0 AndAlso Pren_Abbon = 0 And PrezzoHold > 0 AndAlso Verifica_Carrello_Vendite(Cliente, Limite_Web) = 0 Then
                    ' Same cart rule as on the timetable path. It applies only to payable bookings
                    ' with a positive price.
                    TuttoOK = 0
                    MsgErrore = "Attenzione! E' stato raggiunto il limite di vendite non ancora regolarizzate (" & Limite_Web & "). Riprovare la prenotazione dopo aver verificato il carrello vendite."
                End If

                If TuttoOK <> 0 Then
                    If Vis_Addetto_Web = 0 Then
                        ' CodiceP is cleared when Vis_Addetto_Web is 0. On this path that happens
                        ' only when no activity row was read.
                        CodiceP = Nothing
                    End If
                    If Not Nullo_Vuoto(CodiceP) Then
                        ' Same prefix rule as for timetable staff. CodiceP is ByRef, so clearing
                        ' it above is visible to the caller.
                        CodAtt = Left(CodiceP, 2)
                        ' Same prefix-to-registry mapping as for timetable staff.
                        Select Case CodAtt
                            Case "IS"
                                Tabella_Istruttori = "Anagrafica_Istruttori"
                                CampoCodice = "Codice_Istruttore"
                            Case "ME"
                                Tabella_Istruttori = "Anagrafica_Medici"
                                CampoCodice = "Codice_Medico"
                            Case "FI"
                                Tabella_Istruttori = "Anagrafica_Fisioterapisti"
                                CampoCodice = "Codice_Fisioterapista"
                            Case "ET"
                                Tabella_Istruttori = "Anagrafica_Estetisti"
                                CampoCodice = "Codice_Estetista"
                        End Select
                        StrSql = "SELECT TOP 1 " & Tabella_Istruttori & ".Nome " &
                         " FROM " & Tabella_Istruttori &
                         " WHERE " & Tabella_Istruttori & "." & CampoCodice & "=" & CChrQ(CodiceP)
                        RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                        If RsGen.HasRows Then
                            While RsGen.Read
                                Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<ISTRUTTORE><![CDATA[" & StringaZeroSeNullo(RsGen("Nome")) & "]]></ISTRUTTORE>"
                                Exit While
                            End While
                        End If
                        RsGen.Close()
                    Else
                        Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<ISTRUTTORE></ISTRUTTORE>"
                    End If
                    'SALA
                    If Not Nullo_Vuoto(CodiceS) Then
                        ' CodiceS goes through Num_SqlQ as the sub-structure key. When nothing
                        ' matches, an empty SALA tag is written.
                        StrSql = "SELECT TOP 1 Descrizione " &
                            " FROM Anagrafica_SubStrutture " &
                            " WHERE Cd_SubStruttura=" & Num_SqlQ(CodiceS)
                        RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                        If RsGen.HasRows Then
                            While RsGen.Read
                                Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<SALA><![CDATA[" & StringaZeroSeNullo(RsGen("Descrizione")) & "]]></SALA>"
                                Exit While
                            End While
                        Else
                            Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<SALA></SALA>"
                        End If
                        RsGen.Close()
                    Else
                        Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<SALA></SALA>"
                    End If
                    'MACHINERY
                    If Not Nullo_Vuoto(CodiceM) Then
                        ' CodiceM is matched as text against Codice_Macchinario. When nothing
                        ' matches, an empty MAC tag is written.
                        StrSql = "SELECT TOP 1 Descrizione " &
                            " FROM Anagrafica_Macchinari " &
                            " WHERE Codice_Macchinario=" & CChrQ(CodiceM)
                        RsGen = GetReaderFromSQL(StrSql, Nothing, 30)
                        If RsGen.HasRows Then
                            While RsGen.Read
                                Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<MAC><![CDATA[" & StringaZeroSeNullo(RsGen("Descrizione")) & "]]></MAC>"
                                Exit While
                            End While
                        Else
                            Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<MAC></MAC>"
                        End If
                        RsGen.Close()
                    Else
                        Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<MAC></MAC>"
                    End If
                End If

                ' Only this path, with no timetable ID, computes the cancellation deadline.
                ' Riferimento is reused here as a date plus time string, and DateAdd parses it
                ' back.
                Disdetta = 0
                ' Nothing here makes ORADISD empty unless a deadline is set below.
                Ora_Disdetta = Nothing
                ' The "dd/MM/yyyy HH:mm" text is parsed back by DateAdd with the current culture.
                ' Example: DaOre "18:00" gives the booking day followed by 18:00.
                Riferimento = Format(CDate(DataPren), "dd/MM/yyyy") & " " & Format(CDate(DaOre), "HH:mm")
                ' Disdetta stays 0 when Limite_Disdetta_Web is not positive or UM_Disdetta_Web is
                ' neither 1 nor 2. It is 1 when a future deadline exists and 2 when the deadline
                ' has already passed. Example: slot at 18:00 with a 2-hour limit gives a deadline
                ' of 16:00 that day.
                If Limite_Disdetta_Web > 0 Then
                    Select Case UM_Disdetta_Web
                        Case 1 'ore
                            ' Example: an 18:00 slot with limit 2 gives a deadline of 16:00. If it
                            ' is already 16:30, Disdetta becomes 2 and no time is kept.
                            If Not (DateAdd("h", -Limite_Disdetta_Web, Riferimento) < Now) Then
                                Ora_Disdetta = Format(DateAdd("h", -Limite_Disdetta_Web, Riferimento), "dd/MM/yyyy HH:mm")
                                Disdetta = 1
                            Else
                                Disdetta = 2
                            End If
                        Case 2 'min
                            ' Example: a 30-minute limit on an 18:00 slot gives 17:30.
                            If Not (DateAdd("n", -Limite_Disdetta_Web, Riferimento) < Now) Then
                                Ora_Disdetta = Format(DateAdd("n", -Limite_Disdetta_Web, Riferimento), "dd/MM/yyyy HH:mm")
                                Disdetta = 1
                            Else
                                Disdetta = 2
                            End If
                    End Select
                End If
                ' The window shift applies only when Fascia_Web is nonzero and a deadline was
                ' actually set (Disdetta = 1).
                If Disdetta = 1 Then
                    ' A Fascia_Web of 0 keeps the deadline exactly as computed.
                    If Attivita_Fascia <> 0 Then
                        If Not Nullo_Vuoto(Attivita_OraI) Then
                            ' When the deadline falls before the booking window opens
                            ' (OraInizio_Can_Web), it moves to the previous day at the window
                            ' close, or 23:59:59 if no close is set. Example: window 08:00-21:00,
                            ' slot at 09:00 with a 2-hour limit gives 07:00, so the deadline
                            ' becomes 21:00 of the previous day. If that time has already passed,
                            ' Disdetta becomes 2.
                            If CDate(Format(CDate(Ora_Disdetta), "HH:mm")) < CDate(Format(CDate(Attivita_OraI), "HH:mm")) Then
                                ' DateAdd returns a Date, which is stored back into the String
                                ' Ora_Disdetta and reformatted below.
                                Ora_Disdetta = DateAdd("d", -1, Ora_Disdetta)
                                If Not Nullo_Vuoto(Attivita_OraF) Then
                                    Ora_Disdetta = Format(CDate(Ora_Disdetta), "dd/MM/yyyy") & " " & Format(CDate(Attivita_OraF), "HH:mm")
                                Else
                                    ' Without a window close, the deadline becomes the last second
                                    ' of the previous day.
                                    Ora_Disdetta = Format(CDate(Ora_Disdetta), "dd/MM/yyyy") & " 23:59:59"
                                End If
                                If CDate(Ora_Disdetta) < Now Then
                                    Disdetta = 2
                                End If
                            ElseIf Not Nullo_Vuoto(Attivita_OraF) AndAlso CDate(Format(CDate(Ora_Disdetta), "HH:mm")) > CDate(Format(CDate(Attivita_OraF), "HH:mm")) Then
                                ' Example: with a window of 08:00-21:00, a deadline at 22:00 moves
                                ' back to 21:00 on the same day.
                                Ora_Disdetta = Format(CDate(Ora_Disdetta), "dd/MM/yyyy") & " " & Format(CDate(Attivita_OraF), "HH:mm")
                                If CDate(Ora_Disdetta) < Now Then
                                    Disdetta = 2
                                End If
                            End If
                        ElseIf Not Nullo_Vuoto(Attivita_OraF) Then
                            ' When only a close time is set, a deadline after it moves back to the
                            ' close, and an earlier deadline is left unchanged.
                            If CDate(Format(CDate(Ora_Disdetta), "HH:mm")) > CDate(Format(CDate(Attivita_OraF), "HH:mm")) Then
                                Ora_Disdetta = Format(CDate(Ora_Disdetta), "dd/MM/yyyy") & " " & Format(CDate(Attivita_OraF), "HH:mm")
                                If CDate(Ora_Disdetta) < Now Then
                                    Disdetta = 2
                                End If
                            End If
                        End If
                    End If
                End If
                ' The format sent to the client is "HH:mm del dd/MM/yyyy". ORADISD is left empty
                ' for any Disdetta other than 1.
                If Disdetta = 1 Then
                    ' Example: a deadline at 16:00 becomes "16:00 del " followed by its day as
                    ' dd/MM/yyyy.
                    Ora_Disdetta = Format(CDate(Ora_Disdetta), "HH:mm") & " del " & Format(CDate(Ora_Disdetta), "dd/MM/yyyy")
                Else
                    ' A Disdetta of 0 or 2 sends an empty ORADISD.
                    Ora_Disdetta = Nothing
                End If
            End If

        Catch ex As Exception
            ' MsgErrore is replaced by the exception text, and the error is written to the log
            ' with the method name.
            TuttoOK = 0
            ' The exception text replaces any refusal message set earlier, so ERRMSG shows only
            ' the exception.
            MsgErrore = ex.Message.ToString
            ' Err.Number is read from the Visual Basic Err object, which reflects the caught
            ' exception.
            DataLog = "Funzione: " & Riga_Chiamante & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(DataLog)

        Finally
            ' Finally always closes the XML, so the caller gets ESITO 0 and the exception text
            ' after a failure, plus the usual tags.
            Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            ' DISD and ORADISD carry the free-slot cancellation deadline. PAGATO is Pren_Abbon as
            ' left by the pricing branch.
            Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<DISD>" & BW_CStr(Disdetta) & "</DISD>"
            Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<ORADISD>" & BW_CStr(Ora_Disdetta) & "</ORADISD>"
            Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<PAGATO>" & BW_CStr(Pren_Abbon) & "</PAGATO>"
            ' The amount uses the current culture's separators. Example: 1234.5 gives "1,234.50"
            ' or "1.234,50".
            Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<IMPORTO>" & Format(PrezzoHold, "#,##0.00") & "</IMPORTO>"
            ' Points are reported only for bookings not marked payable, and only when Pren_Punti
            ' is positive. -1 is sent when the mode-1 value is below the mode-2 value.
            If Pren_Abbon <> 0 And Pren_Punti > 0 Then
                ' Both modes are called with the client and activity, and PUNTI reports the mode-2
                ' value. Example: 10 and 15 send -1, while 20 and 15 send 15.
                Punti_Prog = Conteggio_Punti_Prenotazione(1, Cliente, Attivita, 0, DBNull.Value, DBNull.Value)
                Punti = Conteggio_Punti_Prenotazione(2, Cliente, Attivita, 0, DBNull.Value, DBNull.Value)
                If Punti_Prog < Punti Then
                    Punti = -1
                End If
                Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<PUNTI>" & BW_CStr(Punti) & "</PUNTI>"
            Else
                Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<PUNTI></PUNTI>"
            End If

            ' A MsgErrore of Nothing concatenates as empty text, so a successful call gets an
            ' empty CDATA section.
            Riepilogo_Prenotazione = Riepilogo_Prenotazione & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Riepilogo_Prenotazione = Riepilogo_Prenotazione & "</LEZIONE>"

            ' Drops the reader reference. Each reader has already been closed after its own query.
            RsGen = Nothing

            ' The shared connection opened at the start is closed here on every path.
            If cnGlob.State = ConnectionState.Open Then
                ' Closing here pairs with the conditional open at the start of Try.
                cnGlob.Close()
            End If
        End Try

    End Function

End Class
