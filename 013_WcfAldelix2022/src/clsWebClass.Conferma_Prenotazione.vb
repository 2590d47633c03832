Option Strict Off
Option Explicit On

Imports System
Imports System.Web
Imports System.ServiceModel
Imports System.Web.Configuration
Imports WcfAldelix2022.modCommonFun
Imports System.Math
Imports System.Web.Script.Serialization
Imports System.Net.HttpWebRequest
Imports System.Net.HttpWebResponse
Imports MimeKit
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Data.SqlClient
Imports MailKit
Imports MailKit.Net.Smtp
Imports System.Security.Cryptography

Partial Public Class clsWebClass


#Region "PRENOTAZIONI ONLINE ALDELIX"

    ''' <summary>
    ''' Books a customer onto an activity from the web and returns a PRENOTAZIONE text block holding
    ''' the outcome, the two email addresses, an email flag, feedback data and the error text. With
    ''' an IDOrario it follows a timetable path: it counts enrolled and waiting rows in the course
    ''' or service booking table and inserts one row there. Without one, it checks staff,
    ''' sub-structure and machine agendas for overlap and capacity, then writes a pivot, a
    ''' Booking_Clienti row and agenda rows. Both paths price the booking, check credit and points,
    ''' log it, add a Gestione_Aggiunte row and use up sessions, all inside paired Semaphore(101)
    ''' calls.
    ''' </summary>
    Function Conferma_Prenotazione(ByRef Cliente As String, ByRef Attivita As String, ByRef IDOrario As String, ByRef DataPren As String, ByRef DaOreP As String,
                                   ByRef AOreP As String, ByRef CodiceP As String, ByRef CodiceS As String, ByRef CodiceM As String) As String
        Dim cSQL As String
        Const NomeFunzione As String = "Conferma_Prenotazione"
        Dim aNome As String
        Dim aEmail As String
        ' Object locals are late bound under Option Strict Off, so comparisons such as PrezzoScalo
        ' = 2 or aCapienza > 0 are resolved at run time from whatever type the data reader
        ' returned for that column.
        Dim aIDConv As Object
        Dim aEmailCentro As Object
        Dim aCodiceCentro As Object
        Dim aCodiceArea As Object
        Dim aDescrizione As String
        Dim aCapienza As Object
        Dim aLimPren As Object
        Dim Durata As Object
        Dim Tabella As String
        Dim TabellaC As String
        Dim TabellaAgenda As Object
        Dim LookForH As String
        Dim LookForH2 As String
        Dim PrenID As String
        Dim vPunti As Object
        ' ScalatoW receives the Gratuito column; only a value of 0 goes through pricing, and any
        ' other value is booked as paid with no cost.
        Dim ScalatoW As Object
        ' PrezzoScalo receives Mod_Scalo; the value 2 is the only one tested, and it both sets
        ' IngressoScalato and triggers the session decrement after the insert.
        Dim PrezzoScalo As Object
        ' Receives Pren_ADebito_Web. The code branches on -2 (money-card credit), -1 (book unpaid)
        ' and 0 (web booking refused); other values pass the checks and leave the booking unpaid.
        Dim PRNofferta As Integer
        ' Receives NoLista_Web on the timetable path only: -1 refuses a booking instead of
        ' queueing it, and 0 lets a newcomer join an existing waiting list.
        Dim LastMin As Short
        Dim Unlimitedw As Integer
        ' ImportoSconto is a fixed promo amount; when it is nonzero it overrides the promo
        ' percentage and is turned into one.
        Dim ImportoSconto As Object
        Dim Sconto As Object
        Dim vNotes As Object
        Dim Prezzo As Object
        ' Scalato is the undiscounted price from Imposta_Prezzo_Aggiunta. It is zeroed on every
        ' paid route, so Costo_Aggiunta keeps a price only when the booking is left unpaid.
        Dim Scalato As Double
        ' PrezzoCredito is nonzero only on the money-card route (PRNofferta -2). It is charged in
        ' mode 1 after the Gestione_Aggiunte row exists, so that the charge can name the add-on
        ' ID.
        Dim PrezzoCredito As Double
        Dim CreditoW As Double
        Dim PromoTrovata As Object
        Dim PagatoW As Object
        Dim IngressoScalato As Object
        ' PagatoScalo is written to the Fatto column of Gestione_Aggiunte: 1 when the booking
        ' counts as settled and 0 when it is left unpaid.
        Dim PagatoScalo As Short
        ' StatoW = 1 is the only trigger for writing a Gestione_Aggiunte row. EsitoW 1 leaves it
        ' at 0, so no add-on row is created in that case.
        Dim StatoW As Short
        Dim Stato As Short
        Dim EsitoW As Short
        ' Stored in the Enroll column. 1 means enrolled and 0 means waiting list. It starts at 1,
        ' so an activity without a capacity limit is enrolled directly.
        Dim NoInsert As Short
        ' Holds 2 while Semaphore(101, 1) is in effect and 1 otherwise. The Catch block reads it
        ' to decide whether it must issue the matching Semaphore(101, 0).
        Dim Sospeso As Object
        ' ClientiPerPren counts enrolled rows (Enroll<>0) and ClientiListaW counts waiting rows
        ' (Enroll=0) for the same activity, timetable ID and date.
        Dim ClientiPerPren As Integer
        Dim ClientiListaW As Integer
        Dim PercPrenWeb As Integer
        Dim TotPunti As Integer
        Dim IDCliPren As Integer
        Dim IDAggiunta As Integer
        ' MaxCliPren is the customer's highest Prog_Riga in Gestione_Aggiunte. The next row number
        ' is derived from it.
        Dim MaxCliPren As Object
        Dim ProgRiga As Object
        Dim TotClientiW As Object
        Dim ClientiW As Object
        Dim OraW As Object
        Dim OraNextW As Object
        ' MaxClientiW and MaxClientiWebW keep the busiest total and the busiest web total across
        ' the slot steps checked on a sub-structure.
        Dim MaxClientiW As Object
        Dim MaxClientiWebW As Object
        Dim ClientiSlotW As Object
        Dim ClientiWebSlotW As Object
        Dim DataStart As String
        Dim DataEnd As String
        Dim DataAcq As String
        Dim OraAcq As String
        Dim DispobileW As String
        Dim strMsg As String
        Dim MsgPush As String
        ' 1 when only Invio_Email_Centro is nonzero, 2 when only Invio_Email_Cliente is, 3 when
        ' both are. It stays 0 otherwise, and it is reset to 0 on every refusal or waiting-list
        ' outcome.
        Dim FlagEmail As Short
        Dim IDFeedB As Short
        Dim TestoFeedB As String
        Dim bPushAttivo As Object
        Dim bPushCodCentro As Object
        Dim PushAttivo As Boolean
        Dim NumRecordQueryWeb As Integer
        Dim StepW As Short
        Dim qrP As SqlClient.SqlDataReader
        Dim qrA As SqlClient.SqlDataReader
        Dim qrF As SqlClient.SqlDataReader
        Dim AddMessage As String

        'Verifica del tipo di prodotto in prenotazione

        Try

            ' cnGlob is shared. It is opened here only when it is not already open, and the
            ' Finally block closes it whenever it is open. Each call therefore leaves the
            ' connection closed, whoever opened it.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' TuttoOK and MsgErrore are not declared in this method, so they are reset here to
            ' stop a previous call's outcome from leaking in. TuttoOK = 1 means the request is
            ' still acceptable, and every failed check sets it to 0.
            Sospeso = 1
            ' Today's date and the current time are captured once, as dd/MM/yyyy and HH:mm. They
            ' stamp the log row, Data_Acquisto and expiry dates, and they bound the future-booking
            ' subqueries.
            DataAcq = Format(Today, "dd/MM/yyyy")
            OraAcq = Format(Now, "HH:mm")
            TuttoOK = 1
            EsitoW = 0
            ClientiPerPren = 0
            StatoW = 0
            aCapienza = 0
            NoInsert = 1
            TotPunti = 0
            Scalato = 0
            PrezzoCredito = 0
            Prezzo = 0
            IDFeedB = 0
            Sconto = 0
            PushAttivo = False
            MsgErrore = Nothing

            ' Pushes count as enabled only when both IP_Push and Centro_Push from the first
            ' settings row pass Nullo_Vuoto. With no row, both values stay unset and PushAttivo
            ' stays False.
            cSQL = "SELECT TOP 1 IP_Push, Centro_Push " &
                   " FROM Impostazioni_Funzionamento "
            qrA = GetReaderFromSQL(cSQL, Nothing, 30)
            If qrA.HasRows Then
                While qrA.Read
                    bPushAttivo = qrA.Item("IP_Push")
                    bPushCodCentro = qrA.Item("Centro_Push")
                    Exit While
                End While
            End If
            qrA.Close()
            If Not Nullo_Vuoto(bPushAttivo) And Not Nullo_Vuoto(bPushCodCentro) Then
                PushAttivo = True
            End If

            'Look for sendemail in Dati Cliente
            cSQL = "SELECT TOP 1 Cognome, Nome, Email, ID_Conv " &
                   " FROM Anagrafica_Clienti " &
                   " WHERE Codice_Cliente=" & CChrQ(Cliente)
            ' Reads the customer's name, email and ID_Conv with TOP 1 and Exit While. For an
            ' unknown code, aNome and aEmail stay Nothing, and the result block passes the email
            ' through StringaZeroSeNullo.
            qrA = GetReaderFromSQL(cSQL, Nothing, 30)
            If qrA.HasRows Then
                While qrA.Read
                    ' Cognome and Nome are joined with a space. The name appears in the log row
                    ' and in the push text.
                    aNome = qrA.Item("Cognome") + " " + qrA.Item("Nome")
                    If Not Nullo_Vuoto(qrA.Item("Email")) Then
                        aEmail = qrA.Item("Email")
                    End If
                    aIDConv = qrA.Item("ID_Conv")
                    Exit While
                End While
            End If
            qrA.Close()

            ' The always-true criterion (1=1) makes DLookUpQ return the Email of whichever
            ' Impostazioni_Palestra row it finds first. That value is reported as EMAILCENTRO.
            aEmailCentro = DLookUpQ("Email", "Impostazioni_Palestra", "(1=1)")

            'Look for OraFine for Corsi o Servizi in CDL
            If Not Nullo_Vuoto(IDOrario) Then

                ' This timetable path runs when IDOrario passes Nullo_Vuoto. The first two
                ' characters of Attivita choose the tables: CS uses the course tables with Stato
                ' 2, and SE uses the service tables with Stato 3. LookForH and PrenID name the
                ' columns that every later query and insert use.
                Select Case Left(Attivita, 2)
                    Case "CS"
                        Stato = 2
                        TabellaC = "Gestione_Prenotazioni_Corsi"
                        Tabella = "Anagrafica_Corsi"
                        LookForH2 = "Orario_Istruttori_Corsi"
                        LookForH = "Codice_Corso"
                        PrenID = "ID_Corso"
                    Case "SE"
                        Stato = 3
                        TabellaC = "Gestione_Prenotazioni_Servizi"
                        Tabella = "Anagrafica_Servizi"
                        LookForH2 = "Orario_Servizi"
                        LookForH = "Codice_Servizio"
                        PrenID = "ID_Servizio"
                End Select

                strMsg = "Attenzione! La prenotazione è stata inserita in lista attesa nel giorno:" & vbCrLf
                StepW = Weekday(DataPren, vbMonday)
                ' The activity settings are read by code with TOP 1. If the code matches nothing,
                ' every setting keeps its initial value (aCapienza 0, FlagEmail 0), and the later
                ' checks run against those defaults.
                cSQL = "SELECT TOP 1 " & Tabella & ".Descrizione, " &
                               Tabella & ".Gratuito, " &
                               Tabella & ".Giorni_Pren_Web, " &
                               Tabella & ".NoLista_Web, " &
                               Tabella & ".Invio_Email_Cliente, " &
                               Tabella & ".Invio_Email_Centro, " &
                               Tabella & ".Pren_ADebito_Web, " &
                               Tabella & ".Perc_Pren_Web, " &
                               Tabella & ".Mod_Scalo, " &
                               Tabella & ".Codice_Centro " &
                        " FROM " & Tabella &
                        " WHERE " & LookForH & "=" & CChrQ(Attivita)
                qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                If qrA.HasRows Then
                    While qrA.Read
                        ScalatoW = qrA.Item("Gratuito")
                        aDescrizione = qrA.Item("Descrizione")
                        Unlimitedw = qrA.Item("Giorni_Pren_Web")
                        LastMin = qrA.Item("NoLista_Web")
                        PrezzoScalo = qrA.Item("Mod_Scalo")
                        PRNofferta = qrA.Item("Pren_ADebito_Web")
                        aCodiceCentro = qrA.Item("Codice_Centro")
                        NumRecordQueryWeb = 0
                        ' On this path, capacity comes from Capienza_Attivita for the given
                        ' timetable slot and date. The no-timetable path reads the MaxClienti_Web
                        ' column instead.
                        aCapienza = Capienza_Attivita(Attivita, IDOrario, DataPren)
                        ' aLimPren caps web bookings. A value of 100 percent stores 0, which later
                        ' tests treat as no cap; a percentage of 0 gives 0 too. Otherwise the cap
                        ' is capacity times the percentage, truncated by Fix: 15 places at 30
                        ' percent gives 15/100*30 = 4.5, so 4.
                        If qrA.Item("Perc_Pren_Web") = 100 Then
                            aLimPren = 0
                        Else
                            aLimPren = Fix(aCapienza / 100 * qrA.Item("Perc_Pren_Web"))
                        End If

                        ' The three tests are mutually exclusive. When both email columns are 0,
                        ' none fires and FlagEmail keeps its default of 0.
                        If qrA.Item("Invio_Email_Centro") <> 0 And qrA.Item("Invio_Email_Cliente") = 0 Then
                            FlagEmail = 1
                        End If
                        If qrA.Item("Invio_Email_Centro") = 0 And qrA.Item("Invio_Email_Cliente") <> 0 Then
                            FlagEmail = 2
                        End If
                        If qrA.Item("Invio_Email_Centro") <> 0 And qrA.Item("Invio_Email_Cliente") <> 0 Then
                            FlagEmail = 3
                        End If
                        Exit While
                    End While
                End If
                qrA.Close()

                ' Reads the start and end times of the timetable row whose ID is IDOrario. CLng
                ' throws on a non-numeric IDOrario, and the Catch turns that into the error
                ' message. DataStart and DataEnd feed the subscription check, pricing and the log
                ' text.
                cSQL = "SELECT TOP 1 " & LookForH2 & "." & LookForH & ", " &
                                LookForH2 & ".DaOre, " &
                                LookForH2 & ".AOre, " &
                                LookForH2 & ".MaxClienti " &
                       " FROM " & LookForH2 &
                       " WHERE ID=" & CLng(IDOrario)
                qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                If qrA.HasRows Then
                    While qrA.Read
                        DataStart = qrA.Item("DaOre")
                        DataEnd = qrA.Item("AOre")
                        Exit While
                    End While
                End If
                qrA.Close()

                'Verifica Credito residuo Moneycard per Scalo
                If PrezzoScalo = 2 Then
                    ' IngressoScalato is stored in the booking's Ingresso_Scalato column. The same
                    ' PrezzoScalo = 2 test later decides whether a session is taken off the linked
                    ' enrolment or add-on.
                    IngressoScalato = 1
                Else
                    IngressoScalato = 0
                End If
                If TuttoOK = 1 Then
                    ' The EsitoW value from Verifica_Abbonamenti_Attivita chooses the payment
                    ' route. Values -1, 0 and 2 fall through to pricing. Any other value jumps to
                    ' SaltaScalo and skips price, promo and credit checks, so Prezzo stays 0 and
                    ' the row records no cost.
                    EsitoW = Verifica_Abbonamenti_Attivita(Cliente, DataPren, Attivita, DataStart, DataEnd)
                    Select Case EsitoW
                        Case -1, 0, 2
                        Case Else
                            GoTo SaltaScalo
                    End Select
                    ' Pren_LastMin is shared and goes into the LastMin column of the insert. It is
                    ' cleared only on the priced route; after a jump to SaltaScalo it keeps
                    ' whatever value it already had.
                    Pren_LastMin = 0
                    If ScalatoW = 0 Then
                        PagatoW = 0
                        ' The base price is computed with sub-structure 0, because a timetable
                        ' booking has none. Prezzo starts equal to it, and a promo below may lower
                        ' it.
                        Scalato = Imposta_Prezzo_Aggiunta(Stato, Attivita, Cliente, DataPren, DataStart, DataEnd, 0, 1)
                        Prezzo = Scalato
                        ' Looks in wTmp_PromoWeb_SQL for a web promo (Modalita=2) for this
                        ' customer and activity. If several rows match, TOP 1 without ORDER BY
                        ' leaves the choice to the server.
                        cSQL = "SELECT TOP 1 Tipologia, Codice, Sconto, Importo_Sconto, Notes " &
                               " FROM wTmp_PromoWeb_SQL " &
                               " WHERE Modalita=2 AND Codice_Cliente=" & CChrQ(Cliente) &
                               " AND Codice=" & CChrQ(Attivita)
                        qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                        If qrA.HasRows Then
                            While qrA.Read
                                PromoTrovata = 1
                                ImportoSconto = qrA.Item("Importo_Sconto")
                                ' A fixed amount is turned into a percentage. For example, price
                                ' 20 with Importo_Sconto 5 gives Sconto 25.00 and a Prezzo based
                                ' on 15. Otherwise the stored percentage applies: Sconto 10 on 20
                                ' gives 18. Both results go through Conversione_Euro_Dett.
                                If ImportoSconto <> 0 Then
                                    Sconto = Math.Round(ImportoSconto / Scalato * 100, 2)
                                    Prezzo = Conversione_Euro_Dett(Scalato - ImportoSconto)
                                Else
                                    Sconto = qrA.Item("Sconto")
                                    Prezzo = Conversione_Euro_Dett(Scalato - (Scalato / 100 * Sconto))
                                End If
                                ' The promo notes become Note_Sconto on the Gestione_Aggiunte row.
                                ' With no promo, vNotes stays unset and Sconto stays 0.
                                vNotes = qrA.Item("Notes")
                                Exit While
                            End While
                        End If
                        qrA.Close()
                        ' On the credit route (-2), Gestione_Credito_MoneyCard in mode 0 checks
                        ' the discounted Prezzo before anything is written, and a result of 0
                        ' refuses the booking. A value of 0 refuses web booking outright with a
                        ' message naming the activity and date.
                        Select Case PRNofferta
                            Case -2
                                CreditoW = Gestione_Credito_MoneyCard(0, Cliente, Prezzo, Sconto, Stato, Attivita, 0)
                                If CreditoW = 0 Then
                                    MsgErrore = "Attenzione! Credito insufficiente o money card non abilitata."
                                    TuttoOK = 0
                                End If
                            Case 0
                                MsgErrore = "Attenzione! L'utente non è abilitato alla prenotazione dell'attività " & aDescrizione & " in data " & Format(CDate(DataPren), "dd/MM/yyyy")
                                TuttoOK = 0
                        End Select
                    End If
                End If
