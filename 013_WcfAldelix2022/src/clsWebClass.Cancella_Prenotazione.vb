Imports System.Data.SqlClient
Imports System.Web
Imports System.Text.RegularExpressions
Imports MimeKit
Imports MailKit
Imports MailKit.Net
Imports MailKit.Net.Smtp
Imports System.Net.Security

Partial Public Class clsWebClass
    ''' <summary>
    ''' Cancels one booking of client Cliente and returns a tagged text rooted at CANCELLAZIONE for
    ''' the caller to parse. A non-empty IDOrario selects a timetable booking: Tipo 2 or 3 chooses
    ''' the table set. An empty IDOrario selects an appointment held in Gestione_Prenotazioni and
    ''' Booking_Clienti, with Tipo 4, 5 or 6 choosing the master table. Guards run in a fixed order.
    ''' Each guard that refuses sets Errore to 0 and fills MsgErrore, and every later step checks
    ''' Errore first, so the first refusal stops all deletes. A later refusal can overwrite the
    ''' message of an earlier one.
    ''' </summary>
    Function Cancella_Prenotazione(ByRef Cliente As String, ByRef Tipo As String, ByRef IDPren As String, ByRef IDOrario As String) As String
        Dim strMsg As String
        Dim NomeFunzione As String = "Cancella_Prenotazione"
        ' Date and time are captured once as formatted strings. Every log row written by this call
        ' therefore carries the same timestamp, and the checks against the booking date compare
        ' with this same day.
        Dim Oggi As String = Format(Today, "dd/MM/yyyy")
        Dim OraAdesso As String = Format(Now(), "HH:mm")
        ' Holds 1 while the cancellation may go on and 0 once it is refused or an exception is
        ' caught. It is written unchanged into the ESITO tag in Finally.
        Dim Errore As Short
        Dim sSQL As String
        ' Main reader, reused for each query in turn. Each use is closed before the variable is
        ' assigned a new reader.
        Dim myReaderCorsi As SqlClient.SqlDataReader
        ' Second reader, used only for the payment lookup that runs while myReaderCorsi is still
        ' positioned on the sale row.
        Dim myReaderIscr As SqlClient.SqlDataReader
        ' Starts at 1 and takes the Fatto value of a matching Gestione_Aggiunte row. The sale
        ' lookup, the refund and the cart regularisation each need it to be nonzero.
        Dim RegolarizzaPren As Object
        Dim Tabella_Pren As String
        Dim Tabella As String
        Dim TabellaOrario As String
        Dim TabellaSala As String
        Dim TabellaPersonale As String
        Dim TabellaAnagrafica As String
        Dim CampoCodice As String
        Dim CampoID As String
        Dim CampoSingola As String
        Dim CampoPersonale As String
        Dim CampoCodPers As Object
        Dim CodicePersonale As String
        Dim CodiceSel As Object
        Dim CodMacchinario As Object
        Dim Prefisso As String
        Dim CdScheda As String
        Dim CodiceApp As String
        Dim IDIscrizione As Integer
        Dim IDPacchetto As Integer
        Dim IDAggiunte As Integer
        ' Global value from Impostazioni_Funzionamento. It is used as the attendance tolerance in
        ' minutes only when the activity's own Tolleranza is 0.
        Dim AnticipoPren As Object
        Dim RegPrenAut As Object
        Dim Punti_Uti As Object
        Dim Ingresso_Scalato As Object
        ' Minutes before the start time from which a recorded attendance still counts against this
        ' booking. See the attendance check for a worked window.
        Dim MinDiffDateUtili As Object
        Dim OraTolleranza As Object
        Dim HPren As Object
        Dim DescrizionePren As String
        Dim DescrizioneLog As String
        Dim DataPren As String
        Dim OraDaPrenota As String
        Dim OraAPrenota As String
        Dim Codice As String
        Dim OraInizioCan As Object
        Dim OraFineCan As Object
        Dim FasciaWeb As Object
        Dim VisAddetto As Object
        ' Seats of the timetable slot on the booking date, as returned by Capienza_Attivita. It is
        ' read only by the waiting-list promotion, where 0 means no promotion.
        Dim Capienza As Short
        Dim Prenotati As Short
        Dim ListaGestita As Short
        Dim NoLista As Short
        Dim Enroll As Short
        Dim InvioSmsLista As Short
        Dim FlagEmail As Short
        ' Cancellation deadline read from Limite_Disdetta_Web. A value of 0 or less skips the
        ' deadline check entirely.
        Dim LimiteDisdetta As Integer
        ' Unit of LimiteDisdetta. When it equals 1, the remaining minutes are converted to whole
        ' hours before the comparison; any other value compares minutes.
        Dim UM As Object
        Dim DataOraPren As String
        Dim MinutiMancanti As Object
        Dim NomeCliente As String
        Dim MailTestoCliente As String
        Dim EmailCentro As Object
        Dim UsernameSms As Object
        Dim PasswordSms As Object
        Dim MittenteSms As Object
        Dim UsernamePush As Object
        Dim PasswordPush As Object
        ' Set to True only when both IP_Push and Centro_Push hold a value. It gates every push
        ' notification in this method.
        Dim InvioPush As Boolean
        ' Set to 0 in both branches right after the activity row is read. The push calls addressed
        ' to staff run only when it is nonzero.
        Dim InvioPushPersonale As Integer
        Dim MsgPush As String
        Dim IDPrenSL As Integer
        Dim IDPrenLista As Integer
        Dim ClienteLista As String
        Dim NomeClienteLista As String
        Dim IDWebCom As Object
        Dim TestoMsg As String
        Dim TestoSms As String
        Dim SmsUser As String
        Dim SmsPwd As String
        Dim SmsMittente As String
        Dim CellCliente As String
        Dim UserCliente As String
        Dim PwdCliente As String
        Dim MsgMoneyCard As String
        Dim DescrizioneMC As String
        Dim IDVendite As Object
        Dim CodTransazione As Object
        Dim Action As Object
        Dim RifProgRiga As Object
        Dim CodPren As String
        Dim CodStr As String
        Dim CodiceN As String
        Dim Codice2N As String
        Dim Importo As String
        Dim Tipologia As String
        Dim FlagNoPush As String
        ' Accumulates the whole response. It is opened below, and Finally appends ESITO, ERRMSG
        ' and the closing tag, so even an exception path returns the envelope.
        Dim Report_Ordini_Cliente As String

        ' The opening tag is written before the Try, so the Catch and Finally blocks always append
        ' inside it.
        Report_Ordini_Cliente = "<CANCELLAZIONE>"
        Try
            ' Opens the shared connection only when it is not already open. Finally closes it
            ' again, so it never stays open after this call.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            ' Resets the outcome and the per-call state. MsgErrore is not declared in this method,
            ' and clearing it keeps a previous call's message out of ERRMSG.
            Errore = 1
            MsgErrore = vbNullString
            EmailCentro = Nothing
            MailTestoCliente = vbNullString
            CdScheda = vbNullString
            CodiceApp = vbNullString
            IDIscrizione = 0
            IDAggiunte = 0
            IDPacchetto = 0
            ' IDVendite and CodTransazione stay 0 unless a linked sale is found. A CodTransazione
            ' of 0 later skips the refund and the deletion of the sale.
            IDVendite = 0
            RegolarizzaPren = 1
            Action = 0
            CodTransazione = 0

            ' Reads the client's display name, used in logs and push texts. If there is no row,
            ' NomeCliente stays unset, and the Exit Do keeps only the first row.
            sSQL = "SELECT TOP 1 Cognome, Nome " & _
                " FROM Anagrafica_Clienti " & _
                " WHERE Codice_Cliente=" & CChrQ(Cliente)
            myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
            If myReaderCorsi.HasRows() Then
                Do While myReaderCorsi.Read()
                    NomeCliente = myReaderCorsi!Cognome + " " + myReaderCorsi!Nome
                    Exit Do
                Loop
            End If
            myReaderCorsi.Close()

            ' Centre email, carried untouched to the EMAILCENTRO tag at the end.
            EmailCentro = DLookUpQ("Email", "Impostazioni_Palestra", "(1=1)")

            ' 1 means no activity row was read. Once the activity row is found it becomes 2 when
            ' Invio_Email_Disd is 0 and 3 otherwise, and it is returned in FLAGEMAIL.
            FlagEmail = 1

            ' Reads SMS credentials, push settings, the fallback tolerance and the
            ' automatic-regularisation switch from the single settings row. Only the first row is
            ' used.
            sSQL = "SELECT AnticipoPren, Reg_Pren_Aut, SMS_User, SMS_Pwd, SMS_Mittente, IP_Push, Centro_Push " & _
                " FROM Impostazioni_Funzionamento"
            myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
            If myReaderCorsi.HasRows() Then
                Do While myReaderCorsi.Read()
                    UsernameSms = myReaderCorsi!SMS_User
                    PasswordSms = myReaderCorsi!SMS_PWD
                    MittenteSms = myReaderCorsi!SMS_Mittente
                    AnticipoPren = myReaderCorsi!AnticipoPren
                    RegPrenAut = myReaderCorsi!Reg_Pren_Aut
                    UsernamePush = myReaderCorsi!IP_Push
                    PasswordPush = myReaderCorsi!Centro_Push
                    Exit Do
                Loop
            End If
            myReaderCorsi.Close()

            ' Push needs both settings. If either is missing, InvioPush keeps its default False.
            If Not Nullo_Vuoto(UsernamePush) And Not Nullo_Vuoto(PasswordPush) Then
                InvioPush = True
            End If

            ' A timetable id means the booking lives in a per-type booking table. Without one, the
            ' booking is an appointment reached through Booking_Clienti, handled in the Else
            ' branch.
            If Not Nullo_Vuoto(IDOrario) Then
                ' Picks the table and column names that every later query in this branch
                ' concatenates. A Tipo other than 2 or 3 leaves all of them unset.
                Select Case CInt(Tipo)
                    Case 2
                        Tabella_Pren = "Gestione_Prenotazioni_Corsi"
                        Tabella = "Anagrafica_Corsi"
                        TabellaOrario = "Orario_Istruttori_Corsi"
                        TabellaSala = "Corsi_Strutture"
                        TabellaPersonale = "Corsi_Personale"
                        CampoCodice = "Codice_Corso"
                        CampoID = "ID_Corso"
                        CampoSingola = "Singola_Corsi"
                    Case 3
                        Tabella_Pren = "Gestione_Prenotazioni_Servizi"
                        Tabella = "Anagrafica_Servizi"
                        TabellaOrario = "Orario_Servizi"
                        TabellaSala = "Servizi_Strutture_Righe"
                        TabellaPersonale = "Servizi_Personale_Righe"
                        CampoCodice = "Codice_Servizio"
                        CampoID = "ID_Servizio"
                        CampoSingola = "Singola_Servizi"
                End Select

                ' Loads the booking by its id and also by Cliente, so only a booking owned by this
                ' client is found. It supplies the date, the confirmed/waiting state and the
                ' subscription keys that the later credit restoration uses.
                sSQL = "SELECT TOP 1 Data_Prenotazione, Enroll, Ingresso_Scalato, Codice_Abbonamento, Codice_Iscrizione, ID_Iscrizione, ID_Pacchetto, ID_Aggiunta, Punti_Uti " & _
                    " FROM " & Tabella_Pren & _
                    " WHERE ID=" & CLng(IDPren) & _
                    " AND Codice_Cliente=" & CChrQ(Cliente)
                myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                If myReaderCorsi.HasRows() Then
                    Do While myReaderCorsi.Read()
                        DataPren = myReaderCorsi!Data_Prenotazione
                        Enroll = myReaderCorsi!Enroll
                        Ingresso_Scalato = myReaderCorsi!Ingresso_Scalato
                        Punti_Uti = myReaderCorsi!Punti_Uti
                        CdScheda = myReaderCorsi!Codice_Abbonamento
                        CodiceApp = myReaderCorsi!Codice_Iscrizione
                        IDIscrizione = myReaderCorsi!ID_Iscrizione
                        IDPacchetto = myReaderCorsi!ID_Pacchetto
                        IDAggiunte = myReaderCorsi!ID_Aggiunta
                        Exit Do
                    Loop
                End If
                myReaderCorsi.Close()

                ' Joins the timetable slot with its activity master to get the slot's hours, the
                ' activity's cancellation rules and its notification flags. Capienza_Attivita is
                ' called while this reader is still open.
                sSQL = "SELECT TOP 1 " & TabellaOrario & "." & CampoCodice & " AS Codice, " & TabellaOrario & ".DaOre, " & TabellaOrario & ".AOre, " & TabellaOrario & ".MaxClienti, " & Tabella & ".Descrizione, " & Tabella & ".Limite_Disdetta_Web, " & Tabella & ".UM_Disdetta_Web, " & Tabella & ".NoLista_Web, " & Tabella & ".Invio_Email_Cliente, " & Tabella & ".Invio_Email_Centro, " & Tabella & ".Fascia_Web, " & Tabella & ".OraInizio_Can_Web, " & Tabella & ".OraFine_Can_Web, " & Tabella & ".Invio_SMS_Lista, " & Tabella & ".Vis_Addetto_Web, " & Tabella & ".Tolleranza, " & Tabella & ".Invio_Email_Disd " & _
                    " FROM " & TabellaOrario & " INNER JOIN " & Tabella & " ON " & TabellaOrario & "." & CampoCodice & "=" & Tabella & "." & CampoCodice & _
                    " WHERE ID=" & CLng(IDOrario)
                myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                If myReaderCorsi.HasRows() Then
                    Do While myReaderCorsi.Read()
                        Codice = myReaderCorsi!Codice
                        OraDaPrenota = myReaderCorsi!DaOre
                        OraAPrenota = myReaderCorsi!AOre
                        DescrizionePren = myReaderCorsi!Descrizione
                        Capienza = Capienza_Attivita(Codice, IDOrario, DataPren)
                        LimiteDisdetta = myReaderCorsi!Limite_Disdetta_Web
                        UM = myReaderCorsi!UM_Disdetta_Web
                        NoLista = myReaderCorsi!NoLista_Web
                        FasciaWeb = myReaderCorsi!Fascia_Web
                        OraInizioCan = myReaderCorsi!OraInizio_Can_Web
                        OraFineCan = myReaderCorsi!OraFine_Can_Web
                        VisAddetto = myReaderCorsi!Vis_Addetto_Web
                        InvioPushPersonale = 0
                        ' Invio_Email_Disd becomes FlagEmail 2 or 3, which the caller receives in
                        ' FLAGEMAIL.
                        If myReaderCorsi!Invio_Email_Disd = 0 Then
                            FlagEmail = 2
                        Else
                            FlagEmail = 3
                        End If
                        InvioSmsLista = myReaderCorsi!Invio_SMS_Lista
                        MinDiffDateUtili = myReaderCorsi!Tolleranza
                        ' Tolleranza of 0 means the activity has no own tolerance, so the global
                        ' AnticipoPren applies. For example, Tolleranza 0 with AnticipoPren 15
                        ' gives a 15-minute window.
                        If MinDiffDateUtili = 0 Then
                            MinDiffDateUtili = AnticipoPren
                        End If
                        Exit Do
                    Loop
                End If
                myReaderCorsi.Close()

                ' Looks for an extra tied to this booking through the CampoSingola column and
                ' still marked Fatto=0. If one exists, RegolarizzaPren becomes 0 and the sale
                ' lookup below is skipped.
                sSQL = "SELECT TOP 1 Gestione_Aggiunte.Fatto " & _
                    " FROM Gestione_Aggiunte " & _
                    " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & _
                    " AND Gestione_Aggiunte." & CampoSingola & "=" & Num_SqlQ(IDPren) & _
                    " AND Gestione_Aggiunte.Fatto=0"
                myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)

                If myReaderCorsi.HasRows() Then
                    Do While myReaderCorsi.Read()
                        RegolarizzaPren = myReaderCorsi!Fatto
                        Exit Do
                    Loop
                End If
                myReaderCorsi.Close()

                ' Runs only when no such open extra was found. It finds the sale of Tipologia 2 or
                ' 3 whose Codice equals the extra's ID and keeps its ID, Automatico and
                ' transaction code.
                If RegolarizzaPren <> 0 Then
                    sSQL = "SELECT TOP 1 Gestione_Aggiunte.ID, Gestione_Aggiunte.Tipologia, Gestione_Aggiunte.Codice_Struttura, Gestione_Aggiunte.Automatico, Gestione_Vendite.Cd_Transazione " & _
                        " FROM Gestione_Vendite INNER JOIN Gestione_Aggiunte ON Gestione_Vendite.Codice_Cliente=Gestione_Aggiunte.Codice_Cliente AND Gestione_Vendite.Codice=Gestione_Aggiunte.ID " & _
                        " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & _
                        " AND Gestione_Aggiunte." & CampoSingola & "=" & Num_SqlQ(IDPren) & _
                        " AND Gestione_Vendite.Tipologia In (2,3)"
                    myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                    If myReaderCorsi.HasRows() Then
                        Do While myReaderCorsi.Read()
                            IDVendite = myReaderCorsi!ID
                            Action = myReaderCorsi!Automatico
                            CodTransazione = myReaderCorsi!Cd_Transazione
                            ' Any payment already recorded on that transaction refuses the
                            ' cancellation. The reception must first void the sale, and Errore 0
                            ' then blocks every step below.
                            sSQL = "SELECT TOP 1 ID " & _
                                " FROM Gestione_Pagamenti " & _
                                " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                " AND Cd_Transazione=" & Num_SqlQ(CodTransazione)
                            myReaderIscr = GetReaderFromSQL(sSQL, Nothing, 30)
                            If myReaderIscr.HasRows() Then
                                Do While myReaderIscr.Read()
                                    MsgErrore = "Attenzione! La cancellazione della prenotazione selezionata non è consentita " &
                                        "in quanto sono stati generati dei pagamenti. Per procedere occorre rivolgersi prima alla reception per annullare la transazione di vendita associata. " &
                                        "Operazione annullata!"
                                    Errore = 0
                                    Exit Do
                                Loop
                            End If
                            myReaderIscr.Close()
                            Exit Do
                        Loop
                    End If
                    myReaderCorsi.Close()
                End If

                    ' Deadline check. The booking start is the date of DataPren joined with the
                    ' time of OraDaPrenota. Example: start 18:00 today and now 15:30 gives 150
                    ' minutes, minus 1 is 149. With UM 1 that becomes Int(149/60)=2 hours, so a
                    ' limit of 3 refuses the cancellation and a limit of 2 allows it.
                    If Errore <> 0 AndAlso LimiteDisdetta > 0 Then
                        DataOraPren = CDate(Format(CDate(DataPren), "dd/MM/yyyy") & " " & Format(CDate(OraDaPrenota), "HH:mm"))
                        ' The extra minute is subtracted, so a cancellation exactly on the limit
                        ' is refused. For example, 120 minutes before start with a 120-minute
                        ' limit gives 119, which is below 120.
                        MinutiMancanti = DateDiff("n", Now(), CDate(DataOraPren)) - 1
                        If UM = 1 Then
                            MinutiMancanti = Int(MinutiMancanti / 60)
                        Else
                            MinutiMancanti = MinutiMancanti
                        End If
                        If MinutiMancanti < 0 Or MinutiMancanti < LimiteDisdetta Then
                            MsgErrore = "Attenzione! La cancellazione della prenotazione selezionata non è più " & _
                                "consentita! Operazione annullata."
                            Errore = 0
                        End If
                    End If

                    ' Time-of-day window check that applies only when Fascia_Web is set. Only the
                    ' hours and minutes of now are compared, whatever the booking date. With a
                    ' window of 08:00 to 20:00, a request at 21:15 is refused. When both bounds
                    ' fail, the message for the end bound replaces the one for the start bound.
                    If Errore <> 0 AndAlso FasciaWeb <> 0 Then
                        If Not Nullo_Vuoto(OraInizioCan) Then
                            If CDate(Format(Now(), "HH:mm")) < CDate(Format(CDate(OraInizioCan), "HH:mm")) Then
                                MsgErrore = "Attenzione! La cancellazione della prenotazione selezionata non " & _
                                    "è consentita prima delle ore: " & Format(CDate(OraInizioCan), "HH:mm") & ". Operazione annullata."
                                Errore = 0
                            End If
                        End If
                        If Not Nullo_Vuoto(OraFineCan) Then
                            If CDate(Format(Now(), "HH:mm")) > CDate(Format(CDate(OraFineCan), "HH:mm")) Then
                                MsgErrore = "Attenzione! La cancellazione della prenotazione selezionata non " & _
                                    "è consentita dopo le ore: " & Format(CDate(OraFineCan), "HH:mm") & ". Operazione annullata."
                                Errore = 0
                            End If
                        End If
                    End If

                    ' Refuses when the client already has an attendance at this activity on the
                    ' booking date inside the window. The window starts at the start time minus
                    ' the tolerance and ends just before the end time. Example: slot 18:00-19:00
                    ' with tolerance 15 matches attendances from 17:45 up to 18:59.
                    If Errore <> 0 Then
                        OraTolleranza = DateAdd("n", -MinDiffDateUtili, OraDaPrenota)
                        sSQL = "SELECT TOP 1 Presenze_Strutture.ID " & _
                            " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente " & _
                            " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & _
                            " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Codice) & _
                            " AND Presenze.Data_Presenza=" & Data_SqlQ(DataPren) & _
                            " AND Presenze_Strutture.Ora_Presenza>=" & Ora_SqlQ(OraTolleranza) & _
                            " AND Presenze_Strutture.Ora_Presenza<" & Ora_SqlQ(OraAPrenota)
                        myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                        If myReaderCorsi.HasRows() Then
                            Do While myReaderCorsi.Read()
                                MsgErrore = "Attenzione! La cancellazione della prenotazione selezionata non " & _
                                    "è consentita perchè risulta una presenza registrata. Operazione annullata."
                                Errore = 0
                                Exit Do
                            Loop
                        End If
                        myReaderCorsi.Close()
                    End If


                ' Everything from here on changes data, and it runs only after all guards passed.
                ' The refund part applies only when a linked sale with a nonzero transaction code
                ' was found above.
                If Errore <> 0 Then
                    If CodTransazione > 0 Then
                        MsgMoneyCard = vbNullString
                        ' Builds the refund summary, one line per money-card type, with the totals
                        ' of the Tipologia 13 movements of this sale. Type 0 gets a fixed label
                        ' and positive types get their description from Tabella_MoneyCard. The
                        ' amounts use the format ###0.00, for example 12.5 shows as 12.50.
                        sSQL = "SELECT ID_TipoMC, SUM(Importo) AS TotMC " & _
                            " FROM PN_Movimenti " & _
                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                            " AND Tipologia In (13) AND Codice2N=" & Num_SqlQ(IDVendite) & _
                            " AND Cd_Transazione=" & Num_SqlQ(CodTransazione) & _
                            " GROUP BY ID_TipoMC"
                        myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                        If myReaderCorsi.HasRows() Then
                            Do While myReaderCorsi.Read()
                                Select Case myReaderCorsi!ID_TipoMC
                                    Case Is > 0
                                        DescrizioneMC = DLookUpQ("Descrizi", "Tabella_MoneyCard", "ID_TipoMC=" & Num_SqlQ(myReaderCorsi!ID_TipoMC))
                                        MsgMoneyCard = MsgMoneyCard & "Totale importo rimborsato su " & DescrizioneMC & " : € " & Format(myReaderCorsi!TotMC, "###0.00") & vbNewLine
                                    Case 0
                                        MsgMoneyCard = MsgMoneyCard & "Totale importo rimborsato su MONEY CARD : € " & Format(myReaderCorsi!TotMC, "###0.00") & vbNewLine
                                End Select
                            Loop
                        End If
                        myReaderCorsi.Close()

                        ' Reverses each Tipologia 13 movement with the same filter as the summary,
                        ' so the summary reports exactly the movements passed to
                        ' Annulla_Utilizzo_MoneyCard. The result goes to Ritorno and is not
                        ' checked here.
                        sSQL = "SELECT ID, Codice_Struttura, CodiceN, Codice2N, Importo, Tipologia, 0 " & _
                            " FROM PN_Movimenti " & _
                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                            " AND Tipologia In (13) AND Codice2N=" & Num_SqlQ(IDVendite) & _
                            " AND Cd_Transazione=" & Num_SqlQ(CodTransazione)
                        myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                        If myReaderCorsi.HasRows() Then
                            Do While myReaderCorsi.Read()
                                CodPren = myReaderCorsi!ID
                                CodStr = myReaderCorsi!Codice_Struttura
                                CodiceN = myReaderCorsi!CodiceN
                                Codice2N = myReaderCorsi!Codice2N
                                Importo = myReaderCorsi!Importo
                                Tipologia = myReaderCorsi!Tipologia
                                FlagNoPush = 0
                                Ritorno = Annulla_Utilizzo_MoneyCard(CodPren, CodStr, CodiceN, Codice2N, Importo, Tipologia, FlagNoPush)
                            Loop
                        End If
                        myReaderCorsi.Close()

                        ' The sale row is removed only after its money-card movements have been
                        ' reversed.
                        sSQL = "DELETE FROM Gestione_Vendite " & _
                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                            " AND Cd_Transazione=" & Num_SqlQ(CodTransazione) & _
                            " AND Tipologia In (2,3) AND Codice=" & Num_SqlQ(IDVendite)
                        RunCommandFromSQL(sSQL, Nothing, 30)
                    End If

                    ' Deletes the booking itself. The values read earlier stay in local variables
                    ' for the log, the report and the waiting-list step that follow.
                    sSQL = "DELETE FROM " & Tabella_Pren &
                        " WHERE ID=" & CLng(IDPren) &
                        " AND Codice_Cliente=" & CChrQ(Cliente)
                    Call RunCommandFromSQL(sSQL, Nothing, 30)

                    ' Enroll 0 marks a waiting-list entry, so its log text is prefixed accordingly
                    ' and no staff push is attempted.
                    If Enroll <> 0 Then
                        DescrizioneLog = DescrizionePren & " del " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle " & Format(CDate(OraDaPrenota), "HH:mm")

                        If InvioPush Then
                            If InvioPushPersonale <> 0 Then
                                MsgPush = "Attenzione! Cancellazione prenotazione " & DescrizionePren & " del " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle " & Format(CDate(OraDaPrenota), "HH:mm") & " (" & NomeCliente & ")"
                                Ritorno = Invia_Push_Personale(Codice, DataPren, IDOrario, 0, MsgPush)
                            End If
                        End If
                    Else
                        DescrizioneLog = "Da lista attesa " & DescrizionePren & " del " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle " & Format(CDate(OraDaPrenota), "HH:mm")
                    End If

                    ' Operator log entry with Op 10, attributed to the fixed WEB / SERVER WEB
                    ' operator and stamped with the time captured at entry.
                    Call RunCommandFromSQL("INSERT INTO Log_Operatore " &
                                "(Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " &
                                "VALUES (" &
                                "'WEB', " &
                                "'SERVER WEB', " &
                                CChrQ(Cliente) & ", " &
                                CChrQ(NomeCliente) & ", " &
                                "10, " &
                                CChrQ(DescrizioneLog) & ", " &
                                Data_SqlQ(Oggi) & ", " &
                                Ora_SqlQ(OraAdesso) &
                                ")", Nothing, 30)

                    ' Hour range shown to the caller. For example, a slot from 18:00 to 19:00
                    ' gives "18:00-19:00".
                    HPren = Format(CDate(OraDaPrenota), "HH:mm") & "-" & Format(CDate(OraAPrenota), "HH:mm")

                    ' The cart regularisation needs the global switch, a confirmed booking, no
                    ' open extra (RegolarizzaPren nonzero) and a booking date no earlier than
                    ' today. A cancelled past booking is therefore never regularised.
                    If RegPrenAut <> 0 AndAlso (Enroll <> 0 And RegolarizzaPren <> 0) AndAlso CDate(DataPren) >= CDate(Oggi) Then
                        Ritorno = Regolarizza_Pren_Carrello(Cliente, Codice, CdScheda, CodiceApp, IDIscrizione, IDPacchetto, IDAggiunte)
                    End If

                    ' Report fields. The CDATA wrappers let descriptions contain markup
                    ' characters, and CODLEZIONE echoes IDOrario exactly as received.
                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<CORSO><![CDATA[" & StringaZeroSeNullo(DescrizionePren) & "]]></CORSO>"
                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<DATA><![CDATA[" & StringaZeroSeNullo(DataPren) & "]]></DATA>"
                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<CODLEZIONE>" & IDOrario & "</CODLEZIONE>"
                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<ORARIO><![CDATA[" & StringaZeroSeNullo(HPren) & "]]></ORARIO>"

                    ' When Vis_Addetto_Web is 0, no staff lookup is done and an empty ISTRUTTORE
                    ' tag is written. Otherwise the first staff code linked to the slot is taken.
                    If VisAddetto = 0 Then
                        CodiceSel = Nothing
                    Else
                        sSQL = "SELECT TOP 1 " & TabellaPersonale & ".Codice " & _
                            " FROM " & TabellaPersonale & _
                            "  WHERE " & TabellaPersonale & "." & CampoID & "=" & CLng(IDOrario)
                        myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                        If myReaderCorsi.HasRows() Then
                            Do While myReaderCorsi.Read()
                                CodiceSel = myReaderCorsi!Codice
                                Exit Do
                            Loop
                        Else
                            CodiceSel = Nothing
                        End If
                        myReaderCorsi.Close()
                    End If

                    ' The first two letters of the staff code choose the registry table and key
                    ' column: IS, ME, FI or ET. Any other prefix leaves both names unset for the
                    ' query that follows.
                    If Not Nullo_Vuoto(CodiceSel) Then
                        Prefisso = Left(CodiceSel, 2)
                        Select Case Prefisso
                            Case "IS"
                                TabellaAnagrafica = "Anagrafica_Istruttori"
                                CampoPersonale = "Codice_Istruttore"
                            Case "ME"
                                TabellaAnagrafica = "Anagrafica_Medici"
                                CampoPersonale = "Codice_Medico"
                            Case "FI"
                                TabellaAnagrafica = "Anagrafica_Fisioterapisti"
                                CampoPersonale = "Codice_Fisioterapista"
                            Case "ET"
                                TabellaAnagrafica = "Anagrafica_Estetisti"
                                CampoPersonale = "Codice_Estetista"
                        End Select
                        sSQL = "SELECT TOP 1 " & TabellaAnagrafica & ".Nome " & _
                            " FROM " & TabellaAnagrafica & _
                            " WHERE " & TabellaAnagrafica & "." & CampoPersonale & "=" & CChrQ(CodiceSel)
                        myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                        If myReaderCorsi.HasRows() Then
                            Do While myReaderCorsi.Read()
                                Report_Ordini_Cliente = Report_Ordini_Cliente & "<ISTRUTTORE><![CDATA[" & StringaZeroSeNullo(myReaderCorsi!Nome) & "]]></ISTRUTTORE>"
                                Exit Do
                            Loop
                        End If
                        myReaderCorsi.Close()
                    Else
                        Report_Ordini_Cliente = Report_Ordini_Cliente & "<ISTRUTTORE></ISTRUTTORE>"
                    End If

                    ' Room name comes from the first structure row of the slot. When there is
                    ' none, an empty SALA tag keeps the response shape fixed.
                    sSQL = "SELECT TOP 1 " & TabellaSala & "." & CampoID & ", Anagrafica_SubStrutture.Descrizione " & _
                        " FROM " & TabellaSala & " INNER JOIN Anagrafica_SubStrutture ON " & TabellaSala & ".Cd_SubStruttura=Anagrafica_SubStrutture.Cd_SubStruttura " & _
                        " WHERE " & TabellaSala & "." & CampoID & "=" & CLng(IDOrario)
                    myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                    If myReaderCorsi.HasRows() Then
                        Do While myReaderCorsi.Read()
                            Report_Ordini_Cliente = Report_Ordini_Cliente & "<SALA><![CDATA[" & StringaZeroSeNullo(myReaderCorsi!Descrizione) & "]]></SALA>"
                            Exit Do
                        Loop
                    Else
                        Report_Ordini_Cliente = Report_Ordini_Cliente & "<SALA></SALA>"
                    End If
                    myReaderCorsi.Close()

                    ' MsgMoneyCard is still empty when no refund happened, and the tag is written
                    ' anyway.
                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<MSGMONEYC><![CDATA[" & StringaZeroSeNullo(MsgMoneyCard) & "]]></MSGMONEYC>"

                    ' Waiting-list promotion, done only when the cancelled booking was confirmed.
                    ' If a waiting entry was cancelled, no LISTA tags are written in this branch.
                    ' LISTA 1 means a client was promoted, 0 means candidates existed but none was
                    ' confirmed, and 2 means promotion did not apply.
                    ListaGestita = 0
                    If Enroll <> 0 Then
                        If NoLista = 0 Then
                            ' Counts the confirmed bookings after the delete, so the freed seat is
                            ' already visible. Example: capacity 20 with 20 booked becomes 19
                            ' after the cancellation, and 19 is below 20, so promotion is
                            ' attempted.
                            Prenotati = DCountQ("*", Tabella_Pren, "Enroll<>0 And " & CampoID & "=" & IDOrario & " And " & CampoCodice & "=" & CChrQ(Codice) & " And Data_Prenotazione=" & Data_SqlQ(DataPren), 0)
                            If Capienza > 0 And Prenotati < Capienza Then
                                ' Waiting entries for the same slot and date, ordered by ID so the
                                ' oldest entry is tried first.
                                sSQL = "SELECT " & Tabella_Pren & ".ID, " & Tabella_Pren & ".Codice_Cliente, Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, Anagrafica_Clienti.EMail, Anagrafica_Clienti.Telefono, Anagrafica_Clienti.Cellulare, Anagrafica_Clienti.Cliente_User, Anagrafica_Clienti.Cliente_Pwd " & _
                                    " FROM " & Tabella_Pren & " INNER JOIN Anagrafica_Clienti ON " & Tabella_Pren & ".Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " & _
                                    " WHERE " & Tabella_Pren & "." & CampoID & "=" & CLng(IDOrario) & _
                                    " AND " & Tabella_Pren & ".Data_Prenotazione=" & Data_SqlQ(DataPren) & _
                                    " AND " & Tabella_Pren & ".Enroll=0 " & _
                                    " ORDER BY " & Tabella_Pren & ".ID"
                                myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                                If myReaderCorsi.HasRows() Then
                                    Do While myReaderCorsi.Read()
                                        IDPrenLista = myReaderCorsi!ID
                                        ClienteLista = myReaderCorsi!Codice_Cliente
                                        NomeClienteLista = myReaderCorsi!Cognome + " " + myReaderCorsi!Nome
                                        MailTestoCliente = vbNullString
                                        If Not Nullo_Vuoto(myReaderCorsi!EMail) Then
                                            MailTestoCliente = myReaderCorsi!EMail
                                        End If
                                        ' Tries to confirm this waiting entry. A return of 1 means
                                        ' it was confirmed, and any other value moves on to the
                                        ' next entry.
                                        ListaGestita = Conferma_Prenotazione_DaLista(1, IDPrenLista, ClienteLista, Codice, IDOrario, DataPren, -1, 0)
                                        If ListaGestita = 1 Then
                                            Report_Ordini_Cliente = Report_Ordini_Cliente & "<LISTA>1</LISTA>"
                                            Report_Ordini_Cliente = Report_Ordini_Cliente & "<CODLISTA><![CDATA[" & StringaZeroSeNullo(myReaderCorsi!Codice_Cliente) & "]]></CODLISTA>"
                                            Report_Ordini_Cliente = Report_Ordini_Cliente & "<CLIENTELISTA><![CDATA[" & StringaZeroSeNullo(myReaderCorsi!Cognome + " " + myReaderCorsi!Nome) & "]]></CLIENTELISTA>"
                                            Report_Ordini_Cliente = Report_Ordini_Cliente & "<EMAILLISTA><![CDATA[" & StringaZeroSeNullo(MailTestoCliente) & "]]></EMAILLISTA>"

                                            ' Next message id is the current maximum plus 1. On an
                                            ' empty Clienti_WebCom the maximum is null,
                                            ' ZeroSeNullo turns it into 0, and the id becomes 1.
                                            IDWebCom = ZeroSeNullo(DMaxQ("ID_WebCom", "Clienti_WebCom", "(1=1)")) + 1
                                            TestoMsg = "Ciao " & myReaderCorsi!Nome & "! Ti informiamo che la prenotazione di " & DescrizioneLog & " è stata confermata."
                                            ' Stores the confirmation as a web message for the
                                            ' promoted client, valid from today until the booking
                                            ' date.
                                            sSQL = "INSERT INTO Clienti_WebCom (Tipologia, Tipo_Azione, Codice, ID_WebCom, Codice_Cliente, Tipo_WebCom, Codice_Operatore, Data_Reg, Data_Inizio, Data_Fine, Testo_WebCom, Letto) " & _
                                                " VALUES (2, 0, Null, " & IDWebCom & ", " & CChrQ(ClienteLista) & ", 0, 'WEB', " & Data_SqlQ(Oggi) & ", " & Data_SqlQ(Oggi) & ", " & Data_SqlQ(DataPren) & "," & CChrQ(TestoMsg) & ", 0)"
                                            RunCommandFromSQL(sSQL, Nothing, 30)

                                            ' SMS needs the activity's Invio_SMS_Lista flag and
                                            ' all three SMS settings. The mobile number is
                                            ' preferred and the landline is the fallback; with
                                            ' neither, no SMS is sent.
                                            If InvioSmsLista <> 0 And Not Nullo_Vuoto(UsernameSms) And Not Nullo_Vuoto(PasswordSms) And Not Nullo_Vuoto(MittenteSms) Then
                                                SmsUser = UsernameSms
                                                SmsPwd = PasswordSms
                                                SmsMittente = MittenteSms
                                                CellCliente = vbNullString
                                                If Not Nullo_Vuoto(myReaderCorsi!Cellulare) Then
                                                    CellCliente = myReaderCorsi!Cellulare
                                                Else
                                                    If Not Nullo_Vuoto(myReaderCorsi!Telefono) Then
                                                        CellCliente = myReaderCorsi!Telefono
                                                    End If
                                                End If
                                                If Not Nullo_Vuoto(CellCliente) And InvioSmsLista <> 0 Then
                                                    TestoSms = TestoMsg
                                                    Ritorno = Invia_SMS(SmsUser, SmsPwd, SmsMittente, TestoSms, CellCliente, ClienteLista)
                                                End If
                                            End If

                                            ' A push to the promoted client needs both of that
                                            ' client's credentials in Anagrafica_Clienti.
                                            If InvioPush Then
                                                If Not Nullo_Vuoto(myReaderCorsi!Cliente_User) Then
                                                    UserCliente = myReaderCorsi!Cliente_User
                                                End If
                                                If Not Nullo_Vuoto(myReaderCorsi!Cliente_Pwd) Then
                                                    PwdCliente = myReaderCorsi!Cliente_Pwd
                                                End If
                                                If Not Nullo_Vuoto(UserCliente) And Not Nullo_Vuoto(PwdCliente) Then
                                                    Ritorno = Invia_Push(ClienteLista, TestoMsg)
                                                End If
                                                If InvioPushPersonale <> 0 Then
                                                    MsgPush = "Attenzione! Inserimento prenotazione " & DescrizionePren & " del " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle " & Format(CDate(OraDaPrenota), "HH:mm") & " (" & NomeClienteLista & ")"
                                                    Ritorno = Invia_Push_Personale(Codice, DataPren, IDOrario, 0, MsgPush)
                                                End If
                                            End If
                                            ' Leaves the loop after the first confirmed entry, so
                                            ' at most one waiting client is promoted per
                                            ' cancellation.
                                            Exit Do
                                        End If
                                    Loop
                                    ' Every candidate was tried and none confirmed, so empty list
                                    ' tags with LISTA 0 are returned.
                                    If ListaGestita = 0 Then
                                        Report_Ordini_Cliente = Report_Ordini_Cliente & "<LISTA>0</LISTA>"
                                        Report_Ordini_Cliente = Report_Ordini_Cliente & "<CODLISTA></CODLISTA>"
                                        Report_Ordini_Cliente = Report_Ordini_Cliente & "<CLIENTELISTA></CLIENTELISTA>"
                                        Report_Ordini_Cliente = Report_Ordini_Cliente & "<EMAILLISTA></EMAILLISTA>"
                                    End If
                                Else
                                    ' No waiting entries exist for the slot, reported as LISTA 2.
                                    ListaGestita = 1
                                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<LISTA>2</LISTA>"
                                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<CODLISTA></CODLISTA>"
                                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<CLIENTELISTA></CLIENTELISTA>"
                                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<EMAILLISTA></EMAILLISTA>"
                                End If
                                myReaderCorsi.Close()
                            Else
                                ' Capacity is 0 or the slot is still full after the delete, so no
                                ' promotion is attempted and LISTA 2 is returned.
                                ListaGestita = 1
                                Report_Ordini_Cliente = Report_Ordini_Cliente & "<LISTA>2</LISTA>"
                                Report_Ordini_Cliente = Report_Ordini_Cliente & "<CODLISTA></CODLISTA>"
                                Report_Ordini_Cliente = Report_Ordini_Cliente & "<CLIENTELISTA></CLIENTELISTA>"
                                Report_Ordini_Cliente = Report_Ordini_Cliente & "<EMAILLISTA></EMAILLISTA>"
                            End If
                        Else
                            ' Promotion is disabled for this activity through NoLista_Web, which
                            ' also returns LISTA 2.
                            ListaGestita = 1
                            Report_Ordini_Cliente = Report_Ordini_Cliente & "<LISTA>2</LISTA>"
                            Report_Ordini_Cliente = Report_Ordini_Cliente & "<CODLISTA></CODLISTA>"
                            Report_Ordini_Cliente = Report_Ordini_Cliente & "<CLIENTELISTA></CLIENTELISTA>"
                            Report_Ordini_Cliente = Report_Ordini_Cliente & "<EMAILLISTA></EMAILLISTA>"
                        End If
                    End If
                End If
            Else
                ' Appointment branch. Tipo 4, 5 or 6 picks the master table and code column that
                ' the activity lookup below uses.
                Select Case CInt(Tipo)
                    Case 4
                        Tabella = "Anagrafica_Strutture"
                        CampoCodice = "Codice_Struttura"
                    Case 5
                        Tabella = "Anagrafica_Corsi"
                        CampoCodice = "Codice_Corso"
                    Case 6
                        Tabella = "Anagrafica_Servizi"
                        CampoCodice = "Codice_Servizio"
                End Select

                ' IDPren here is a Booking_Clienti id, checked against Cliente. IDPrenSL keeps the
                ' id of the Gestione_Prenotazioni row it points to, which several clients' rows
                ' can share.
                sSQL = "SELECT TOP 1 Gestione_Prenotazioni.ID, Gestione_Prenotazioni.Data_Prenotazione, Gestione_Prenotazioni.DaOre, Gestione_Prenotazioni.AOre, Gestione_Prenotazioni.Codice2, " &
                    " Booking_Clienti.Codice_Abbonamento, Booking_Clienti.Codice_Iscrizione, Booking_Clienti.ID_Iscrizione, Booking_Clienti.ID_Pacchetto, Booking_Clienti.ID_Aggiunta, Booking_Clienti.Ingresso_Scalato, Booking_Clienti.Punti_Uti " & _
                    " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione " & _
                    " WHERE Booking_Clienti.ID=" & CLng(IDPren) & _
                    " AND Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente)
                myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                If myReaderCorsi.HasRows() Then
                    Do While myReaderCorsi.Read()
                        IDPrenSL = myReaderCorsi!ID
                        Codice = myReaderCorsi!Codice2
                        DataPren = myReaderCorsi!Data_Prenotazione
                        OraDaPrenota = myReaderCorsi!DaOre
                        OraAPrenota = myReaderCorsi!AOre
                        Ingresso_Scalato = myReaderCorsi!Ingresso_Scalato
                        Punti_Uti = myReaderCorsi!Punti_Uti

                        ' Appointments have no waiting list, so Enroll is forced nonzero. The
                        ' session refund and the cart regularisation can then apply as for a
                        ' confirmed booking.
                        Enroll = -1
                        CdScheda = myReaderCorsi!Codice_Abbonamento
                        CodiceApp = myReaderCorsi!Codice_Iscrizione
                        IDIscrizione = myReaderCorsi!ID_Iscrizione
                        IDPacchetto = myReaderCorsi!ID_Pacchetto
                        IDAggiunte = myReaderCorsi!ID_Aggiunta
                        Exit Do
                    Loop
                End If
                myReaderCorsi.Close()

                ' Reads the cancellation rules from the master row matched by the appointment's
                ' Codice2 code. No capacity, list flags or SMS flag are read in this branch.
                sSQL = "SELECT TOP 1 " & Tabella & ".Descrizione, " & Tabella & ".Limite_Disdetta_Web, " & Tabella & ".UM_Disdetta_Web, " & Tabella & ".Invio_Email_Cliente, " & Tabella & ".Invio_Email_Centro, " & Tabella & ".Fascia_Web, " & Tabella & ".OraInizio_Can_Web, " & Tabella & ".OraFine_Can_Web, " & Tabella & ".Tolleranza, " & Tabella & ".Invio_Email_Disd " & _
                    " FROM " & Tabella & _
                    " WHERE " & CampoCodice & "=" & CChrQ(Codice)
                myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                If myReaderCorsi.HasRows() Then
                    Do While myReaderCorsi.Read()
                        DescrizionePren = myReaderCorsi!Descrizione
                        LimiteDisdetta = myReaderCorsi!Limite_Disdetta_Web
                        UM = myReaderCorsi!UM_Disdetta_Web
                        FasciaWeb = myReaderCorsi!Fascia_Web
                        OraInizioCan = myReaderCorsi!OraInizio_Can_Web
                        OraFineCan = myReaderCorsi!OraFine_Can_Web
                        ' Forced nonzero, so the staff lookup through the agenda tables always
                        ' runs for appointments.
                        VisAddetto = -1
                        InvioPushPersonale = 0
                        If myReaderCorsi!Invio_Email_Disd = 0 Then
                            FlagEmail = 2
                        Else
                            FlagEmail = 3
                        End If
                        MinDiffDateUtili = myReaderCorsi!Tolleranza
                        If MinDiffDateUtili = 0 Then
                            MinDiffDateUtili = AnticipoPren
                        End If
                        Exit Do
                    Loop
                End If
                myReaderCorsi.Close()

                ' Extras here are keyed on Singola with the appointment's id and carry no Fatto
                ' filter, so RegolarizzaPren takes the Fatto of the first matching row.
                sSQL = "SELECT TOP 1 Gestione_Aggiunte.Fatto " & _
                    " FROM Gestione_Aggiunte " & _
                    " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & _
                    " AND Gestione_Aggiunte.Singola=" & Num_SqlQ(IDPrenSL)
                myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)

                If myReaderCorsi.HasRows() Then
                    Do While myReaderCorsi.Read()
                        RegolarizzaPren = myReaderCorsi!Fatto
                        Exit Do
                    Loop
                End If
                myReaderCorsi.Close()

                ' Same sale and payment guard as in the timetable branch, here reached through the
                ' appointment's id.
                If RegolarizzaPren <> 0 Then
                    sSQL = "SELECT TOP 1 Gestione_Aggiunte.ID, Gestione_Aggiunte.Tipologia, Gestione_Aggiunte.Codice_Struttura, Gestione_Aggiunte.Automatico, Gestione_Vendite.Cd_Transazione " & _
                        " FROM Gestione_Vendite INNER JOIN Gestione_Aggiunte ON Gestione_Vendite.Codice_Cliente=Gestione_Aggiunte.Codice_Cliente AND Gestione_Vendite.Codice=Gestione_Aggiunte.ID " & _
                        " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & _
                        " AND Gestione_Aggiunte.Singola=" & Num_SqlQ(IDPrenSL) & _
                        " AND Gestione_Vendite.Tipologia In (2,3)"
                    myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                    If myReaderCorsi.HasRows() Then
                        Do While myReaderCorsi.Read()
                            IDVendite = myReaderCorsi!ID
                            Action = myReaderCorsi!Automatico
                            CodTransazione = myReaderCorsi!Cd_Transazione
                            sSQL = "SELECT TOP 1 ID " & _
                                " FROM Gestione_Pagamenti " & _
                                " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                " AND Cd_Transazione=" & Num_SqlQ(CodTransazione)
                            myReaderIscr = GetReaderFromSQL(sSQL, Nothing, 30)
                            If myReaderIscr.HasRows() Then
                                Do While myReaderIscr.Read()
                                    MsgErrore = "Attenzione! La cancellazione della prenotazione selezionata non è consentita " &
                                        "in quanto sono stati generati dei pagamenti. Per procedere occorre rivolgersi prima alla reception per annullare la transazione di vendita associata. " &
                                        "Operazione annullata!"
                                    Errore = 0
                                    Exit Do
                                Loop
                            End If
                            myReaderIscr.Close()
                            Exit Do
                        Loop
                    End If
                    myReaderCorsi.Close()
                End If

                ' Same deadline rule as the timetable branch, applied to the appointment's own
                ' date and start time.
                If Errore <> 0 AndAlso LimiteDisdetta > 0 Then
                    DataOraPren = CDate(Format(CDate(DataPren), "dd/MM/yyyy") & " " & Format(CDate(OraDaPrenota), "HH:mm"))
                    MinutiMancanti = DateDiff("n", Now(), DataOraPren) - 1
                    If UM = 1 Then
                        MinutiMancanti = Int(MinutiMancanti / 60)
                    Else
                        MinutiMancanti = MinutiMancanti
                    End If
                    If MinutiMancanti < 0 Or MinutiMancanti < LimiteDisdetta Then
                        MsgErrore = "Attenzione! La cancellazione della prenotazione selezionata non è più " & _
                            "consentita! Operazione annullata."
                        Errore = 0
                    End If
                End If

                ' Same time-of-day window as the timetable branch, using the master row's bounds.
                If Errore <> 0 AndAlso FasciaWeb <> 0 Then
                    If Not Nullo_Vuoto(OraInizioCan) Then
                        If CDate(Format(Now(), "HH:mm")) < CDate(Format(CDate(OraInizioCan), "HH:mm")) Then
                            MsgErrore = "Attenzione! La cancellazione della prenotazione selezionata non " & _
                                "è consentita prima delle ore: " & Format(OraInizioCan, "HH:mm") & ". Operazione annullata."
                            Errore = 0
                        End If
                    End If
                    If Not Nullo_Vuoto(OraFineCan) Then
                        If CDate(Format(Now(), "HH:mm")) > CDate(Format(CDate(OraFineCan), "HH:mm")) Then
                            MsgErrore = "Attenzione! La cancellazione della prenotazione selezionata non " & _
                                "è consentita dopo le ore: " & Format(CDate(OraFineCan), "HH:mm") & ". Operazione annullata."
                            Errore = 0
                        End If
                    End If
                End If

                ' Same attendance window as the timetable branch, matched on the appointment's
                ' Codice2 code.
                If Errore <> 0 Then
                    OraTolleranza = DateAdd("n", -MinDiffDateUtili, OraDaPrenota)
                    sSQL = "SELECT TOP 1 Presenze_Strutture.ID " & _
                        " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente " & _
                        " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente) & _
                        " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Codice) & _
                        " AND Presenze.Data_Presenza=" & Data_SqlQ(DataPren) & _
                        " AND Presenze_Strutture.Ora_Presenza>=" & Ora_SqlQ(OraTolleranza) & _
                        " AND Presenze_Strutture.Ora_Presenza<" & Ora_SqlQ(OraAPrenota)
                    myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                    If myReaderCorsi.HasRows() Then
                        Do While myReaderCorsi.Read()
                            MsgErrore = "Attenzione! La cancellazione della prenotazione selezionata non " & _
                                "è consentita perchè risulta una presenza registrata. Operazione annullata."
                            Errore = 0
                            Exit Do
                        Loop
                    End If
                    myReaderCorsi.Close()
                End If


                ' The data changes start here and run only when every guard passed. The refund
                ' part is the same as in the timetable branch.
                If Errore <> 0 Then
                    If CodTransazione > 0 Then
                        MsgMoneyCard = vbNullString
                        sSQL = "SELECT ID_TipoMC, SUM(Importo) AS TotMC " & _
                            " FROM PN_Movimenti " & _
                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                            " AND Tipologia In (13) AND Codice2N=" & Num_SqlQ(IDVendite) & _
                            " AND Cd_Transazione=" & Num_SqlQ(CodTransazione) & _
                            " GROUP BY ID_TipoMC"
                        myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                        If myReaderCorsi.HasRows() Then
                            Do While myReaderCorsi.Read()
                                Select Case myReaderCorsi!ID_TipoMC
                                    Case Is > 0
                                        DescrizioneMC = DLookUpQ("Descrizi", "Tabella_MoneyCard", "ID_TipoMC=" & Num_SqlQ(myReaderCorsi!ID_TipoMC))
                                        MsgMoneyCard = MsgMoneyCard & "Totale importo rimborsato su " & DescrizioneMC & " : € " & Format(myReaderCorsi!TotMC, "###0.00") & vbNewLine
                                    Case 0
                                        MsgMoneyCard = MsgMoneyCard & "Totale importo rimborsato su MONEY CARD : € " & Format(myReaderCorsi!TotMC, "###0.00") & vbNewLine
                                End Select
                            Loop
                        End If
                        myReaderCorsi.Close()

                        sSQL = "SELECT ID, Codice_Struttura, CodiceN, Codice2N, Importo, Tipologia, 0 " & _
                            " FROM PN_Movimenti " & _
                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                            " AND Tipologia In (13) AND Codice2N=" & Num_SqlQ(IDVendite) & _
                            " AND Cd_Transazione=" & Num_SqlQ(CodTransazione)
                        myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                        If myReaderCorsi.HasRows() Then
                            Do While myReaderCorsi.Read()
                                CodPren = myReaderCorsi!ID
                                CodStr = myReaderCorsi!Codice_Struttura
                                CodiceN = myReaderCorsi!CodiceN
                                Codice2N = myReaderCorsi!Codice2N
                                Importo = myReaderCorsi!Importo
                                Tipologia = myReaderCorsi!Tipologia
                                FlagNoPush = 0
                                Ritorno = Annulla_Utilizzo_MoneyCard(CodPren, CodStr, CodiceN, Codice2N, Importo, Tipologia, FlagNoPush)
                            Loop
                        End If
                        myReaderCorsi.Close()

                        sSQL = "DELETE FROM Gestione_Vendite " & _
                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                            " AND Cd_Transazione=" & Num_SqlQ(CodTransazione) & _
                            " AND Tipologia In (2,3) AND Codice=" & Num_SqlQ(IDVendite)
                        RunCommandFromSQL(sSQL, Nothing, 30)
                    End If

                    HPren = Format(CDate(OraDaPrenota), "HH:mm") & "-" & Format(CDate(OraAPrenota), "HH:mm")

                    ' Same regularisation conditions as the timetable branch. Enroll is always
                    ' nonzero here, so it depends on the switch, RegolarizzaPren and the date.
                    If RegPrenAut <> 0 AndAlso (Enroll <> 0 And RegolarizzaPren <> 0) AndAlso CDate(DataPren) >= CDate(Oggi) Then
                        Ritorno = Regolarizza_Pren_Carrello(Cliente, Codice, CdScheda, CodiceApp, IDIscrizione, IDPacchetto, IDAggiunte)
                    End If

                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<CORSO><![CDATA[" & StringaZeroSeNullo(DescrizionePren) & "]]></CORSO>"
                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<DATA><![CDATA[" & StringaZeroSeNullo(DataPren) & "]]></DATA>"
                    ' Appointments have no timetable id, so CODLEZIONE is always 0.
                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<CODLEZIONE>0</CODLEZIONE>"
                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<ORARIO><![CDATA[" & StringaZeroSeNullo(HPren) & "]]></ORARIO>"

                    ' Staff are looked up in the instructor, doctor, physiotherapist and
                    ' beautician agendas in that order. Each later query runs only while
                    ' CodicePersonale is still empty, so the first agenda with a match wins.
                    If VisAddetto = 0 Then
                        CodicePersonale = vbNullString
                    Else
                        sSQL = "SELECT TOP 1 Codice_Istruttore AS Codice " &
                            " FROM Agenda_Istruttore " &
                            " WHERE Data_Appuntamento=" & Data_SqlQ(DataPren) &
                            " AND Codice2=" & CChrQ(Codice) &
                            " AND ID_PivotPrenotazione=" & IDPrenSL
                        myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                        If myReaderCorsi.HasRows() Then
                            Do While myReaderCorsi.Read()
                                CodicePersonale = myReaderCorsi!Codice
                                Exit Do
                            Loop
                        End If
                        myReaderCorsi.Close()

                        If Nullo_Vuoto(CodicePersonale) Then
                            sSQL = "SELECT TOP 1 Codice_Medico AS Codice " &
                                " FROM Agenda_Medico " &
                                " WHERE Data_Appuntamento=" & Data_SqlQ(DataPren) &
                                " AND Codice2=" & CChrQ(Codice) &
                                " AND ID_PivotPrenotazione=" & IDPrenSL
                            myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                            If myReaderCorsi.HasRows() Then
                                Do While myReaderCorsi.Read()
                                    CodicePersonale = myReaderCorsi!Codice
                                    Exit Do
                                Loop
                            End If
                            myReaderCorsi.Close()
                        End If

                        If Nullo_Vuoto(CodicePersonale) Then
                            sSQL = "SELECT TOP 1 Codice_Fisioterapista AS Codice " &
                                " FROM Agenda_Fisioterapista " &
                                " WHERE Data_Appuntamento=" & Data_SqlQ(DataPren) &
                                " AND Codice2=" & CChrQ(Codice) &
                                " AND ID_PivotPrenotazione=" & IDPrenSL
                            myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                            If myReaderCorsi.HasRows() Then
                                Do While myReaderCorsi.Read()
                                    CodicePersonale = myReaderCorsi!Codice
                                    Exit Do
                                Loop
                            End If
                            myReaderCorsi.Close()
                        End If

                        If Nullo_Vuoto(CodicePersonale) Then
                            sSQL = "SELECT TOP 1 Codice_Estetista AS Codice " &
                                " FROM Agenda_Estetista " &
                                " WHERE Data_Appuntamento=" & Data_SqlQ(DataPren) &
                                " AND Codice2=" & CChrQ(Codice) &
                                " AND ID_PivotPrenotazione=" & IDPrenSL
                            myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                            If myReaderCorsi.HasRows() Then
                                Do While myReaderCorsi.Read()
                                    CodicePersonale = myReaderCorsi!Codice
                                    Exit Do
                                Loop
                            End If
                            myReaderCorsi.Close()
                        End If
                    End If

                    ' The two-letter prefix chooses the registry as in the timetable branch. Here
                    ' the key column goes into CampoCodPers.
                    If Not Nullo_Vuoto(CodicePersonale) Then
                        Prefisso = Left(CodicePersonale, 2)
                        Select Case Prefisso
                            Case "IS"
                                TabellaAnagrafica = "Anagrafica_Istruttori"
                                CampoCodPers = "Codice_Istruttore"
                            Case "ME"
                                TabellaAnagrafica = "Anagrafica_Medici"
                                CampoCodPers = "Codice_Medico"
                            Case "FI"
                                TabellaAnagrafica = "Anagrafica_Fisioterapisti"
                                CampoCodPers = "Codice_Fisioterapista"
                            Case "ET"
                                TabellaAnagrafica = "Anagrafica_Estetisti"
                                CampoCodPers = "Codice_Estetista"
                        End Select
                        sSQL = "SELECT TOP 1 " & TabellaAnagrafica & ".Nome " &
                            " FROM " & TabellaAnagrafica & " WHERE " & TabellaAnagrafica & "." & CampoCodPers & "=" & CChrQ(CodicePersonale)
                        myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                        If myReaderCorsi.HasRows() Then
                            Do While myReaderCorsi.Read()
                                Report_Ordini_Cliente = Report_Ordini_Cliente & "<ISTRUTTORE><![CDATA[" & StringaZeroSeNullo(myReaderCorsi!Nome) & "]]></ISTRUTTORE>"
                                Exit Do
                            Loop
                        End If
                        myReaderCorsi.Close()
                    Else
                        Report_Ordini_Cliente = Report_Ordini_Cliente & "<ISTRUTTORE></ISTRUTTORE>"
                    End If

                    ' The room comes from Agenda_Struttura as a numeric Cd_SubStruttura, which is
                    ' why it is passed through Num_SqlQ and not CChrQ.
                    sSQL = "SELECT TOP 1 Cd_SubStruttura AS Codice " &
                        " FROM Agenda_Struttura " &
                        " WHERE Data_Prenotazione=" & Data_SqlQ(DataPren) &
                        " AND Codice2=" & CChrQ(Codice) &
                        " AND ID_PivotPrenotazione=" & IDPrenSL
                    myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                    If myReaderCorsi.HasRows() Then
                        Do While myReaderCorsi.Read()
                            CodiceSel = myReaderCorsi!Codice
                            Exit Do
                        Loop
                    End If
                    myReaderCorsi.Close()

                    If Not Nullo_Vuoto(CodiceSel) Then
                        sSQL = "SELECT TOP 1 Descrizione " & _
                            " FROM Anagrafica_SubStrutture " & _
                            " WHERE Cd_SubStruttura=" & Num_SqlQ(CodiceSel)
                        myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                        If myReaderCorsi.HasRows() Then
                            Do While myReaderCorsi.Read()
                                Report_Ordini_Cliente = Report_Ordini_Cliente & "<SALA><![CDATA[" & StringaZeroSeNullo(myReaderCorsi!Descrizione) & "]]></SALA>"
                                Exit Do
                            Loop
                        Else
                            Report_Ordini_Cliente = Report_Ordini_Cliente & "<SALA></SALA>"
                        End If
                        myReaderCorsi.Close()
                    Else
                        Report_Ordini_Cliente = Report_Ordini_Cliente & "<SALA></SALA>"
                    End If

                    ' The machine lookup and the MAC tag exist only in this branch. An empty MAC
                    ' tag is written when no machine or no description is found.
                    sSQL = "SELECT TOP 1 Codice_Macchinario AS Codice " & _
                        " FROM Agenda_Macchinario " & _
                        " WHERE Data_Prenotazione=" & Data_SqlQ(DataPren) & _
                        " AND Codice2=" & CChrQ(Codice) & _
                        " AND ID_PivotPrenotazione=" & IDPrenSL
                    myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                    If myReaderCorsi.HasRows() Then
                        Do While myReaderCorsi.Read()
                            CodMacchinario = myReaderCorsi!Codice
                            Exit Do
                        Loop
                    End If
                    myReaderCorsi.Close()

                    If Not Nullo_Vuoto(CodMacchinario) Then
                        sSQL = "SELECT TOP 1 Descrizione " & _
                            " FROM Anagrafica_Macchinari " & _
                            " WHERE Codice_Macchinario=" & CChrQ(CodMacchinario)
                        myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                        If myReaderCorsi.HasRows() Then
                            Do While myReaderCorsi.Read()
                                Report_Ordini_Cliente = Report_Ordini_Cliente & "<MAC><![CDATA[" & StringaZeroSeNullo(myReaderCorsi!Descrizione) & "]]></MAC>"
                                Exit Do
                            Loop
                        Else
                            Report_Ordini_Cliente = Report_Ordini_Cliente & "<MAC></MAC>"
                        End If
                        myReaderCorsi.Close()
                    Else
                        Report_Ordini_Cliente = Report_Ordini_Cliente & "<MAC></MAC>"
                    End If

                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<MSGMONEYC><![CDATA[" & StringaZeroSeNullo(MsgMoneyCard) & "]]></MSGMONEYC>"

                    ' When this client's row is the only Booking_Clienti row on the appointment,
                    ' the whole Gestione_Prenotazioni row is deleted. Otherwise only this client's
                    ' Booking_Clienti row goes. This runs after all report details have been read.
                    If DCountQ("*", "Booking_Clienti", "ID_PivotPrenotazione=" & IDPrenSL, 0) = 1 Then
                        Call RunCommandFromSQL("DELETE FROM Gestione_Prenotazioni " &
                            " WHERE ID=" & IDPrenSL &
                            " AND Codice2=" & CChrQ(Codice), Nothing, 30)
                    Else
                        Call RunCommandFromSQL("DELETE FROM Booking_Clienti " &
                            " WHERE ID=" & CLng(IDPren) &
                            " AND Codice_Cliente=" & CChrQ(Cliente), Nothing, 30)
                    End If

                    DescrizioneLog = DescrizionePren & " del " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle " & Format(CDate(OraDaPrenota), "HH:mm")

                    If InvioPush Then
                        If InvioPushPersonale <> 0 Then
                            MsgPush = "Attenzione! Cancellazione prenotazione " & DescrizionePren & " del " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle " & Format(CDate(OraDaPrenota), "HH:mm") & " (" & NomeCliente & ")"
                            ' The staff push for an appointment passes 0 for the slot and the
                            ' appointment id, the reverse of the timetable branch.
                            Ritorno = Invia_Push_Personale(Codice, DataPren, 0, IDPrenSL, MsgPush)
                        End If
                    End If

                    Call RunCommandFromSQL("INSERT INTO Log_Operatore " &
                                "(Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " &
                                "VALUES (" &
                                "'WEB', " &
                                "'SERVER WEB', " &
                                CChrQ(Cliente) & ", " &
                                CChrQ(NomeCliente) & ", " &
                                "10, " &
                                CChrQ(DescrizioneLog) & ", " &
                                Data_SqlQ(Oggi) & ", " &
                                Ora_SqlQ(OraAdesso) &
                                ")", Nothing, 30)

                    ' Appointments never promote anyone, so the list tags are always returned with
                    ' LISTA 0.
                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<LISTA>0</LISTA>"
                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<CODLISTA></CODLISTA>"
                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<CLIENTELISTA></CLIENTELISTA>"
                    Report_Ordini_Cliente = Report_Ordini_Cliente & "<EMAILLISTA></EMAILLISTA>"
                End If
            End If

            ' Credit restoration after a completed cancellation in either branch. When it fails it
            ' only sets Errore to 0 and a message, and by then the booking is already deleted.
            ' Points go back when Punti_Uti is positive. Otherwise a used session is returned when
            ' the booking was confirmed and had a session deducted.
            If Errore <> 0 Then
                If Punti_Uti > 0 Then
                    ' Looks for a non-expired subscription with points. If none is found,
                    ' CodiceApp keeps the code stored on the booking, so the fallback below runs
                    ' only when that code was empty too.
                    sSQL = "SELECT Codice_Iscrizione " & _
                     " FROM Gestione_Iscrizioni " & _
                     " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                     " AND Scaduta=0 AND Punti>0"
                    myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                    If myReaderCorsi.HasRows() Then
                        Do While myReaderCorsi.Read()
                            CodiceApp = myReaderCorsi!Codice_Iscrizione
                            Exit Do
                        Loop
                    End If
                    myReaderCorsi.Close()

                    If Nullo_Vuoto(CodiceApp) Then
                        ' Fallback: the newest expired subscription with points whose end date is
                        ' missing or not before the booking date. If none exists, the points
                        ' cannot be restored and Errore becomes 0.
                        sSQL = "SELECT TOP 1 Codice_Iscrizione " & _
                            " FROM Gestione_Iscrizioni " & _
                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                            " AND Scaduta<>0 AND Punti>0 AND (Data_Fine Is Null OR Data_Fine>=" & Data_SqlQ(DataPren) & ") " & _
                            " ORDER BY Data_Inizio DESC, Cd_Iscrizione DESC"
                        myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                        If myReaderCorsi.HasRows() Then
                            Do While myReaderCorsi.Read()
                                CodiceApp = myReaderCorsi!Codice_Iscrizione
                                Exit Do
                            Loop
                        Else
                            Errore = 0
                        End If
                        myReaderCorsi.Close()

                        If Errore <> 0 Then
                            ' Reactivates the chosen subscription, both its header and its
                            ' structure rows, so the returned points can be used again.
                            sSQL = "UPDATE Gestione_Iscrizioni " & _
                                " SET Scaduta=0, Data_Scadenza=Null " & _
                                " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                " AND Codice_Iscrizione=" & CChrQ(CodiceApp)
                            Call RunCommandFromSQL(sSQL, Nothing, 30)

                            sSQL = "UPDATE Iscrizioni_Strutture " & _
                                " SET Scaduta=0, Data_Scadenza=Null " & _
                                " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                " AND Codice_Iscrizione=" & CChrQ(CodiceApp)
                            Call RunCommandFromSQL(sSQL, Nothing, 30)
                        Else
                            MsgErrore = "Attenzione! Non è stato possibile recuperare i punti utilizzati dalla prenotazione cancellata."
                        End If
                    End If

                    If Errore <> 0 Then
                        ' Adds the used points back. For example, a subscription with 4 points and
                        ' a booking that used 2 ends with 6.
                        sSQL = "UPDATE Gestione_Iscrizioni " &
                            " SET Punti=Punti+" & Punti_Uti &
                            " WHERE Codice_Cliente=" & CChrQ(Cliente) &
                            " AND Codice_Iscrizione=" & CChrQ(CodiceApp)
                        Call RunCommandFromSQL(sSQL, Nothing, 30)

                        DescrizioneLog = "Riaccredito per cancellazione prenotazione " & DescrizionePren & " del " & Format(CDate(DataPren), "dd/MM/yyyy") & " alle " & Format(CDate(OraDaPrenota), "HH:mm")
                        ' Points log entry with Op 1005, recording the returned amount, the
                        ' activity code and the credited subscription.
                        Call RunCommandFromSQL("INSERT INTO Log_Punti_Clienti " &
                            "(Op, Codice_Cliente, Dati_Cliente, Data_Log, Ora_Log, Punti, Descrizi, Codice_Struttura, Codice_Operatore, Dati_Operatore, Codice_Iscrizione, ID_Pacchetto) " &
                            " VALUES (" &
                            "1005, " &
                            CChrQ(Cliente) & ", " &
                            CChrQ(NomeCliente) & ", " &
                            Data_SqlQ(Oggi) & ", " &
                            Ora_SqlQ(OraAdesso) & ", " &
                            Punti_Uti & ", " &
                            CChrQ(DescrizioneLog) & ", " &
                            CChrQ(Codice) & ", " &
                            "'WEB', " &
                            "'SERVER WEB', " &
                            CChrQ(CodiceApp) & ", 0)", Nothing, 30)
                    End If
                ElseIf Enroll <> 0 And Ingresso_Scalato <> 0 Then

                    ' Finds the Prog_Riga of the subscription line the session came from. If that
                    ' line is missing, Errore becomes 0 and the session cannot be returned.
                    If IDIscrizione > 0 Then
                        sSQL = "SELECT TOP 1 Prog_Riga " & _
                            " FROM Iscrizioni_Strutture " & _
                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                            " AND ID=" & IDIscrizione
                        myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                        If myReaderCorsi.HasRows() Then
                            Do While myReaderCorsi.Read()
                                RifProgRiga = myReaderCorsi!Prog_Riga
                                Exit Do
                            Loop
                        Else
                            Errore = 0
                        End If
                        myReaderCorsi.Close()

                        If Errore <> 0 Then
                            ' The decrement is keyed by subscription code and Prog_Riga, not by
                            ' the ID used in the lookup.
                            sSQL = "UPDATE Iscrizioni_Strutture " & _
                                " SET SeduteFatte=SeduteFatte-1 " & _
                                " WHERE Codice_Iscrizione=" & CChrQ(CodiceApp) & _
                                " AND Codice_Cliente=" & CChrQ(Cliente) & _
                                " AND Prog_Riga=" & RifProgRiga
                            Call RunCommandFromSQL(sSQL, Nothing, 30)

                            ' Reactivates the line only if sessions remain and the end date allows
                            ' it. Example: Sedute 10 with SeduteFatte going from 10 to 9 leaves 1,
                            ' so the line is reactivated when Data_Fine is empty or not before
                            ' today.
                            sSQL = "UPDATE Iscrizioni_Strutture " &
                                " SET Scaduta=0, Data_Scadenza=Null " &
                                " WHERE Codice_Iscrizione=" & CChrQ(CodiceApp) &
                                " AND Codice_Cliente=" & CChrQ(Cliente) &
                                " AND Prog_Riga=" & RifProgRiga &
                                " AND Sedute>0 AND (Sedute-SeduteFatte)>0 AND Scaduta<>0 AND (Data_Fine Is Null OR Data_Fine>=" & Data_SqlQ(Oggi) & ")"
                            Call RunCommandFromSQL(sSQL, Nothing, 30)
                        Else
                            MsgErrore = "Attenzione! Non è stato possibile recuperare la seduta utilizzata dalla prenotazione nell'abbonamento associato."
                        End If
                    End If

                    ' Same session return for an extra, matched by client and Prog_Riga. If Errore
                    ' is already 0 from the subscription step, the lookup still runs but the
                    ' update is skipped, and this message replaces the previous one.
                    If IDAggiunte > 0 Then
                        sSQL = "SELECT TOP 1 Prog_Riga " & _
                            " FROM Gestione_Aggiunte " & _
                            " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                            " AND ID=" & IDAggiunte
                        myReaderCorsi = GetReaderFromSQL(sSQL, Nothing, 30)
                        If myReaderCorsi.HasRows() Then
                            Do While myReaderCorsi.Read()
                                RifProgRiga = myReaderCorsi!Prog_Riga
                                Exit Do
                            Loop
                        Else
                            Errore = 0
                        End If
                        myReaderCorsi.Close()

                        If Errore <> 0 Then
                            sSQL = "UPDATE Gestione_Aggiunte " & _
                                " SET SeduteFatte=SeduteFatte-1 " & _
                                " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                " AND Prog_Riga=" & RifProgRiga
                            Call RunCommandFromSQL(sSQL, Nothing, 30)

                            sSQL = "UPDATE Gestione_Aggiunte " &
                                " SET Scaduta=0, Data_Scadenza=Null " &
                                " WHERE Codice_Cliente=" & CChrQ(Cliente) &
                                " AND Prog_Riga=" & RifProgRiga &
                                " AND Sedute>0 AND (Sedute-SeduteFatte)>0 AND Scaduta<>0 AND (Data_Fine Is Null OR Data_Fine>=" & Data_SqlQ(Oggi) & ")"
                            Call RunCommandFromSQL(sSQL, Nothing, 30)
                        Else
                            MsgErrore = "Attenzione! Non è stato possibile recuperare la seduta utilizzata dalla prenotazione nell'integrazione associata."
                        End If
                    End If
                End If
            End If

            ' These three tags are written only when no exception occurred, since an exception
            ' jumps from inside the Try straight to Catch. The client email is read with ParamSQL
            ' and a @p0 parameter.
            Report_Ordini_Cliente = Report_Ordini_Cliente & "<EMAILCLIENTE><![CDATA[" & StringaZeroSeNullo(ParamSQL(1, "SELECT EMail FROM Anagrafica_Clienti WHERE Codice_Cliente=@p0", Cliente)) & "]]></EMAILCLIENTE>"
            Report_Ordini_Cliente = Report_Ordini_Cliente & "<EMAILCENTRO><![CDATA[" & StringaZeroSeNullo(EmailCentro) & "]]></EMAILCENTRO>"
            Report_Ordini_Cliente = Report_Ordini_Cliente & "<FLAGEMAIL>" & BW_CStr(FlagEmail) & "</FLAGEMAIL>"
        Catch ex As Exception
            ' Any exception becomes ESITO 0. The message is returned in ERRMSG and written to the
            ' log together with the function name.
            Errore = 0
            MsgErrore = ex.Message.ToString
            strMsg = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(strMsg)
        Finally
            ' Runs on every path, so the caller always gets ESITO, ERRMSG and the closing tag,
            ' whether the call succeeded, was refused or failed.
            Report_Ordini_Cliente = Report_Ordini_Cliente & "<ESITO>" & BW_CStr(Errore) & "</ESITO>"
            Report_Ordini_Cliente = Report_Ordini_Cliente & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Report_Ordini_Cliente = Report_Ordini_Cliente & "</CANCELLAZIONE>"
            Cancella_Prenotazione = Report_Ordini_Cliente

            myReaderCorsi = Nothing
            myReaderIscr = Nothing

            ' Closes the shared connection whatever happened, so the next call reopens it through
            ' the check at the top.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try
    End Function

End Class
