Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports MimeKit
Imports MailKit
Imports MailKit.Net.Smtp
Imports System.Security.Cryptography
Imports System.ServiceModel.Channels
Imports System.Web
Imports System.Web.UI

Partial Public Class clsWebClass

    ''' <summary>
    ''' Builds the XML list of customers booked or enrolled on one activity slot for the date
    ''' Datarif. TipoAttivita selects the source: "1" for courses, "2" for services, and "3", "4"
    ''' and "5" for booking slots. For courses, APren "-1" reads bookings and "0" reads enrolments
    ''' and recovery lessons.
    ''' </summary>
    Public Function Clienti_Attivita_Presenze(ByRef Addetto As String, ByRef Datarif As String, ByRef Attivita As String, ByRef TipoAttivita As String, ByRef IDOrario As String, ByRef DaOre As String, ByRef AOre As String, ByRef APren As String) As String
        ' NomeFunz appears only in the log entry written by the Catch, so every logged failure of
        ' this method carries its name next to the error number and message.
        Dim NomeFunz As String = "Clienti_Attivita_Presenze"
        ' strXMLRitorno is built by plain string concatenation. It starts from the CLIENTI opening
        ' tag, and each branch then appends zero or more CLIENTE elements and, in most branches,
        ' one ATTESA element. The Finally closes it with ESITO, ERRMSG and the closing tag.
        Dim strXMLRitorno As String
        Dim Conta As Integer
        ' Agibile is 1 when both ServicePay keys are present. Every branch stages sales and may
        ' call Gestione_ServicePay_New only while it is 1.
        Dim Agibile As Integer
        ' Database values go into Object locals. Tests below such as Pass = 0, OscuraDati <> 0,
        ' Tolleranza = 0 or Presenze_Web <> 0 are therefore resolved at run time by Visual Basic
        ' late binding, not against a fixed declared type.
        Dim CodCliente As Object
        ' CodCliFittizio holds Codice_Cliente_Fittizio from the settings row. It is read only by
        ' the placeholder CLIENTE that a course call with APren "1" returns.
        Dim CodCliFittizio As Object
        Dim Operat As Object
        Dim APrePag As Object
        Dim NumRec As Object
        Dim Soggetto As Object
        Dim Giorno As Object
        Dim ApriPrenotati As Object
        Dim CRec As Object
        Dim AccTolleranza As Object
        Dim Tolleranza As Object
        Dim TolleranzaVal As Object
        ' QSconto receives AnticipoPren from the settings. It is used only as the fallback
        ' tolerance, in minutes, when the activity's own Tolleranza is 0.
        Dim QSconto As Object
        Dim Gratuito As Object
        Dim Cognome As Object
        Dim Nome As Object
        Dim EMail As Object
        Dim ChiaveApp As Object
        Dim DataOrario As Object
        Dim FasciaEta As Object
        Dim LivNatatorio As Object
        Dim Attivo As Object
        Dim Eta As Object
        Dim MM As Object
        Dim SQL1 As String
        ' SqlCli reads, in turn, the settings, the activity's settings row, the customer list and,
        ' in some branches, the waiting-list probe. Each of these readers is closed before SqlCli
        ' is assigned the next one.
        Dim SqlCli As SqlDataReader
        ' SqlCli2 serves the per-customer lookups: open add-ons, staged sales, enrolment or add-on
        ' codes, and attendances. It is opened and closed inside the loop while SqlCli is still
        ' positioned on the current customer row.
        Dim SqlCli2 As SqlDataReader
        Dim CodCorso As Object
        Dim ListaPrenotati As Object
        ' OscuraDati comes from OscuraDati_Web. When it is nonzero, every customer gets an empty
        ' tax code and age text, and PAGATO is moved from 0/1 into the 2/3 range.
        Dim OscuraDati As Object
        Dim Parametri As String
        ' Presenze_Web and Presenze_Web_Periodo come from the activity's own settings row, not
        ' from the customer. They therefore give the same REGPRE and CANCPRE rules to every
        ' customer listed by one call.
        Dim Presenze_Web As Object
        Dim Presenze_Web_Periodo As Object
        Dim DaInseriresuSendy As Object
        Dim Listasuff As Integer
        Dim ListasuffDef As Integer
        Dim PreselezionaSuSendy As Object
        Dim ID_Cliente As Long
        ' ID_Pacchetto is a Long and is filled from the booking row's ID_Pacchetto by an implicit
        ' conversion when assigned from the reader.
        Dim ID_Pacchetto As Long
        Dim NomeCampo As Object
        Dim YY As Object
        ' Pagato is rebuilt for each customer. It starts at 1, may drop to 0, and with masking on
        ' becomes 2 or 3 before it is written as PAGATO.
        Dim Pagato As Object
        Dim Pass As Object
        ' Recupero ends up 0, 1 or 2 for each customer and is written as RECUPERO. The value 1 can
        ' only come from the recovery half of the enrolment query, and 2 only from a code whose
        ' Pass is set.
        Dim Recupero As Object
        ' Tipologia is assigned only in the booking-slot branch: 2 for courses, 3 for services and
        ' 1 for structures. There it selects which Gestione_Aggiunte rows count as open add-ons
        ' for the slot.
        Dim Tipologia As Object
        Dim Codice_Fisc As Object
        Dim Dato As Object
        Dim APIKeyServicePay As Object
        Dim MerchantServicePay As Object
        Dim SecretKeyServicePay As Object
        ' IDOrarioSql is the text placed into every SQL filter on the slot id, so it has to be a
        ' bare integer literal. It is set once, before the Try, and never changes afterwards.
        Dim IDOrarioSql As String
        Dim IDOrarioNum As Long

        ' CodiceAbbonamento carries the subscription or package code. Its two-letter prefix
        ' chooses which table supplies Pass, and through Pass it decides whether RECUPERO becomes
        ' 2.
        Dim CodiceAbbonamento As String
        Dim CodiceIscrizione As String
        Dim Codice_Pacchetto As String
        Dim ID_Aggiunta As Long
        Dim ID_Aggiunta2 As Object
        Dim ID_Iscrizione As Long
        Dim ID_Corso As Object
        ' DaOraPresenze is the earliest entry time accepted in the attendance search: DaOre moved
        ' back by the tolerance in minutes. AOre is the exclusive upper bound.
        Dim DaOraPresenze As Object
        ' ID_Presenza holds the linked attendance id, with 0 meaning none. It decides the PRESENZA
        ' value and chooses between offering REGPRE or CANCPRE when web attendance is open.
        Dim ID_Presenza As Object
        Dim CliSenzaPrenotazione As Integer
        ' IsMaster is 1 only for a call about today's date. Only then can either REGPRE or CANCPRE
        ' be 1 for any customer.
        Dim IsMaster As Object
        ' OraAdesso and DataAdesso are kept as strings so they can go back through CDate and be
        ' compared with the caller's DaOre and Datarif strings the same way.
        Dim OraAdesso As String
        Dim DataAdesso As String
        ' SerialePrew receives Booking_Clienti.ID_PivotPrenotazione in the booking-slot loop. The
        ' value is not written into the reply.
        Dim SerialePrew As Object
        Dim CodiceListino2 As Object
        Dim CodiceScontoFisso2 As Object

        ' A fresh ID_Sessione tags every row this call stages in wTmp_VenditeIncas_SQL, so each
        ' call reads and deletes only its own rows. Parametri holds that filter with a leading
        ' space because it is appended right after "AND " or "WHERE ".
        ID_Sessione = Genera_Random()
        Parametri = " ID_Sessione=" & ID_Sessione
        ' Today is formatted and then read back by CDate, so the date comparison below ignores the
        ' time of day. OraAdesso keeps only hours and minutes, so seconds never decide whether a
        ' slot has started.
        DataAdesso = Format(Today, "dd/MM/yyyy")
        OraAdesso = Format(Now, "HH:mm")

        ' IDOrario is concatenated into SQL as a number. Anything that does not parse as a Long
        ' becomes "0", so such a call lists only rows whose slot id is 0.
        If Long.TryParse(IDOrario, IDOrarioNum) Then
            ' Long.TryParse with its default style accepts surrounding spaces and a leading sign.
            ' " 12 " becomes "12" and "-3" stays "-3", and CStr then gives the bare digits with no
            ' quotes around them.
            IDOrarioSql = CStr(IDOrarioNum)
        Else
            ' An empty string, a value such as "12a", or a number beyond the Long range all fail
            ' to parse and end up here as "0".
            IDOrarioSql = "0"
        End If

        ' The opening tag is written before the Try. Even a call that fails on the first statement
        ' inside the Try still returns one complete CLIENTI element, because the Finally adds the
        ' rest.
        strXMLRitorno = "<CLIENTI>"
        Try

            ' cnGlob is not a local of this method. It is opened here only when it is not already
            ' open, and the Finally closes it on the way out, even when it was already open on
            ' entry.
            If cnGlob.State <> ConnectionState.Open Then
                ' The connection string is assigned from strConnection only on the path that opens
                ' the connection.
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' IsMaster is 1 only when Datarif is today; on any other date REGPRE and CANCPRE are
            ' always 0. Both strings are read by CDate under the current culture, so Datarif must
            ' be in a date format that culture accepts; otherwise the Catch reports the conversion
            ' error.
            If CDate(Datarif) = CDate(DataAdesso) Then
                IsMaster = 1
            Else
                IsMaster = 0
            End If

            ' Weekday with FirstDayOfWeek.Monday numbers Monday as 1 and Sunday as 7, so a Datarif
            ' that falls on a Wednesday gives 3. This CDate runs after the one above, so a bad
            ' Datarif has already failed there.
            Giorno = Weekday(CDate(Datarif), FirstDayOfWeek.Monday)

            ' TuttoOK starts at 1 and is written out as ESITO. The Catch sets it to 0.
            MsgErrore = Nothing
            ' MsgErrore was just cleared, and concatenating Nothing adds no text. A call that ends
            ' without error therefore closes with an empty ERRMSG CDATA section.
            TuttoOK = 1

            ' Agibile starts at 1 for every call and can only be lowered by the ServicePay key
            ' check below.
            Agibile = 1

            ' Only the first row of Impostazioni_Funzionamento is read. With no rows, every
            ' setting stays Nothing.
            SQL1 = "SELECT AnticipoPren, Codice_Cliente_Fittizio, OscuraDati_Web, Cd_Pagamento_PayPal, APIKey_ServicePay, Merchant_ServicePay, SecretKey_ServicePay " &
                   " FROM Impostazioni_Funzionamento"
            ' GetReaderFromSQL returns an SqlDataReader over the settings query. Only the first
            ' row is copied, and the reader is closed before any branch query runs.
            SqlCli = GetReaderFromSQL(SQL1, Nothing, 30)
            If SqlCli.HasRows Then
                Do While SqlCli.Read
                    QSconto = SqlCli("AnticipoPren")
                    CodCliFittizio = SqlCli("Codice_Cliente_Fittizio")
                    OscuraDati = SqlCli("OscuraDati_Web")
                    ChiaveApp = SqlCli("Cd_Pagamento_PayPal")
                    APIKeyServicePay = SqlCli("APIKey_ServicePay")
                    MerchantServicePay = SqlCli("Merchant_ServicePay")
                    SecretKeyServicePay = SqlCli("SecretKey_ServicePay")

                    Exit Do
                Loop
            End If
            ' The settings reader is closed here, before SqlCli is assigned again by the branch
            ' chosen below.
            SqlCli.Close()

            ' Without both the ServicePay API key and the secret key, Agibile is 0 and no sales
            ' are staged. The per-customer Tipologia=1 check then finds nothing, and PAGATO can
            ' drop to 0 only through an open Gestione_Aggiunte row.
            If Nullo_Vuoto(APIKeyServicePay) Or Nullo_Vuoto(SecretKeyServicePay) Then
                Agibile = 0
            End If

            ' The opening tag is written first; Finally appends ESITO, ERRMSG and the closing tag.

            ' Any TipoAttivita other than "1" to "5" yields a CLIENTI element with no customers
            ' and ESITO 1.
            Select Case TipoAttivita
                Case "1"

                    ' A course found in Elenco_Corsi_Piscina gets the query with the age band and
                    ' swimming level subqueries. Any other course gets both values as empty
                    ' strings.
                    CodCorso = DLookUpQ("Codice_Corso", "Elenco_Corsi_Piscina", "Codice_Corso=" & CChrQ(Attivita))

                    ' This query has no TOP 1, and the loop copies only the first row. If no
                    ' course matches, the four values stay Nothing, which compares equal to 0
                    ' under late binding. The tolerance then falls back to AnticipoPren, and every
                    ' customer gets REGPRE 0 and CANCPRE 0.
                    SQL1 = "SELECT Gratuito, Tolleranza, Presenze_Web, Presenze_Web_Periodo " &
                           " FROM Anagrafica_Corsi " &
                           " WHERE Codice_Corso=" & CChrQ(Attivita)
                    SqlCli = GetReaderFromSQL(SQL1, Nothing, 30)
                    If SqlCli.HasRows Then
                        Do While SqlCli.Read
                            Gratuito = SqlCli("Gratuito")
                            Tolleranza = SqlCli("Tolleranza")
                            Presenze_Web = SqlCli("Presenze_Web")
                            Presenze_Web_Periodo = SqlCli("Presenze_Web_Periodo")

                            Exit Do
                        Loop
                    End If
                    SqlCli.Close()

                    ' A course tolerance of 0 falls back to AnticipoPren from the settings. The
                    ' tolerance, in minutes, moves the start of the attendance search window
                    ' earlier: DaOre 10:00 with tolerance 15 searches entries from 09:45 up to,
                    ' but excluding, AOre.
                    If Tolleranza = 0 Then Tolleranza = QSconto

                    ' Only "-1" (bookings) and "0" (enrolments) produce rows. Any other APren
                    ' gives no CLIENTE and no ATTESA element.
                    Select Case APren
                        Case "-1" ' PRENOTAZIONE DELLE PRESENZE
                            If Agibile = 1 Then
                                ' Staging has to happen before the customer loop, because that
                                ' loop looks up each customer's staged rows. Gestione_Vendite is
                                ' joined on Codice_Cliente only, so every sale of a booked
                                ' customer with Stato_ServicePay 1 or 5 is staged, not only a sale
                                ' tied to this slot. The staging column Tipologia receives
                                ' Stato_ServicePay, so the later Tipologia=1 checks test that
                                ' payment state and not the add-on type used in Gestione_Aggiunte.
                                SQL1 = "INSERT INTO wTmp_VenditeIncas_SQL (Codice_Cliente, Cd_Transazione, IDRif, Tipologia, ID_Sessione) " &
                                       " SELECT DISTINCT b.Codice_Cliente, b.Cd_Transazione, b.ID_ServicePay, b.Stato_ServicePay, " & ID_Sessione &
                                       " FROM Anagrafica_Clienti a INNER JOIN Gestione_Prenotazioni_Corsi e ON a.Codice_Cliente=e.Codice_Cliente" &
                                       " INNER JOIN Gestione_Vendite b ON a.Codice_Cliente=b.Codice_Cliente " &
                                       " WHERE e.Codice_Corso=" & CChrQ(Attivita) &
                                       " And e.Data_Prenotazione=" & Data_SqlQ(Datarif) &
                                       " And e.Enroll<>0 And e.ID_Corso=" & IDOrarioSql &
                                       " And b.Stato_ServicePay IN (1,5)"
                                ' RunCommandFromSQL executes the INSERT ... SELECT. DISTINCT keeps
                                ' one staged row per combination of customer, transaction,
                                ' ServicePay id and state, even when a customer holds several
                                ' bookings on the slot.
                                RunCommandFromSQL(SQL1, Nothing, 30)

                                ' Gestione_ServicePay_New is called only when this session staged
                                ' at least one row.
                                If DCountQ("*", "wTmp_VenditeIncas_SQL", "ID_Sessione=" & ID_Sessione, 0) > 0 Then
                                    ' Gestione_ServicePay_New runs after staging and before the
                                    ' customer list is read, so the PAGATO checks below see the
                                    ' staging table as it stands after this call. Its result goes
                                    ' to Ritorno, which this method does not read again.
                                    Ritorno = Gestione_ServicePay_New(8)
                                End If
                            End If

                            If Nullo_Vuoto(CodCorso) Then
                                ' FasciaEta and LivNatatorio are fixed empty strings here, so the
                                ' shared reading code below finds the same columns in both
                                ' queries.
                                SQL1 = "SELECT DISTINCT a.Codice_Cliente, a.Cognome, a.Nome, a.Codice_Fisc, a.Data_Nascita, YEAR(a.Data_Nascita) AS AnnoNascita, a.EMail, " &
                                       " e.ID, e.Ingresso, e.Codice_Abbonamento, e.Codice_Iscrizione, e.ID_Iscrizione, e.ID_Aggiunta, e.ID_Pacchetto, " &
                                       " DATEDIFF(month, a.Data_Nascita, getdate()) / 12 AS YY, " &
                                       " DATEDIFF(month, a.Data_Nascita, getdate()) % 12 AS MM, " &
                                       " '' AS FasciaEta, " &
                                       " '' AS LivNatatorio, b.Gratuito " &
                                       " FROM Anagrafica_Clienti a INNER JOIN Gestione_Prenotazioni_Corsi e ON a.Codice_Cliente=e.Codice_Cliente INNER JOIN Anagrafica_Corsi b ON e.Codice_Corso=b.Codice_Corso " &
                                       " WHERE e.Codice_Corso=" & CChrQ(Attivita) &
                                       " AND e.Data_Prenotazione=" & Data_SqlQ(Datarif) &
                                       " AND e.Enroll<>0 AND e.ID_Corso=" & IDOrarioSql &
                                       " ORDER BY a.Cognome"
                            Else
                                ' DATEDIFF(month) counts month boundaries crossed, not full
                                ' months, and YY and MM split that count. Born 15/03/2015 and read
                                ' on 10/06/2024 gives 111 months, so YY 9 and MM 3. Born 31/05 and
                                ' read on 01/06 already counts one month. The age band is the
                                ' first enabled band (SN<>0) whose Da_Mesi..A_Mesi range contains
                                ' that month count. The level is the latest one registered up to
                                ' now. Each falls back to an empty string.
                                SQL1 = "SELECT DISTINCT a.Codice_Cliente, a.Cognome, a.Nome, a.Codice_Fisc, a.Data_Nascita, YEAR(a.Data_Nascita) AS AnnoNascita, a.EMail, " &
                                       " e.ID, e.Ingresso, e.Codice_Abbonamento, e.Codice_Iscrizione, e.ID_Iscrizione, e.ID_Aggiunta, e.ID_Pacchetto, " &
                                       " DATEDIFF(month, a.Data_Nascita, getdate()) / 12 AS YY, " &
                                       " DATEDIFF(month, a.Data_Nascita, getdate()) % 12 AS MM, " &
                                       " ISNULL((SELECT TOP 1 b.Descrizione FROM Anagrafica_Fasce_Eta_Piscina b WHERE b.SN<>0 AND a.Data_Nascita IS NOT NULL AND DATEDIFF(month, a.Data_Nascita, getdate()) BETWEEN b.Da_Mesi AND b.A_Mesi), '') AS FasciaEta, " &
                                       " ISNULL((SELECT TOP 1 d.Descrizione FROM Clienti_Livelli_Natatori c INNER JOIN Anagrafica_Livelli_Natatori d ON c.Cd_LivNatatorio=d.Cd_LivNatatorio WHERE c.Codice_Cliente=a.Codice_Cliente AND c.Data_Reg<=getdate() ORDER BY c.Data_Reg DESC), '') AS LivNatatorio, b.Gratuito " &
                                       " FROM Anagrafica_Clienti a INNER JOIN Gestione_Prenotazioni_Corsi e ON a.Codice_Cliente=e.Codice_Cliente INNER JOIN Anagrafica_Corsi b ON e.Codice_Corso=b.Codice_Corso " &
                                       " WHERE e.Codice_Corso=" & CChrQ(Attivita) &
                                       " AND e.Data_Prenotazione=" & Data_SqlQ(Datarif) &
                                       " AND e.Enroll<>0 AND e.ID_Corso=" & IDOrarioSql &
                                       " ORDER BY a.Cognome"
                            End If
                            ' DISTINCT covers every selected column, including the booking id
                            ' e.ID. A customer with two bookings on the same slot and date is
                            ' therefore listed twice, once per booking, each with its own ID and
                            ' checks.
                            SqlCli = GetReaderFromSQL(SQL1, Nothing, 30)
                            If SqlCli.HasRows Then
                                Do While SqlCli.Read
                                    CodCliente = SqlCli("Codice_Cliente")
                                    Cognome = SqlCli("Cognome")
                                    Nome = SqlCli("Nome")
                                    EMail = SqlCli("EMail")
                                    Gratuito = SqlCli("Gratuito")
                                    ' ID_Corso here holds the booking row id e.ID, not the
                                    ' schedule id passed in as IDOrario. It is written as ID and
                                    ' matched against Singola_Corsi in the add-on check.
                                    ID_Corso = SqlCli("ID")
                                    CodiceAbbonamento = StringaZeroSeNullo(SqlCli("Codice_Abbonamento"))
                                    CodiceIscrizione = StringaZeroSeNullo(SqlCli("Codice_Iscrizione"))
                                    ' ID_Iscrizione, ID_Aggiunta and ID_Pacchetto are Long locals,
                                    ' so a NULL in any of these columns makes the assignment
                                    ' throw. The Catch then ends the reply with ESITO 0, keeping
                                    ' the customers already written.
                                    ID_Iscrizione = SqlCli("ID_Iscrizione")
                                    ID_Aggiunta = SqlCli("ID_Aggiunta")
                                    ID_Pacchetto = SqlCli("ID_Pacchetto")
                                    ' Ingresso is the attendance id already linked to this
                                    ' booking. A nonzero value is used as PRESENZA directly and
                                    ' skips the attendance search below.
                                    ID_Presenza = SqlCli("Ingresso")

                                    ' Pass comes from the code prefix. "AB" reads
                                    ' Anagrafica_Abbonamenti. "PA" tries
                                    ' Anagrafica_Pacchetti_Multipli and then Anagrafica_Pacchetti.
                                    ' Any other prefix keeps Pass at 0.
                                    Pass = 0
                                    If Not Nullo_Vuoto(CodiceAbbonamento) Then
                                        ' Only the first two characters are compared. "AB12" reads
                                        ' Anagrafica_Abbonamenti, "PA12" reads the package tables,
                                        ' and "XY12" or a one-character code leaves Pass at 0.
                                        Select Case Left(CodiceAbbonamento, 2)
                                            Case "AB"
                                                Pass = DLookUpQ("Pass", "Anagrafica_Abbonamenti", "Codice_Abbonamento=" & CChrQ(CodiceAbbonamento))
                                            Case "PA"
                                                Pass = DLookUpQ("Pass", "Anagrafica_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(CodiceAbbonamento))
                                                ' In this course branch the fallback to
                                                ' Anagrafica_Pacchetti runs when the
                                                ' multiple-package lookup comes back empty. The
                                                ' service and booking-slot branches test Pass = 0
                                                ' instead.
                                                If Nullo_Vuoto(Pass) Then
                                                    Pass = DLookUpQ("Pass", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(CodiceAbbonamento))
                                                End If
                                        End Select
                                    End If

                                    ' RECUPERO is 2 when the booking used a subscription or
                                    ' package with Pass set, and 0 otherwise. Value 1 comes only
                                    ' from the recovery half of the enrolment query.
                                    If Pass = 0 Then
                                        Recupero = 0
                                    Else
                                        ' For example, a booking made with a code whose
                                        ' Anagrafica_Abbonamenti row has Pass 1 gives RECUPERO 2.
                                        ' The same booking with Pass 0, or with no code at all,
                                        ' gives 0.
                                        Recupero = 2
                                    End If

                                    ' With OscuraDati set, the tax code and birth date are
                                    ' blanked. PAGATO is also moved to 2 or 3 further down, so
                                    ' masked replies use values distinct from 0 and 1.
                                    If OscuraDati = 0 Then
                                        Codice_Fisc = SqlCli("Codice_Fisc")

                                        ' ETA is reset for every customer, so a customer without a
                                        ' birth date never carries over the previous customer's
                                        ' age text.
                                        ETA = Nothing
                                        Dato = SqlCli("Data_Nascita")
                                        If Not Nullo_Vuoto(Dato) Then
                                            ' ETA reads like "15/03/2015 - 9 a. 3 m." A zero year
                                            ' or month part is left out. A five-month-old shows
                                            ' "dd/MM/yyyy - 5 m.", and a child of exactly 120
                                            ' months shows "dd/MM/yyyy - 10 a. " with a trailing
                                            ' space. Without a birth date ETA stays Nothing.
                                            ETA = Format(SqlCli("Data_Nascita"), "dd/MM/yyyy") & " - "
                                            Dato = SqlCli("YY")
                                            YY = ZeroSeNullo(Dato)
                                            If YY > 0 Then
                                                ETA = ETA & YY & " a. "
                                            End If
                                            Dato = SqlCli("MM")
                                            MM = ZeroSeNullo(Dato)
                                            If MM > 0 Then
                                                ETA = ETA & MM & " m."
                                            End If
                                        End If
                                    Else
                                        Codice_Fisc = Nothing
                                        ETA = Nothing
                                    End If

                                    ' Both columns can never be NULL in any query shape used here,
                                    ' because they are either literal empty strings or wrapped in
                                    ' ISNULL(..., '').
                                    FasciaEta = SqlCli("FasciaEta")
                                    LivNatatorio = SqlCli("LivNatatorio")

                                    ' CODICE and the numeric elements are written without CDATA.
                                    ' Names, email and the other free text go inside CDATA.
                                    strXMLRitorno = strXMLRitorno & "<CLIENTE><CODICE>" & CodCliente & "</CODICE>"
                                    strXMLRitorno = strXMLRitorno & "<COGNOME><![CDATA[" & StringaZeroSeNullo(Cognome) & "]]></COGNOME>"
                                    strXMLRitorno = strXMLRitorno & "<NOME><![CDATA[" & StringaZeroSeNullo(Nome) & "]]></NOME>"
                                    strXMLRitorno = strXMLRitorno & "<CODFISC><![CDATA[" & StringaZeroSeNullo(Codice_Fisc) & "]]></CODFISC>"
                                    strXMLRitorno = strXMLRitorno & "<EMAIL><![CDATA[" & StringaZeroSeNullo(EMail) & "]]></EMAIL>"
                                    strXMLRitorno = strXMLRitorno & "<ETA><![CDATA[" & StringaZeroSeNullo(ETA) & "]]></ETA>"
                                    strXMLRitorno = strXMLRitorno & "<FASCIAETA><![CDATA[" & StringaZeroSeNullo(FasciaEta) & "]]></FASCIAETA>"
                                    strXMLRitorno = strXMLRitorno & "<LIVNAT><![CDATA[" & StringaZeroSeNullo(LivNatatorio) & "]]></LIVNAT>"
                                    strXMLRitorno = strXMLRitorno & "<ID>" & BW_CStr(ID_Corso) & "</ID>"
                                    strXMLRitorno = strXMLRitorno & "<RECUPERO>" & BW_CStr(Recupero) & "</RECUPERO>"

                                    ' PAGATO starts at 1 and drops to 0 on either an open add-on
                                    ' for this booking or a staged sale with Tipologia 1.
                                    Pagato = 1

                                    ' Gestione_Aggiunte rows with Tipologia 2 link to a course
                                    ' booking through Singola_Corsi, and rows with Fatto=0 count
                                    ' as unpaid here.
                                    SQL1 = "SELECT TOP 1 ID " &
                                           " FROM Gestione_Aggiunte " &
                                           " WHERE Codice_Cliente=" & CChrQ(CodCliente) &
                                           " AND Tipologia=2 AND Codice_Struttura=" & CChrQ(Attivita) &
                                           " AND Singola_Corsi=" & ID_Corso &
                                           " AND Fatto=0"
                                    ' Only whether a row exists matters, so TOP 1 is enough and
                                    ' the reader is closed without being read.
                                    SqlCli2 = GetReaderFromSQL(SQL1, Nothing, 30)
                                    If SqlCli2.HasRows Then
                                        Pagato = 0
                                    End If
                                    SqlCli2.Close()

                                    ' The staging table is checked only when no open add-on was
                                    ' found, since either one alone already gives 0.
                                    If Pagato = 1 Then
                                        SQL1 = "SELECT TOP 1 ID " &
                                               " FROM wTmp_VenditeIncas_SQL " &
                                               " WHERE Codice_Cliente=" & CChrQ(CodCliente) &
                                               " AND Tipologia=1 AND " & Parametri
                                        ' Appending Parametri limits the check to rows staged by
                                        ' this call. Rows another call staged for the same
                                        ' customer under its own session number are not seen.
                                        SqlCli2 = GetReaderFromSQL(SQL1, Nothing, 30)
                                        If SqlCli2.HasRows Then
                                            Pagato = 0
                                        End If
                                        SqlCli2.Close()
                                    End If

                                    ' In masked mode, 0 becomes 2 and 1 becomes 3.
                                    If OscuraDati <> 0 Then
                                        If Pagato = 0 Then
                                            Pagato = 2
                                        Else
                                            Pagato = 3
                                        End If
                                    End If

                                    ' PAGATO is written after RECUPERO and before the attendance
                                    ' flags. With masking off it is 0 or 1, and with masking on it
                                    ' is 2 or 3.
                                    strXMLRitorno = strXMLRitorno & "<PAGATO>" & BW_CStr(Pagato) & "</PAGATO>"

                                    ' This is the lower bound of the attendance window. DaOre is a
                                    ' time string, and DateAdd with "n" subtracts minutes.
                                    DaOraPresenze = DateAdd("n", -Tolleranza, DaOre)

                                    ' Ingresso on the booking row holds an attendance id that is
                                    ' already linked. Only when it is 0 are the attendance tables
                                    ' searched for an entry by this customer on this activity and
                                    ' date inside the tolerance window. TOP 1 keeps a single match
                                    ' when several exist.
                                    If ID_Presenza = 0 Then
                                        ' The join matches on both ID_Presenza and Codice_Cliente,
                                        ' so a Presenze_Strutture row counts only for the customer
                                        ' who owns that attendance, and only when Codice_Struttura
                                        ' is this activity.
                                        SQL1 = "SELECT TOP 1 Presenze_Strutture.ID_Presenza " &
                                               " FROM Presenze INNER JOIN Presenze_Strutture" &
                                               " ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente " &
                                               " WHERE Presenze.Codice_Cliente=" & CChrQ(CodCliente) &
                                               " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Attivita) &
                                               " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) &
                                               " AND Presenze_Strutture.Ora_Presenza>=" & Ora_SqlQ(DaOraPresenze) &
                                               " AND Presenze_Strutture.Ora_Presenza<" & Ora_SqlQ(AOre)
                                        ' The query has no ORDER BY, so when several attendances
                                        ' fall inside the window, which one TOP 1 returns is up to
                                        ' the server.
                                        SqlCli2 = GetReaderFromSQL(SQL1, Nothing, 30)
                                        If SqlCli2.HasRows Then
                                            Do While SqlCli2.Read
                                                ' When nothing matches, ID_Presenza keeps the 0 it
                                                ' had when the search began, so PRESENZA is written
                                                ' as 0 and registration can be offered.
                                                ID_Presenza = SqlCli2("ID_Presenza")
                                                Exit Do
                                            Loop
                                        End If
                                        SqlCli2.Close()
                                    End If

                                    ' REGPRE and CANCPRE are never both 1. They are 0/0 when web
                                    ' attendance is off for the activity or the date is not today.
                                    ' Today, once DaOre has been reached, REGPRE is 1 when no
                                    ' attendance exists and CANCPRE is 1 when one does. Before
                                    ' DaOre the same applies only when Presenze_Web_Periodo is
                                    ' set; otherwise both are 0. Example: DaOre 18:00, now 17:30,
                                    ' Presenze_Web_Periodo 0 gives 0/0.
                                    If Presenze_Web <> 0 Then
                                        If IsMaster = 1 Then
                                            ' Both CDate values come from time-only strings, so
                                            ' this compares times of day. DaOre "09:00" with the
                                            ' current time "09:05" counts as started.
                                            If CDate(DaOre) <= CDate(OraAdesso) Then
                                                ' Once the slot has started on today's date, an
                                                ' existing attendance offers cancellation and a
                                                ' missing one offers registration, never both.
                                                If ID_Presenza = 0 Then
                                                    strXMLRitorno = strXMLRitorno & "<REGPRE>1</REGPRE>"
                                                    strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                                Else
                                                    strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                                    strXMLRitorno = strXMLRitorno & "<CANCPRE>1</CANCPRE>"
                                                End If
                                            Else
                                                ' Presenze_Web_Periodo decides whether those same
                                                ' offers are made before DaOre is reached on the
                                                ' current day. With it at 0, the customer sees
                                                ' neither.
                                                If Presenze_Web_Periodo = 0 Then
                                                    strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                                    strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                                Else
                                                    If ID_Presenza = 0 Then
                                                        strXMLRitorno = strXMLRitorno & "<REGPRE>1</REGPRE>"
                                                        strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                                    Else
                                                        strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                                        strXMLRitorno = strXMLRitorno & "<CANCPRE>1</CANCPRE>"
                                                    End If
                                                End If
                                            End If
                                        Else
                                            ' Any call for a date other than today gets REGPRE 0
                                            ' and CANCPRE 0 here, even when web attendance is
                                            ' enabled for the activity.
                                            strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                            strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                        End If
                                    Else
                                        ' Web attendance turned off for the activity, or no
                                        ' settings row found for it, gives REGPRE 0 and CANCPRE 0
                                        ' for every customer.
                                        strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                        strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                    End If


                                    ' PRESENZA carries the linked attendance id, or 0 when none
                                    ' was found.
                                    If ID_Presenza > 0 Then
                                        strXMLRitorno = strXMLRitorno & "<PRESENZA>" & BW_CStr(ID_Presenza) & "</PRESENZA>"
                                    Else
                                        strXMLRitorno = strXMLRitorno & "<PRESENZA>0</PRESENZA>"
                                    End If

                                    strXMLRitorno = strXMLRitorno & "</CLIENTE>"

                                Loop
                            End If
                            ' The customer reader is closed before the DELETE below removes this
                            ' session's staged rows.
                            SqlCli.Close()

                            ' Staged rows are removed only after the loop, because every
                            ' customer's PAGATO check reads them.
                            SQL1 = "DELETE FROM wTmp_VenditeIncas_SQL " &
                                   " WHERE " & Parametri
                            RunCommandFromSQL(SQL1, Nothing, 30)

                            ' ATTESA is 1 when at least one Enroll=0 booking exists for this date
                            ' and slot id. Only its existence is reported, not the customer.
                            SQL1 = "SELECT TOP 1 e.Codice_Cliente " &
                                   " FROM Anagrafica_Clienti a INNER JOIN Gestione_Prenotazioni_Corsi e ON a.Codice_Cliente=e.Codice_Cliente " &
                                   " WHERE e.Data_Prenotazione=" & Data_SqlQ(Datarif) &
                                   " AND e.Enroll=0 AND e.ID_Corso=" & IDOrarioSql
                            ' The probe filters on the date, Enroll=0 and the slot id. The inner
                            ' join to Anagrafica_Clienti means a waiting booking counts only when
                            ' its customer row exists.
                            SqlCli = GetReaderFromSQL(SQL1, Nothing, 30)
                            If SqlCli.HasRows Then
                                Do While SqlCli.Read
                                    ' The loop body runs at most once, so at most one ATTESA
                                    ' element is written, with 1, whatever the number of waiting
                                    ' bookings.
                                    strXMLRitorno = strXMLRitorno & "<ATTESA>1</ATTESA>"
                                    Exit Do
                                Loop
                            Else
                                strXMLRitorno = strXMLRitorno & "<ATTESA>0</ATTESA>"
                            End If
                            SqlCli.Close()
                        ' Enrolment mode lists regular attendances from Clienti_Frequenze_Corsi
                        ' and recovery lessons from Clienti_Recuperi_Corsi for the schedule row
                        ' valid on Datarif.
                        Case "0" ' INSERIMENTO LIBERO DELLE PRESENZE (INGRESSI LIBERI)
                            If Agibile = 1 Then
                                ' UNION already removes duplicate rows across both halves. This
                                ' staging set does not join Iscrizioni_Strutture, so it can hold
                                ' customers that the list below leaves out. Their rows are never
                                ' read by the loop and are deleted at the end with the rest of the
                                ' session.
                                SQL1 = "INSERT INTO wTmp_VenditeIncas_SQL (Codice_Cliente, Cd_Transazione, IDRif, Tipologia, ID_Sessione) " &
                                       " SELECT b.Codice_Cliente, b.Cd_Transazione, b.ID_ServicePay, b.Stato_ServicePay, " & ID_Sessione &
                                       " FROM Orario_Istruttori_Corsi c INNER JOIN Clienti_Frequenze_Corsi e ON e.ID_Corso=c.ID" &
                                       " INNER JOIN Anagrafica_Clienti a ON a.Codice_Cliente=e.Codice_Cliente" &
                                       " INNER JOIN Gestione_Vendite b ON a.Codice_Cliente=b.Codice_Cliente " &
                                       " WHERE e.Codice_Corso=" & CChrQ(Attivita) &
                                       " AND c.DaData<=" & Data_SqlQ(Datarif) &
                                       " AND c.AData>=" & Data_SqlQ(Datarif) &
                                       " AND e.ID_Corso=" & IDOrarioSql &
                                       " AND e.Enroll<>0 AND (e.Data_Reg Is Null OR e.Data_Reg<=" & Data_SqlQ(Datarif) & ")" &
                                       " AND (e.InUso<>0 OR e.Data_Scadenza>=" & Data_SqlQ(Datarif) & ")" &
                                       " AND b.Stato_ServicePay IN (1,5) " &
                                       " UNION " &
                                       "SELECT b.Codice_Cliente, b.Cd_Transazione, b.ID_ServicePay, b.Stato_ServicePay, " & ID_Sessione &
                                       " FROM Orario_Istruttori_Corsi c INNER JOIN Clienti_Recuperi_Corsi e ON e.ID_Corso=c.ID" &
                                       " INNER JOIN Anagrafica_Clienti a ON a.Codice_Cliente=e.Codice_Cliente" &
                                       " INNER JOIN Gestione_Vendite b ON a.Codice_Cliente=b.Codice_Cliente " &
                                       " WHERE e.Codice_Corso=" & CChrQ(Attivita) &
                                       " AND c.DaData<=" & Data_SqlQ(Datarif) &
                                       " AND c.AData>=" & Data_SqlQ(Datarif) &
                                       " AND e.ID_Corso=" & IDOrarioSql &
                                       " AND e.Data_Inizio<=" & Data_SqlQ(Datarif) &
                                       " AND e.Data_Fine>=" & Data_SqlQ(Datarif) &
                                       " AND b.Stato_ServicePay IN (1,5)"
                                ' The staging runs before the list query, just as in booking mode,
                                ' so the per-customer PAGATO checks below can find these rows
                                ' under this call's ID_Sessione.
                                RunCommandFromSQL(SQL1, Nothing, 30)

                                ' This uses the same session-limited count as booking mode, so
                                ' Gestione_ServicePay_New is called only when this enrolment
                                ' staging produced at least one row.
                                If DCountQ("*", "wTmp_VenditeIncas_SQL", "ID_Sessione=" & ID_Sessione, 0) > 0 Then
                                    Ritorno = Gestione_ServicePay_New(8)
                                End If
                            End If

                            If Nullo_Vuoto(CodCorso) Then
                                ' A regular attendance counts when all of these hold: the schedule
                                ' row covers Datarif; the enrolment in Iscrizioni_Strutture has
                                ' started and has no end or ends on or after Datarif; Data_Reg is
                                ' empty or not later than Datarif; and the frequency is in use or
                                ' not yet expired. A recovery lesson counts when its own
                                ' Data_Inizio..Data_Fine range covers Datarif. Recupero is 0 for
                                ' the first half and 1 for the second. UNION drops identical rows,
                                ' and ORDER BY sorts the combined result.
                                SQL1 = "SELECT DISTINCT a.Codice_Cliente, a.Cognome, a.Nome, a.Codice_Fisc, a.Data_Nascita, YEAR(a.Data_Nascita) AS AnnoNascita, a.EMail, " &
                                       " e.ID, Null AS Codice_Abbonamento, Null AS Codice_Iscrizione, e.ID_Iscrizione, e.ID_Aggiunta, 0 AS ID_Aggiunta2, 0 AS Recupero, " &
                                       " DATEDIFF(month, a.Data_Nascita, getdate()) / 12 AS YY, " &
                                       " DATEDIFF(month, a.Data_Nascita, getdate()) % 12 AS MM, " &
                                       " '' AS FasciaEta, " &
                                       " '' AS LivNatatorio " &
                                       " FROM Anagrafica_Corsi b INNER JOIN Orario_Istruttori_Corsi c ON b.Codice_Corso=c.Codice_Corso" &
                                       " INNER JOIN Clienti_Frequenze_Corsi e ON e.ID_Corso=c.ID INNER JOIN Iscrizioni_Strutture d ON e.ID_Iscrizione=d.ID INNER JOIN Anagrafica_Clienti a ON a.Codice_Cliente=e.Codice_Cliente " &
                                       " WHERE e.Codice_Corso=" & CChrQ(Attivita) &
                                       " AND c.DaData<=" & Data_SqlQ(Datarif) &
                                       " AND c.AData>=" & Data_SqlQ(Datarif) &
                                       " AND e.ID_Corso=" & IDOrarioSql &
                                       " AND e.Enroll<>0 AND (d.Data_Inizio<=" & Data_SqlQ(Datarif) &
                                       " AND (d.Data_Fine Is Null OR d.Data_Fine>=" & Data_SqlQ(Datarif) & "))" &
                                       " AND (e.Data_Reg Is Null OR e.Data_Reg<=" & Data_SqlQ(Datarif) & ")" &
                                       " AND (e.InUso<>0 OR e.Data_Scadenza>=" & Data_SqlQ(Datarif) &
                                       ") " &
                                       " UNION " &
                                       "SELECT DISTINCT a.Codice_Cliente, a.Cognome, a.Nome, a.Codice_Fisc, a.Data_Nascita, YEAR(a.Data_Nascita) AS AnnoNascita, a.EMail, " &
                                       " e.ID, Null AS Codice_Abbonamento, Null AS Codice_Iscrizione, e.ID_Iscrizione, e.ID_Aggiunta, e.ID_Aggiunta2, 1 AS Recupero, " &
                                       " DATEDIFF(month, a.Data_Nascita, getdate()) / 12 AS YY, " &
                                       " DATEDIFF(month, a.Data_Nascita, getdate()) % 12 AS MM, " &
                                       " '' AS FasciaEta, " &
                                       " '' AS LivNatatorio " &
                                       " FROM Anagrafica_Corsi b INNER JOIN Orario_Istruttori_Corsi c ON b.Codice_Corso=c.Codice_Corso" &
                                       " INNER JOIN Clienti_Recuperi_Corsi e ON e.ID_Corso=c.ID INNER JOIN Iscrizioni_Strutture d ON e.ID_Iscrizione=d.ID INNER JOIN Anagrafica_Clienti a ON a.Codice_Cliente=e.Codice_Cliente " &
                                       " WHERE e.Codice_Corso=" & CChrQ(Attivita) &
                                       " AND c.DaData<=" & Data_SqlQ(Datarif) &
                                       " AND c.AData>=" & Data_SqlQ(Datarif) &
                                       " AND e.ID_Corso=" & IDOrarioSql &
                                       " AND d.Data_Inizio<=" & Data_SqlQ(Datarif) &
                                       " AND e.Data_Inizio<=" & Data_SqlQ(Datarif) &
                                       " AND e.Data_Fine>=" & Data_SqlQ(Datarif) &
                                       " ORDER BY a.Cognome"
                            Else
                                ' Same filters and halves as the query above, with the age band
                                ' and swimming level subqueries added for courses listed in
                                ' Elenco_Corsi_Piscina.
                                SQL1 = "SELECT DISTINCT a.Codice_Cliente, a.Cognome, a.Nome, a.Codice_Fisc, a.Data_Nascita, YEAR(a.Data_Nascita) AS AnnoNascita, a.EMail, " &
                                       " e.ID, Null AS Codice_Abbonamento, Null AS Codice_Iscrizione, e.ID_Iscrizione, e.ID_Aggiunta, 0 AS ID_Aggiunta2, 0 AS Recupero, " &
                                       " DATEDIFF(month, a.Data_Nascita, getdate()) / 12 AS YY, " &
                                       " DATEDIFF(month, a.Data_Nascita, getdate()) % 12 AS MM, " &
                                       " ISNULL((SELECT TOP 1 b.Descrizione FROM Anagrafica_Fasce_Eta_Piscina b WHERE b.SN<>0 AND a.Data_Nascita IS NOT NULL AND DATEDIFF(month, a.Data_Nascita, getdate()) BETWEEN b.Da_Mesi AND b.A_Mesi), '') AS FasciaEta, " &
                                       " ISNULL((SELECT TOP 1 d.Descrizione FROM Clienti_Livelli_Natatori c INNER JOIN Anagrafica_Livelli_Natatori d ON c.Cd_LivNatatorio=d.Cd_LivNatatorio WHERE c.Codice_Cliente=a.Codice_Cliente AND c.Data_Reg<=getdate() ORDER BY c.Data_Reg DESC), '') AS LivNatatorio " &
                                       " FROM Anagrafica_Corsi b INNER JOIN Orario_Istruttori_Corsi c ON b.Codice_Corso=c.Codice_Corso" &
                                       " INNER JOIN Clienti_Frequenze_Corsi e ON e.ID_Corso=c.ID INNER JOIN Iscrizioni_Strutture d ON e.ID_Iscrizione=d.ID INNER JOIN Anagrafica_Clienti a ON a.Codice_Cliente=e.Codice_Cliente " &
                                       " WHERE e.Codice_Corso=" & CChrQ(Attivita) &
                                       " AND c.DaData<=" & Data_SqlQ(Datarif) &
                                       " AND c.AData>=" & Data_SqlQ(Datarif) &
                                       " AND e.ID_Corso=" & IDOrarioSql &
                                       " AND e.Enroll<>0 AND (d.Data_Inizio<=" & Data_SqlQ(Datarif) &
                                       " AND (d.Data_Fine Is Null OR d.Data_Fine>=" & Data_SqlQ(Datarif) & "))" &
                                       " AND (e.Data_Reg Is Null OR e.Data_Reg<=" & Data_SqlQ(Datarif) & ")" &
                                       " AND (e.InUso<>0 OR e.Data_Scadenza>=" & Data_SqlQ(Datarif) &
                                       ") " &
                                       " UNION " &
                                       "SELECT DISTINCT a.Codice_Cliente, a.Cognome, a.Nome, a.Codice_Fisc, a.Data_Nascita, YEAR(a.Data_Nascita) AS AnnoNascita, a.EMail, " &
                                       " e.ID, Null AS Codice_Abbonamento, Null AS Codice_Iscrizione, e.ID_Iscrizione, e.ID_Aggiunta, ID_Aggiunta2, 1 AS Recupero, " &
                                       " DATEDIFF(month, a.Data_Nascita, getdate()) / 12 AS YY, " &
                                       " DATEDIFF(month, a.Data_Nascita, getdate()) % 12 AS MM, " &
                                       " ISNULL((SELECT TOP 1 b.Descrizione FROM Anagrafica_Fasce_Eta_Piscina b WHERE b.SN<>0 AND a.Data_Nascita IS NOT NULL AND DATEDIFF(month, a.Data_Nascita, getdate()) BETWEEN b.Da_Mesi AND b.A_Mesi), '') AS FasciaEta, " &
                                       " ISNULL((SELECT TOP 1 d.Descrizione FROM Clienti_Livelli_Natatori c INNER JOIN Anagrafica_Livelli_Natatori d ON c.Cd_LivNatatorio=d.Cd_LivNatatorio WHERE c.Codice_Cliente=a.Codice_Cliente AND c.Data_Reg<=getdate() ORDER BY c.Data_Reg DESC), '') AS LivNatatorio " &
                                       " FROM Anagrafica_Corsi b INNER JOIN Orario_Istruttori_Corsi c ON b.Codice_Corso=c.Codice_Corso" &
                                       " INNER JOIN Clienti_Recuperi_Corsi e ON e.ID_Corso=c.ID INNER JOIN Iscrizioni_Strutture d ON e.ID_Iscrizione=d.ID INNER JOIN Anagrafica_Clienti a ON a.Codice_Cliente=e.Codice_Cliente " &
                                       " WHERE e.Codice_Corso=" & CChrQ(Attivita) &
                                       " AND c.DaData<=" & Data_SqlQ(Datarif) &
                                       " AND c.AData>=" & Data_SqlQ(Datarif) &
                                       " AND e.ID_Corso=" & IDOrarioSql &
                                       " AND d.Data_Inizio<=" & Data_SqlQ(Datarif) &
                                       " AND e.Data_Inizio<=" & Data_SqlQ(Datarif) &
                                       " AND e.Data_Fine>=" & Data_SqlQ(Datarif) &
                                       " ORDER BY a.Cognome"
                            End If

                            ' Both halves return the same column list, including Recupero and
                            ' ID_Aggiunta2. The loop reads every row the same way and takes its
                            ' RECUPERO starting value from the Recupero column: 0 for regular
                            ' attendances, 1 for recovery lessons.
                            SqlCli = GetReaderFromSQL(SQL1, Nothing, 30)
                            If SqlCli.HasRows Then
                                Do While SqlCli.Read
                                    CodCliente = SqlCli("Codice_Cliente")
                                    Cognome = SqlCli("Cognome")
                                    Nome = SqlCli("Nome")
                                    EMail = SqlCli("EMail")
                                    Codice_Fisc = StringaZeroSeNullo(SqlCli("Codice_Fisc"))
                                    ID_Corso = SqlCli("ID")
                                    ' ID_Iscrizione and ID_Aggiunta are Long locals here too, so a
                                    ' NULL in either column makes the assignment throw and ends
                                    ' the reply through the Catch.
                                    ID_Iscrizione = SqlCli("ID_Iscrizione")
                                    ID_Aggiunta = SqlCli("ID_Aggiunta")
                                    ID_Aggiunta2 = SqlCli("ID_Aggiunta2")
                                    Recupero = SqlCli("Recupero")

                                    ' Enrolment rows carry no linked attendance, so ID_Presenza
                                    ' starts at 0 and the attendance tables are always searched.
                                    ID_Presenza = 0
                                    Pass = 0
                                    ' The subscription code comes from the enrolment when
                                    ' ID_Iscrizione is set. Otherwise it comes from the add-on,
                                    ' where the multiple-package code is preferred over the single
                                    ' one.
                                    If ID_Iscrizione > 0 Then
                                        ' The lookup is filtered on both the enrolment id and the
                                        ' customer, so it only returns the enrolment row belonging
                                        ' to the listed customer. Its Codice_Abbonamento is what
                                        ' the Pass lookup below reads.
                                        SQL1 = "SELECT TOP 1 Codice_Abbonamento, Codice_Iscrizione " &
                                               " FROM Iscrizioni_Strutture " &
                                               " WHERE Codice_Cliente=" & CChrQ(CodCliente) &
                                               " AND ID=" & ID_Iscrizione
                                        SqlCli2 = GetReaderFromSQL(SQL1, Nothing, 30)
                                        If SqlCli2.HasRows Then
                                            Do While SqlCli2.Read
                                                CodiceAbbonamento = StringaZeroSeNullo(SqlCli2("Codice_Abbonamento"))
                                                CodiceIscrizione = StringaZeroSeNullo(SqlCli2("Codice_Iscrizione"))
                                                Exit Do
                                            Loop
                                        End If
                                        SqlCli2.Close()
                                    ElseIf ID_Aggiunta > 0 Then
                                        SQL1 = "SELECT TOP 1 Codice_Pacchetto, Codice_PacchettoM " &
                                               " FROM Gestione_Aggiunte " &
                                               " WHERE Codice_Cliente=" & CChrQ(CodCliente) &
                                               " AND ID=" & ID_Aggiunta
                                        SqlCli2 = GetReaderFromSQL(SQL1, Nothing, 30)
                                        If SqlCli2.HasRows Then
                                            Do While SqlCli2.Read
                                                CodiceAbbonamento = StringaZeroSeNullo(SqlCli2("Codice_PacchettoM"))
                                                If Nullo_Vuoto(CodiceAbbonamento) Then
                                                    CodiceAbbonamento = StringaZeroSeNullo(SqlCli2("Codice_Pacchetto"))
                                                End If
                                                Exit Do
                                            Loop
                                        End If
                                        SqlCli2.Close()
                                    End If

                                    ' Only regular attendances are checked for a pass; a recovery
                                    ' lesson keeps RECUPERO 1.
                                    If Recupero = 0 Then
                                        If Not Nullo_Vuoto(CodiceAbbonamento) Then
                                            ' The prefix test is the same as in the booking
                                            ' branches: "AB" reads Anagrafica_Abbonamenti and "PA"
                                            ' reads the package tables. Any other prefix leaves
                                            ' Pass at 0.
                                            Select Case Left(CodiceAbbonamento, 2)
                                                Case "AB"
                                                    Pass = DLookUpQ("Pass", "Anagrafica_Abbonamenti", "Codice_Abbonamento=" & CChrQ(CodiceAbbonamento))
                                                Case "PA"
                                                    Pass = DLookUpQ("Pass", "Anagrafica_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(CodiceAbbonamento))
                                                    If Nullo_Vuoto(Pass) Then
                                                        ' Here the single-package lookup goes through
                                                        ' NomeCampo and ZeroSeNullo before it becomes Pass,
                                                        ' which the booking branches do not do.
                                                        NomeCampo = DLookUpQ("Pass", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(CodiceAbbonamento))
                                                        Pass = ZeroSeNullo(NomeCampo)
                                                    End If
                                            End Select
                                        End If

                                        If Pass = 0 Then
                                            Recupero = 0
                                        Else
                                            ' A regular attendance whose subscription or package
                                            ' has Pass set is reported as RECUPERO 2, the same
                                            ' value booking mode uses.
                                            Recupero = 2
                                        End If
                                    End If

                                    ' Masking and the age text follow the same rules as in booking
                                    ' mode, including the blank tax code and age when OscuraDati
                                    ' is nonzero.
                                    If OscuraDati = 0 Then
                                        ' This overwrites the Codice_Fisc taken at the top of the
                                        ' loop with the raw column value, which is written when
                                        ' masking is off.
                                        Codice_Fisc = SqlCli("Codice_Fisc")

                                        ETA = Nothing
                                        Dato = SqlCli("Data_Nascita")
                                        If Not Nullo_Vuoto(Dato) Then
                                            ETA = Format(SqlCli("Data_Nascita"), "dd/MM/yyyy") & " - "
                                            Dato = SqlCli("YY")
                                            YY = ZeroSeNullo(Dato)
                                            If YY > 0 Then
                                                ETA = ETA & YY & " a. "
                                            End If


                                            Dato = SqlCli("MM")
                                            MM = ZeroSeNullo(Dato)
                                            If MM > 0 Then
                                                ETA = ETA & MM & " m."
                                            End If
                                        End If
                                    Else
                                        Codice_Fisc = Nothing
                                        ETA = Nothing
                                    End If

                                    FasciaEta = SqlCli("FasciaEta")
                                    LivNatatorio = SqlCli("LivNatatorio")

                                    strXMLRitorno = strXMLRitorno & "<CLIENTE><CODICE>" & CodCliente & "</CODICE>"
                                    strXMLRitorno = strXMLRitorno & "<COGNOME><![CDATA[" & StringaZeroSeNullo(Cognome) & "]]></COGNOME>"
                                    strXMLRitorno = strXMLRitorno & "<NOME><![CDATA[" & StringaZeroSeNullo(Nome) & "]]></NOME>"
                                    strXMLRitorno = strXMLRitorno & "<CODFISC><![CDATA[" & StringaZeroSeNullo(Codice_Fisc) & "]]></CODFISC>"
                                    strXMLRitorno = strXMLRitorno & "<EMAIL><![CDATA[" & StringaZeroSeNullo(EMail) & "]]></EMAIL>"
                                    strXMLRitorno = strXMLRitorno & "<ETA><![CDATA[" & StringaZeroSeNullo(ETA) & "]]></ETA>"
                                    strXMLRitorno = strXMLRitorno & "<FASCIAETA><![CDATA[" & StringaZeroSeNullo(FasciaEta) & "]]></FASCIAETA>"
                                    strXMLRitorno = strXMLRitorno & "<LIVNAT><![CDATA[" & StringaZeroSeNullo(LivNatatorio) & "]]></LIVNAT>"
                                    strXMLRitorno = strXMLRitorno & "<ID>" & BW_CStr(ID_Corso) & "</ID>"
                                    strXMLRitorno = strXMLRitorno & "<RECUPERO>" & BW_CStr(Recupero) & "</RECUPERO>"

                                    ' Enrolment mode has no per-booking add-on, so only staged
                                    ' sales can turn PAGATO to 0.
                                    Pagato = 1

                                    SQL1 = "SELECT TOP 1 ID " &
                                           " FROM wTmp_VenditeIncas_SQL " &
                                           " WHERE Codice_Cliente=" & CChrQ(CodCliente) &
                                           " AND Tipologia=1 AND " & Parametri
                                    SqlCli2 = GetReaderFromSQL(SQL1, Nothing, 30)
                                    If SqlCli2.HasRows Then
                                        Pagato = 0
                                    End If
                                    SqlCli2.Close()

                                    If OscuraDati <> 0 Then
                                        If Pagato = 0 Then
                                            Pagato = 2
                                        Else
                                            Pagato = 3
                                        End If
                                    End If

                                    strXMLRitorno = strXMLRitorno & "<PAGATO>" & BW_CStr(Pagato) & "</PAGATO>"

                                    ' The attendance window is built as in booking mode: from
                                    ' DaOre minus the tolerance up to, but excluding, AOre, on
                                    ' Datarif.
                                    DaOraPresenze = DateAdd("n", -Tolleranza, DaOre)

                                    If ID_Presenza = 0 Then
                                        SQL1 = "SELECT TOP 1 Presenze_Strutture.ID_Presenza " &
                                               " FROM Presenze INNER JOIN Presenze_Strutture" &
                                               " ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente " &
                                               " WHERE Presenze.Codice_Cliente=" & CChrQ(CodCliente) &
                                               " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Attivita) &
                                               " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) &
                                               " AND Presenze_Strutture.Ora_Presenza>=" & Ora_SqlQ(DaOraPresenze) &
                                               " AND Presenze_Strutture.Ora_Presenza<" & Ora_SqlQ(AOre)
                                        SqlCli2 = GetReaderFromSQL(SQL1, Nothing, 30)
                                        If SqlCli2.HasRows Then
                                            Do While SqlCli2.Read
                                                ID_Presenza = SqlCli2("ID_Presenza")
                                                Exit Do
                                            Loop
                                        End If
                                        SqlCli2.Close()
                                    End If

                                    ' The REGPRE and CANCPRE rules are identical to booking mode:
                                    ' today only, web attendance enabled, and Presenze_Web_Periodo
                                    ' deciding whether the offers come before DaOre.
                                    If Presenze_Web <> 0 Then
                                        If IsMaster = 1 Then
                                            If CDate(DaOre) <= CDate(OraAdesso) Then
                                                If ID_Presenza = 0 Then
                                                    strXMLRitorno = strXMLRitorno & "<REGPRE>1</REGPRE>"
                                                    strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                                Else
                                                    strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                                    strXMLRitorno = strXMLRitorno & "<CANCPRE>1</CANCPRE>"
                                                End If
                                            Else
                                                If Presenze_Web_Periodo = 0 Then
                                                    strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                                    strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                                Else
                                                    If ID_Presenza = 0 Then
                                                        strXMLRitorno = strXMLRitorno & "<REGPRE>1</REGPRE>"
                                                        strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                                    Else
                                                        strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                                        strXMLRitorno = strXMLRitorno & "<CANCPRE>1</CANCPRE>"
                                                    End If
                                                End If
                                            End If
                                        Else
                                            strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                            strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                        End If
                                    Else
                                        strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                        strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                    End If


                                    If ID_Presenza > 0 Then
                                        strXMLRitorno = strXMLRitorno & "<PRESENZA>" & BW_CStr(ID_Presenza) & "</PRESENZA>"
                                    Else
                                        strXMLRitorno = strXMLRitorno & "<PRESENZA>0</PRESENZA>"
                                    End If

                                    strXMLRitorno = strXMLRitorno & "</CLIENTE>"

                                Loop
                            End If
                            SqlCli.Close()

                            SQL1 = "DELETE FROM wTmp_VenditeIncas_SQL " &
                                   " WHERE " & Parametri
                            ' The session's staged rows are deleted once the loop is over, after
                            ' every customer's staging check has run, as in booking mode.
                            RunCommandFromSQL(SQL1, Nothing, 30)

                            ' Enrolment mode reports no waiting list, so ATTESA is always 0.
                            strXMLRitorno = strXMLRitorno & "<ATTESA>0</ATTESA>"
                        ' With APren "1" the course branch lists no real customers. It returns a
                        ' single placeholder CLIENTE carrying the fictitious customer code from
                        ' the settings, with no ATTESA element.
                        Case "1"
                            ' An empty Codice_Cliente_Fittizio makes the call fail. The reply then
                            ' carries ESITO 0 with the message below, and no CLIENTE at all.
                            If Nullo_Vuoto(CodCliFittizio) Then
                                TuttoOK = 0
                                MsgErrore = "Attenzione! L'operatore non è abilitato alla registrazione manuale delle presenze sull'attività selezionata."
                            End If

                            ' TuttoOK is 1 here unless the check above set it to 0, so the
                            ' placeholder is written only when a fictitious customer code exists.
                            If TuttoOK Then
                                ' CODICE is written bare, as for real customers. Staging, add-on
                                ' checks and the attendance search are all skipped for the
                                ' placeholder.
                                strXMLRitorno = strXMLRitorno & "<CLIENTE><CODICE>" & CodCliFittizio & "</CODICE>"
                                strXMLRitorno = strXMLRitorno & "<COGNOME></COGNOME>"
                                strXMLRitorno = strXMLRitorno & "<NOME></NOME>"
                                strXMLRitorno = strXMLRitorno & "<CODFISC></CODFISC>"
                                strXMLRitorno = strXMLRitorno & "<EMAIL></EMAIL>"
                                strXMLRitorno = strXMLRitorno & "<ETA></ETA>"
                                strXMLRitorno = strXMLRitorno & "<FASCIAETA></FASCIAETA>"
                                strXMLRitorno = strXMLRitorno & "<LIVNAT></LIVNAT>"
                                ' ID echoes the IDOrario argument as the caller passed it, not the
                                ' parsed IDOrarioSql used in the queries.
                                strXMLRitorno = strXMLRitorno & "<ID>" & BW_CStr(IDOrario) & "</ID>"
                                ' PAGATO is fixed at 3 whatever OscuraDati holds. The placeholder
                                ' also appends RECUPERO after CANCPRE rather than right after ID.
                                strXMLRitorno = strXMLRitorno & "<PAGATO>3</PAGATO>"
                                strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                strXMLRitorno = strXMLRitorno & "<RECUPERO>0</RECUPERO>"
                                strXMLRitorno = strXMLRitorno & "<PRESENZA>0</PRESENZA>"
                                strXMLRitorno = strXMLRitorno & "</CLIENTE>"
                            End If

                    End Select

                ' Services follow the course booking flow through Gestione_Prenotazioni_Servizi
                ' and ID_Servizio. Age band and swimming level are always empty here.
                Case "2"

                    ' Services use TOP 1, unlike the course settings query. A missing service
                    ' leaves the four values Nothing, which late binding treats as 0, so the
                    ' tolerance falls back to AnticipoPren and both flags come out 0.
                    SQL1 = "SELECT TOP 1 Gratuito, Tolleranza, Presenze_Web, Presenze_Web_Periodo " &
                           " FROM Anagrafica_Servizi " &
                           " WHERE Codice_Servizio=" & CChrQ(Attivita)
                    SqlCli = GetReaderFromSQL(SQL1, Nothing, 30)
                    If SqlCli.HasRows Then
                        Do While SqlCli.Read
                            Gratuito = SqlCli("Gratuito")
                            Tolleranza = SqlCli("Tolleranza")
                            Presenze_Web = SqlCli("Presenze_Web")
                            Presenze_Web_Periodo = SqlCli("Presenze_Web_Periodo")

                            Exit Do
                        Loop
                    End If
                    SqlCli.Close()

                    ' Same fallback as for courses: a service tolerance of 0 uses AnticipoPren.
                    If Tolleranza = 0 Then Tolleranza = QSconto

                    ' Staging here joins Gestione_Prenotazioni_Servizi on the service code, the
                    ' date and ID_Servizio. As for courses, every sale of those customers with
                    ' state 1 or 5 is staged, not only one tied to this service.
                    If Agibile = 1 Then
                        SQL1 = "INSERT INTO wTmp_VenditeIncas_SQL (Codice_Cliente, Cd_Transazione, IDRif, Tipologia, ID_Sessione) " &
                               " SELECT DISTINCT b.Codice_Cliente, b.Cd_Transazione, b.ID_ServicePay, b.Stato_ServicePay, " & ID_Sessione &
                               " FROM Anagrafica_Clienti a INNER JOIN Gestione_Prenotazioni_Servizi e ON a.Codice_Cliente=e.Codice_Cliente" &
                               " INNER JOIN Gestione_Vendite b ON a.Codice_Cliente=b.Codice_Cliente " &
                               " WHERE e.Codice_Servizio=" & CChrQ(Attivita) &
                               " And e.Data_Prenotazione=" & Data_SqlQ(Datarif) &
                               " And e.Enroll<>0 And e.ID_Servizio=" & IDOrarioSql &
                               " And b.Stato_ServicePay IN (1,5)"
                        RunCommandFromSQL(SQL1, Nothing, 30)

                        If DCountQ("*", "wTmp_VenditeIncas_SQL", "ID_Sessione=" & ID_Sessione, 0) > 0 Then
                            Ritorno = Gestione_ServicePay_New(8)
                        End If
                    End If

                    ' As with courses, DISTINCT includes the booking id e.ID. Each service booking
                    ' of the slot gives its own row, ordered by surname.
                    SQL1 = "SELECT DISTINCT a.Codice_Cliente, a.Cognome, a.Nome, a.Codice_Fisc, a.Data_Nascita, YEAR(a.Data_Nascita) AS AnnoNascita, a.EMail, " &
                           " e.ID, e.Ingresso, e.Codice_Abbonamento, e.Codice_Iscrizione, e.ID_Iscrizione, e.ID_Aggiunta, e.ID_Pacchetto, " &
                           " DATEDIFF(month, a.Data_Nascita, getdate()) / 12 AS YY, " &
                           " DATEDIFF(month, a.Data_Nascita, getdate()) % 12 AS MM, " &
                           " '' AS FasciaEta, " &
                           " '' AS LivNatatorio, b.Gratuito " &
                           " FROM Anagrafica_Clienti a INNER JOIN Gestione_Prenotazioni_Servizi e ON a.Codice_Cliente=e.Codice_Cliente INNER JOIN Anagrafica_Servizi b ON e.Codice_Servizio=b.Codice_Servizio " &
                           " WHERE e.Codice_Servizio=" & CChrQ(Attivita) &
                           " AND e.Data_Prenotazione=" & Data_SqlQ(Datarif) &
                           " AND e.Enroll<>0 AND e.ID_Servizio=" & IDOrarioSql &
                           " ORDER BY a.Cognome"
                    SqlCli = GetReaderFromSQL(SQL1, Nothing, 30)
                    If SqlCli.HasRows Then
                        Do While SqlCli.Read
                            CodCliente = SqlCli("Codice_Cliente")
                            Cognome = SqlCli("Cognome")
                            Nome = SqlCli("Nome")
                            EMail = SqlCli("EMail")
                            Gratuito = SqlCli("Gratuito")
                            ID_Corso = SqlCli("ID")
                            ' ID_Presenza comes from the booking's Ingresso, so only service
                            ' bookings with no linked attendance trigger the attendance search
                            ' below.
                            ID_Presenza = SqlCli("Ingresso")
                            CodiceAbbonamento = StringaZeroSeNullo(SqlCli("Codice_Abbonamento"))
                            CodiceIscrizione = StringaZeroSeNullo(SqlCli("Codice_Iscrizione"))
                            ID_Iscrizione = SqlCli("ID_Iscrizione")
                            ID_Aggiunta = SqlCli("ID_Aggiunta")
                            ID_Pacchetto = SqlCli("ID_Pacchetto")

                            Pass = 0
                            If Not Nullo_Vuoto(CodiceAbbonamento) Then
                                Select Case Left(CodiceAbbonamento, 2)
                                    Case "AB"
                                        Pass = DLookUpQ("Pass", "Anagrafica_Abbonamenti", "Codice_Abbonamento=" & CChrQ(CodiceAbbonamento))
                                    Case "PA"
                                        Pass = DLookUpQ("Pass", "Anagrafica_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(CodiceAbbonamento))
                                        ' Here the fallback to Anagrafica_Pacchetti is chosen by
                                        ' Pass = 0, not by an empty lookup result as in the course
                                        ' booking branch.
                                        If Pass = 0 Then
                                            Pass = DLookUpQ("Pass", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(CodiceAbbonamento))
                                        End If
                                End Select
                            End If

                            If Pass = 0 Then
                                Recupero = 0
                            Else
                                Recupero = 2
                            End If

                            If OscuraDati = 0 Then
                                Codice_Fisc = SqlCli("Codice_Fisc")

                                ETA = Nothing
                                Dato = SqlCli("Data_Nascita")
                                If Not Nullo_Vuoto(Dato) Then
                                    ETA = Format(SqlCli("Data_Nascita"), "dd/MM/yyyy") & " - "
                                    Dato = SqlCli("YY")
                                    YY = ZeroSeNullo(Dato)
                                    If YY > 0 Then
                                        ETA = ETA & YY & " a. "
                                    End If
                                    Dato = SqlCli("MM")
                                    MM = ZeroSeNullo(Dato)
                                    If MM > 0 Then
                                        ETA = ETA & MM & " m."
                                    End If
                                End If
                            Else
                                Codice_Fisc = Nothing
                                ETA = Nothing
                            End If

                            FasciaEta = SqlCli("FasciaEta")
                            LivNatatorio = SqlCli("LivNatatorio")

                            strXMLRitorno = strXMLRitorno & "<CLIENTE><CODICE>" & CodCliente & "</CODICE>"
                            strXMLRitorno = strXMLRitorno & "<COGNOME><![CDATA[" & StringaZeroSeNullo(Cognome) & "]]></COGNOME>"
                            strXMLRitorno = strXMLRitorno & "<NOME><![CDATA[" & StringaZeroSeNullo(Nome) & "]]></NOME>"
                            strXMLRitorno = strXMLRitorno & "<CODFISC><![CDATA[" & StringaZeroSeNullo(Codice_Fisc) & "]]></CODFISC>"
                            strXMLRitorno = strXMLRitorno & "<EMAIL><![CDATA[" & StringaZeroSeNullo(EMail) & "]]></EMAIL>"
                            strXMLRitorno = strXMLRitorno & "<ETA><![CDATA[" & StringaZeroSeNullo(ETA) & "]]></ETA>"
                            strXMLRitorno = strXMLRitorno & "<FASCIAETA><![CDATA[" & StringaZeroSeNullo(FasciaEta) & "]]></FASCIAETA>"
                            strXMLRitorno = strXMLRitorno & "<LIVNAT><![CDATA[" & StringaZeroSeNullo(LivNatatorio) & "]]></LIVNAT>"
                            strXMLRitorno = strXMLRitorno & "<ID>" & BW_CStr(ID_Corso) & "</ID>"
                            strXMLRitorno = strXMLRitorno & "<RECUPERO>" & BW_CStr(Recupero) & "</RECUPERO>"

                            Pagato = 1

                            ' Service add-ons use Tipologia 3 and link to the booking through
                            ' Singola_Servizi.
                            SQL1 = "SELECT TOP 1 ID " &
                                   " FROM Gestione_Aggiunte " &
                                   " WHERE Codice_Cliente=" & CChrQ(CodCliente) &
                                   " AND Tipologia=3 AND Codice_Struttura=" & CChrQ(Attivita) &
                                   " AND Singola_Servizi=" & ID_Corso &
                                   " AND Fatto=0"
                            ' A row found here is an open service add-on tied to this booking
                            ' through Singola_Servizi. PAGATO becomes 0, and the staging check
                            ' that follows is skipped.
                            SqlCli2 = GetReaderFromSQL(SQL1, Nothing, 30)
                            If SqlCli2.HasRows Then
                                Pagato = 0
                            End If
                            SqlCli2.Close()

                            If Pagato = 1 Then
                                SQL1 = "SELECT TOP 1 ID " &
                                       " FROM wTmp_VenditeIncas_SQL " &
                                       " WHERE Codice_Cliente=" & CChrQ(CodCliente) &
                                       " AND Tipologia=1 AND " & Parametri
                                SqlCli2 = GetReaderFromSQL(SQL1, Nothing, 30)
                                If SqlCli2.HasRows Then
                                    Pagato = 0
                                End If
                                SqlCli2.Close()
                            End If

                            If OscuraDati <> 0 Then
                                If Pagato = 0 Then
                                    Pagato = 2
                                Else
                                    Pagato = 3
                                End If
                            End If

                            strXMLRitorno = strXMLRitorno & "<PAGATO>" & BW_CStr(Pagato) & "</PAGATO>"

                            ' The service window uses the service's own tolerance, or AnticipoPren
                            ' when that tolerance is 0, subtracted from DaOre.
                            DaOraPresenze = DateAdd("n", -Tolleranza, DaOre)

                            If ID_Presenza = 0 Then
                                SQL1 = "SELECT TOP 1 Presenze_Strutture.ID_Presenza " &
                                       " FROM Presenze INNER JOIN Presenze_Strutture" &
                                       " ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente " &
                                       " WHERE Presenze.Codice_Cliente=" & CChrQ(CodCliente) &
                                       " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Attivita) &
                                       " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) &
                                       " AND Presenze_Strutture.Ora_Presenza>=" & Ora_SqlQ(DaOraPresenze) &
                                       " AND Presenze_Strutture.Ora_Presenza<" & Ora_SqlQ(AOre)
                                SqlCli2 = GetReaderFromSQL(SQL1, Nothing, 30)
                                If SqlCli2.HasRows Then
                                    Do While SqlCli2.Read
                                        ID_Presenza = SqlCli2("ID_Presenza")
                                        Exit Do
                                    Loop
                                End If
                                SqlCli2.Close()
                            End If

                            If Presenze_Web <> 0 Then
                                If IsMaster = 1 Then
                                    If CDate(DaOre) <= CDate(OraAdesso) Then
                                        If ID_Presenza = 0 Then
                                            strXMLRitorno = strXMLRitorno & "<REGPRE>1</REGPRE>"
                                            strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                        Else
                                            strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                            strXMLRitorno = strXMLRitorno & "<CANCPRE>1</CANCPRE>"
                                        End If
                                    Else
                                        If Presenze_Web_Periodo = 0 Then
                                            strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                            strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                        Else
                                            If ID_Presenza = 0 Then
                                                strXMLRitorno = strXMLRitorno & "<REGPRE>1</REGPRE>"
                                                strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                            Else
                                                strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                                strXMLRitorno = strXMLRitorno & "<CANCPRE>1</CANCPRE>"
                                            End If
                                        End If
                                    End If
                                Else
                                    strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                    strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                End If
                            Else
                                strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                            End If


                            If ID_Presenza > 0 Then
                                strXMLRitorno = strXMLRitorno & "<PRESENZA>" & BW_CStr(ID_Presenza) & "</PRESENZA>"
                            Else
                                strXMLRitorno = strXMLRitorno & "<PRESENZA>0</PRESENZA>"
                            End If

                            strXMLRitorno = strXMLRitorno & "</CLIENTE>"

                        Loop
                    End If
                    SqlCli.Close()

                    SQL1 = "DELETE FROM wTmp_VenditeIncas_SQL " &
                           " WHERE " & Parametri
                    RunCommandFromSQL(SQL1, Nothing, 30)

                    ' Same waiting-list rule as for course bookings, read from
                    ' Gestione_Prenotazioni_Servizi.
                    SQL1 = "SELECT TOP 1 e.Codice_Cliente " &
                           " FROM Anagrafica_Clienti a INNER JOIN Gestione_Prenotazioni_Servizi e ON a.Codice_Cliente=e.Codice_Cliente " &
                           " WHERE e.Data_Prenotazione=" & Data_SqlQ(Datarif) &
                           " AND e.Enroll=0 AND e.ID_Servizio=" & IDOrarioSql
                    ' The service waiting-list probe matches on the date, Enroll=0 and
                    ' ID_Servizio. It writes ATTESA 1 when at least one such booking exists,
                    ' otherwise 0.
                    SqlCli = GetReaderFromSQL(SQL1, Nothing, 30)
                    If SqlCli.HasRows Then
                        Do While SqlCli.Read
                            strXMLRitorno = strXMLRitorno & "<ATTESA>1</ATTESA>"
                            Exit Do
                        Loop
                    Else
                        strXMLRitorno = strXMLRitorno & "<ATTESA>0</ATTESA>"
                    End If
                    SqlCli.Close()

                ' Types 3, 4 and 5 are booking slots in Gestione_Prenotazioni, where IDOrario is
                ' its ID and Attivita its Codice2. Only the settings table and the add-on
                ' Tipologia differ by type: 3 reads Anagrafica_Corsi (Tipologia 2), 4 reads
                ' Anagrafica_Servizi (3), and 5 reads Anagrafica_Strutture (1).
                Case "3", "4", "5"
                    ' The inner Select tests TipoAttivita again because the outer Case groups "3",
                    ' "4" and "5". Each inner case reads a different settings table and sets its
                    ' own Tipologia.
                    Select Case TipoAttivita
                        Case "3"
                            SQL1 = "SELECT TOP 1 Gratuito, Tolleranza, Presenze_Web, Presenze_Web_Periodo " &
                                   " FROM Anagrafica_Corsi " &
                                   " WHERE Codice_Corso=" & CChrQ(Attivita)
                            SqlCli = GetReaderFromSQL(SQL1, Nothing, 30)
                            If SqlCli.HasRows Then
                                Do While SqlCli.Read
                                    ' Tipologia is assigned inside the read loop, so it gets a
                                    ' value only when the settings row for Attivita exists.
                                    Tipologia = 2
                                    Gratuito = SqlCli("Gratuito")
                                    Tolleranza = SqlCli("Tolleranza")
                                    Presenze_Web = SqlCli("Presenze_Web")
                                    Presenze_Web_Periodo = SqlCli("Presenze_Web_Periodo")

                                    Exit Do
                                Loop
                            End If
                            SqlCli.Close()

                        Case "4"
                            SQL1 = "SELECT TOP 1 Gratuito, Tolleranza, Presenze_Web, Presenze_Web_Periodo " &
                                   " FROM Anagrafica_Servizi " &
                                   " WHERE Codice_Servizio=" & CChrQ(Attivita)
                            SqlCli = GetReaderFromSQL(SQL1, Nothing, 30)
                            If SqlCli.HasRows Then
                                Do While SqlCli.Read
                                    Tipologia = 3
                                    Gratuito = SqlCli("Gratuito")
                                    Tolleranza = SqlCli("Tolleranza")
                                    Presenze_Web = SqlCli("Presenze_Web")
                                    Presenze_Web_Periodo = SqlCli("Presenze_Web_Periodo")

                                    Exit Do
                                Loop
                            End If
                            SqlCli.Close()

                        Case "5"
                            SQL1 = "SELECT TOP 1 Gratuito, Tolleranza, Presenze_Web, Presenze_Web_Periodo " &
                                   " FROM Anagrafica_Strutture " &
                                   " WHERE Codice_Struttura=" & CChrQ(Attivita)
                            SqlCli = GetReaderFromSQL(SQL1, Nothing, 30)
                            If SqlCli.HasRows Then
                                Do While SqlCli.Read
                                    Tipologia = 1
                                    Gratuito = SqlCli("Gratuito")
                                    Tolleranza = SqlCli("Tolleranza")
                                    Presenze_Web = SqlCli("Presenze_Web")
                                    Presenze_Web_Periodo = SqlCli("Presenze_Web_Periodo")

                                    Exit Do
                                Loop
                            End If
                            SqlCli.Close()
                    End Select

                    ' Same tolerance fallback for booking slots, whichever settings table was read
                    ' above.
                    If Tolleranza = 0 Then Tolleranza = QSconto

                    If Agibile = 1 Then
                        ' Customers are reached through Booking_Clienti.ID_PivotPrenotazione. As
                        ' in the other branches, all their sales with Stato_ServicePay 1 or 5 are
                        ' staged.
                        SQL1 = "INSERT INTO wTmp_VenditeIncas_SQL (Codice_Cliente, Cd_Transazione, IDRif, Tipologia, ID_Sessione) " &
                               " SELECT DISTINCT Gestione_Vendite.Codice_Cliente, Gestione_Vendite.Cd_Transazione, Gestione_Vendite.ID_ServicePay, Gestione_Vendite.Stato_ServicePay, " & ID_Sessione &
                               " FROM Anagrafica_Clienti INNER JOIN Booking_Clienti ON Anagrafica_Clienti.Codice_Cliente=Booking_Clienti.Codice_Cliente INNER JOIN Gestione_Prenotazioni ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione INNER JOIN Gestione_Vendite ON Anagrafica_Clienti.Codice_Cliente=Gestione_Vendite.Codice_Cliente " &
                               " WHERE Gestione_Prenotazioni.Codice2=" & CChrQ(Attivita) &
                               " And Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(Datarif) &
                               " And Gestione_Prenotazioni.ID=" & IDOrarioSql &
                               " And Gestione_Vendite.Stato_ServicePay IN (1,5)"
                        ' RunCommandFromSQL executes the INSERT. Here the slot is matched by
                        ' Gestione_Prenotazioni.ID against IDOrarioSql and by Codice2 against
                        ' Attivita, on Datarif.
                        RunCommandFromSQL(SQL1, Nothing, 30)

                        If DCountQ("*", "wTmp_VenditeIncas_SQL", "ID_Sessione=" & ID_Sessione, 0) > 0 Then
                            Ritorno = Gestione_ServicePay_New(8)
                        End If
                    End If

                    ' This returns one row per Booking_Clienti entry of the chosen slot. Booking
                    ' slots have no Enroll filter, so every linked customer is listed.
                    SQL1 = "SELECT DISTINCT Anagrafica_Clienti.Codice_Cliente, Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, Anagrafica_Clienti.Codice_Fisc, Anagrafica_Clienti.Data_Nascita, YEAR(Anagrafica_Clienti.Data_Nascita) AS AnnoNascita, Anagrafica_Clienti.EMail, " &
                           " Booking_Clienti.ID, Booking_Clienti.ID_PivotPrenotazione, Booking_Clienti.Ingresso, Booking_Clienti.Codice_Abbonamento, Booking_Clienti.Codice_Iscrizione, Booking_Clienti.ID_Iscrizione, Booking_Clienti.ID_Aggiunta, Booking_Clienti.ID_Pacchetto, " &
                           " DATEDIFF(month, Anagrafica_Clienti.Data_Nascita, getdate()) / 12 AS YY, " &
                           " DATEDIFF(month, Anagrafica_Clienti.Data_Nascita, getdate()) % 12 AS MM, " &
                           " '' AS FasciaEta, " &
                           " '' AS LivNatatorio " &
                           " FROM Anagrafica_Clienti INNER JOIN Booking_Clienti ON Anagrafica_Clienti.Codice_Cliente=Booking_Clienti.Codice_Cliente INNER JOIN Gestione_Prenotazioni ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione " &
                           " WHERE Gestione_Prenotazioni.Codice2=" & CChrQ(Attivita) &
                           " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(Datarif) &
                           " AND Gestione_Prenotazioni.ID=" & IDOrarioSql &
                           " ORDER BY Anagrafica_Clienti.Cognome"
                    SqlCli = GetReaderFromSQL(SQL1, Nothing, 30)
                    If SqlCli.HasRows Then
                        Do While SqlCli.Read
                            CodCliente = SqlCli("Codice_Cliente")
                            Cognome = SqlCli("Cognome")
                            Nome = SqlCli("Nome")
                            EMail = SqlCli("EMail")
                            ' ID_Corso holds Booking_Clienti.ID. It is written as ID and is also
                            ' the Singola value the add-on check matches.
                            ID_Corso = SqlCli("ID")
                            SerialePrew = SqlCli("ID_PivotPrenotazione")
                            ' Ingresso on Booking_Clienti plays the same role as on course
                            ' bookings: a nonzero attendance id skips the attendance search for
                            ' this row.
                            ID_Presenza = SqlCli("Ingresso")
                            CodiceAbbonamento = StringaZeroSeNullo(SqlCli("Codice_Abbonamento"))
                            CodiceIscrizione = StringaZeroSeNullo(SqlCli("Codice_Iscrizione"))
                            ' The same Long conversions as in the other branches apply. A NULL
                            ' ID_Iscrizione, ID_Aggiunta or ID_Pacchetto throws and ends the reply
                            ' through the Catch.
                            ID_Iscrizione = SqlCli("ID_Iscrizione")
                            ID_Aggiunta = SqlCli("ID_Aggiunta")
                            ID_Pacchetto = SqlCli("ID_Pacchetto")

                            Pass = 0
                            If Not Nullo_Vuoto(CodiceAbbonamento) Then
                                Select Case Left(CodiceAbbonamento, 2)
                                    Case "AB"
                                        Pass = DLookUpQ("Pass", "Anagrafica_Abbonamenti", "Codice_Abbonamento=" & CChrQ(CodiceAbbonamento))
                                    Case "PA"
                                        Pass = DLookUpQ("Pass", "Anagrafica_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(CodiceAbbonamento))
                                        ' As in the service branch, the fallback to
                                        ' Anagrafica_Pacchetti is chosen by Pass = 0.
                                        If Pass = 0 Then
                                            Pass = DLookUpQ("Pass", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(CodiceAbbonamento))
                                        End If
                                End Select
                            End If


                            If Pass = 0 Then
                                Recupero = 0
                            Else
                                Recupero = 2
                            End If

                            If OscuraDati = 0 Then
                                Codice_Fisc = SqlCli("Codice_Fisc")

                                ETA = Nothing
                                Dato = SqlCli("Data_Nascita")
                                If Not Nullo_Vuoto(Dato) Then
                                    ETA = Format(SqlCli("Data_Nascita"), "dd/MM/yyyy") & " - "
                                    Dato = SqlCli("YY")
                                    YY = ZeroSeNullo(Dato)
                                    If YY > 0 Then
                                        ETA = ETA & YY & " a. "
                                    End If
                                    Dato = SqlCli("MM")
                                    MM = ZeroSeNullo(Dato)
                                    If MM > 0 Then
                                        ETA = ETA & MM & " m."
                                    End If
                                End If
                            Else
                                Codice_Fisc = Nothing
                                ETA = Nothing
                            End If

                            FasciaEta = SqlCli("FasciaEta")
                            LivNatatorio = SqlCli("LivNatatorio")

                            strXMLRitorno = strXMLRitorno & "<CLIENTE><CODICE>" & CodCliente & "</CODICE>"
                            strXMLRitorno = strXMLRitorno & "<COGNOME><![CDATA[" & StringaZeroSeNullo(Cognome) & "]]></COGNOME>"
                            strXMLRitorno = strXMLRitorno & "<NOME><![CDATA[" & StringaZeroSeNullo(Nome) & "]]></NOME>"
                            strXMLRitorno = strXMLRitorno & "<CODFISC><![CDATA[" & StringaZeroSeNullo(Codice_Fisc) & "]]></CODFISC>"
                            strXMLRitorno = strXMLRitorno & "<EMAIL><![CDATA[" & StringaZeroSeNullo(EMail) & "]]></EMAIL>"
                            strXMLRitorno = strXMLRitorno & "<ETA><![CDATA[" & StringaZeroSeNullo(ETA) & "]]></ETA>"
                            strXMLRitorno = strXMLRitorno & "<FASCIAETA><![CDATA[" & StringaZeroSeNullo(FasciaEta) & "]]></FASCIAETA>"
                            strXMLRitorno = strXMLRitorno & "<LIVNAT><![CDATA[" & StringaZeroSeNullo(LivNatatorio) & "]]></LIVNAT>"
                            strXMLRitorno = strXMLRitorno & "<ID>" & BW_CStr(ID_Corso) & "</ID>"
                            strXMLRitorno = strXMLRitorno & "<RECUPERO>" & BW_CStr(Recupero) & "</RECUPERO>"

                            Pagato = 1

                            ' Tipologia here is the value set while reading the settings above.
                            ' Booking add-ons link through Singola, the Booking_Clienti row id.
                            SQL1 = "SELECT TOP 1 ID " &
                                   " FROM Gestione_Aggiunte " &
                                   " WHERE Codice_Cliente=" & CChrQ(CodCliente) &
                                   " AND Tipologia=" & Tipologia &
                                   " AND Codice_Struttura=" & CChrQ(Attivita) &
                                   " AND Singola=" & ID_Corso &
                                   " AND Fatto=0"
                            ' The add-on check filters on the Tipologia chosen with the settings
                            ' table. A course-type booking slot looks for add-ons of type 2, a
                            ' service slot for type 3, and a structure slot for type 1.
                            SqlCli2 = GetReaderFromSQL(SQL1, Nothing, 30)
                            If SqlCli2.HasRows Then
                                Pagato = 0
                            End If
                            SqlCli2.Close()

                            If Pagato = 1 Then
                                SQL1 = "SELECT TOP 1 ID " &
                                       " FROM wTmp_VenditeIncas_SQL " &
                                       " WHERE Codice_Cliente=" & CChrQ(CodCliente) &
                                       " AND Tipologia=1 AND " & Parametri
                                SqlCli2 = GetReaderFromSQL(SQL1, Nothing, 30)
                                If SqlCli2.HasRows Then
                                    Pagato = 0
                                End If
                                SqlCli2.Close()
                            End If

                            If OscuraDati <> 0 Then
                                If Pagato = 0 Then
                                    Pagato = 2
                                Else
                                    Pagato = 3
                                End If
                            End If

                            strXMLRitorno = strXMLRitorno & "<PAGATO>" & BW_CStr(Pagato) & "</PAGATO>"

                            DaOraPresenze = DateAdd("n", -Tolleranza, DaOre)

                            If ID_Presenza = 0 Then
                                SQL1 = "SELECT TOP 1 Presenze_Strutture.ID_Presenza " &
                                       " FROM Presenze INNER JOIN Presenze_Strutture" &
                                       " ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente " &
                                       " WHERE Presenze.Codice_Cliente=" & CChrQ(CodCliente) &
                                       " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Attivita) &
                                       " AND Presenze.Data_Presenza=" & Data_SqlQ(Datarif) &
                                       " AND Presenze_Strutture.Ora_Presenza>=" & Ora_SqlQ(DaOraPresenze) &
                                       " AND Presenze_Strutture.Ora_Presenza<" & Ora_SqlQ(AOre)
                                SqlCli2 = GetReaderFromSQL(SQL1, Nothing, 30)
                                If SqlCli2.HasRows Then
                                    Do While SqlCli2.Read
                                        ID_Presenza = SqlCli2("ID_Presenza")
                                        Exit Do
                                    Loop
                                End If
                                SqlCli2.Close()
                            End If

                            If Presenze_Web <> 0 Then
                                If IsMaster = 1 Then
                                    If CDate(DaOre) <= CDate(OraAdesso) Then
                                        If ID_Presenza = 0 Then
                                            strXMLRitorno = strXMLRitorno & "<REGPRE>1</REGPRE>"
                                            strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                        Else
                                            strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                            strXMLRitorno = strXMLRitorno & "<CANCPRE>1</CANCPRE>"
                                        End If
                                    Else
                                        If Presenze_Web_Periodo = 0 Then
                                            strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                            strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                        Else
                                            If ID_Presenza = 0 Then
                                                strXMLRitorno = strXMLRitorno & "<REGPRE>1</REGPRE>"
                                                strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                            Else
                                                strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                                strXMLRitorno = strXMLRitorno & "<CANCPRE>1</CANCPRE>"
                                            End If
                                        End If
                                    End If
                                Else
                                    strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                    strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                                End If
                            Else
                                strXMLRitorno = strXMLRitorno & "<REGPRE>0</REGPRE>"
                                strXMLRitorno = strXMLRitorno & "<CANCPRE>0</CANCPRE>"
                            End If


                            If ID_Presenza > 0 Then
                                strXMLRitorno = strXMLRitorno & "<PRESENZA>" & BW_CStr(ID_Presenza) & "</PRESENZA>"
                            Else
                                strXMLRitorno = strXMLRitorno & "<PRESENZA>0</PRESENZA>"
                            End If

                            strXMLRitorno = strXMLRitorno & "</CLIENTE>"

                        Loop
                    End If
                    SqlCli.Close()

                    SQL1 = "DELETE FROM wTmp_VenditeIncas_SQL " &
                           " WHERE " & Parametri
                    ' The session's staged rows are removed after the loop, as in the other
                    ' branches, once every customer's PAGATO check has read them.
                    RunCommandFromSQL(SQL1, Nothing, 30)

                    ' Booking slots report no waiting list, so ATTESA is always 0.
                    strXMLRitorno = strXMLRitorno & "<ATTESA>0</ATTESA>"
            End Select
        Catch ex As Exception
            ' The error message goes into ERRMSG and the log. CLIENTE text already appended stays
            ' in the reply ahead of ESITO.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString()
            ' Inside a Visual Basic Catch block the Err object reflects the caught exception, so
            ' Err.Number in this log entry belongs to the same error as MsgErrore.
            WriteLog("Funzione: " & NomeFunz & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' ESITO DELLA FUNZIONE
            strXMLRitorno = strXMLRitorno & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            ' MESSAGGIO D'ERRORE RESTITUITO DALLA FUNZIONE
            strXMLRitorno = strXMLRitorno & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            ' FINE PARAMETRI DI RISPOSTA
            strXMLRitorno = strXMLRitorno & "</CLIENTI>"

            ' The return value is set in Finally, so every path that enters the Try returns text
            ' ending with ESITO, ERRMSG and the closing CLIENTI tag.
            Clienti_Attivita_Presenze = strXMLRitorno

            SqlCli = Nothing
            SqlCli2 = Nothing
            ' The shared connection is closed here on every path through the Try.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try
    End Function

End Class