' Reached both after pricing and by the jump for covered EsitoW values. Everything below requires
' TuttoOK to still be 1.
SaltaScalo:
                If TuttoOK = 1 Then

                    ' Sets the payment fields used by the inserts. EsitoW 1 and 3 book as paid at
                    ' no cost, and only 3 also sets StatoW. Every other result sets StatoW and
                    ' then either defers the credit charge (-2), leaves the booking unpaid (-1)
                    ' or, when Gratuito is nonzero, marks it paid at no cost.
                    Select Case EsitoW
                        Case 1, 3
                            Scalato = 0
                            PagatoW = -1
                            PagatoScalo = 1
                            If EsitoW = 3 Then
                                StatoW = 1
                            End If
                        Case Else
                            StatoW = 1
                            If ScalatoW = 0 Then
                                Select Case PRNofferta
                                    Case -2
                                        PrezzoCredito = Prezzo
                                        Scalato = 0
                                        PagatoW = -1
                                        PagatoScalo = 1
                                    Case -1
                                        PagatoW = 0
                                        PagatoScalo = 0
                                End Select
                            Else
                                PagatoW = -1
                                Scalato = 0
                                PagatoScalo = 1
                            End If
                    End Select
                    ' Applies only to a paid booking when Pren_Punti is positive. The mode 1 value
                    ' of Conteggio_Punti_Prenotazione is compared with the mode 2 value, and the
                    ' booking is refused when mode 1 is lower. TotPunti keeps the mode 2 value for
                    ' Punti_Uti and for the final mode 3 call.
                    If PagatoW <> 0 And Pren_Punti > 0 Then
                        vPunti = Conteggio_Punti_Prenotazione(1, Cliente, Attivita, 0, "", "")
                        TotPunti = Conteggio_Punti_Prenotazione(2, Cliente, Attivita, 0, "", "")
                        If vPunti < TotPunti Then
                            TuttoOK = 0
                        End If
                    End If

                    ' Semaphore(101, 1) is issued before places are counted. Semaphore(101, 0)
                    ' follows the insert, the refusal branch or the Catch. The count and the
                    ' insert therefore sit between the two calls, and Sospeso = 2 records this.
                    Call Semaphore(101, 1)

                    Sospeso = 2

                    ' Counts existing rows for this activity, timetable ID and date, split into
                    ' enrolled (POcc) and waiting (PList). SUM over no rows yields NULL, which is
                    ' why ZeroSeNullo wraps both values.
                    cSQL = "SELECT Sum(CASE WHEN Enroll<>0 THEN 1 ELSE 0 END) AS POcc," &
                           " Sum(CASE WHEN Enroll=0 THEN 1 ELSE 0 END) AS PList " &
                           " FROM " & TabellaC &
                           " WHERE " & LookForH & "=" & CChrQ(Attivita) &
                           " And " & PrenID & "=" & CLng(IDOrario) &
                           " And Data_Prenotazione=" & Data_SqlQ(DataPren)
                    qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                    If qrA.HasRows Then
                        While qrA.Read
                            ClientiPerPren = ZeroSeNullo(qrA.Item("POcc"))
                            ClientiListaW = ZeroSeNullo(qrA.Item("PList"))
                            Exit While
                        End While
                    End If
                    qrA.Close()

                    ' A capacity of 0 or less means unlimited, and the booking is enrolled. Below
                    ' capacity, the web cap and any existing queue decide. At full capacity, the
                    ' booking is queued unless LastMin is -1 or points are in use, in which case
                    ' it is refused.
                    If aCapienza > 0 Then
                        If ClientiPerPren < aCapienza Then
                            ' PercPrenWeb counts enrolled web rows for the timetable ID and date.
                            ' For example, with capacity 20, 12 enrolled, a cap of 5 and 5
                            ' enrolled web rows, the web share is used up even though places
                            ' remain.
                            If aLimPren > 0 Then
                                'Look for Booking With PercPrenWeb and only if Enroll<>0
                                PercPrenWeb = DCountQ("*", TabellaC, "Web_Pren<>0 And Enroll<>0 And " & PrenID & "=" & CLng(IDOrario) & " And Data_Prenotazione=" & Data_SqlQ(DataPren), 0)
                                If PercPrenWeb >= aLimPren Then
                                    ' The web cap is reached: LastMin -1 or points-based booking
                                    ' refuses, and any other LastMin queues the request on the
                                    ' waiting list.
                                    If LastMin = -1 Or Pren_Punti > 0 Then
                                        MsgErrore = "Attenzione! Non ci sono posti disponibili per la prenotazione nel giorno " & Format(CDate(DataPren), "dd/MM/yyyy") & " all'orario selezionato."
                                        TuttoOK = 0
                                    Else
                                        NoInsert = 0
                                        StatoW = 1
                                        strMsg = strMsg & " " & Format(CDate(DataPren), "dd/MM/yyyy")
                                    End If
                                Else
                                    ' Places are free and the cap is not reached. If others are
                                    ' already waiting and LastMin is 0, the newcomer joins the
                                    ' queue instead of overtaking it; otherwise it is enrolled.
                                    If ClientiListaW > 0 And LastMin = 0 Then
                                        NoInsert = 0
                                        StatoW = 1
                                        strMsg = strMsg & " " & Format(CDate(DataPren), "dd/MM/yyyy")
                                    Else
                                        NoInsert = 1
                                    End If
                                End If
                            Else
                                ' No web cap applies here, but the same rule puts a newcomer
                                ' behind an existing waiting list when LastMin is 0.
                                If ClientiListaW > 0 And LastMin = 0 Then
                                    NoInsert = 0
                                    StatoW = 1
                                    strMsg = strMsg & " " & Format(CDate(DataPren), "dd/MM/yyyy")
                                Else
                                    NoInsert = 1
                                End If
                            End If
                        Else
                            ' Capacity is full. LastMin -1 or points-based booking refuses; any
                            ' other LastMin, for example 0 or 1, queues the request.
                            If LastMin = -1 Or Pren_Punti > 0 Then
                                MsgErrore = "Attenzione! Non ci sono posti disponibili per la prenotazione nel giorno " & Format(CDate(DataPren), "dd/MM/yyyy") & " all'orario selezionato."
                                TuttoOK = 0
                            Else
                                NoInsert = 0
                                StatoW = 1
                                strMsg = strMsg & " " & Format(CDate(DataPren), "dd/MM/yyyy")
                            End If
                        End If
                    Else
                        NoInsert = 1
                    End If

                    If TuttoOK = 1 Then
                        ' Besides the computed fields, the row carries Pren_Abbonamento,
                        ' PrenID_Aggiunta, PrenID_Iscrizione, Pren_Iscrizione and
                        ' PrenID_Pacchetto. This method reads those values but never assigns them.
                        ' Enroll receives NoInsert, Web_Pren 1, operator 'WEB', Usata 0, and
                        ' Punti_Uti the TotPunti figure.
                        cSQL = "INSERT INTO " & TabellaC & " (Codice_Cliente,Data_Prenotazione," & PrenID & ",Usata,Enroll,Costo_Prenotazione,Pagato," & LookForH &
                               ",Codice_Operatore,Codice_Abbonamento,ID_Aggiunta,Promo,Omaggio,ID_PrenotazioneOmaggio,ID_Iscrizione,Punti_Uti,Web_Pren," &
                               "Codice_Iscrizione,ID_Pacchetto,Ingresso_Scalato,LastMin,Codice_Centro) " &
                               " VALUES (" & CChrQ(Cliente) & "," & Data_SqlQ(DataPren) & "," & CLng(IDOrario) & ",0," & NoInsert & "," & Num_SqlQ(Prezzo) & "," & PagatoW & "," &
                               CChrQ(Attivita) & ",'WEB'," & CChrQ(Pren_Abbonamento) & "," & PrenID_Aggiunta & ",0,0,0," & PrenID_Iscrizione & "," & TotPunti & ",1," &
                               CChrQ(Pren_Iscrizione) & "," & PrenID_Pacchetto & "," & IngressoScalato & "," & Pren_LastMin & "," & CChrQ(aCodiceCentro) & ")"
                        Call RunCommandFromSQL(cSQL, Nothing, 30)
                        ' The new row's ID is taken as the customer's largest ID in that table. It
                        ' is stored in Singola_Corsi or Singola_Servizi of the add-on row, linking
                        ' the two.
                        IDCliPren = DMaxQ("ID", TabellaC, "Codice_Cliente=" & CChrQ(Cliente))

                        ' The booking row now exists, so the semaphore is released before logging
                        ' and the follow-up writes, and Sospeso returns to 1.
                        Call Semaphore(101, 0)

                        Sospeso = 1

                        ' The log text names the activity, date and start time. A waiting-list
                        ' booking gets the 'In lista attesa' prefix.
                        If NoInsert = 1 Then
                            DispobileW = aDescrizione & " del " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle " & Format(CDate(DataStart), "HH:mm")
                        Else
                            DispobileW = "In lista attesa " & aDescrizione & " del " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle " & Format(CDate(DataStart), "HH:mm")
                        End If
                        ' Writes the operator log with operator 'WEB', the customer's name,
                        ' DataAcq and OraAcq, and the activity's Codice_Centro.
                        cSQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log, Codice_Centro) " &
                               " VALUES ('WEB', 'SERVER WEB', " & CChrQ(Cliente) & ", " & CChrQ(aNome) & ", 9, " & CChrQ(DispobileW) & ", " &
                               Data_SqlQ(DataAcq) & ", " & Ora_SqlQ(OraAcq) & ", " & CChrQ(aCodiceCentro) & ")"
                        Call RunCommandFromSQL(cSQL, Nothing, 30)

                        ' Only an enrolled booking creates the add-on, charges credit and uses up
                        ' sessions. A waiting-list booking skips all of this and clears FlagEmail.
                        If NoInsert = 1 Then
                            'Gestione Sedute Aggiunte
                            If StatoW = 1 Then
                                ' The next Prog_Riga is one above the customer's highest, or 1
                                ' when none is above 0. For example, a highest value of 7 gives 8.
                                MaxCliPren = DMaxQ("Prog_Riga", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente))
                                If MaxCliPren > 0 Then
                                    ProgRiga = MaxCliPren + 1
                                Else
                                    ProgRiga = 1
                                End If
                                ' Stato chooses the linking column: 2 fills Singola_Corsi and 3
                                ' fills Singola_Servizi with the booking ID. The add-on covers one
                                ' session on DataPren with the booked times, Costo_Aggiunta
                                ' Scalato, Pagato PagatoW and Fatto PagatoScalo.
                                Select Case Stato
                                    Case 2
                                        cSQL = "INSERT INTO Gestione_Aggiunte (Codice_Cliente,Tipologia,Codice_Struttura,Data_Inizio,Data_Fine,Sedute,Costo_Aggiunta,Pagato,Data_Acquisto," &
                                               "Singola_Corsi,Pren_DaOre,Pren_AOre,Prog_Riga,Scaduta,Codice_Operatore,Fatto,Sconto,Note_Sconto,Codice_Centro,Web_Pren)  " &
                                               "VALUES (" & CChrQ(Cliente) & "," & Stato & "," & CChrQ(Attivita) & "," &
                                                          Data_SqlQ(DataPren) & "," & Data_SqlQ(DataPren) & ",1," & Num_SqlQ(Scalato) & "," & PagatoW & "," &
                                                          Data_SqlQ(DataAcq) & "," & IDCliPren & "," & Ora_SqlQ(DataStart) & "," &
                                                          Ora_SqlQ(DataEnd) & "," & ProgRiga & ",0,'WEB'," & PagatoScalo & "," &
                                                          Num_SqlQ(Sconto) & "," & CChrQ(vNotes) & "," & CChrQ(aCodiceCentro) & ",1)"
                                        Call RunCommandFromSQL(cSQL, Nothing, 30)
                                    Case 3
                                        cSQL = "INSERT INTO Gestione_Aggiunte (Codice_Cliente,Tipologia,Codice_Struttura,Data_Inizio,Data_Fine,Sedute,Costo_Aggiunta,Pagato,Data_Acquisto," &
                                               "Singola_Servizi,Pren_DaOre,Pren_AOre,Prog_Riga,Scaduta,Codice_Operatore,Fatto,Sconto,Note_Sconto,Codice_Centro,Web_Pren)  " &
                                               "VALUES (" & CChrQ(Cliente) & "," & Stato & "," & CChrQ(Attivita) & "," &
                                                          Data_SqlQ(DataPren) & "," & Data_SqlQ(DataPren) & ",1," & Num_SqlQ(Scalato) & "," & PagatoW & "," &
                                                          Data_SqlQ(DataAcq) & "," & IDCliPren & "," & Ora_SqlQ(DataStart) & "," &
                                                          Ora_SqlQ(DataEnd) & "," & ProgRiga & ",0,'WEB'," & PagatoScalo & "," &
                                                          Num_SqlQ(Sconto) & "," & CChrQ(vNotes) & "," & CChrQ(aCodiceCentro) & ",1)"
                                        Call RunCommandFromSQL(cSQL, Nothing, 30)
                                End Select
                                ' The new add-on ID is again taken as the customer's largest ID.
                                ' When a credit price exists, the money card is charged in mode 1
                                ' against that ID, completing the mode 0 check made before
                                ' booking.
                                IDAggiunta = DMaxQ("ID", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente))
                                If PrezzoCredito > 0 Then
                                    'Aggiorna scalo Moneycard
                                    CreditoW = Gestione_Credito_MoneyCard(1, Cliente, PrezzoCredito, Sconto, Stato, Attivita, IDAggiunta)
                                End If
                            End If
                            ' With Mod_Scalo 2, one session is taken from the enrolment and/or
                            ' add-on that the booking is linked to, when those IDs are positive.
                            If PrezzoScalo = 2 Then
                                If PrenID_Iscrizione > 0 Then
                                    'Scala Seduta Iscrizione se presente
                                    cSQL = "SELECT TOP 1 Prog_Riga " &
                                           " FROM Iscrizioni_Strutture " &
                                           " WHERE ID=" & PrenID_Iscrizione &
                                           " AND Codice_Cliente=" & CChrQ(Cliente) &
                                           " AND (Scaduta=0)"
                                    ' Reads Prog_Riga of the linked, unexpired
                                    ' Iscrizioni_Strutture row. The increment then targets rows
                                    ' with that Prog_Riga under the same Codice_Iscrizione.
                                    qrF = GetReaderFromSQL(cSQL, Nothing, 30)
                                    If qrF.HasRows Then
                                        While qrF.Read
                                            cSQL = "UPDATE Iscrizioni_Strutture " &
                                                   " SET SeduteFatte=SeduteFatte+1 " &
                                                   " WHERE Codice_Cliente=" & CChrQ(Cliente) &
                                                   " AND Codice_Iscrizione=" & CChrQ(Pren_Iscrizione) &
                                                   " AND Prog_Riga=" & qrF.Item("Prog_Riga")
                                            Call RunCommandFromSQL(cSQL, Nothing, 30)
                                            ' Expires used-up rows: Sedute above 0,
                                            ' Sedute-SeduteFatte at 0 or below, and no booking of
                                            ' this customer dated today or later pointing at the
                                            ' row. Sedute 10 with SeduteFatte now 10 expires,
                                            ' unless a future booking, including the one just
                                            ' written when DataPren is not past, still refers to
                                            ' it. Rows with Sedute 0 are never expired here.
                                            cSQL = "UPDATE Iscrizioni_Strutture " &
                                                   " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(DataAcq) &
                                                   " WHERE Codice_Cliente=" & CChrQ(Cliente) &
                                                   " AND Codice_Iscrizione=" & CChrQ(Pren_Iscrizione) &
                                                   " AND Sedute>0" &
                                                   " AND (Sedute-SeduteFatte)<=0" &
                                                   " AND Scaduta=0 " &
                                                   " AND Iscrizioni_Strutture.ID Not In " &
                                                   " (SELECT Booking_Clienti.ID_Iscrizione" &
                                                         " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione" &
                                                         " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) &
                                                         " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(DataAcq) &
                                                    " UNION ALL" &
                                                    " SELECT Gestione_Prenotazioni_Corsi.ID_Iscrizione" &
                                                           " FROM Gestione_Prenotazioni_Corsi" &
                                                           " WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) &
                                                           " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(DataAcq) &
                                                    " UNION ALL" &
                                                    " SELECT Gestione_Prenotazioni_Servizi.ID_Iscrizione" &
                                                           " FROM Gestione_Prenotazioni_Servizi" &
                                                           " WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) &
                                                           " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(DataAcq) & ")"
                                            Call RunCommandFromSQL(cSQL, Nothing, 30)

                                            ' When no unexpired Iscrizioni_Strutture row remains
                                            ' under that Codice_Iscrizione, the parent
                                            ' Gestione_Iscrizioni record is expired with today's
                                            ' date.
                                            If DExistsQ("*", "Iscrizioni_Strutture", "Codice_Cliente=" & CChrQ(Cliente) & " And Codice_Iscrizione=" & CChrQ(Pren_Iscrizione) & " And Scaduta=0") = 0 Then
                                                cSQL = "UPDATE Gestione_Iscrizioni " &
                                                       " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(DataAcq) &
                                                       " WHERE Codice_Cliente=" & CChrQ(Cliente) &
                                                       " AND Codice_Iscrizione=" & CChrQ(Pren_Iscrizione)
                                                Call RunCommandFromSQL(cSQL, Nothing, 30)
                                            End If
                                            Exit While
                                        End While
                                    End If
                                    qrF.Close()
                                End If
                                ' An add-on loses a session only when none of Singola,
                                ' Singola_Corsi and Singola_Servizi is set and it is not expired,
                                ' so per-booking add-ons are left alone.
                                If PrenID_Aggiunta > 0 Then
                                    'Scala Seduta Aggiunte se presente e non è solo giornaliera
                                    cSQL = "SELECT TOP 1 Prog_Riga " &
                                           " FROM Gestione_Aggiunte " &
                                           " WHERE ID=" & PrenID_Aggiunta &
                                           " AND Codice_Cliente=" & CChrQ(Cliente) &
                                           " AND (Singola=0 And Singola_Corsi=0 And Singola_Servizi=0) And (Scaduta=0)"
                                    qrF = GetReaderFromSQL(cSQL, Nothing, 30)
                                    If qrF.HasRows Then
                                        While qrF.Read
                                            ' Increments by customer and Prog_Riga. The expiry
                                            ' update then applies the same remaining-session and
                                            ' future-booking rule as for enrolments, without its
                                            ' own Scaduta=0 test.
                                            cSQL = "UPDATE Gestione_Aggiunte " &
                                                   " SET SeduteFatte=SeduteFatte+1 " &
                                                   " WHERE Codice_Cliente=" & CChrQ(Cliente) &
                                                   " AND Prog_Riga = " & qrF.Item("Prog_Riga")
                                            Call RunCommandFromSQL(cSQL, Nothing, 30)
                                            cSQL = "UPDATE Gestione_Aggiunte " &
                                                   " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(DataAcq) &
                                                   " WHERE Codice_Cliente=" & CChrQ(Cliente) &
                                                   " AND Prog_Riga=" & qrF.Item("Prog_Riga") &
                                                   " AND Sedute>0 AND (Sedute-SeduteFatte)<=0 " &
                                                   " AND ID Not In " &
                                                   " (SELECT Booking_Clienti.ID_Aggiunta" &
                                                           " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione" &
                                                           " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) &
                                                           " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(DataAcq) &
                                                    " UNION ALL" &
                                                    " SELECT Gestione_Prenotazioni_Corsi.ID_Aggiunta" &
                                                           " FROM Gestione_Prenotazioni_Corsi" &
                                                           " WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) &
                                                           " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(DataAcq) &
                                                    " UNION ALL" &
                                                    " SELECT Gestione_Prenotazioni_Servizi.ID_Aggiunta" &
                                                           " FROM Gestione_Prenotazioni_Servizi" &
                                                           " WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) &
                                                           " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(DataAcq) & ")"
                                            Call RunCommandFromSQL(cSQL, Nothing, 30)
                                            Exit While
                                        End While
                                    End If
                                    qrF.Close()
                                End If
                            End If
                            ' The push text carries the description, date, start time and customer
                            ' name. On this path Invia_Push_Personale receives IDOrario and 0 as
                            ' the pivot ID, and its result goes to the shared Ritorno.
                            If PushAttivo AndAlso NumRecordQueryWeb <> 0 Then
                                MsgPush = "Attenzione! Prenotazione attività " & aDescrizione & " del " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle " & Format(CDate(DataStart), "HH:mm") & " (" & aNome & ")"
                                Ritorno = Invia_Push_Personale(Attivita, DataPren, IDOrario, 0, MsgPush)
                            End If
                        Else
                            ' The request went to the waiting list, so no confirmation emails are
                            ' flagged.
                            FlagEmail = 0
                        End If
                    Else
                        ' A refusal after counting releases the semaphore that was taken before
                        ' the count and clears FlagEmail.
                        Call Semaphore(101, 0)

                        Sospeso = 1
                        FlagEmail = 0
                    End If

                Else
                    ' The request was refused before the semaphore was taken, so only FlagEmail
                    ' needs clearing.
                    FlagEmail = 0
                End If
            Else
                'Se non ho ora fine cerco l'attività in Strutture
                Select Case Left(Attivita, 2)
                    ' Without a timetable ID, the activity is found by code alone. ST structures
                    ' (Stato 1) are handled here along with CS and SE.
                    Case "ST" : Stato = 1 : Tabella = "Anagrafica_Strutture" : LookForH = "Codice_Struttura"
                    Case "CS" : Stato = 2 : Tabella = "Anagrafica_Corsi" : LookForH = "Codice_Corso"
                    Case "SE" : Stato = 3 : Tabella = "Anagrafica_Servizi" : LookForH = "Codice_Servizio"
                End Select

                StepW = Weekday(DataPren, vbMonday)
                ' Reads the same settings as the timetable path, plus MaxClienti_Web as capacity,
                ' Codice_Area for the feedback lookup and Intervallo_Pren as the slot step Durata.
                cSQL = "SELECT TOP 1 " & Tabella & ".Descrizione, " &
                               Tabella & ".Gratuito, " &
                               Tabella & ".Giorni_Pren_Web, " &
                               Tabella & ".Invio_Email_Cliente, " &
                               Tabella & ".Invio_Email_Centro, " &
                               Tabella & ".Pren_ADebito_Web, " &
                               Tabella & ".Mod_Scalo, " &
                               Tabella & ".Perc_Pren_Web, " &
                               Tabella & ".MaxClienti_Web, " &
                               Tabella & ".Codice_Area, " &
                               Tabella & ".Codice_Centro, " &
                               Tabella & ".Intervallo_Pren " &
                        " FROM " & Tabella &
                        " WHERE " & LookForH & "=" & CChrQ(Attivita)
                qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                If qrA.HasRows Then
                    While qrA.Read
                        aDescrizione = qrA.Item("Descrizione")
                        ScalatoW = qrA.Item("Gratuito")
                        Unlimitedw = qrA.Item("Giorni_Pren_Web")
                        PrezzoScalo = qrA.Item("Mod_Scalo")
                        PRNofferta = qrA.Item("Pren_ADebito_Web")
                        aCapienza = qrA.Item("MaxClienti_Web")
                        aCodiceArea = qrA.Item("Codice_Area")
                        aCodiceCentro = qrA.Item("Codice_Centro")
                        Durata = qrA.Item("Intervallo_Pren")
                        NumRecordQueryWeb = 0
                        ' Same cap rule, applied to MaxClienti_Web. For example, 8 places at 50
                        ' percent gives a web cap of 4, and 100 percent gives no cap.
                        If qrA.Item("Perc_Pren_Web") = 100 Then
                            aLimPren = 0
                        Else
                            aLimPren = Fix(aCapienza / 100 * qrA.Item("Perc_Pren_Web"))
                        End If
                        If qrA.Item("Invio_Email_Centro") <> 0 And qrA.Item("Invio_Email_Cliente") = 0 Then
                            FlagEmail = 1
                        End If
                        If qrA.Item("Invio_Email_Centro") = 0 And qrA.Item("Invio_Email_Cliente") <> 0 Then
                            FlagEmail = 2
                        End If
                        If qrA.Item("Invio_Email_Centro") <> 0 And qrA.Item("Invio_Email_Cliente") <> 0 Then
                            FlagEmail = 3
                        End If
                        Exit While
                    End While
                End If
                qrA.Close()

                ' Same Mod_Scalo rule as on the timetable path: only the value 2 marks the entry
                ' as taken off a session.
                If PrezzoScalo = 2 Then
                    IngressoScalato = 1
                Else
                    IngressoScalato = 0
                End If
                If TuttoOK = 1 Then
                    ' No timetable row exists on this path, so the subscription check uses the
                    ' requested DaOreP and AOreP.
                    EsitoW = Verifica_Abbonamenti_Attivita(Cliente, DataPren, Attivita, DaOreP, AOreP)
                    Select Case EsitoW
                        Case -1, 0, 2
                        Case Else
                            GoTo SaltaScalo2
                    End Select
                    ' Here Pren_LastMin is cleared only inside the priced branch. A sub-structure
                    ' code, when given, is converted with CLng and passed to pricing; otherwise 0
                    ' is passed.
                    If ScalatoW = 0 Then
                        Pren_LastMin = 0
                        PagatoW = 0
                        If Not Nullo_Vuoto(CodiceS) Then
                            Scalato = Imposta_Prezzo_Aggiunta(Stato, Attivita, Cliente, DataPren, DaOreP, AOreP, CLng(CodiceS), 1)
                        Else
                            Scalato = Imposta_Prezzo_Aggiunta(Stato, Attivita, Cliente, DataPren, DaOreP, AOreP, 0, 1)
                        End If
                        Prezzo = Scalato
                        ' Same promo lookup and discount arithmetic as on the timetable path,
                        ' using the price just computed for the requested times.
                        cSQL = "SELECT TOP 1 Tipologia, Codice, Sconto, Importo_Sconto, Notes " &
                               " FROM wTmp_PromoWeb_SQL " &
                               " WHERE Modalita=2 AND Codice_Cliente=" & CChrQ(Cliente) &
                               " AND Codice=" & CChrQ(Attivita)
                        qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                        If qrA.HasRows Then
                            While qrA.Read
                                PromoTrovata = 1
                                ImportoSconto = qrA.Item("Importo_Sconto")
                                If ImportoSconto <> 0 Then
                                    Sconto = Math.Round(ImportoSconto / Scalato * 100, 2)
                                    Prezzo = Conversione_Euro_Dett(Scalato - ImportoSconto)
                                Else
                                    Sconto = qrA.Item("Sconto")
                                    Prezzo = Conversione_Euro_Dett(Scalato - (Scalato / 100 * Sconto))
                                End If
                                vNotes = qrA.Item("Notes")
                                Exit While
                            End While
                        End If
                        qrA.Close()
                        ' Same gate as before: -2 needs credit confirmed in mode 0, 0 refuses with
                        ' the activity and date in the message.
                        Select Case PRNofferta
                            Case -2
                                CreditoW = Gestione_Credito_MoneyCard(0, Cliente, Prezzo, Sconto, Stato, Attivita, 0)
                                If CreditoW = 0 Then
                                    MsgErrore = "Attenzione! Credito insufficiente o money card non abilitata."
                                    TuttoOK = 0
                                End If
                            Case 0
                                MsgErrore = "Attenzione! L'utente non è abilitato alla prenotazione dell'attività " & aDescrizione & " in data " & Format(CDate(DataPren), "dd/MM/yyyy")
                                TuttoOK = 0
                        End Select
                    End If
                End If
' Second jump target. NoInsert is forced to 1 because this path has no waiting list. IDCliPren 0
' means no shared pivot has been found yet.
SaltaScalo2:
                If TuttoOK = 1 Then

                    NoInsert = 1
                    IDCliPren = 0

                    ' Same payment-field rules as on the timetable path. StatoW later decides
                    ' whether a Singola add-on row is written.
                    Select Case EsitoW
                        Case 1, 3
                            Scalato = 0
                            PagatoW = -1
                            PagatoScalo = 1
                            If EsitoW = 3 Then
                                StatoW = 1
                            End If
                        Case Else
                            StatoW = 1
                            If ScalatoW = 0 Then
                                Select Case PRNofferta
                                    Case -2
                                        PrezzoCredito = Prezzo
                                        Scalato = 0
                                        PagatoW = -1
                                        PagatoScalo = 1
                                    Case -1
                                        PagatoW = 0
                                        PagatoScalo = 0
                                End Select
                            Else
                                PagatoW = -1
                                Scalato = 0
                                PagatoScalo = 1
                            End If
                    End Select

                    If TuttoOK = 1 Then
                        ' Same points comparison as before: a paid booking is refused when the
                        ' mode 1 value is below the mode 2 value.
                        If PagatoW <> 0 And Pren_Punti > 0 Then
                            vPunti = Conteggio_Punti_Prenotazione(1, Cliente, Attivita, 0, "", "")
                            TotPunti = Conteggio_Punti_Prenotazione(2, Cliente, Attivita, 0, "", "")
                            If vPunti < TotPunti Then
                                TuttoOK = 0
                            End If
                        End If
                    End If

                End If

                If TuttoOK = 1 Then

                    ' Only an accepted request is bracketed by Semaphore(101). The agenda checks
                    ' and the pivot and booking inserts below run between the two calls.
                    Call Semaphore(101, 1)

                    Sospeso = 2

                    ' A staff code restricts the slot to that person. Attivita_Personale supplies
                    ' the durations and, through Tipologia 1 to 4, which agenda table and code
                    ' column to check.
                    If Not Nullo_Vuoto(CodiceP) Then
                        cSQL = "SELECT Tipologia, Durata_Std, Durata_Std2 " &
                               " FROM Attivita_Personale " &
                               " WHERE Codice=" & CChrQ(Attivita) & " AND Codice_Personale=" & CChrQ(CodiceP)
                        qrP = GetReaderFromSQL(cSQL, Nothing, 30)
                        If qrP.HasRows Then
                            While qrP.Read
                                ' The interval comes from the durations. Durata_Std 30 with DaOreP
                                ' 10:00 gives 10:00-10:30. Only Durata_Std2 45 with AOreP 11:00
                                ' gives 10:15-11:00. Both 0 keep the requested range, and both
                                ' positive use Durata_Std from the start. Negative values match no
                                ' branch.
                                If (qrP.Item("Durata_Std") > 0 And qrP.Item("Durata_Std2") = 0) Then
                                    DataStart = DaOreP
                                    DataEnd = DateAdd("n", qrP.Item("Durata_Std"), DaOreP)
                                ElseIf (qrP.Item("Durata_Std") = 0 And qrP.Item("Durata_Std2") > 0) Then
                                    DataStart = DateAdd("n", -qrP.Item("Durata_Std2"), AOreP)
                                    DataEnd = AOreP
                                ElseIf (qrP.Item("Durata_Std") = 0 And qrP.Item("Durata_Std2") = 0) Then
                                    DataStart = DaOreP
                                    DataEnd = AOreP
                                ElseIf (qrP.Item("Durata_Std") > 0 And qrP.Item("Durata_Std2") > 0) Then
                                    DataStart = DaOreP
                                    DataEnd = DateAdd("n", qrP.Item("Durata_Std"), DaOreP)
                                End If
                                Select Case qrP.Item("Tipologia")
                                    Case 1
                                        Tabella = "Anagrafica_Istruttori"
                                        TabellaAgenda = "Agenda_Istruttore"
                                        LookForH = "Codice_Istruttore"
                                    Case 2
                                        Tabella = "Anagrafica_Medici"
                                        TabellaAgenda = "Agenda_Medico"
                                        LookForH = "Codice_Medico"
                                    Case 3
                                        Tabella = "Anagrafica_Fisioterapisti"
                                        TabellaAgenda = "Agenda_Fisioterapista"
                                        LookForH = "Codice_Fisioterapista"
                                    Case 4
                                        Tabella = "Anagrafica_Estetisti"
                                        TabellaAgenda = "Agenda_Estetista"
                                        LookForH = "Codice_Estetista"
                                End Select

                                'controllo sull'agenda del prodotto
                                cSQL = "SELECT TOP 1 Data_Appuntamento, DaOre, AOre, Codice2, Tipologia " &
                                       " FROM " & TabellaAgenda &
                                       " WHERE No_Verifica=0 AND Sostituto=0 AND " & LookForH & "=" & CChrQ(CodiceP) &
                                       " AND Data_Appuntamento=" & Data_SqlQ(DataPren) &
                                       " AND (Codice2 Is Null OR Codice2<>" & CChrQ(Attivita) & ")" &
                                       " AND ((AOre>=" & Ora_SqlQ(DataEnd) & " AND DaOre<" & Ora_SqlQ(DataEnd) & ") OR (AOre<=" & Ora_SqlQ(DataEnd) &
                                       " AND AOre>" & Ora_SqlQ(DataStart) & "))"
                                ' An overlapping entry for another activity, or one without
                                ' Codice2, blocks the slot; No_Verifica and Sostituto rows are
                                ' ignored. Against 10:00-10:30, the entries 10:15-11:00,
                                ' 9:30-10:15 and 9:00-12:00 clash, while 9:00-10:00 and
                                ' 10:30-11:00 only touch and pass.
                                qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                                If qrA.HasRows Then
                                    While qrA.Read
                                        TuttoOK = 0
                                        Exit While
                                    End While
                                End If
                                qrA.Close()
                                ' Leaves the single-pass While early, so the same-activity and
                                ' capacity checks are skipped once the slot is blocked.
                                If TuttoOK <> 1 Then Exit While

                                'VERIFICA DISPONIBILITA' IN AGENDA PRENOTAZIONE
                                cSQL = "SELECT TOP 1 Data_Appuntamento, DaOre, AOre, Codice2, Tipologia " &
                                       " FROM " & TabellaAgenda &
                                       " WHERE No_Verifica=0 AND Sostituto=0 AND " & LookForH & "=" & CChrQ(CodiceP) &
                                       " AND Data_Appuntamento=" & Data_SqlQ(DataPren) &
                                       " AND Codice2=" & CChrQ(Attivita) &
                                       " AND ((AOre>=" & Ora_SqlQ(DataEnd) & " AND DaOre<" & Ora_SqlQ(DataEnd) & ")" &
                                       " OR (AOre<=" & Ora_SqlQ(DataEnd) & " AND AOre>" & Ora_SqlQ(DataStart) & "))"
                                ' An overlap with the same activity is not a refusal by itself.
                                ' With group capacity (aCapienza > 1), the booking may join the
                                ' existing session.
                                qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                                If qrA.HasRows Then
                                    While qrA.Read
                                        TuttoOK = 0
                                        Exit While
                                    End While
                                End If
                                qrA.Close()
                                If TuttoOK = 0 Then
                                    If aCapienza > 1 Then
                                        ' Looks for a pivot at exactly DataStart-DataEnd for this
                                        ' person and activity. If one is found, IDCliPren makes
                                        ' the new booking reuse it instead of creating a pivot.
                                        cSQL = "SELECT TOP 1 Gestione_Prenotazioni.ID " &
                                               " FROM Booking_Clienti INNER JOIN Gestione_Prenotazioni ON Booking_Clienti.ID_PivotPrenotazione=Gestione_Prenotazioni.ID INNER JOIN " & TabellaAgenda & " ON Gestione_Prenotazioni.ID=" & TabellaAgenda & ".ID_PivotPrenotazione " &
                                               " WHERE " & TabellaAgenda & "." & LookForH & "=" & CChrQ(CodiceP) &
                                                    " AND Gestione_Prenotazioni.Codice2=" & CChrQ(Attivita) &
                                                    " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(DataPren) &
                                                    " AND (Gestione_Prenotazioni.DaOre=" & Ora_SqlQ(DataStart) &
                                                    " AND Gestione_Prenotazioni.AOre=" & Ora_SqlQ(DataEnd) & ")"
                                        qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                                        If qrA.HasRows Then
                                            While qrA.Read
                                                IDCliPren = qrA.Item("ID")
                                                Exit While
                                            End While
                                        End If
                                        qrA.Close()
                                        ' Counts all customers and web customers overlapping the
                                        ' interval. Room is capacity minus the total, floored at
                                        ' 0. With capacity 6 and 4 booked, 2 remain, which is
                                        ' accepted unless the cap is 3 and 3 web bookings exist. A
                                        ' full or capped session leaves TuttoOK at 0.
                                        cSQL = "SELECT Count(Booking_Clienti.Codice_Cliente) AS TotClienti, IsNull(SUM(CASE Booking_Clienti.Web_Pren WHEN 0 THEN 0 ELSE 1 END),0) AS TotClientiWeb " &
                                               " FROM Booking_Clienti INNER JOIN Gestione_Prenotazioni ON Booking_Clienti.ID_PivotPrenotazione=Gestione_Prenotazioni.ID INNER JOIN " & TabellaAgenda & " ON Gestione_Prenotazioni.ID=" & TabellaAgenda & ".ID_PivotPrenotazione " &
                                               " WHERE " & TabellaAgenda & "." & LookForH & "=" & CChrQ(CodiceP) &
                                                    " AND Gestione_Prenotazioni.Codice2=" & CChrQ(Attivita) &
                                                    " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(DataPren) &
                                                    " AND ((Gestione_Prenotazioni.AOre>=" & Ora_SqlQ(DataEnd) &
                                                    " AND Gestione_Prenotazioni.DaOre<" & Ora_SqlQ(DataEnd) & ")" &
                                              " OR (Gestione_Prenotazioni.AOre<=" & Ora_SqlQ(DataEnd) & " AND Gestione_Prenotazioni.AOre>" & Ora_SqlQ(DataStart) & "))"
                                        qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                                        If qrA.HasRows Then
                                            While qrA.Read
                                                TotClientiW = qrA.Item("TotClienti")
                                                ClientiW = aCapienza - TotClientiW
                                                If ClientiW <= 0 Then ClientiW = 0
                                                If ClientiW > 0 Then
                                                    If aLimPren > 0 Then
                                                        If qrA.Item("TotClientiWeb") < aLimPren Then
                                                            TuttoOK = 1
                                                        Else
                                                            Exit While
                                                        End If
                                                    Else
                                                        TuttoOK = 1
                                                    End If
                                                End If
                                                Exit While
                                            End While
                                        End If
                                        qrA.Close()
                                    Else
                                        ' With capacity 1 or less, any same-activity overlap
                                        ' refuses the slot.
                                        Exit While
                                    End If
                                End If
                                Exit While
                            End While
                        End If
                        qrP.Close()
                    End If

                    If TuttoOK = 1 Then
                        If Not Nullo_Vuoto(CodiceS) Then
                            'Verifica numero occupazione
                            'VERIFICA ORARI SUL SINGOLO CLIENTE
                            If Stato = 1 Then
                                ' Structures (Stato 1) take the duration from
                                ' Anagrafica_SubStrutture, with Durata_Std2 forced to 0. Courses
                                ' and services read both durations from Attivita_Strutture for
                                ' this sub-structure.
                                cSQL = "SELECT Durata_Std, 0 AS Durata_Std2 " &
                                       " FROM Anagrafica_SubStrutture " &
                                       " WHERE Cd_SubStruttura=" & Num_SqlQ(CodiceS)
                            Else
                                cSQL = "SELECT Durata_Std, Durata_Std2 " &
                                       " FROM Attivita_Strutture " &
                                       " WHERE Codice=" & CChrQ(Attivita) & " AND Cd_SubStruttura=" & Num_SqlQ(CodiceS)
                            End If
                            qrP = GetReaderFromSQL(cSQL, Nothing, 30)
                            'Verifica Orario disponibilità
                            If qrP.HasRows Then
                                While qrP.Read
                                    ' Same interval rule as for staff: Durata_Std counts forward
                                    ' from DaOreP, and Durata_Std2 counts back from AOreP.
                                    If (qrP.Item("Durata_Std") > 0 And qrP.Item("Durata_Std2") = 0) Then
                                        DataStart = DaOreP
                                        DataEnd = DateAdd("n", qrP.Item("Durata_Std"), DaOreP)
                                    ElseIf (qrP.Item("Durata_Std") = 0 And qrP.Item("Durata_Std2") > 0) Then
                                        DataStart = DateAdd("n", -qrP.Item("Durata_Std2"), AOreP)
                                        DataEnd = AOreP
                                    ElseIf (qrP.Item("Durata_Std") = 0 And qrP.Item("Durata_Std2") = 0) Then
                                        DataStart = DaOreP
                                        DataEnd = AOreP
                                    ElseIf (qrP.Item("Durata_Std") > 0 And qrP.Item("Durata_Std2") > 0) Then
                                        DataStart = DaOreP
                                        DataEnd = DateAdd("n", qrP.Item("Durata_Std"), DaOreP)
                                    End If

                                    ' When Intervallo_Pren is 0, the whole interval is checked at
                                    ' once. A positive value checks capacity step by step in the
                                    ' Else branch.
                                    If Durata = 0 Then

                                        'VERIFICA SIN DAL PERSONALE
                                        cSQL = "SELECT TOP 1 DaOre, AOre, Codice2, Tipologia " &
                                               " FROM Agenda_Struttura " &
                                               " WHERE No_Verifica=0 AND Sostituto=0 AND Cd_SubStruttura=" & Num_SqlQ(CodiceS) &
                                               " AND Data_Prenotazione=" & Data_SqlQ(DataPren) &
                                               " AND (Codice2 Is Null OR Codice2<>" & CChrQ(Attivita) & ")" &
                                               " AND ((AOre>=" & Ora_SqlQ(DataEnd) & " AND DaOre<" & Ora_SqlQ(DataEnd) &
                                               ") OR (AOre<=" & Ora_SqlQ(DataEnd) & " AND AOre>" & Ora_SqlQ(DataStart) & "))"
                                        ' Another activity or an uncoded block overlapping on this
                                        ' sub-structure refuses the slot, with the same overlap
                                        ' test as for staff.
                                        qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                                        If qrA.HasRows Then
                                            While qrA.Read
                                                TuttoOK = 0
                                                Exit While
                                            End While
                                        End If
                                        qrA.Close()
                                        If TuttoOK <> 1 Then Exit While

                                        'VERIFICA DISPONIBILITA' IN AGENDA STRUTTURA
                                        cSQL = "SELECT TOP 1 Data_Prenotazione, DaOre, AOre, Codice2, Tipologia " &
                                               " FROM Agenda_Struttura " &
                                               " WHERE No_Verifica=0 AND Sostituto=0 AND Cd_SubStruttura=" & Num_SqlQ(CodiceS) &
                                               " AND Data_Prenotazione=" & Data_SqlQ(DataPren) &
                                               " AND Codice2=" & CChrQ(Attivita) &
                                               " AND ((AOre>=" & Ora_SqlQ(DataEnd) & " AND DaOre<" & Ora_SqlQ(DataEnd) & ")" &
                                               " OR (AOre<=" & Ora_SqlQ(DataEnd) & " AND AOre>" & Ora_SqlQ(DataStart) & "))"
                                        ' A same-activity overlap can be joined when capacity
                                        ' allows: the exact-interval pivot is looked up and
                                        ' overlapping customers are counted against capacity and
                                        ' the web cap.
                                        qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                                        If qrA.HasRows Then
                                            While qrA.Read
                                                TuttoOK = 0
                                                Exit While
                                            End While
                                        End If
                                        qrA.Close()
                                        If TuttoOK = 0 Then
                                            'VERIFICA NUMERO OCCUPAZIONE E DATE DI SCADENZA
                                            If aCapienza > 1 Then
                                                cSQL = "SELECT TOP 1 Gestione_Prenotazioni.ID " &
                                                       " FROM Booking_Clienti INNER JOIN Gestione_Prenotazioni ON Booking_Clienti.ID_PivotPrenotazione=Gestione_Prenotazioni.ID INNER JOIN Agenda_Struttura ON Gestione_Prenotazioni.ID=Agenda_Struttura.ID_PivotPrenotazione " &
                                                       " WHERE Agenda_Struttura.Cd_SubStruttura=" & Num_SqlQ(CodiceS) &
                                                       " AND Gestione_Prenotazioni.Codice2=" & CChrQ(Attivita) &
                                                       " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(DataPren) &
                                                       " AND (Gestione_Prenotazioni.DaOre=" & Ora_SqlQ(DataStart) &
                                                       " AND Gestione_Prenotazioni.AOre=" & Ora_SqlQ(DataEnd) & ")"
                                                qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                                                If qrA.HasRows Then
                                                    While qrA.Read
                                                        IDCliPren = qrA.Item("ID")
                                                        Exit While
                                                    End While
                                                End If
                                                qrA.Close()
                                                cSQL = "SELECT Count(Booking_Clienti.Codice_Cliente) AS TotClienti, IsNull(SUM(CASE Booking_Clienti.Web_Pren WHEN 0 THEN 0 ELSE 1 END),0) AS TotClientiWeb " &
                                                       " FROM Booking_Clienti INNER JOIN Gestione_Prenotazioni ON Booking_Clienti.ID_PivotPrenotazione=Gestione_Prenotazioni.ID INNER JOIN Agenda_Struttura ON Gestione_Prenotazioni.ID=Agenda_Struttura.ID_PivotPrenotazione " &
                                                       " WHERE Agenda_Struttura.Cd_SubStruttura=" & Num_SqlQ(CodiceS) &
                                                       " AND Gestione_Prenotazioni.Codice2=" & CChrQ(Attivita) &
                                                       " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(DataPren) &
                                                       " AND ((Gestione_Prenotazioni.AOre>=" & Ora_SqlQ(DataEnd) &
                                                       " AND Gestione_Prenotazioni.DaOre<" & Ora_SqlQ(DataEnd) & ")" &
                                                 " OR (Gestione_Prenotazioni.AOre<=" & Ora_SqlQ(DataEnd) & " AND Gestione_Prenotazioni.AOre>" & Ora_SqlQ(DataStart) & "))"
                                                qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                                                If qrA.HasRows Then
                                                    While qrA.Read
                                                        TotClientiW = qrA.Item("TotClienti")
                                                        ClientiW = aCapienza - TotClientiW
                                                        If ClientiW <= 0 Then ClientiW = 0
                                                        If ClientiW > 0 Then
                                                            If aLimPren > 0 Then
                                                                If qrA.Item("TotClientiWeb") < aLimPren Then
                                                                    TuttoOK = 1
                                                                Else
                                                                    Exit While
                                                                End If
                                                            Else
                                                                TuttoOK = 1
                                                            End If
                                                        End If
                                                        Exit While
                                                    End While
                                                End If
                                                qrA.Close()
                                            Else
                                                ' A capacity of 1 or less cannot share the
                                                ' sub-structure, so the same-activity overlap
                                                ' refuses the slot.
                                                Exit While
                                            End If
                                        End If
                                        Exit While
                                    Else
                                        ' In step mode, OraW walks from DaOreP in Durata-minute
                                        ' steps, and OraNextW marks the end of each step as HH:mm.
                                        OraW = DaOreP
                                        OraNextW = Format(DateAdd("n", Durata, CDate(OraW)), "HH:mm")
                                        'cerco iterazioni da un orario di inizio-fine attività
                                        cSQL = "SELECT TOP 1 ID, Cd_SubStruttura AS Codice, Data_Prenotazione, DaOre, AOre, Descrizione, Manuale, ID_PivotPrenotazione, Tipologia, Codice2 " &
                                               " FROM Agenda_Struttura " &
                                               " WHERE Cd_SubStruttura=" & Num_SqlQ(CodiceS) &
                                               " AND (Codice2 Is Null OR Codice2<>" & CChrQ(Attivita) & ")" &
                                               " AND Data_Prenotazione=" & Data_SqlQ(DataPren) &
                                               " AND ((AOre>=" & Ora_SqlQ(AOreP) & " AND DaOre<" & Ora_SqlQ(AOreP) &
                                               ") OR (AOre<=" & Ora_SqlQ(AOreP) & " AND AOre>" & Ora_SqlQ(OraW) & "))" &
                                               "  ORDER BY DaOre"
                                        ' First refuses if another activity or an uncoded block
                                        ' overlaps the requested DaOreP-AOreP. Unlike the other
                                        ' agenda checks, this query does not exclude No_Verifica
                                        ' or Sostituto rows.
                                        qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                                        If qrA.HasRows Then
                                            While qrA.Read
                                                TuttoOK = 0
                                                Exit While
                                            End While
                                        End If
                                        qrA.Close()
                                        If TuttoOK = 1 Then
                                            MaxClientiW = 0
                                            MaxClientiWebW = 0
                                            ' Counts bookings overlapping each step and keeps the
                                            ' largest totals. Durata 30 over 10:00-11:00 checks
                                            ' 10:00-10:30 and 10:30-11:00; counts of 2 and 3 give
                                            ' MaxClientiW 3, so capacity 4 leaves one place. A
                                            ' step that starts before AOreP is counted even if it
                                            ' runs past it.
                                            While CDate(OraW) < CDate(AOreP)
                                                ClientiSlotW = 0
                                                ClientiWebSlotW = 0
                                                cSQL = "SELECT Count(Booking_Clienti.Codice_Cliente) AS TotClienti, IsNull(SUM(CASE Booking_Clienti.Web_Pren WHEN 0 THEN 0 ELSE 1 END),0) AS TotClientiWeb " &
                                                       " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione " &
                                                       " WHERE Gestione_Prenotazioni.Cd_SubStruttura=" & Num_SqlQ(CodiceS) &
                                                       " AND Gestione_Prenotazioni.Codice2=" & CChrQ(Attivita) &
                                                       " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(DataPren) &
                                                       " AND Gestione_Prenotazioni.DaOre<" & Ora_SqlQ(OraNextW) &
                                                       " AND Gestione_Prenotazioni.AOre>" & Ora_SqlQ(OraW)
                                                qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                                                If qrA.HasRows Then
                                                    While qrA.Read
                                                        ClientiSlotW = qrA.Item("TotClienti")
                                                        If ClientiSlotW > MaxClientiW Then
                                                            MaxClientiW = ClientiSlotW
                                                        End If
                                                        ClientiWebSlotW = qrA.Item("TotClientiWeb")
                                                        If ClientiWebSlotW > MaxClientiWebW Then
                                                            MaxClientiWebW = ClientiWebSlotW
                                                        End If
                                                        Exit While
                                                    End While
                                                End If
                                                qrA.Close()
                                                OraW = Format(DateAdd("n", Durata, CDate(OraW)), "HH:mm")
                                                OraNextW = Format(DateAdd("n", Durata, CDate(OraW)), "HH:mm")
                                            End While
                                            ' Refuses when the busiest step has no place left, or
                                            ' when its web bookings have already reached aLimPren.
                                            ClientiW = aCapienza - MaxClientiW
                                            If ClientiW <= 0 Then ClientiW = 0
                                            If ClientiW > 0 Then
                                                If aLimPren > 0 Then
                                                    If MaxClientiWebW >= aLimPren Then
                                                        TuttoOK = 0
                                                    End If
                                                End If
                                            Else
                                                TuttoOK = 0
                                            End If
                                        End If
                                        If TuttoOK <> 1 Then Exit While

                                        'VERIFICA SIN DAL PERSONALE
                                        cSQL = "SELECT TOP 1 Data_Prenotazione, DaOre, AOre, Codice2, Tipologia " &
                                               " FROM Agenda_Struttura " &
                                               " WHERE No_Verifica=0 AND Sostituto=0 AND Cd_SubStruttura=" & Num_SqlQ(CodiceS) &
                                               " AND Data_Prenotazione=" & Data_SqlQ(DataPren) &
                                               " AND Codice2=" & CChrQ(Attivita) &
                                               " AND ((AOre>=" & Ora_SqlQ(DataEnd) & " AND DaOre<" & Ora_SqlQ(DataEnd) & ")" &
                                               " OR (AOre<=" & Ora_SqlQ(DataEnd) & " AND AOre>" & Ora_SqlQ(DataStart) & "))"
                                        ' Looks for a same-activity entry overlapping
                                        ' DataStart-DataEnd. If none exists, the loop exits
                                        ' accepted and a new pivot will be created.
                                        qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                                        If qrA.HasRows Then
                                            While qrA.Read
                                                TuttoOK = 0
                                                Exit While
                                            End While
                                        End If
                                        qrA.Close()
                                        If TuttoOK <> 0 Then Exit While
                                        ' The step count already showed room, so the overlap is
                                        ' joined: TuttoOK returns to 1, and an exact-interval
                                        ' pivot is searched for reuse when capacity is above 1.
                                        TuttoOK = 1

                                        If aCapienza > 1 Then
                                            cSQL = "SELECT TOP 1 Gestione_Prenotazioni.ID " &
                                                   " FROM Booking_Clienti INNER JOIN Gestione_Prenotazioni ON Booking_Clienti.ID_PivotPrenotazione=Gestione_Prenotazioni.ID INNER JOIN Agenda_Struttura ON Gestione_Prenotazioni.ID=Agenda_Struttura.ID_PivotPrenotazione " &
                                                   " WHERE Agenda_Struttura.Cd_SubStruttura=" & Num_SqlQ(CodiceS) &
                                                   " AND Gestione_Prenotazioni.Codice2=" & CChrQ(Attivita) &
                                                   " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(DataPren) &
                                                   " AND (Gestione_Prenotazioni.DaOre=" & Ora_SqlQ(DataStart) &
                                                   " AND Gestione_Prenotazioni.AOre=" & Ora_SqlQ(DataEnd) & ")"
                                            qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                                            If qrA.HasRows Then
                                                While qrA.Read
                                                    IDCliPren = qrA.Item("ID")
                                                    Exit While
                                                End While
                                            End If
                                            qrA.Close()
                                        Else
                                            Exit While
                                        End If
                                        Exit While
                                    End If
                                End While
                            End If
                            qrP.Close()
                        End If
                    End If

                    If TuttoOK = 1 Then

                        ' A machine code adds the same two agenda checks on Agenda_Macchinario,
                        ' with durations from Attivita_Macchinari.
                        If Not Nullo_Vuoto(CodiceM) Then

                            cSQL = "SELECT Durata_Std, Durata_Std2 " &
                                   " FROM Attivita_Macchinari " &
                                   " WHERE Codice=" & CChrQ(Attivita) & " AND Codice_Macchinario=" & CChrQ(CodiceM)
                            qrP = GetReaderFromSQL(cSQL, Nothing, 30)
                            If qrP.HasRows Then
                                While qrP.Read
                                    ' Same interval rule again. The machine's durations can
                                    ' replace the interval derived from staff or sub-structure.
                                    If (qrP.Item("Durata_Std") > 0 And qrP.Item("Durata_Std2") = 0) Then
                                        DataStart = DaOreP
                                        DataEnd = DateAdd("n", qrP.Item("Durata_Std"), DaOreP)
                                    ElseIf (qrP.Item("Durata_Std") = 0 And qrP.Item("Durata_Std2") > 0) Then
                                        DataStart = DateAdd("n", -qrP.Item("Durata_Std2"), AOreP)
                                        DataEnd = AOreP
                                    ElseIf (qrP.Item("Durata_Std") = 0 And qrP.Item("Durata_Std2") = 0) Then
                                        DataStart = DaOreP
                                        DataEnd = AOreP
                                    ElseIf (qrP.Item("Durata_Std") > 0 And qrP.Item("Durata_Std2") > 0) Then
                                        DataStart = DaOreP
                                        DataEnd = DateAdd("n", qrP.Item("Durata_Std"), DaOreP)
                                    End If
                                    If TuttoOK = 1 Then
                                        'controllo sull'agenda del prodotto
                                        cSQL = "SELECT TOP 1 DaOre, AOre, Codice2, Tipologia " &
                                               " FROM Agenda_Macchinario " &
                                               " WHERE No_Verifica=0 AND Sostituto=0 AND Codice_Macchinario=" & CChrQ(CodiceM) &
                                               " AND Data_Prenotazione=" & Data_SqlQ(DataPren) &
                                               " AND (Codice2 Is Null OR Codice2<>" & CChrQ(Attivita) & ")" &
                                               " AND ((AOre>=" & Ora_SqlQ(DataEnd) & " AND DaOre<" & Ora_SqlQ(DataEnd) & ")" &
                                                " OR (AOre<=" & Ora_SqlQ(DataEnd) & " AND AOre>" & Ora_SqlQ(DataStart) & "))"
                                        ' Another activity, or an uncoded block, on this machine
                                        ' overlapping the interval refuses the slot.
                                        qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                                        If qrA.HasRows Then
                                            While qrA.Read
                                                TuttoOK = 0
                                                Exit While
                                            End While
                                        End If
                                        qrA.Close()
                                    End If
                                    If TuttoOK <> 1 Then Exit While

                                    'VERIFICA DISPONIBILITA' IN AGENDA MACCHINARIO
                                    cSQL = "SELECT TOP 1 DaOre, AOre, Codice2, Tipologia " &
                                           " FROM Agenda_Macchinario " &
                                           " WHERE No_Verifica=0 AND Sostituto=0 AND Codice_Macchinario=" & CChrQ(CodiceM) &
                                           " AND Data_Prenotazione=" & Data_SqlQ(DataPren) &
                                           " AND Codice2=" & CChrQ(Attivita) &
                                           " AND ((AOre>=" & Ora_SqlQ(DataEnd) & " AND DaOre<" & Ora_SqlQ(DataEnd) & ")" &
                                           " OR (AOre<=" & Ora_SqlQ(DataEnd) & " AND AOre>" & Ora_SqlQ(DataStart) & "))"
                                    ' A same-activity overlap on the machine is joinable only with
                                    ' capacity above 1 and places left under both limits, as for
                                    ' staff.
                                    qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                                    If qrA.HasRows Then
                                        While qrA.Read
                                            TuttoOK = 0
                                            Exit While
                                        End While
                                    End If
                                    qrA.Close()
                                    If TuttoOK = 0 Then
                                        If aCapienza > 1 Then
                                            cSQL = "SELECT TOP 1 Gestione_Prenotazioni.ID " &
                                                   " FROM Booking_Clienti INNER JOIN Gestione_Prenotazioni ON Booking_Clienti.ID_PivotPrenotazione=Gestione_Prenotazioni.ID INNER JOIN Agenda_Macchinario ON Gestione_Prenotazioni.ID=Agenda_Macchinario.ID_PivotPrenotazione " &
                                                   " WHERE Agenda_Macchinario.Codice_Macchinario=" & CChrQ(CodiceM) &
                                                        " AND Gestione_Prenotazioni.Codice2=" & CChrQ(Attivita) &
                                                        " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(DataPren) &
                                                        " AND (Gestione_Prenotazioni.DaOre=" & Ora_SqlQ(DataStart) &
                                                        " AND Gestione_Prenotazioni.AOre=" & Ora_SqlQ(DataEnd) & ")"
                                            qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                                            If qrA.HasRows Then
                                                While qrA.Read
                                                    IDCliPren = qrA.Item("ID")
                                                    Exit While
                                                End While
                                            End If
                                            qrA.Close()
                                            cSQL = "SELECT Count(Booking_Clienti.Codice_Cliente) AS TotClienti, IsNull(SUM(CASE Booking_Clienti.Web_Pren WHEN 0 THEN 0 ELSE 1 END),0) AS TotClientiWeb " &
                                                   " FROM Booking_Clienti INNER JOIN Gestione_Prenotazioni ON Booking_Clienti.ID_PivotPrenotazione=Gestione_Prenotazioni.ID INNER JOIN Agenda_Macchinario ON Gestione_Prenotazioni.ID=Agenda_Macchinario.ID_PivotPrenotazione " &
                                                   " WHERE Agenda_Macchinario.Codice_Macchinario=" & CChrQ(CodiceM) &
                                                        " AND Gestione_Prenotazioni.Codice2=" & CChrQ(Attivita) &
                                                        " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(DataPren) &
                                                        " AND ((Gestione_Prenotazioni.AOre>=" & Ora_SqlQ(DataEnd) &
                                                        " AND Gestione_Prenotazioni.DaOre<" & Ora_SqlQ(DataEnd) & ")" &
                                                  " OR (Gestione_Prenotazioni.AOre<=" & Ora_SqlQ(DataEnd) & " AND Gestione_Prenotazioni.AOre>" & Ora_SqlQ(DataStart) & "))"
                                            qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                                            If qrA.HasRows Then
                                                While qrA.Read
                                                    TotClientiW = qrA.Item("TotClienti")
                                                    ClientiW = aCapienza - TotClientiW
                                                    If ClientiW <= 0 Then ClientiW = 0
                                                    If ClientiW > 0 Then
                                                        If aLimPren > 0 Then
                                                            If qrA.Item("TotClientiWeb") < aLimPren Then
                                                                TuttoOK = 1
                                                            Else
                                                                Exit While
                                                            End If
                                                        Else
                                                            TuttoOK = 1
                                                        End If
                                                    End If
                                                    Exit While
                                                End While
                                            End If
                                            qrA.Close()
                                        Else
                                            Exit While
                                        End If
                                    End If
                                    Exit While
                                End While
                            End If
                            qrP.Close()
                        End If

                    End If

                    If TuttoOK = 1 Then
                        'Verify ID PIVOT
                        If IDCliPren = 0 Then
                            ' Runs only when no exact-slot pivot was found. The pivot keeps the
                            ' requested DaOreP-AOreP, Manuale -1 and the sub-structure code. Its
                            ' ID is taken as the largest in the whole table.
                            cSQL = "INSERT INTO Gestione_Prenotazioni (Cd_SubStruttura,Data_Prenotazione,DaOre,AOre,Tipologia,Codice2,Manuale,Codice_Operatore,Codice_Centro) " &
                                   " VALUES (" & Num_SqlQ(CodiceS) & "," & Data_SqlQ(DataPren) & "," & Ora_SqlQ(DaOreP) & "," & Ora_SqlQ(AOreP) & "," & Stato & "," & CChrQ(Attivita) & "," &
                                   "-1,'WEB'," & CChrQ(aCodiceCentro) & ")"
                            Call RunCommandFromSQL(cSQL, Nothing, 30)
                            IDCliPren = DMaxQ("ID", "Gestione_Prenotazioni", "(1=1)")
                        End If

                        ' Each customer gets its own Booking_Clienti row under the pivot, carrying
                        ' price, linked subscription, add-on, enrolment and package values,
                        ' points, Ingresso_Scalato and Web_Pren 1.
                        cSQL = "INSERT INTO Booking_Clienti (ID_PivotPrenotazione,Codice_Cliente,Codice_Abbonamento,ID_Aggiunta,Costo_Prenotazione," &
                                   "Promo,Omaggio,ID_PrenotazioneOmaggio,ID_Iscrizione,Punti_Uti,Ingresso_Scalato,ID_Pacchetto,Codice_Iscrizione,Web_Pren,LastMin,Codice_Centro) " &
                               " VALUES (" & IDCliPren & "," & CChrQ(Cliente) & "," & CChrQ(Pren_Abbonamento) & "," & PrenID_Aggiunta & "," & Num_SqlQ(Prezzo) & ",0,0,0," &
                                           PrenID_Iscrizione & "," & TotPunti & "," & IngressoScalato & "," & PrenID_Pacchetto & "," & CChrQ(Pren_Iscrizione) & ",1," &
                                           Pren_LastMin & "," & CChrQ(aCodiceCentro) & ")"
                        Call RunCommandFromSQL(cSQL, Nothing, 30)
                    End If

                    ' The semaphore is released whether or not the checks accepted the slot. The
                    ' agenda rows that follow are written after the release.
                    Call Semaphore(101, 0)

                    Sospeso = 1
                End If

                If TuttoOK = 1 Then

                    ' Agenda rows are written only after acceptance. The staff entry is rebuilt
                    ' from Attivita_Personale with its own interval and linked to the pivot
                    ' through ID_PivotPrenotazione.
                    cSQL = "SELECT Tipologia, Durata_Std, Durata_Std2 " &
                           " FROM Attivita_Personale " &
                           " WHERE Codice=" & CChrQ(Attivita) & " AND Codice_Personale=" & CChrQ(CodiceP)
                    qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                    If qrA.HasRows Then
                        While qrA.Read
                            If (qrA.Item("Durata_Std") > 0 And qrA.Item("Durata_Std2") = 0) Then
                                DataStart = DaOreP
                                DataEnd = DateAdd("n", qrA.Item("Durata_Std"), DaOreP)
                            ElseIf (qrA.Item("Durata_Std") = 0 And qrA.Item("Durata_Std2") > 0) Then
                                DataStart = DateAdd("n", -qrA.Item("Durata_Std2"), AOreP)
                                DataEnd = AOreP
                            ElseIf (qrA.Item("Durata_Std") = 0 And qrA.Item("Durata_Std2") = 0) Then
                                DataStart = DaOreP
                                DataEnd = AOreP
                            ElseIf (qrA.Item("Durata_Std") > 0 And qrA.Item("Durata_Std2") > 0) Then
                                DataStart = DaOreP
                                DataEnd = DateAdd("n", qrA.Item("Durata_Std"), DaOreP)
                            End If
                            MsgPush = "Attenzione! Prenotazione attività " & aDescrizione & " del " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle " & Format(CDate(DataStart), "HH:mm") & " (" & aNome & ")"

                            Select Case qrA.Item("Tipologia")
                                Case 1
                                    ' DCountQ skips the insert when an identical entry exists, so
                                    ' a second customer joining the same session does not
                                    ' duplicate the staff agenda row.
                                    If DCountQ("ID", "Agenda_Istruttore", "Codice_Istruttore=" & CChrQ(CodiceP) &
                                                                    " And Data_Appuntamento=" & Data_SqlQ(DataPren) &
                                                                    " And DaOre=" & Ora_SqlQ(DataStart) &
                                                                    " And AOre=" & Ora_SqlQ(DataEnd) &
                                                                    " And Codice2=" & CChrQ(Attivita), 0) = 0 Then
                                        cSQL = "INSERT INTO Agenda_Istruttore (Codice_Istruttore,Data_Appuntamento,DaOre,AOre,Tipologia,Codice2," &
                                               "ID_PivotPrenotazione,Descrizione,Manuale,Codice_Centro) " &
                                               " VALUES (" & CChrQ(CodiceP) & "," & Data_SqlQ(DataPren) & "," & Ora_SqlQ(DataStart) & "," & Ora_SqlQ(DataEnd) & "," &
                                                    Stato & "," & CChrQ(Attivita) & "," & IDCliPren & "," & CChrQ(aDescrizione) & ",0," & CChrQ(aCodiceCentro) & ")"
                                        Call RunCommandFromSQL(cSQL, Nothing, 30)
                                    End If
                                Case 2
                                    If DCountQ("ID", "Agenda_Medico", "Codice_Medico=" & CChrQ(CodiceP) &
                                                                    " And Data_Appuntamento=" & Data_SqlQ(DataPren) &
                                                                    " And DaOre=" & Ora_SqlQ(DataStart) &
                                                                    " And AOre=" & Ora_SqlQ(DataEnd) &
                                                                    " And Codice2=" & CChrQ(Attivita), 0) = 0 Then
                                        cSQL = "INSERT INTO Agenda_Medico (Codice_Medico,Data_Appuntamento,DaOre,AOre,Tipologia,Codice2," &
                                               "ID_PivotPrenotazione,Descrizione,Manuale,Codice_Centro) " &
                                               " VALUES (" & CChrQ(CodiceP) & "," & Data_SqlQ(DataPren) & "," & Ora_SqlQ(DataStart) & "," & Ora_SqlQ(DataEnd) & "," &
                                                    Stato & "," & CChrQ(Attivita) & "," & IDCliPren & "," & CChrQ(aDescrizione) & ",0," & CChrQ(aCodiceCentro) & ")"
                                        Call RunCommandFromSQL(cSQL, Nothing, 30)
                                    End If
                                Case 3
                                    If DCountQ("ID", "Agenda_Fisioterapista", "Codice_Fisioterapista=" & CChrQ(CodiceP) &
                                                                    " And Data_Appuntamento=" & Data_SqlQ(DataPren) &
                                                                    " And DaOre=" & Ora_SqlQ(DataStart) &
                                                                    " And AOre=" & Ora_SqlQ(DataEnd) &
                                                                    " And Codice2=" & CChrQ(Attivita), 0) = 0 Then
                                        cSQL = "INSERT INTO Agenda_Fisioterapista (Codice_Fisioterapista,Data_Appuntamento,DaOre,AOre,Tipologia,Codice2," &
                                               "ID_PivotPrenotazione,Descrizione,Manuale,Codice_Centro) " &
                                               " VALUES (" & CChrQ(CodiceP) & "," & Data_SqlQ(DataPren) & "," & Ora_SqlQ(DataStart) & "," & Ora_SqlQ(DataEnd) & "," &
                                                    Stato & "," & CChrQ(Attivita) & "," & IDCliPren & "," & CChrQ(aDescrizione) & ",0," & CChrQ(aCodiceCentro) & ")"
                                        Call RunCommandFromSQL(cSQL, Nothing, 30)
                                    End If
                                Case 4
                                    If DCountQ("ID", "Agenda_Estetista", "Codice_Estetista=" & CChrQ(CodiceP) &
                                                                    " And Data_Appuntamento=" & Data_SqlQ(DataPren) &
                                                                    " And DaOre=" & Ora_SqlQ(DataStart) &
                                                                    " And AOre=" & Ora_SqlQ(DataEnd) &
                                                                    " And Codice2=" & CChrQ(Attivita), 0) = 0 Then
                                        cSQL = "INSERT INTO Agenda_Estetista (Codice_Estetista,Data_Appuntamento,DaOre,AOre,Tipologia,Codice2," &
                                               "ID_PivotPrenotazione,Descrizione,Manuale,Codice_Centro) " &
                                               " VALUES (" & CChrQ(CodiceP) & "," & Data_SqlQ(DataPren) & "," & Ora_SqlQ(DataStart) & "," & Ora_SqlQ(DataEnd) & "," &
                                                    Stato & "," & CChrQ(Attivita) & "," & IDCliPren & "," & CChrQ(aDescrizione) & ",0," & CChrQ(aCodiceCentro) & ")"
                                        Call RunCommandFromSQL(cSQL, Nothing, 30)
                                    End If
                            End Select
                            Exit While
                        End While
                    End If
                    qrA.Close()

                    ' On this path the push receives 0 for IDOrario and the pivot ID IDCliPren,
                    ' with DataStart taken from the staff interval when one applied.
                    If PushAttivo AndAlso NumRecordQueryWeb <> 0 Then
                        MsgPush = "Attenzione! Prenotazione attività " & aDescrizione & " del " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle " & Format(CDate(DataStart), "HH:mm") & " (" & aNome & ")"
                        Ritorno = Invia_Push_Personale(Attivita, DataPren, 0, IDCliPren, MsgPush)
                    End If

                    ' The sub-structure agenda entry uses the sub-structure's own interval and the
                    ' same duplicate guard, so joined sessions keep a single row.
                    If Stato = 1 Then
                        cSQL = "SELECT Durata_Std, 0 AS Durata_Std2 " &
                               " FROM Anagrafica_SubStrutture " &
                               " WHERE Cd_SubStruttura=" & Num_SqlQ(CodiceS)
                    Else
                        cSQL = "SELECT Durata_Std, Durata_Std2 " &
                               " FROM Attivita_Strutture " &
                               " WHERE Codice=" & CChrQ(Attivita) & " AND Cd_SubStruttura=" & Num_SqlQ(CodiceS)
                    End If
                    qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                    If qrA.HasRows Then
                        While qrA.Read
                            If (qrA.Item("Durata_Std") > 0 And qrA.Item("Durata_Std2") = 0) Then
                                DataStart = DaOreP
                                DataEnd = DateAdd("n", qrA.Item("Durata_Std"), DaOreP)
                            ElseIf (qrA.Item("Durata_Std") = 0 And qrA.Item("Durata_Std2") > 0) Then
                                DataStart = DateAdd("n", -qrA.Item("Durata_Std2"), AOreP)
                                DataEnd = AOreP
                            ElseIf (qrA.Item("Durata_Std") = 0 And qrA.Item("Durata_Std2") = 0) Then
                                DataStart = DaOreP
                                DataEnd = AOreP
                            ElseIf (qrA.Item("Durata_Std") > 0 And qrA.Item("Durata_Std2") > 0) Then
                                DataStart = DaOreP
                                DataEnd = DateAdd("n", qrA.Item("Durata_Std"), DaOreP)
                            End If
                            If DCountQ("ID", "Agenda_Struttura", "Cd_SubStruttura=" & Num_SqlQ(CodiceS) &
                                                            " And Data_Prenotazione=" & Data_SqlQ(DataPren) &
                                                            " And DaOre=" & Ora_SqlQ(DataStart) &
                                                            " And AOre=" & Ora_SqlQ(DataEnd) &
                                                            " And Codice2=" & CChrQ(Attivita), 0) = 0 Then
                                cSQL = "INSERT INTO Agenda_Struttura (Cd_SubStruttura,Data_Prenotazione,DaOre,AOre,Tipologia,Codice2," &
                                       "ID_PivotPrenotazione,Descrizione,Manuale,Codice_Centro) " &
                                       " VALUES (" & Num_SqlQ(CodiceS) & "," & Data_SqlQ(DataPren) & "," & Ora_SqlQ(DataStart) & "," & Ora_SqlQ(DataEnd) & "," &
                                            Stato & "," & CChrQ(Attivita) & "," & IDCliPren & "," & CChrQ(aDescrizione) & ",0," & CChrQ(aCodiceCentro) & ")"
                                Call RunCommandFromSQL(cSQL, Nothing, 30)
                            End If
                            Exit While
                        End While
                    End If
                    qrA.Close()

                    ' The machine agenda entry follows the same pattern, linked to the same pivot
                    ' ID.
                    cSQL = "SELECT Durata_Std, Durata_Std2 " &
                           " FROM Attivita_Macchinari " &
                           " WHERE Codice=" & CChrQ(Attivita) & " AND Codice_Macchinario=" & CChrQ(CodiceM)
                    qrA = GetReaderFromSQL(cSQL, Nothing, 30)
                    If qrA.HasRows Then
                        While qrA.Read
                            If (qrA.Item("Durata_Std") > 0 And qrA.Item("Durata_Std2") = 0) Then
                                DataStart = DaOreP
                                DataEnd = DateAdd("n", qrA.Item("Durata_Std"), DaOreP)
                            ElseIf (qrA.Item("Durata_Std") = 0 And qrA.Item("Durata_Std2") > 0) Then
                                DataStart = DateAdd("n", -qrA.Item("Durata_Std2"), AOreP)
                                DataEnd = AOreP
                            ElseIf (qrA.Item("Durata_Std") = 0 And qrA.Item("Durata_Std2") = 0) Then
                                DataStart = DaOreP
                                DataEnd = AOreP
                            ElseIf (qrA.Item("Durata_Std") > 0 And qrA.Item("Durata_Std2") > 0) Then
                                DataStart = DaOreP
                                DataEnd = DateAdd("n", qrA.Item("Durata_Std"), DaOreP)
                            End If
                            If DCountQ("ID", "Agenda_Macchinario", "Codice_Macchinario=" & CChrQ(CodiceM) &
                                                            " And Data_Prenotazione=" & Data_SqlQ(DataPren) &
                                                            " And DaOre=" & Ora_SqlQ(DataStart) &
                                                            " And AOre=" & Ora_SqlQ(DataEnd) &
                                                            " And Codice2=" & CChrQ(Attivita), 0) = 0 Then
                                cSQL = "INSERT INTO Agenda_Macchinario (Codice_Macchinario,Data_Prenotazione,DaOre,AOre,Tipologia,Codice2," &
                                       "ID_PivotPrenotazione,Descrizione,Manuale,Codice_Centro) " &
                                       " VALUES (" & CChrQ(CodiceM) & "," & Data_SqlQ(DataPren) & "," & Ora_SqlQ(DataStart) & "," & Ora_SqlQ(DataEnd) & "," &
                                            Stato & "," & CChrQ(Attivita) & "," & IDCliPren & "," & CChrQ(aDescrizione) & ",0," & CChrQ(aCodiceCentro) & ")"
                                Call RunCommandFromSQL(cSQL, Nothing, 30)
                            End If
                            Exit While
                        End While
                    End If
                    qrA.Close()

                    ' NoInsert is always 1 on this path, so the log row, add-on and session steps
                    ' run for every accepted booking.
                    If NoInsert = 1 Then
                        DispobileW = aDescrizione & " del " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle " & Format(CDate(DataStart), "HH:mm")
                        cSQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log, Codice_Centro) " &
                               " VALUES ('WEB', 'SERVER WEB', " & CChrQ(Cliente) & ", " & CChrQ(aNome) & ", 9, " & CChrQ(DispobileW) & ", " &
                               Data_SqlQ(DataAcq) & ", " & Ora_SqlQ(OraAcq) & ", " & CChrQ(aCodiceCentro) & ")"
                        Call RunCommandFromSQL(cSQL, Nothing, 30)

                        'Gestione Sedute Aggiunte
                        If StatoW = 1 Then
                            ' Same Prog_Riga rule as before. For example, a highest value of 3
                            ' gives 4.
                            MaxCliPren = DMaxQ("Prog_Riga", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente))
                            If MaxCliPren > 0 Then
                                ProgRiga = MaxCliPren + 1
                            Else
                                ProgRiga = 1
                            End If
                            ' On this path the add-on links through the Singola column, which
                            ' holds the pivot ID rather than a per-customer booking ID.
                            cSQL = "INSERT INTO Gestione_Aggiunte (Codice_Cliente,Tipologia,Codice_Struttura,Data_Inizio,Data_Fine,Sedute,Costo_Aggiunta,Pagato,Data_Acquisto," &
                                   "Singola,Pren_DaOre,Pren_AOre,Prog_Riga,Scaduta,Codice_Operatore,Fatto,Sconto,Note_Sconto,Codice_Centro,Web_Pren)  " &
                                   "VALUES (" & CChrQ(Cliente) & "," & Stato & "," & CChrQ(Attivita) & "," &
                                              Data_SqlQ(DataPren) & "," & Data_SqlQ(DataPren) & ",1," & Num_SqlQ(Scalato) & "," & PagatoW & "," &
                                              Data_SqlQ(DataAcq) & "," & IDCliPren & "," & Ora_SqlQ(DataStart) & "," &
                                              Ora_SqlQ(DataEnd) & "," & ProgRiga & ",0,'WEB'," & PagatoScalo & "," &
                                              Num_SqlQ(Sconto) & "," & CChrQ(vNotes) & "," & CChrQ(aCodiceCentro) & ",1)"
                            Call RunCommandFromSQL(cSQL, Nothing, 30)
                            IDAggiunta = DMaxQ("ID", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente))
                            If PrezzoCredito > 0 Then
                                'Aggiorna scalo Moneycard
                                CreditoW = Gestione_Credito_MoneyCard(1, Cliente, PrezzoCredito, Sconto, Stato, Attivita, IDAggiunta)
                            End If
                        End If
                        ' Same session rule as on the timetable path: enrolment and add-on lose
                        ' one session each when linked, and used-up rows expire.
                        If PrezzoScalo = 2 Then
                            If PrenID_Iscrizione > 0 Then
                                'Scala Seduta Iscrizione se presente
                                cSQL = "SELECT TOP 1 Prog_Riga " &
                                       " FROM Iscrizioni_Strutture " &
                                       " WHERE ID=" & PrenID_Iscrizione &
                                       " AND Codice_Cliente=" & CChrQ(Cliente) &
                                       " AND (Scaduta=0)"
                                qrF = GetReaderFromSQL(cSQL, Nothing, 30)
                                If qrF.HasRows Then
                                    While qrF.Read
                                        cSQL = "UPDATE Iscrizioni_Strutture " &
                                               " SET SeduteFatte=SeduteFatte+1 " &
                                               " WHERE Codice_Cliente=" & CChrQ(Cliente) &
                                               " AND Codice_Iscrizione=" & CChrQ(Pren_Iscrizione) &
                                               " AND Prog_Riga=" & qrF.Item("Prog_Riga")
                                        Call RunCommandFromSQL(cSQL, Nothing, 30)
                                        ' Expires Iscrizioni_Strutture rows that have no sessions
                                        ' left and no booking of this customer dated today or
                                        ' later.
                                        cSQL = "UPDATE Iscrizioni_Strutture " &
                                               " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(DataAcq) &
                                               " WHERE Codice_Cliente=" & CChrQ(Cliente) &
                                               " AND Codice_Iscrizione=" & CChrQ(Pren_Iscrizione) &
                                               " AND Sedute>0" &
                                               " AND (Sedute-SeduteFatte)<=0" &
                                               " AND Scaduta=0 " &
                                               " AND Iscrizioni_Strutture.ID Not In " &
                                               " (SELECT Booking_Clienti.ID_Iscrizione" &
                                                     " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione" &
                                                     " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) &
                                                     " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(DataAcq) &
                                                " UNION ALL" &
                                                " SELECT Gestione_Prenotazioni_Corsi.ID_Iscrizione" &
                                                       " FROM Gestione_Prenotazioni_Corsi" &
                                                       " WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) &
                                                       " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(DataAcq) &
                                                " UNION ALL" &
                                                " SELECT Gestione_Prenotazioni_Servizi.ID_Iscrizione" &
                                                       " FROM Gestione_Prenotazioni_Servizi" &
                                                       " WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) &
                                                       " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(DataAcq) & ")"
                                        Call RunCommandFromSQL(cSQL, Nothing, 30)

                                        ' When no unexpired row remains for the enrolment code,
                                        ' the whole Gestione_Iscrizioni record is expired.
                                        If DExistsQ("*", "Iscrizioni_Strutture", "Codice_Cliente=" & CChrQ(Cliente) & " And Codice_Iscrizione=" & CChrQ(Pren_Iscrizione) & " And Scaduta=0") = 0 Then
                                            cSQL = "UPDATE Gestione_Iscrizioni " &
                                                   " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(DataAcq) &
                                                   " WHERE Codice_Cliente=" & CChrQ(Cliente) &
                                                   " AND Codice_Iscrizione=" & CChrQ(Pren_Iscrizione)
                                            Call RunCommandFromSQL(cSQL, Nothing, 30)
                                        End If
                                        Exit While
                                    End While
                                End If
                                qrF.Close()
                            End If
                            If PrenID_Aggiunta > 0 Then
                                'Scala Seduta Aggiunte se presente e non è solo giornaliera
                                cSQL = "SELECT TOP 1 Prog_Riga " &
                                       " FROM Gestione_Aggiunte " &
                                       " WHERE ID=" & PrenID_Aggiunta &
                                       " AND Codice_Cliente=" & CChrQ(Cliente) &
                                       " AND (Singola=0 And Singola_Corsi=0 And Singola_Servizi=0) And (Scaduta=0)"
                                qrF = GetReaderFromSQL(cSQL, Nothing, 30)
                                If qrF.HasRows Then
                                    While qrF.Read
                                        cSQL = "UPDATE Gestione_Aggiunte " &
                                               " SET SeduteFatte=SeduteFatte+1 " &
                                               " WHERE Codice_Cliente=" & CChrQ(Cliente) &
                                               " AND Prog_Riga = " & qrF.Item("Prog_Riga")
                                        Call RunCommandFromSQL(cSQL, Nothing, 30)
                                        ' Expires the add-on when no sessions are left and no
                                        ' booking dated today or later refers to it.
                                        cSQL = "UPDATE Gestione_Aggiunte " &
                                               " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(DataAcq) &
                                               " WHERE Codice_Cliente=" & CChrQ(Cliente) &
                                               " AND Prog_Riga=" & qrF.Item("Prog_Riga") &
                                               " AND Sedute>0 AND (Sedute-SeduteFatte)<=0 " &
                                               " AND ID Not In " &
                                               " (SELECT Booking_Clienti.ID_Aggiunta" &
                                                       " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione" &
                                                       " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) &
                                                       " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(DataAcq) &
                                                " UNION ALL" &
                                                " SELECT Gestione_Prenotazioni_Corsi.ID_Aggiunta" &
                                                       " FROM Gestione_Prenotazioni_Corsi" &
                                                       " WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) &
                                                       " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(DataAcq) &
                                                " UNION ALL" &
                                                " SELECT Gestione_Prenotazioni_Servizi.ID_Aggiunta" &
                                                       " FROM Gestione_Prenotazioni_Servizi" &
                                                       " WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) &
                                                       " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(DataAcq) & ")"
                                        Call RunCommandFromSQL(cSQL, Nothing, 30)
                                        Exit While
                                    End While
                                End If
                                qrF.Close()
                            End If
                        End If
                    Else
                        FlagEmail = 0
                    End If
                Else
                    FlagEmail = 0
                End If
            End If

            ' For a paid, points-based booking, the mode 3 call of Conteggio_Punti_Prenotazione,
            ' made after the rows are written, decides the final ESITO, using TotPunti, DataPren
            ' and DataStart.
            If TuttoOK = 1 Then
                If PagatoW <> 0 And Pren_Punti > 0 Then
                    TuttoOK = Conteggio_Punti_Prenotazione(3, Cliente, Attivita, TotPunti, DataPren, DataStart)
                End If
                ' Picks the newest feedback entry (highest ID) whose date range contains today and
                ' whose code matches the activity or its area. IDFeedB stays 0 when none matches.
                cSQL = "SELECT TOP 1 ID, Notes " &
                       " FROM Feedback_Gestione " &
                       " WHERE (DaData<=" & Data_SqlQ(DataAcq) & " AND AData>=" & Data_SqlQ(DataAcq) & ") " &
                       " AND (Codice=" & CChrQ(Attivita) & " OR Codice=" & CChrQ(aCodiceArea) & ") " &
                       " ORDER BY ID DESC"
                qrF = GetReaderFromSQL(cSQL, Nothing, 30)
                If qrF.HasRows Then
                    While qrF.Read
                        IDFeedB = qrF.Item("ID")
                        TestoFeedB = qrF.Item("Notes")
                        Exit While
                    End While
                End If
                qrF.Close()
            Else
                ' A specific message set by an earlier check is kept. Only when none was set does
                ' the generic refusal text with the activity and date apply.
                If Nullo_Vuoto(MsgErrore) Then
                    MsgErrore = "Attenzione! L'utente non è abilitato alla prenotazione a " & aDescrizione & " nel giorno " & Format(CDate(DataPren), "dd/MM/yyyy")
                End If
            End If

        Catch ex As Exception
            ' Any exception makes the call fail. The exception text becomes ERRMSG, and Err.Number
            ' is written to the log with the method name.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            ' If the failure happened between Semaphore(101, 1) and its release, the Catch issues
            ' the matching Semaphore(101, 0) here.
            If Sospeso = 2 Then
                Call Semaphore(101, 0)
            End If
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' Always built, even after an exception. For a success this reads
            ' <PRENOTAZIONE><ESITO>1</ESITO>…</PRENOTAZIONE>. Emails, feedback text and the error
            ' are wrapped in CDATA, and StringaZeroSeNullo handles missing values.
            AddMessage = "<PRENOTAZIONE>"
            AddMessage = AddMessage & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>" &
                         "<EMAILCLIENTE><![CDATA[" & StringaZeroSeNullo(aEmail) & "]]></EMAILCLIENTE>" &
                         "<EMAILCENTRO><![CDATA[" & StringaZeroSeNullo(aEmailCentro) & "]]></EMAILCENTRO>" &
                         "<FLAGEMAIL>" & BW_CStr(FlagEmail) & "</FLAGEMAIL>" &
                         "<FEEDB>" & BW_CStr(IDFeedB) & "</FEEDB>" &
                         "<TESTOFEEDB><![CDATA[" & StringaZeroSeNullo(TestoFeedB) & "]]></TESTOFEEDB>" &
                         "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>" & "</PRENOTAZIONE>"
            Conferma_Prenotazione = AddMessage
            ' Releases the local reader references. The shared connection is then closed if it is
            ' open, whether this call or a caller opened it.
            qrP = Nothing
            qrA = Nothing
            qrF = Nothing
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try

    End Function

#End Region

End Class
