Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports System.Web
Imports System.Security.Cryptography
Imports System.Net.NetworkInformation
Imports System.Data.OleDb
Imports MimeKit
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports System.Net.Mime.MediaTypeNames
Imports System.Text.RegularExpressions

Partial Public Class clsWebClass

    ''' <summary>
    ''' Settles a client's pending web-booked charges, either by opening an external payment request
    ''' (op "1") or by spending money-card credit (op "2"), and returns an XML envelope holding an
    ''' HTML confirmation body, a subject, two email addresses, an outcome flag and an error text.
    ''' Every unbilled item of the client is first copied into the staging table wTmp_Vendite_SQL
    ''' under a fresh ID_Sessione. Those rows then receive issuer, document counters, VAT and area,
    ''' and are grouped into transactions, each numbered from counter type 32 and written to
    ''' Gestione_Vendite. The shared TuttoOK and MsgErrore carry the outcome from stage to stage,
    ''' and each stage runs only while TuttoOK is 1. The shared connection cnGlob is opened on entry
    ''' and closed in Finally.
    ''' </summary>
    Public Function Carrello_Vendite_Regolarizza(ByRef op As String, ByRef Cliente As String) As String
        Dim sSQL As String
        Dim xMsg As String
        Dim Codice As String
        Dim appData As String
        Dim appData1 As String
        Dim Contatore As String

        Dim Descrizione As Object
        Dim NomeFattura As Object
        Dim CognomeFattura As Object
        Dim Cognome As Object
        Dim IndirizzoFattura As Object
        Dim EMailFattura As Object
        Dim CittaFattura As Object
        Dim Importo_Riga As Object
        Dim ImportoT_R As Object
        Dim Velocita As Object
        Dim Scadenze As Object
        Dim Operatore As Object
        Dim Contatore_Fatture As Object
        Dim Contatore_RI As Object
        Dim Contatore_FA As Object
        Dim Contatore_SC As Object
        Dim IDM As Object
        Dim Cd_MoneyCard As Integer
        Dim Descrizi As String
        Dim IDRif As Integer
        Dim Residuo As Object
        Dim Num_MC As Integer

        Dim ID_Pacchetto As Object
        Dim EF As Object
        Dim NoteEF As Object
        Dim Cd_Iva2 As Object
        Dim Cd_Iva_S As Object
        Dim Pre_Iva As Object
        Dim ID_T As Object
        Dim Cd_Intestazione As Object
        Dim RagSoc As Object

        Dim RecordExist As Boolean

        Dim VendNote As Object
        Dim ANote As Object

        Dim dbReader As SqlDataReader
        Dim dbReader1 As SqlDataReader
        Dim ImportoT As Object
        Dim ImportoU As Object
        Dim IDNew As Object
        Dim TotaleD As Object
        Dim RowsCount As Short

        Dim arMC() As TipoMCArray
        Dim var_i As Object

        Dim Giorni_Validita As Integer
        Dim Cd_Pagamento_PayPal As Object
        Dim Cd_Iva As Object
        Dim Cd_Pagamento_Banca As String
        Dim Stringa_Causale As String
        Dim Cd_Contatto_Banca As String
        Dim Cd_CausMag_Carico As Integer
        Dim Obbligo_Doc_Associati As Object
        Dim Num_Doc_Partenza As Integer
        Dim Vendite_Singole As Object
        Dim DescrizioneB As String
        Dim APIKey_ServicePay As String
        Dim Merchant_ServicePay As Object
        Dim SecretKey_ServicePay As String
        Dim DB_Unico As String

        Dim DP_Bar As String
        Dim DP_Pren As String
        Dim DP_Multi As String
        Dim DP_Scad As String
        Dim DP_Abb As String
        Dim DP_Cons As String
        Dim DP_InsGS As String
        Dim DP_InsOBL As String
        Dim DP_InsPT As String

        Dim mySubject As String
        Dim mySenderName As String
        Dim mySenderEMailAddress As String
        Dim myDestEMailName As String
        Dim myDestEMailAddress As String
        Dim myAttachment As String
        Dim SendMail As Integer

        Dim Telefono1 As Object
        Dim Telefono2 As Object
        Dim Causaleq As Object
        Dim Indirizzoq As Object

        Dim Email_Palestra As Object
        Dim Nome_Palestra As Object

        Dim EasyP_Abb As Integer
        Dim EasyP_Pac As Integer
        Dim EasyP_Pre As Integer
        Dim EasyP_Art As Integer
        Dim EasyP_SF As Integer
        Dim EasyP_MC As Integer

        Dim Cd_Pagamento_SP As Object
        Dim Tit_SP As Object

        Dim Data_Oggi As String
        Dim Data_Dom As Object
        Dim Ora_Oggi As String

        Dim Dom As Object
        Dim Err As Object

        Dim Cd_Carta_Credito As String
        Dim Obbligo_Doc_Associati_Carta As String
        Dim Tutto_OK_Carta As Integer

        Dim BODYHTML As String
        Dim OGGETTO As String

        ' Today's date and tomorrow's date are formatted once as dd/MM/yyyy strings, and the time
        ' once as HH:mm. Every row written in this call therefore carries the same stamp. DateAdd
        ' rolls over month and year ends, so Data_Dom is the calendar day after Data_Oggi. It
        ' becomes the due date of the pending payment rows created for op "1".
        Data_Oggi = Format(Today, "dd/MM/yyyy")
        Data_Dom = Format(DateAdd(DateInterval.Day, 1, Today), "dd/MM/yyyy")
        Ora_Oggi = Format(Now(), "HH:mm")

        BODYHTML = "<PAGAMENTO>"
        BODYHTML = BODYHTML + "<BODYHTML>"

        ' A new random ID_Sessione tags every row this call inserts into wTmp_Vendite_SQL and
        ' wTmp_VenditeIncas_SQL. Every later query filters on it and so picks up only this call's
        ' rows. It is concatenated into SQL without quotes, both in WHERE clauses and in VALUES
        ' lists, so the value Genera_Random returns has to be numeric for those statements to
        ' parse.
        ID_Sessione = Genera_Random()

        ' Dom is the WHERE fragment reused by almost every later statement on the staging tables.
        ' It has a leading space and no table prefix, so it works on its own after WHERE and also
        ' after AND. In the UPDATE…FROM statements that join a second table, the bare ID_Sessione
        ' column has to resolve to the staging table only.
        Dom = " ID_Sessione=" & ID_Sessione


        Dim dbReaderAux As SqlDataReader

        Try
            ' cnGlob is shared state. It is opened here, with strConnection, only when it is not
            ' already open. The Finally block closes it whenever it is open, so the connection
            ' never stays open after this method returns, even if it was open on entry.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' The local Err hides the Visual Basic Err object and works only as a flag. It is 1 in
            ' normal flow and 2 just while the counter semaphore is held, so the Catch block knows
            ' whether to release it. TuttoOK starts at 1, meaning success, and MsgErrore starts
            ' empty. Each validation below sets TuttoOK to 0 and a message, which skips every
            ' later stage.
            Err = 1
            MsgErrore = Nothing
            TuttoOK = 1

            ' General settings: the payment-mode code, the default VAT code, whether default
            ' document counters are enforced, whether each staging line is billed as its own
            ' transaction, and the EasyP_ switches that enable each item category for op "1".
            sSQL = "SELECT Cd_Pagamento_PayPal, Cd_Iva, Obbligo_Doc_Associati, Vendite_Singole, APIKey_ServicePay, Merchant_ServicePay, SecretKey_ServicePay, " _
                & " EasyP_Abb, EasyP_Pac, EasyP_Pre, EasyP_Art, EasyP_SF, EasyP_MC, DB_Unico " _
                & " FROM Impostazioni_Funzionamento"
            dbReaderAux = GetReaderFromSQL(sSQL, Nothing, 30)
            ' Only the first settings row is read, because of Exit While. With no row the settings
            ' stay unset and the EasyP_ integers stay 0. In that case op "1" stages nothing, and
            ' the count check further down turns this into an error.
            If dbReaderAux.HasRows Then
                While dbReaderAux.Read
                    Cd_Pagamento_PayPal = dbReaderAux("Cd_Pagamento_PayPal")
                    Cd_Iva = dbReaderAux("Cd_Iva")
                    Obbligo_Doc_Associati = dbReaderAux("Obbligo_Doc_Associati")
                    Vendite_Singole = dbReaderAux("Vendite_Singole")
                    APIKey_ServicePay = dbReaderAux("APIKey_ServicePay")
                    Merchant_ServicePay = dbReaderAux("Merchant_ServicePay")
                    SecretKey_ServicePay = dbReaderAux("SecretKey_ServicePay")
                    DB_Unico = dbReaderAux("DB_Unico")
                    EasyP_Abb = dbReaderAux("EasyP_Abb")
                    EasyP_Pac = dbReaderAux("EasyP_Pac")
                    EasyP_Pre = dbReaderAux("EasyP_Pre")
                    EasyP_Art = dbReaderAux("EasyP_Art")
                    EasyP_SF = dbReaderAux("EasyP_SF")
                    EasyP_MC = dbReaderAux("EasyP_MC")
                    Exit While
                End While
            End If
            dbReaderAux.Close()

            ' The gym name and contact email come from the first row of Impostazioni_Palestra. The
            ' name appears in the confirmation text and the email is returned in EMAILCENTRO. With
            ' no row both stay unset.
            sSQL = "SELECT Email, Palestra" _
                & " FROM Impostazioni_Palestra"
            dbReaderAux = GetReaderFromSQL(sSQL, Nothing, 30)
            If dbReaderAux.HasRows Then
                While dbReaderAux.Read
                    Email_Palestra = dbReaderAux("Email")
                    Nome_Palestra = dbReaderAux("Palestra")
                    Exit While
                End While
            End If
            dbReaderAux.Close()

            ' op chooses the payment route. For "1", an active payment mode with Tipo_Integrazione
            ' 2 must exist; its Cd_Pagamento later becomes Tipo_Scadenza of the pending payment
            ' rows. For "2" no lookup is needed. Any other op value sets no subject, stages
            ' nothing and ends at the empty-staging error.
            Select Case op
                Case "1"
                    sSQL = "SELECT Cd_Pagamento" _
                        & " FROM Tabella_Pagamento " _
                        & " WHERE Attivo<>0 AND Tipo_Integrazione=2"
                    dbReaderAux = GetReaderFromSQL(sSQL, Nothing, 30)
                    If dbReaderAux.HasRows Then
                        While dbReaderAux.Read
                            Cd_Pagamento_SP = dbReaderAux("Cd_Pagamento")
                            Exit While
                        End While
                    Else
                        TuttoOK = 0
                        MsgErrore = "Attenzione! Inserire la modalità di pagamento per l'integrazione con Service Pay."
                    End If
                    dbReaderAux.Close()

                    ' Tit_SP is the text returned in the OGGETTO element of the envelope, one
                    ' fixed text per route.
                    Tit_SP = "Conferma attivazione procedura di pagamento"

                Case "2"
                    Tit_SP = "Conferma pagamento con money card"

            End Select
            If TuttoOK = 1 Then
                ' Reads the client's name, address and email. The LEFT JOIN keeps the client even
                ' when the city code matches no Anagrafica_Citta row; the city part of the address
                ' is then empty. When Cliente matches no client, the name fields stay unset and
                ' the email check inside the loop never runs.
                sSQL = "SELECT TOP 1 Cognome, Nome, Indirizzo, EMail, Anagrafica_Clienti.CAP, Anagrafica_Clienti.Provincia, Anagrafica_Citta.Descrizione AS Citta " _
                    & " FROM Anagrafica_Clienti LEFT JOIN Anagrafica_Citta ON Anagrafica_Clienti.Codice_Citta=Anagrafica_Citta.Codice_Citta " _
                    & " WHERE Codice_Cliente=" & CChrQ(Cliente)
                dbReaderAux = GetReaderFromSQL(sSQL, Nothing, 30)
                If dbReaderAux.HasRows Then
                    While dbReaderAux.Read
                        ' Cognome holds surname then first name and is the client label written to
                        ' Log_Operatore. NomeFattura and CognomeFattura feed the greeting and the
                        ' billing block. IndirizzoFattura joins street, city, province in brackets
                        ' and postal code in that order, separated by spaces.
                        Cognome = dbReaderAux("Cognome") & " " & dbReaderAux("Nome")
                        NomeFattura = dbReaderAux("Nome")
                        CognomeFattura = dbReaderAux("Cognome")
                        IndirizzoFattura = dbReaderAux("Indirizzo") & " " & dbReaderAux("Citta") & " (" & dbReaderAux("Provincia") & ") " & dbReaderAux("CAP")
                        ' An email address is required only for op "1". The confirmation text for
                        ' that route tells the client to wait for a mail from the payment
                        ' platform. Money-card payment proceeds without an address, and
                        ' EMAILCLIENTE is then built from the unset value.
                        If Nullo_Vuoto(dbReaderAux("Email")) = False Then
                            EMailFattura = dbReaderAux("EMail")
                        Else
                            If op = "1" Then
                                TuttoOK = 0
                                MsgErrore = "Attenzione! L'utente non possiede un indirizzo di posta elettronica. Impossibile procedere con il pagamento."
                            End If
                        End If
                        Exit While
                    End While
                End If
                dbReaderAux.Close()

                ' Each INSERT…SELECT copies one kind of unbilled item into the staging table. An
                ' item qualifies when Fatto is 0, Web_Pren is set and its amount is positive. The
                ' row gets a Modalita code that later decides how it is billed: 'Pacchetto' 0,
                ' 'Prenotazione' 3, 'Abbonamento' 4, 'Articolo' 5, 'Ricarica' 9, and 'Scadenza'
                ' 10–12 or 21–23.
                Select Case op
                    Case "1"
                        ' EasyP_Abb enables the 'Abbonamento' rows and also both package inserts
                        ' inside the same block. Turning it off therefore hides packages from op
                        ' "1" too.
                        If EasyP_Abb Then
                            ' Descrizione2 takes Note_EF only when the subscription type has its
                            ' Des_EF flag set; otherwise it is NULL. Codice holds the
                            ' Cd_Iscrizione of the enrolment. Codice_Consulente holds the
                            ' subscription type code, which the issuer and counter passes later
                            ' match against Gestione_Ragioni_Sociali and Gestione_Documenti.
                            sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Descrizione2,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_IVA,Note_Sconto,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                                & " SELECT 'Abbonamento', Gestione_Iscrizioni.Cd_Iscrizione, Gestione_Iscrizioni.Descrizione, CASE WHEN Anagrafica_Abbonamenti.Des_EF<>0 THEN Anagrafica_Abbonamenti.Note_EF ELSE Null END, Gestione_Iscrizioni.Costo_Iscrizione, Gestione_Iscrizioni.Data_Inizio, Gestione_Iscrizioni.Sconto, Gestione_Iscrizioni.Codice_Abbonamento, 4, Anagrafica_Abbonamenti.Cd_IVA, Gestione_Iscrizioni.Note_Sconto, Gestione_Iscrizioni.Cd_Intestazione, Gestione_Iscrizioni.Codice_Centro, " & ID_Sessione _
                                & " FROM Gestione_Iscrizioni INNER JOIN Anagrafica_Abbonamenti ON Gestione_Iscrizioni.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " _
                                & " WHERE Gestione_Iscrizioni.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Iscrizioni.Web_Pren<>0 AND Gestione_Iscrizioni.Fatto=0 AND Gestione_Iscrizioni.Costo_Iscrizione>0 AND Gestione_Iscrizioni.Web_Pren<>0"

                            RunCommandFromSQL(sSQL, Nothing, 30)

                            ' Rows that share an ID_Pacchetto collapse into one staging line.
                            ' Their amounts are summed, the earliest start date is kept, and
                            ' HAVING drops packages whose total is not positive. Example: rows of
                            ' 20, 15 and 0 with equal grouping columns give one line of 35. Rows
                            ' that differ in a grouped column, such as Sconto or Note_Sconto, stay
                            ' separate lines.
                            sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Descrizione2,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_Iva,Note_Sconto,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                                & " SELECT 'Pacchetto m.', Gestione_Aggiunte.ID_Pacchetto, Anagrafica_Pacchetti_Multipli.Descrizione, CASE WHEN Anagrafica_Pacchetti_Multipli.Des_EF<>0 THEN Anagrafica_Pacchetti_Multipli.Note_EF ELSE Null END, SUM(Gestione_Aggiunte.Costo_Aggiunta), MIN(Gestione_Aggiunte.Data_Inizio), Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Codice_PacchettoM, 0, Anagrafica_Pacchetti_Multipli.Cd_Iva, Gestione_Aggiunte.Note_Sconto, Gestione_Aggiunte.Cd_Intestazione, Gestione_Aggiunte.Codice_Centro, " & ID_Sessione _
                                & " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti_Multipli ON Gestione_Aggiunte.Codice_PacchettoM=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " _
                                & " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Web_Pren<>0 AND Gestione_Aggiunte.Fatto=0 AND Gestione_Aggiunte.ID_Pacchetto>0 " _
                                & " GROUP BY Gestione_Aggiunte.ID_Pacchetto, Anagrafica_Pacchetti_Multipli.Descrizione, CASE WHEN Anagrafica_Pacchetti_Multipli.Des_EF<>0 THEN Anagrafica_Pacchetti_Multipli.Note_EF ELSE Null END, Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Codice_PacchettoM, Anagrafica_Pacchetti_Multipli.Cd_Iva, Gestione_Aggiunte.Note_Sconto, Gestione_Aggiunte.Cd_Intestazione, Gestione_Aggiunte.Codice_Centro " _
                                & " HAVING SUM(Gestione_Aggiunte.Costo_Aggiunta)>0"
                            RunCommandFromSQL(sSQL, Nothing, 30)

                            ' Single packages are staged one row at a time. Codice is also the
                            ' ID_Pacchetto here, and Modalita is 0 as for multiple packages. At
                            ' billing time the two kinds are told apart by trying
                            ' Anagrafica_Pacchetti first and Anagrafica_Pacchetti_Multipli second.
                            sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Descrizione2,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_Iva,Note_Sconto,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                                & " SELECT 'Pacchetto s.', Gestione_Aggiunte.ID_Pacchetto, Anagrafica_Pacchetti.Descrizione, CASE WHEN Anagrafica_Pacchetti.Des_EF<>0 THEN Anagrafica_Pacchetti.Note_EF ELSE Null END, Gestione_Aggiunte.Costo_Aggiunta, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Codice_Pacchetto, 0, Anagrafica_Pacchetti.Cd_Iva, Gestione_Aggiunte.Note_Sconto, Gestione_Aggiunte.Cd_Intestazione, Gestione_Aggiunte.Codice_Centro, " & ID_Sessione _
                                & " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti ON Gestione_Aggiunte.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto " _
                                & " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Web_Pren<>0 AND Gestione_Aggiunte.Fatto=0 AND Gestione_Aggiunte.ID_Pacchetto>0 AND Gestione_Aggiunte.Costo_Aggiunta>0"

                            RunCommandFromSQL(sSQL, Nothing, 30)
                        End If
                        'EasyP_Art
                        If EasyP_Art Then
                            ' The amount is Prezzo_Unitario × Qta, so 3 × 2.50 gives 7.50, and the
                            ' quantity itself is kept in Tipo. Codice is the Gestione_Bar row ID,
                            ' which later selects the row to bill. Codice_Consulente is the
                            ' article code used for issuer, counter and money-card matching.
                            sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_IVA,Note_Sconto,Tipo,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                                & " SELECT 'Articolo', Gestione_Bar.ID, Anagrafica_Articoli.Descrizione, (Gestione_Bar.Prezzo_Unitario*Gestione_Bar.Qta), Gestione_Bar.Data_Acquisto, Gestione_Bar.Sconto, Gestione_Bar.Codice_Articolo, 5, Anagrafica_Articoli.Cd_IVA, Gestione_Bar.Note_Sconto, Gestione_Bar.Qta, Gestione_Bar.Cd_Intestazione, Gestione_Bar.Codice_Centro, " & ID_Sessione _
                                & " FROM Gestione_Bar INNER JOIN Anagrafica_Articoli ON Gestione_Bar.Codice_Articolo=Anagrafica_Articoli.Codice_Articolo " _
                                & " WHERE Gestione_Bar.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Bar.Web_Pren<>0 AND Gestione_Bar.Fatto=0 AND (Gestione_Bar.Prezzo_Unitario*Gestione_Bar.Qta)>0 AND Gestione_Bar.Web_Pren<>0"

                            RunCommandFromSQL(sSQL, Nothing, 30)
                        End If

                        If EasyP_Pre Then
                            ' Bookings are staged by three inserts that differ only in the
                            ' catalogue joined on Codice_Struttura: structures, courses or
                            ' services. A row qualifies when any of Singola, Singola_Corsi or
                            ' Singola_Servizi is positive. Codice_Centro comes from the joined
                            ' catalogue rather than from the booking row.
                            sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_Iva,Note_Sconto,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                                    & " SELECT 'Prenotazione', Gestione_Aggiunte.ID, Anagrafica_Strutture.Descrizione, Gestione_Aggiunte.Costo_Aggiunta, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Codice_Struttura, 3, Anagrafica_Strutture.Cd_Iva, Gestione_Aggiunte.Note_Sconto, Gestione_Aggiunte.Cd_Intestazione, Anagrafica_Strutture.Codice_Centro, " & ID_Sessione _
                                    & " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Strutture ON Gestione_Aggiunte.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " _
                                    & " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Web_Pren<>0 AND Gestione_Aggiunte.Fatto=0 AND (Gestione_Aggiunte.Singola+Gestione_Aggiunte.Singola_Corsi+Gestione_Aggiunte.Singola_Servizi>0) AND Gestione_Aggiunte.Costo_Aggiunta>0"

                            RunCommandFromSQL(sSQL, Nothing, 30)

                            sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_Iva,Note_Sconto,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                                & " SELECT 'Prenotazione', Gestione_Aggiunte.ID, Anagrafica_Corsi.Descrizione, Gestione_Aggiunte.Costo_Aggiunta, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Codice_Struttura, 3, Anagrafica_Corsi.Cd_Iva, Gestione_Aggiunte.Note_Sconto, Gestione_Aggiunte.Cd_Intestazione, Anagrafica_Corsi.Codice_Centro, " & ID_Sessione _
                                & " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Corsi ON Gestione_Aggiunte.Codice_Struttura=Anagrafica_Corsi.Codice_Corso " _
                                & " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Web_Pren<>0 AND Gestione_Aggiunte.Fatto=0 AND (Gestione_Aggiunte.Singola+Gestione_Aggiunte.Singola_Corsi+Gestione_Aggiunte.Singola_Servizi>0) AND Gestione_Aggiunte.Costo_Aggiunta>0"

                            RunCommandFromSQL(sSQL, Nothing, 30)

                            sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_Iva,Note_Sconto,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                                & " SELECT 'Prenotazione', Gestione_Aggiunte.ID, Anagrafica_Servizi.Descrizione, Gestione_Aggiunte.Costo_Aggiunta, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Codice_Struttura, 3, Anagrafica_Servizi.Cd_Iva, Gestione_Aggiunte.Note_Sconto, Gestione_Aggiunte.Cd_Intestazione, Anagrafica_Servizi.Codice_Centro, " & ID_Sessione _
                                & " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Servizi ON Gestione_Aggiunte.Codice_Struttura=Anagrafica_Servizi.Codice_Servizio " _
                                & " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Web_Pren<>0 AND Gestione_Aggiunte.Fatto=0 AND (Gestione_Aggiunte.Singola+Gestione_Aggiunte.Singola_Corsi+Gestione_Aggiunte.Singola_Servizi>0) AND Gestione_Aggiunte.Costo_Aggiunta>0"

                            RunCommandFromSQL(sSQL, Nothing, 30)
                        End If

                        If EasyP_SF Then
                            ' The CASE turns Tipo_Certificato 1–6 into Modalita 10, 11, 12, 21, 22
                            ' and 23. Any other value yields NULL, and the Modalita<>9 filters of
                            ' the money-card path then exclude the line. ID_Pacchetto carries
                            ' ID_Scadenza and Codice_Consulente is NULL, which is why later
                            ' matching for these lines goes through ID_Pacchetto. Items already
                            ' paid or flagged DaConsegnare are skipped.
                            sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_IVA,Note_Sconto,ID_Pacchetto,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                                & " SELECT 'Scadenza', AnagraficaC_Clienti.ID, ScadenzeFisse_Dettaglio.Scadenza, AnagraficaC_Clienti.Costo_Certificato, AnagraficaC_Clienti.Data_Rinnovo, AnagraficaC_Clienti.Sconto, Null, CASE AnagraficaC_Clienti.Tipo_Certificato WHEN 1 THEN 10 WHEN 2 THEN 11 WHEN 3 THEN 12 WHEN 4 THEN 21 WHEN 5 THEN 22 WHEN 6 THEN 23" _
                                & " END, ScadenzeFisse_Dettaglio.Cd_Iva, AnagraficaC_Clienti.Note_Sconto, AnagraficaC_Clienti.ID_Scadenza, AnagraficaC_Clienti.Cd_Intestazione, ScadenzeFisse_Dettaglio.Codice_Centro, " & ID_Sessione _
                                & " FROM AnagraficaC_Clienti INNER JOIN ScadenzeFisse_Dettaglio ON AnagraficaC_Clienti.ID_Scadenza=ScadenzeFisse_Dettaglio.ID_Scadenza " _
                                & " WHERE AnagraficaC_Clienti.Codice_Cliente=" & CChrQ(Cliente) _
                                & " AND AnagraficaC_Clienti.Web_Pren<>0 AND AnagraficaC_Clienti.Pagato=0 AND AnagraficaC_Clienti.DaConsegnare=0 AND AnagraficaC_Clienti.Fatto=0 AND AnagraficaC_Clienti.ID_Scadenza>0"

                            RunCommandFromSQL(sSQL, Nothing, 30)
                        End If

                        If EasyP_MC Then
                            ' Only card top-ups of the client's own cards are staged, and gift
                            ' top-ups (Ricarica_Omaggio non-zero) are excluded. ID_Pacchetto
                            ' carries the card type ID_TipoMC, which later selects the issuer and
                            ' counters. Only op "1" stages Modalita 9 lines.
                            sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_IVA,Note_Sconto,ID_Pacchetto,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                                & " SELECT 'Ricarica', Gestione_MoneyCard_Ricarica.ID, Tabella_MoneyCard.Descrizi, Gestione_MoneyCard_Ricarica.Importo, Gestione_MoneyCard_Ricarica.Data_Ricarica, Gestione_MoneyCard_Ricarica.Sconto, Null, 9, Tabella_MoneyCard.Cd_Iva, Gestione_MoneyCard_Ricarica.Note_Sconto, Gestione_MoneyCard.ID_TipoMC, Gestione_MoneyCard_Ricarica.Cd_Intestazione, Tabella_MoneyCard.Codice_Centro, " & ID_Sessione _
                                & " FROM Gestione_MoneyCard INNER JOIN Gestione_MoneyCard_Ricarica ON Gestione_MoneyCard.Cd_MoneyCard=Gestione_MoneyCard_Ricarica.Cd_MoneyCard INNER JOIN Tabella_MoneyCard ON Gestione_MoneyCard.ID_TipoMC=Tabella_MoneyCard.ID_TipoMC " _
                                & " WHERE Gestione_MoneyCard.Codice_Cliente=" & CChrQ(Cliente) _
                                & " AND Gestione_MoneyCard_Ricarica.Fatto=0 AND Gestione_MoneyCard.ID_TipoMC>0 AND Gestione_MoneyCard_Ricarica.Ricarica_Omaggio=0 AND Gestione_MoneyCard_Ricarica.Web_Pren<>0"

                            RunCommandFromSQL(sSQL, Nothing, 30)
                        End If

                    ' The money-card route stages every category without checking the EasyP_
                    ' switches, and it never stages 'Ricarica' lines.
                    Case "2"
                        sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Descrizione2,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_IVA,Note_Sconto,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                                & " SELECT 'Abbonamento', Gestione_Iscrizioni.Cd_Iscrizione, Gestione_Iscrizioni.Descrizione, CASE WHEN Anagrafica_Abbonamenti.Des_EF<>0 THEN Anagrafica_Abbonamenti.Note_EF ELSE Null END, Gestione_Iscrizioni.Costo_Iscrizione, Gestione_Iscrizioni.Data_Inizio, Gestione_Iscrizioni.Sconto, Gestione_Iscrizioni.Codice_Abbonamento, 4, Anagrafica_Abbonamenti.Cd_IVA, Gestione_Iscrizioni.Note_Sconto, Gestione_Iscrizioni.Cd_Intestazione, Gestione_Iscrizioni.Codice_Centro, " & ID_Sessione _
                                & " FROM Gestione_Iscrizioni INNER JOIN Anagrafica_Abbonamenti ON Gestione_Iscrizioni.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " _
                                & " WHERE Gestione_Iscrizioni.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Iscrizioni.Web_Pren<>0 AND Gestione_Iscrizioni.Fatto=0 AND Gestione_Iscrizioni.Costo_Iscrizione>0 AND Gestione_Iscrizioni.Web_Pren<>0"

                        RunCommandFromSQL(sSQL, Nothing, 30)

                        sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Descrizione2,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_Iva,Note_Sconto,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                            & " SELECT 'Pacchetto m.', Gestione_Aggiunte.ID_Pacchetto, Anagrafica_Pacchetti_Multipli.Descrizione, CASE WHEN Anagrafica_Pacchetti_Multipli.Des_EF<>0 THEN Anagrafica_Pacchetti_Multipli.Note_EF ELSE Null END, SUM(Gestione_Aggiunte.Costo_Aggiunta), MIN(Gestione_Aggiunte.Data_Inizio), Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Codice_PacchettoM, 0, Anagrafica_Pacchetti_Multipli.Cd_Iva, Gestione_Aggiunte.Note_Sconto, Gestione_Aggiunte.Cd_Intestazione, Gestione_Aggiunte.Codice_Centro, " & ID_Sessione _
                            & " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti_Multipli ON Gestione_Aggiunte.Codice_PacchettoM=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " _
                            & " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Web_Pren<>0 AND Gestione_Aggiunte.Fatto=0 AND Gestione_Aggiunte.ID_Pacchetto>0 " _
                            & " GROUP BY Gestione_Aggiunte.ID_Pacchetto, Anagrafica_Pacchetti_Multipli.Descrizione, CASE WHEN Anagrafica_Pacchetti_Multipli.Des_EF<>0 THEN Anagrafica_Pacchetti_Multipli.Note_EF ELSE Null END, Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Codice_PacchettoM, Anagrafica_Pacchetti_Multipli.Cd_Iva, Gestione_Aggiunte.Note_Sconto, Gestione_Aggiunte.Cd_Intestazione, Gestione_Aggiunte.Codice_Centro " _
                        & " HAVING SUM(Gestione_Aggiunte.Costo_Aggiunta)>0"
                        RunCommandFromSQL(sSQL, Nothing, 30)

                        sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Descrizione2,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_Iva,Note_Sconto,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                            & " SELECT 'Pacchetto s.', Gestione_Aggiunte.ID_Pacchetto, Anagrafica_Pacchetti.Descrizione, CASE WHEN Anagrafica_Pacchetti.Des_EF<>0 THEN Anagrafica_Pacchetti.Note_EF ELSE Null END, Gestione_Aggiunte.Costo_Aggiunta, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Codice_Pacchetto, 0, Anagrafica_Pacchetti.Cd_Iva, Gestione_Aggiunte.Note_Sconto, Gestione_Aggiunte.Cd_Intestazione, Gestione_Aggiunte.Codice_Centro, " & ID_Sessione _
                            & " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti ON Gestione_Aggiunte.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto " _
                            & " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Web_Pren<>0 AND Gestione_Aggiunte.Fatto=0 AND Gestione_Aggiunte.ID_Pacchetto>0 AND Gestione_Aggiunte.Costo_Aggiunta>0"

                        RunCommandFromSQL(sSQL, Nothing, 30)

                        sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_IVA,Note_Sconto,Tipo,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                            & " SELECT 'Articolo', Gestione_Bar.ID, Anagrafica_Articoli.Descrizione, (Gestione_Bar.Prezzo_Unitario*Gestione_Bar.Qta), Gestione_Bar.Data_Acquisto, Gestione_Bar.Sconto, Gestione_Bar.Codice_Articolo, 5, Anagrafica_Articoli.Cd_IVA, Gestione_Bar.Note_Sconto, Gestione_Bar.Qta, Gestione_Bar.Cd_Intestazione, Gestione_Bar.Codice_Centro, " & ID_Sessione _
                            & " FROM Gestione_Bar INNER JOIN Anagrafica_Articoli ON Gestione_Bar.Codice_Articolo=Anagrafica_Articoli.Codice_Articolo " _
                            & " WHERE Gestione_Bar.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Bar.Web_Pren<>0 AND Gestione_Bar.Fatto=0 AND (Gestione_Bar.Prezzo_Unitario*Gestione_Bar.Qta)>0 AND Gestione_Bar.Web_Pren<>0"

                        RunCommandFromSQL(sSQL, Nothing, 30)

                        sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_Iva,Note_Sconto,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                            & " SELECT 'Prenotazione', Gestione_Aggiunte.ID, Anagrafica_Strutture.Descrizione, Gestione_Aggiunte.Costo_Aggiunta, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Codice_Struttura, 3, Anagrafica_Strutture.Cd_Iva, Gestione_Aggiunte.Note_Sconto, Gestione_Aggiunte.Cd_Intestazione, Anagrafica_Strutture.Codice_Centro, " & ID_Sessione _
                            & " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Strutture ON Gestione_Aggiunte.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " _
                            & " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Web_Pren<>0 AND Gestione_Aggiunte.Fatto=0 AND (Gestione_Aggiunte.Singola+Gestione_Aggiunte.Singola_Corsi+Gestione_Aggiunte.Singola_Servizi>0) AND Gestione_Aggiunte.Costo_Aggiunta>0"

                        RunCommandFromSQL(sSQL, Nothing, 30)

                        sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_Iva,Note_Sconto,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                                 & " SELECT 'Prenotazione', Gestione_Aggiunte.ID, Anagrafica_Corsi.Descrizione, Gestione_Aggiunte.Costo_Aggiunta, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Codice_Struttura, 3, Anagrafica_Corsi.Cd_Iva, Gestione_Aggiunte.Note_Sconto, Gestione_Aggiunte.Cd_Intestazione, Anagrafica_Corsi.Codice_Centro, " & ID_Sessione _
                                 & " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Corsi ON Gestione_Aggiunte.Codice_Struttura=Anagrafica_Corsi.Codice_Corso " _
                                 & " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Web_Pren<>0 AND Gestione_Aggiunte.Fatto=0 AND (Gestione_Aggiunte.Singola+Gestione_Aggiunte.Singola_Corsi+Gestione_Aggiunte.Singola_Servizi>0) AND Gestione_Aggiunte.Costo_Aggiunta>0"

                        RunCommandFromSQL(sSQL, Nothing, 30)

                        sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_Iva,Note_Sconto,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                                 & " SELECT 'Prenotazione', Gestione_Aggiunte.ID, Anagrafica_Servizi.Descrizione, Gestione_Aggiunte.Costo_Aggiunta, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Codice_Struttura, 3, Anagrafica_Servizi.Cd_Iva, Gestione_Aggiunte.Note_Sconto, Gestione_Aggiunte.Cd_Intestazione, Anagrafica_Servizi.Codice_Centro, " & ID_Sessione _
                                 & " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Servizi ON Gestione_Aggiunte.Codice_Struttura=Anagrafica_Servizi.Codice_Servizio " _
                                 & " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Web_Pren<>0 AND Gestione_Aggiunte.Fatto=0 AND (Gestione_Aggiunte.Singola+Gestione_Aggiunte.Singola_Corsi+Gestione_Aggiunte.Singola_Servizi>0) AND Gestione_Aggiunte.Costo_Aggiunta>0"

                        RunCommandFromSQL(sSQL, Nothing, 30)

                        ' Same deadline staging as for op "1": the Modalita mapping follows
                        ' Tipo_Certificato, and ID_Scadenza goes into ID_Pacchetto.
                        sSQL = "INSERT INTO wTmp_Vendite_SQL (Tipologia,Codice,Descrizione,Importo,DataRif,Sconto,Codice_Consulente,Modalita,Cd_IVA,Note_Sconto,ID_Pacchetto,Cd_Intestazione,Codice_Area,ID_Sessione) " _
                            & " SELECT 'Scadenza', AnagraficaC_Clienti.ID, ScadenzeFisse_Dettaglio.Scadenza, AnagraficaC_Clienti.Costo_Certificato, AnagraficaC_Clienti.Data_Rinnovo, AnagraficaC_Clienti.Sconto, Null, CASE AnagraficaC_Clienti.Tipo_Certificato WHEN 1 THEN 10 WHEN 2 THEN 11 WHEN 3 THEN 12 WHEN 4 THEN 21 WHEN 5 THEN 22 WHEN 6 THEN 23" _
                            & " END, ScadenzeFisse_Dettaglio.Cd_Iva, AnagraficaC_Clienti.Note_Sconto, AnagraficaC_Clienti.ID_Scadenza, AnagraficaC_Clienti.Cd_Intestazione, ScadenzeFisse_Dettaglio.Codice_Centro, " & ID_Sessione _
                            & " FROM AnagraficaC_Clienti INNER JOIN ScadenzeFisse_Dettaglio ON AnagraficaC_Clienti.ID_Scadenza=ScadenzeFisse_Dettaglio.ID_Scadenza " _
                            & " WHERE AnagraficaC_Clienti.Codice_Cliente=" & CChrQ(Cliente) _
                            & " AND AnagraficaC_Clienti.Web_Pren<>0 AND AnagraficaC_Clienti.Pagato=0 AND AnagraficaC_Clienti.DaConsegnare=0 AND AnagraficaC_Clienti.Fatto=0 AND AnagraficaC_Clienti.ID_Scadenza>0"

                        RunCommandFromSQL(sSQL, Nothing, 30)


                End Select

                ' If nothing was staged, because there is no pending item or every category is
                ' disabled, the payment stops here with an error. Control still reaches the
                ' staging cleanup at the end of this block.
                If DCountQ("*", "wTmp_Vendite_SQL", Dom, 0) = 0 Then
                    TuttoOK = 0
                    MsgErrore = "Attenzione! Non è possibile effettuare l'acquisto con la formula di pagamento selezionata. Operazione annullata."
                End If


                If TuttoOK = 1 Then
                    ' Fallback issuer for lines no specific rule covers: the
                    ' Anagrafica_Intestazioni_FA row marked Default, or 0 when there is none.
                    Cd_Intestazione = DLookUpQ("Cd_Intestazione", "Anagrafica_Intestazioni_FA", "[Default]<>0")
                    If Nullo_Vuoto(Cd_Intestazione) Then
                        Cd_Intestazione = 0
                    End If

                    ' Issuers are resolved in four passes, grouped by Modalita. Each pass joins
                    ' Gestione_Ragioni_Sociali on Tipologia = Modalita and on the item's code.
                    ' Only lines still without an issuer (NULL or 0) are touched, so an issuer
                    ' already carried by the source item is kept.
                    sSQL = "UPDATE wTmp_Vendite_SQL " _
                        & " SET wTmp_Vendite_SQL.Cd_Intestazione = Gestione_Ragioni_Sociali.Cd_Intestazione " _
                        & " FROM wTmp_Vendite_SQL, Gestione_Ragioni_Sociali " _
                        & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.Modalita = Gestione_Ragioni_Sociali.Tipologia) AND (wTmp_Vendite_SQL.Codice_Consulente = Gestione_Ragioni_Sociali.Codice) AND wTmp_Vendite_SQL.Modalita=0 AND (wTmp_Vendite_SQL.Cd_Intestazione Is Null OR wTmp_Vendite_SQL.Cd_Intestazione=0)"
                    RunCommandFromSQL(sSQL, Nothing, 30)
                    sSQL = "UPDATE wTmp_Vendite_SQL " _
                            & " SET wTmp_Vendite_SQL.Cd_Intestazione = Gestione_Ragioni_Sociali.Cd_Intestazione " _
                            & " FROM wTmp_Vendite_SQL, Gestione_Ragioni_Sociali " _
                            & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.Modalita = Gestione_Ragioni_Sociali.Tipologia) AND (wTmp_Vendite_SQL.Codice_Consulente = Gestione_Ragioni_Sociali.Codice) AND wTmp_Vendite_SQL.Modalita In (1,2,3) AND (wTmp_Vendite_SQL.Cd_Intestazione Is Null OR wTmp_Vendite_SQL.Cd_Intestazione=0)"
                    RunCommandFromSQL(sSQL, Nothing, 30)
                    sSQL = "UPDATE wTmp_Vendite_SQL " _
                        & " SET wTmp_Vendite_SQL.Cd_Intestazione = Gestione_Ragioni_Sociali.Cd_Intestazione " _
                        & " FROM wTmp_Vendite_SQL, Gestione_Ragioni_Sociali " _
                        & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.Modalita = Gestione_Ragioni_Sociali.Tipologia) AND (wTmp_Vendite_SQL.Codice_Consulente = Gestione_Ragioni_Sociali.Codice) AND wTmp_Vendite_SQL.Modalita In (4,5) AND (wTmp_Vendite_SQL.Cd_Intestazione Is Null OR wTmp_Vendite_SQL.Cd_Intestazione=0)"
                    RunCommandFromSQL(sSQL, Nothing, 30)
                    ' Lines with Modalita 9 to 23 have no Codice_Consulente. They are matched
                    ' instead through ID_Pacchetto, which holds the card type or deadline ID,
                    ' against Gestione_Ragioni_Sociali.ID_Scadenza.
                    sSQL = "UPDATE wTmp_Vendite_SQL " _
                        & " SET wTmp_Vendite_SQL.Cd_Intestazione = Gestione_Ragioni_Sociali.Cd_Intestazione " _
                        & " FROM wTmp_Vendite_SQL, Gestione_Ragioni_Sociali " _
                        & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.Modalita = Gestione_Ragioni_Sociali.Tipologia) AND (wTmp_Vendite_SQL.ID_Pacchetto = Gestione_Ragioni_Sociali.ID_Scadenza) AND wTmp_Vendite_SQL.Modalita In (9,10,11,12,21,22,23) AND (wTmp_Vendite_SQL.Cd_Intestazione Is Null OR wTmp_Vendite_SQL.Cd_Intestazione=0)"
                    RunCommandFromSQL(sSQL, Nothing, 30)

                    'Cliente Finale
                    sSQL = "UPDATE wTmp_Vendite_SQL " _
                        & " SET wTmp_Vendite_SQL.Cd_Intestazione = " & Num_SqlQ(Cd_Intestazione) _
                        & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.Cd_Intestazione Is Null OR wTmp_Vendite_SQL.Cd_Intestazione=0)"
                    ' This pass has to run after the four specific ones because it fills every
                    ' issuer that is still empty. If it ran earlier, no line would be left for the
                    ' specific matches.
                    RunCommandFromSQL(sSQL, Nothing, 30)

                    If op = "1" Then
                        ' When no global merchant is configured, every issuer used by the staged
                        ' lines must have its own Merchant_ServicePay. One line whose issuer lacks
                        ' it aborts op "1". A line whose issuer has no Anagrafica_Intestazioni_FA
                        ' row at all is not caught, because the check uses an INNER JOIN.
                        If Nullo_Vuoto(Merchant_ServicePay) Then
                            sSQL = "SELECT TOP 1 1 " _
                            & " FROM wTmp_Vendite_SQL INNER JOIN Anagrafica_Intestazioni_FA ON wTmp_Vendite_SQL.Cd_Intestazione=Anagrafica_Intestazioni_FA.Cd_Intestazione " _
                            & " WHERE " & Dom & " AND (Anagrafica_Intestazioni_FA.Merchant_ServicePay Is Null OR Anagrafica_Intestazioni_FA.Merchant_ServicePay='') "
                            dbReaderAux = GetReaderFromSQL(sSQL, Nothing, 30)
                            If dbReaderAux.HasRows Then
                                While dbReaderAux.Read
                                    TuttoOK = 0
                                    MsgErrore = "Attenzione! Si è verificato un problema durante la registrazione del pagamento. Contattare la reception per chiarimenti."
                                    Exit While
                                End While
                            End If
                            dbReaderAux.Close()
                        End If
                    End If

                End If

                If TuttoOK = 1 Then

                    ' Default RI counter code from Contatori_Fatture_Testate, or the literal "RI"
                    ' when no row is marked Default. It is only applied to staging lines when
                    ' Obbligo_Doc_Associati is set.
                    Contatore_RI = DLookUpQ("CodiceContatore", "Contatori_Fatture_Testate", "TipoFattura='RI' And [Default]<>0")
                    If Nullo_Vuoto(Contatore_RI) Then
                        Contatore_RI = "RI"
                    End If

                    ' Per-line RI counters come from Gestione_Documenti rows with Documento 'RI'.
                    ' They are matched like the issuer: Tipologia = Modalita plus the item code,
                    ' or ID_Scadenza for Modalita 9–23. These passes do not test for an existing
                    ' value, and lines with no match keep NULL.
                    sSQL = "UPDATE wTmp_Vendite_SQL " _
                        & " SET wTmp_Vendite_SQL.CodiceContatore_RI = Gestione_Documenti.CodiceContatore " _
                        & " FROM wTmp_Vendite_SQL, Gestione_Documenti " _
                        & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.Modalita = Gestione_Documenti.Tipologia) AND (wTmp_Vendite_SQL.Codice_Consulente = Gestione_Documenti.Codice) AND wTmp_Vendite_SQL.Modalita=0 AND Gestione_Documenti.Documento='RI'"
                    RunCommandFromSQL(sSQL, Nothing, 30)

                    sSQL = "UPDATE wTmp_Vendite_SQL " _
                            & " SET wTmp_Vendite_SQL.CodiceContatore_RI = Gestione_Documenti.CodiceContatore " _
                            & " FROM wTmp_Vendite_SQL, Gestione_Documenti " _
                            & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.Modalita = Gestione_Documenti.Tipologia) AND (wTmp_Vendite_SQL.Codice_Consulente = Gestione_Documenti.Codice) AND wTmp_Vendite_SQL.Modalita In (1,2,3) AND Gestione_Documenti.Documento='RI'"
                    RunCommandFromSQL(sSQL, Nothing, 30)

                    sSQL = "UPDATE wTmp_Vendite_SQL " _
                            & " SET wTmp_Vendite_SQL.CodiceContatore_RI = Gestione_Documenti.CodiceContatore " _
                            & " FROM wTmp_Vendite_SQL, Gestione_Documenti " _
                            & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.Modalita = Gestione_Documenti.Tipologia) AND (wTmp_Vendite_SQL.Codice_Consulente = Gestione_Documenti.Codice) AND wTmp_Vendite_SQL.Modalita In (4,5) AND Gestione_Documenti.Documento='RI'"
                    RunCommandFromSQL(sSQL, Nothing, 30)

                    sSQL = "UPDATE wTmp_Vendite_SQL " _
                        & " SET wTmp_Vendite_SQL.CodiceContatore_RI = Gestione_Documenti.CodiceContatore " _
                        & " FROM wTmp_Vendite_SQL, Gestione_Documenti " _
                        & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.Modalita = Gestione_Documenti.Tipologia) AND (wTmp_Vendite_SQL.ID_Pacchetto = Gestione_Documenti.ID_Scadenza) AND wTmp_Vendite_SQL.Modalita In (9,10,11,12,21,22,23) AND Gestione_Documenti.Documento='RI'"
                    RunCommandFromSQL(sSQL, Nothing, 30)

                    ' Default FA counter, or the literal "FA" when none is marked Default.
                    Contatore_FA = DLookUpQ("CodiceContatore", "Contatori_Fatture_Testate", "TipoFattura='FA' And [Default]<>0")
                    If Nullo_Vuoto(Contatore_FA) Then
                        Contatore_FA = "FA"
                    End If

                    ' The FA and SC passes cover Modalita 0–5 in one statement each, then Modalita
                    ' 9–23 through ID_Pacchetto, the same split as the RI passes.
                    sSQL = "UPDATE wTmp_Vendite_SQL " _
                        & " SET wTmp_Vendite_SQL.CodiceContatore_FA = Gestione_Documenti.CodiceContatore " _
                        & " FROM wTmp_Vendite_SQL, Gestione_Documenti " _
                        & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.Modalita = Gestione_Documenti.Tipologia) AND (wTmp_Vendite_SQL.Codice_Consulente = Gestione_Documenti.Codice) AND wTmp_Vendite_SQL.Modalita In (0,1,2,3,4,5) AND Gestione_Documenti.Documento='FA'"
                    RunCommandFromSQL(sSQL, Nothing, 30)
                    sSQL = "UPDATE wTmp_Vendite_SQL " _
                        & " SET wTmp_Vendite_SQL.CodiceContatore_FA = Gestione_Documenti.CodiceContatore " _
                        & " FROM wTmp_Vendite_SQL, Gestione_Documenti " _
                        & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.Modalita = Gestione_Documenti.Tipologia) AND (wTmp_Vendite_SQL.ID_Pacchetto = Gestione_Documenti.ID_Scadenza) AND wTmp_Vendite_SQL.Modalita In (9,10,11,12,21,22,23) AND Gestione_Documenti.Documento='FA'"
                    RunCommandFromSQL(sSQL, Nothing, 30)

                    ' SC has no configurable default; the fallback is the fixed code "SC".
                    Contatore_SC = "SC"
                    sSQL = "UPDATE wTmp_Vendite_SQL " _
                        & " SET wTmp_Vendite_SQL.CodiceContatore_SC = Gestione_Documenti.CodiceContatore " _
                        & " FROM wTmp_Vendite_SQL, Gestione_Documenti " _
                        & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.Modalita = Gestione_Documenti.Tipologia) AND (wTmp_Vendite_SQL.Codice_Consulente = Gestione_Documenti.Codice) AND wTmp_Vendite_SQL.Modalita In (0,1,2,3,4,5) AND Gestione_Documenti.Documento='SC'"
                    RunCommandFromSQL(sSQL, Nothing, 30)
                    sSQL = "UPDATE wTmp_Vendite_SQL " _
                        & " SET wTmp_Vendite_SQL.CodiceContatore_SC = Gestione_Documenti.CodiceContatore " _
                        & " FROM wTmp_Vendite_SQL, Gestione_Documenti " _
                        & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.Modalita = Gestione_Documenti.Tipologia) AND (wTmp_Vendite_SQL.ID_Pacchetto = Gestione_Documenti.ID_Scadenza) AND wTmp_Vendite_SQL.Modalita In (9,10,11,12,21,22,23) AND Gestione_Documenti.Documento='SC'"
                    RunCommandFromSQL(sSQL, Nothing, 30)

                    ' Lines without a specific counter receive the default codes only when
                    ' Obbligo_Doc_Associati is non-zero. Otherwise they keep NULL, and the detail
                    ' queries later match NULL and empty counters alike.
                    If Obbligo_Doc_Associati <> 0 Then
                        'controllo documenti
                        sSQL = "UPDATE wTmp_Vendite_SQL " _
                            & " SET wTmp_Vendite_SQL.CodiceContatore_RI = " & CChrQ(Contatore_RI) _
                            & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.CodiceContatore_RI Is Null OR wTmp_Vendite_SQL.CodiceContatore_RI='')"
                        RunCommandFromSQL(sSQL, Nothing, 30)

                        sSQL = "UPDATE wTmp_Vendite_SQL " _
                            & " SET wTmp_Vendite_SQL.CodiceContatore_FA = " & CChrQ(Contatore_FA) _
                            & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.CodiceContatore_FA Is Null OR wTmp_Vendite_SQL.CodiceContatore_FA='')"
                        RunCommandFromSQL(sSQL, Nothing, 30)
                        sSQL = "UPDATE wTmp_Vendite_SQL " _
                            & " SET wTmp_Vendite_SQL.CodiceContatore_SC = " & CChrQ(Contatore_SC) _
                            & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.CodiceContatore_SC Is Null OR wTmp_Vendite_SQL.CodiceContatore_SC='')"
                        RunCommandFromSQL(sSQL, Nothing, 30)
                    End If

                    ' Lines without a VAT code get the general Cd_Iva from the settings.
                    ' Aliquota_Iva is then copied from Tabella_Iva. A line whose code has no
                    ' Tabella_Iva row is left out of the INNER JOIN and keeps its previous
                    ' Aliquota_Iva.
                    sSQL = "UPDATE wTmp_Vendite_SQL " _
                        & " SET wTmp_Vendite_SQL.Cd_Iva=" & CChrQ(Cd_Iva) _
                        & " WHERE " & Dom & " AND (wTmp_Vendite_SQL.Cd_Iva Is Null OR wTmp_Vendite_SQL.Cd_Iva='')"
                    RunCommandFromSQL(sSQL, Nothing, 30)

                    sSQL = "UPDATE wTmp_Vendite_SQL " _
                    & " SET wTmp_Vendite_SQL.Aliquota_Iva=Tabella_Iva.Aliquota " _
                    & " FROM wTmp_Vendite_SQL INNER JOIN Tabella_Iva ON wTmp_Vendite_SQL.Cd_Iva=Tabella_Iva.Cd_Iva " _
                    & " WHERE " & Dom
                    RunCommandFromSQL(sSQL, Nothing, 30)

                    ' A NULL Codice_Area becomes '' because the per-group detail query tests
                    ' Codice_Area with equality, and equality never matches NULL in SQL. Without
                    ' this, a group whose area is NULL would get a transaction number but no
                    ' lines.
                    sSQL = "UPDATE wTmp_Vendite_SQL " _
                       & " SET Codice_Area=''" _
                       & " WHERE Codice_Area Is Null AND " & Dom
                    RunCommandFromSQL(sSQL, Nothing, 30)

                    Select Case op

                        Case "1"

                            ' With Vendite_Singole 0, lines are grouped by area, issuer and the
                            ' three counters. Each group becomes one transaction whose ImportoT is
                            ' the sum of the discounted, converted line amounts. Otherwise each
                            ' staging line (IDk) is a transaction of its own. Both queries return
                            ' rows by ascending ImportoT. Example: Importo 80 with Sconto 25 gives
                            ' 80 − 0.8 × 25 = 60 before dbo.Conversione_Euro_Dett.
                            If Vendite_Singole = 0 Then
                                sSQL = "SELECT 0 AS ID, Codice_Area, Cd_Intestazione, CodiceContatore_RI, CodiceContatore_FA, CodiceContatore_SC, SUM(dbo.Conversione_Euro_Dett(Importo-((Importo/100.00)*Sconto))) AS ImportoT " _
                            & " FROM wTmp_Vendite_SQL " _
                            & " WHERE " & Dom
                                sSQL = sSQL & " GROUP BY Codice_Area, Cd_Intestazione, CodiceContatore_RI, CodiceContatore_FA, CodiceContatore_SC "
                                sSQL = sSQL & " ORDER BY ImportoT"
                            Else
                                sSQL = "SELECT IDk AS ID, Codice_Area, Cd_Intestazione, CodiceContatore_RI, CodiceContatore_FA, CodiceContatore_SC, dbo.Conversione_Euro_Dett(Importo-((Importo/100.00)*Sconto)) AS ImportoT " _
                            & " FROM wTmp_Vendite_SQL " _
                            & " WHERE " & Dom _
                            & " ORDER BY ImportoT"
                            End If

                            ' Outer loop over the op "1" transactions. Each pass draws a new
                            ' transaction number, writes the sale rows, writes one pending payment
                            ' for the group total and appends one confirmation block to BODYHTML.
                            dbReader = GetReaderFromSQL(sSQL, Nothing, 30)
                            If dbReader.HasRows Then
                                While dbReader.Read
                                    'CREO MOVIMENTI
                                    ImportoU = 0
                                    ' The group's issuer is written on every sale row of the
                                    ' group. Its description, RagSoc, is shown under "Emesso da"
                                    ' in this group's block.
                                    Cd_Intestazione = dbReader("Cd_Intestazione")
                                    RagSoc = DLookUpQ("Descrizione", "Anagrafica_Intestazioni_FA", "Cd_Intestazione=" & Num_SqlQ(Cd_Intestazione))

                                    ' Semaphore(106, 1) and Semaphore(106, 0) bracket the read and
                                    ' write of counter type 32. Err is set to 2 inside the bracket
                                    ' so that an exception raised there still reaches
                                    ' Semaphore(106, 0) in the Catch block.
                                    Semaphore(106, 1)

                                    Err = 2
                                    ' Num_Contatore gives the last number of counter type 32, and
                                    ' adding 1 gives the new transaction number. A result of 1 is
                                    ' treated as a missing counter row, so a row is inserted;
                                    ' otherwise the existing row is updated. Example: stored 41
                                    ' gives transaction 42, and ContatoreN becomes 42.
                                    Contatore_Fatture = Num_Contatore(2, 32) + 1
                                    If Contatore_Fatture = 1 Then
                                        sSQL = "INSERT INTO Contatori (Cd_Tipo,ContatoreN) " _
                                            & " VALUES (32," & Num_SqlQ(Contatore_Fatture) & ")"
                                        RunCommandFromSQL(sSQL, Nothing, 30)
                                    Else
                                        sSQL = "UPDATE Contatori SET ContatoreN = " & Num_SqlQ(Contatore_Fatture) & " WHERE Cd_Tipo = 32"
                                        RunCommandFromSQL(sSQL, Nothing, 30)

                                    End If

                                    Semaphore(106, 0) 'chiude uso tabelle contatori

                                    ' Back to normal flow, so an exception from here on no longer
                                    ' calls Semaphore in Catch.
                                    Err = 1

                                    'INTESTAZIONE------------------------------------------------------------------------------------------

                                    BODYHTML = BODYHTML & "<BODY><![CDATA["
                                    BODYHTML = BODYHTML & "<head>"
                                    BODYHTML = BODYHTML & "<meta charset='utf-8'>"
                                    BODYHTML = BODYHTML & "</head>"
                                    BODYHTML = BODYHTML & "<body>"
                                    BODYHTML = BODYHTML & "<div style='padding: 20px; font-size: medium; font-family: Verdana, Geneva, Tahoma, sans-serif;'>"
                                    BODYHTML = BODYHTML & "<br><br>"
                                    ' The heading shows the transaction number drawn for this
                                    ' group, the same value written as Cd_Transazione on its sale
                                    ' and payment rows.
                                    BODYHTML = BODYHTML & "<h3>Vendita n. " & Contatore_Fatture & "</h3>"
                                    BODYHTML = BODYHTML & "<br><br>"
                                    BODYHTML = BODYHTML & "Data " & Data_Oggi & " ora " & Now()
                                    BODYHTML = BODYHTML & "<br>"
                                    BODYHTML = BODYHTML & "Gentile " & NomeFattura & " " & CognomeFattura & ","
                                    BODYHTML = BODYHTML & "<br>"
                                    BODYHTML = BODYHTML & "inviamo la presente per confermarti che, come da tua richiesta, è stata avviata la procedura di pagamento dei servizi richiesti presso " & Nome_Palestra
                                    BODYHTML = BODYHTML & "<br>"
                                    BODYHTML = BODYHTML & "Ricordiamo che completarla dovrai seguire le istruzioni contenute nella mail che ti sarà recapitata a breve da parte della piattaforma SERVICE PAY."
                                    BODYHTML = BODYHTML & "<br>"
                                    BODYHTML = BODYHTML & "In caso di mancato completamento della procedura, l'acquisto non potrà essere perfezionato ed i servizi richiesti non potranno essere erogati."
                                    BODYHTML = BODYHTML & "<br>"
                                    BODYHTML = BODYHTML & "Controlla la tua casella di posta elettronica, compresa la posta indesiderata."
                                    BODYHTML = BODYHTML & "<br>"
                                    BODYHTML = BODYHTML & "Nel caso in cui non dovessi ricevere la mail, contatta la reception del club."
                                    BODYHTML = BODYHTML & "<br>"
                                    BODYHTML = BODYHTML & "<br>"
                                    BODYHTML = BODYHTML & "Grazie."
                                    BODYHTML = BODYHTML & "<br>"
                                    BODYHTML = BODYHTML & "<br>"
                                    BODYHTML = BODYHTML & "La presente non ha validità fiscale. Richiedi copia della ricevuta/fattura direttamente in reception."
                                    BODYHTML = BODYHTML & "<br>"
                                    BODYHTML = BODYHTML & "<br>"
                                    BODYHTML = BODYHTML & "<hr>"
                                    BODYHTML = BODYHTML & "<table style='font-size: 1em;' width = 100%>"
                                    ' Detail lines of the current transaction: the same key
                                    ' columns as the outer row, plus ID_Sessione so only this
                                    ' call's lines are billed. In the per-line case IDk alone
                                    ' selects the line. Cd_Intestazione is concatenated without
                                    ' quotes and so must be numeric.
                                    If Vendite_Singole = 0 Then
                                        sSQL = "SELECT Tipologia, Descrizione, Descrizione2, Importo, Codice, Sconto, ID_Conv, Modalita, Cd_Iva, Note_Sconto, Importo_Sconto, Cd_Intestazione, CodiceContatore_RI, CodiceContatore_FA, CodiceContatore_SC, Codice_Area " _
                                    & " FROM wTmp_Vendite_SQL " _
                                    & " WHERE Codice_Area=" & CChrQ(dbReader("Codice_Area")) & " AND Cd_Intestazione=" & dbReader("Cd_Intestazione") & " AND ID_Sessione=" & ID_Sessione
                                    Else
                                        sSQL = "SELECT Tipologia, Descrizione, Descrizione2, Importo, Codice, Sconto, ID_Conv, Modalita, Cd_Iva, Note_Sconto, Importo_Sconto, Cd_Intestazione, CodiceContatore_RI, CodiceContatore_FA, CodiceContatore_SC, Codice_Area " _
                                    & " FROM wTmp_Vendite_SQL " _
                                    & " WHERE IDk=" & dbReader("ID") & " AND Cd_Intestazione=" & dbReader("Cd_Intestazione") & " AND ID_Sessione=" & ID_Sessione
                                    End If
                                    ' Each counter is matched exactly when the outer row has one,
                                    ' and as NULL or empty otherwise. A plain equality test would
                                    ' never select lines whose counter is NULL.
                                    If Nullo_Vuoto(dbReader("CodiceContatore_RI")) = False Then
                                        sSQL = sSQL & " AND CodiceContatore_RI=" & CChrQ(dbReader("CodiceContatore_RI"))
                                    Else
                                        sSQL = sSQL & " AND (CodiceContatore_RI Is Null OR CodiceContatore_RI='')"
                                    End If
                                    If Nullo_Vuoto(dbReader("CodiceContatore_FA")) = False Then
                                        sSQL = sSQL & " AND CodiceContatore_FA=" & CChrQ(dbReader("CodiceContatore_FA"))
                                    Else
                                        sSQL = sSQL & " AND (CodiceContatore_FA Is Null OR CodiceContatore_FA='')"
                                    End If
                                    If Nullo_Vuoto(dbReader("CodiceContatore_SC")) = False Then
                                        sSQL = sSQL & " AND CodiceContatore_SC=" & CChrQ(dbReader("CodiceContatore_SC"))
                                    Else
                                        sSQL = sSQL & " AND (CodiceContatore_SC Is Null OR CodiceContatore_SC='')"
                                    End If
                                    dbReader1 = GetReaderFromSQL(sSQL, Nothing, 30)
                                    If dbReader1.HasRows Then
                                        While dbReader1.Read
                                            'CREO MOVIMENTI

                                            Cd_Iva = dbReader1("Cd_Iva")

                                            ' Modalita decides the Tipologia written to
                                            ' Gestione_Vendite: 0 to 2, 3 to 3, 4 to 1, 5 to 4, 9
                                            ' to 6, and 10–12 or 21–23 to 5. In this op "1" branch
                                            ' the real amounts are written, and the source items
                                            ' keep their Fatto value. Only the money-card branch
                                            ' marks them settled.
                                            Select Case dbReader1("Modalita")
                                                Case 0 'Pacchetto s Abb

                                                    ' For packages, Perc_Iva, Cd_Iva2 and Cd_Iva_S come
                                                    ' from the single-package catalogue when the
                                                    ' ID_Pacchetto joins there. Otherwise ID_T stays 0
                                                    ' and the multiple-package catalogue is tried next.
                                                    ' If neither query returns a row, these three
                                                    ' variables are not reassigned in this pass.
                                                    ID_T = 0
                                                    sSQL = "SELECT TOP 1 Gestione_Aggiunte.ID_Pacchetto, Anagrafica_Pacchetti.Perc_Iva, Anagrafica_Pacchetti.Cd_Iva2, Anagrafica_Pacchetti.Cd_Iva_S " _
                                            & " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti ON Gestione_Aggiunte.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto " _
                                            & " WHERE Gestione_Aggiunte.ID_Pacchetto=" & Num_SqlQ(dbReader1("Codice"))
                                                    dbReaderAux = GetReaderFromSQL(sSQL, Nothing, 30)
                                                    If dbReaderAux.HasRows Then
                                                        While dbReaderAux.Read
                                                            ID_T = dbReaderAux("ID_Pacchetto")
                                                            Pre_Iva = dbReaderAux("Perc_Iva")
                                                            Cd_Iva2 = dbReaderAux("Cd_Iva2")
                                                            Cd_Iva_S = dbReaderAux("Cd_Iva_S")
                                                            Exit While
                                                        End While
                                                    End If
                                                    dbReaderAux.Close()

                                                    If ID_T = 0 Then
                                                        sSQL = "SELECT TOP 1 Gestione_Aggiunte.ID_Pacchetto, Anagrafica_Pacchetti_Multipli.Perc_Iva, Anagrafica_Pacchetti_Multipli.Cd_Iva2, Anagrafica_Pacchetti_Multipli.Cd_Iva_S " _
                                            & " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti_Multipli ON Gestione_Aggiunte.Codice_PacchettoM=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " _
                                            & " WHERE Gestione_Aggiunte.ID_Pacchetto=" & Num_SqlQ(dbReader1("Codice"))
                                                        dbReaderAux = GetReaderFromSQL(sSQL, Nothing, 30)
                                                        If dbReaderAux.HasRows Then
                                                            While dbReaderAux.Read
                                                                ID_T = dbReaderAux("ID_Pacchetto")
                                                                Pre_Iva = dbReaderAux("Perc_Iva")
                                                                Cd_Iva2 = dbReaderAux("Cd_Iva2")
                                                                Cd_Iva_S = dbReaderAux("Cd_Iva_S")
                                                                Exit While
                                                            End While
                                                        End If
                                                        dbReaderAux.Close()
                                                    End If

                                                    ' The INSERT…SELECT writes one sale row per
                                                    ' Gestione_Aggiunte row of the package, each with
                                                    ' its own Costo_Aggiunta and ID. A multiple package
                                                    ' staged as one summed line is therefore recorded
                                                    ' item by item under the same transaction number.
                                                    ' Description, counters, discount and area still
                                                    ' come from the staging line.
                                                    sSQL = "INSERT INTO Gestione_Vendite (Cd_Transazione,Data_Transazione,Codice_Cliente,Codice,Tipologia,Importo,Sconto,Codice_Operatore,Ora_Transazione,ID_Conv,DesVendita,DesVendita_EF,Cd_Intestazione,CodiceContatore_RI,CodiceContatore_FA,CodiceContatore_SC,Note_Sconto,ID_Pacchetto,Cd_Iva,Cd_Iva2,Cd_Iva_S,Perc_Iva,Web_Pren,Codice_Centro) " _
                                            & " SELECT " & Num_SqlQ(Contatore_Fatture) & "," & Data_SqlQ(Data_Oggi) & "," & CChrQ(Cliente) & ",Gestione_Aggiunte.ID,2,Gestione_Aggiunte.Costo_Aggiunta," & Num_SqlQ(dbReader1("Sconto")) & ",'WEB'," & Ora_SqlQ(Ora_Oggi) & ",0," & CChrQ(dbReader1("Descrizione")) & "," & CChrQ(dbReader1("Descrizione2")) & "," & Num_SqlQ(Cd_Intestazione) & "," & CChrQ(dbReader1("CodiceContatore_RI")) & "," & CChrQ(dbReader1("CodiceContatore_FA")) & "," & CChrQ(dbReader1("CodiceContatore_SC")) & "," & CChrQ(dbReader1("Note_Sconto")) & ",Gestione_Aggiunte.ID_Pacchetto," & CChrQ(Cd_Iva) & "," & CChrQ(Cd_Iva2) & "," & CChrQ(Cd_Iva_S) & "," & Num_SqlQ(Pre_Iva) & ",1, " & CChrQ(dbReader1("Codice_Area")) _
                                            & " FROM Gestione_Aggiunte " _
                                            & " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.ID_Pacchetto=" & Num_SqlQ(dbReader1("Codice"))
                                                    RunCommandFromSQL(sSQL, Nothing, 30)

                                                Case 3  'Prenot
                                                    ' One sale row for the Gestione_Aggiunte row whose
                                                    ' ID was staged as Codice. It carries that row's own
                                                    ' Costo_Aggiunta and ID_Pacchetto 0.
                                                    sSQL = "INSERT INTO Gestione_Vendite (Cd_Transazione,Data_Transazione,Codice_Cliente,Codice,Tipologia,Importo,Sconto,Codice_Operatore,Ora_Transazione,ID_Conv,DesVendita,Cd_Intestazione,CodiceContatore_RI,CodiceContatore_FA,CodiceContatore_SC,Note_Sconto,ID_Pacchetto,Cd_Iva,Web_Pren,Codice_Centro) " _
                                        & " SELECT " & Num_SqlQ(Contatore_Fatture) & "," & Data_SqlQ(Data_Oggi) & "," & CChrQ(Cliente) & ",Gestione_Aggiunte.ID,3,Gestione_Aggiunte.Costo_Aggiunta," & Num_SqlQ(dbReader1("Sconto")) & ",'WEB'," & Ora_SqlQ(Ora_Oggi) & ",0," & CChrQ(dbReader1("Descrizione")) & "," & Num_SqlQ(Cd_Intestazione) & "," & CChrQ(dbReader1("CodiceContatore_RI")) & "," & CChrQ(dbReader1("CodiceContatore_FA")) & "," & CChrQ(dbReader1("CodiceContatore_SC")) & "," & CChrQ(dbReader1("Note_Sconto")) & ",0," & CChrQ(Cd_Iva) & ",1," & CChrQ(dbReader1("Codice_Area")) _
                                        & " FROM Gestione_Aggiunte " _
                                        & " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.ID=" & Num_SqlQ(dbReader1("Codice"))
                                                    RunCommandFromSQL(sSQL, Nothing, 30)


                                                Case 4  'Iscr
                                                    ' Memberships take the amount from the staging line
                                                    ' rather than from Gestione_Iscrizioni. Cd_Iva2,
                                                    ' Cd_Iva_S and Perc_Iva come from the joined
                                                    ' subscription type.
                                                    sSQL = "INSERT INTO Gestione_Vendite (Cd_Transazione,Data_Transazione,Codice_Cliente,Codice,Tipologia,Importo,Sconto,Codice_Operatore,Ora_Transazione,ID_Conv,DesVendita,DesVendita_EF,Cd_Intestazione,CodiceContatore_RI,CodiceContatore_FA,CodiceContatore_SC,Note_Sconto,ID_Pacchetto,Cd_Iva,Cd_Iva2,Cd_Iva_S,Perc_Iva,Web_Pren,Codice_Centro) " _
                                            & " SELECT " & Num_SqlQ(Contatore_Fatture) & "," & Data_SqlQ(Data_Oggi) & "," & CChrQ(Cliente) & ",Gestione_Iscrizioni.Cd_Iscrizione,1," & Num_SqlQ(dbReader1("Importo")) & "," & Num_SqlQ(dbReader1("Sconto")) & ",'WEB'," & Ora_SqlQ(Ora_Oggi) & ",0," & CChrQ(dbReader1("Descrizione")) & "," & CChrQ(dbReader1("Descrizione2")) & "," & Num_SqlQ(Cd_Intestazione) & "," & CChrQ(dbReader1("CodiceContatore_RI")) & "," & CChrQ(dbReader1("CodiceContatore_FA")) & "," & CChrQ(dbReader1("CodiceContatore_SC")) & "," & CChrQ(dbReader1("Note_Sconto")) & ",0," & CChrQ(Cd_Iva) & ",Anagrafica_Abbonamenti.Cd_Iva2,Anagrafica_Abbonamenti.Cd_Iva_S,Anagrafica_Abbonamenti.Perc_Iva,1," & CChrQ(dbReader1("Codice_Area")) _
                                            & " FROM Gestione_Iscrizioni INNER JOIN Anagrafica_Abbonamenti ON Gestione_Iscrizioni.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " _
                                            & " WHERE Gestione_Iscrizioni.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Iscrizioni.Cd_Iscrizione=" & Num_SqlQ(dbReader1("Codice"))
                                                    RunCommandFromSQL(sSQL, Nothing, 30)


                                                Case 5 'Serv
                                                    ' Articles are written with VALUES from the staging
                                                    ' line alone: the Gestione_Bar ID as Codice, Importo
                                                    ' as Prezzo_Unitario × Qta, and Tipologia 4.
                                                    sSQL = "INSERT INTO Gestione_Vendite (Cd_Transazione,Data_Transazione,Codice_Cliente,Codice,Tipologia,Importo,Sconto,Codice_Operatore,Ora_Transazione,ID_Conv,DesVendita,Cd_Intestazione,CodiceContatore_RI,CodiceContatore_FA,CodiceContatore_SC,Note_Sconto,ID_Pacchetto,Cd_Iva,Web_Pren,Codice_Centro) " _
                                        & " VALUES (" & Num_SqlQ(Contatore_Fatture) & "," & Data_SqlQ(Data_Oggi) & "," & CChrQ(Cliente) & "," & Num_SqlQ(dbReader1("Codice")) & ",4," & Num_SqlQ(dbReader1("Importo")) & "," & Num_SqlQ(dbReader1("Sconto")) & ",'WEB'," & Ora_SqlQ(Ora_Oggi) & ",0," & CChrQ(dbReader1("Descrizione")) & "," & Num_SqlQ(Cd_Intestazione) & "," & CChrQ(dbReader1("CodiceContatore_RI")) & "," & CChrQ(dbReader1("CodiceContatore_FA")) & "," & CChrQ(dbReader1("CodiceContatore_SC")) & "," & CChrQ(dbReader1("Note_Sconto")) & ",0," & CChrQ(Cd_Iva) & ",1," & CChrQ(dbReader1("Codice_Area")) _
                                        & ")"
                                                    RunCommandFromSQL(sSQL, Nothing, 30)

                                                Case 9 'Scad
                                                    ' 'Ricarica' lines get Tipologia 6, with the top-up
                                                    ' row ID as Codice and the staged amount.
                                                    sSQL = "INSERT INTO Gestione_Vendite (Cd_Transazione,Data_Transazione,Codice_Cliente,Codice,Tipologia,Importo,Sconto,Codice_Operatore,Ora_Transazione,ID_Conv,DesVendita,Cd_Intestazione,CodiceContatore_RI,CodiceContatore_FA,CodiceContatore_SC,Note_Sconto,ID_Pacchetto,Cd_Iva,Web_Pren,Codice_Centro) " _
                                             & " VALUES (" & Num_SqlQ(Contatore_Fatture) & "," & Data_SqlQ(Data_Oggi) & "," & CChrQ(Cliente) & "," & Num_SqlQ(dbReader1("Codice")) & ",6," & Num_SqlQ(dbReader1("Importo")) & "," & Num_SqlQ(dbReader1("Sconto")) & ",'WEB'," & Ora_SqlQ(Ora_Oggi) & ",0," & CChrQ(dbReader1("Descrizione")) & "," & Num_SqlQ(Cd_Intestazione) & "," & CChrQ(dbReader1("CodiceContatore_RI")) & "," & CChrQ(dbReader1("CodiceContatore_FA")) & "," & CChrQ(dbReader1("CodiceContatore_SC")) & "," & CChrQ(dbReader1("Note_Sconto")) & ",0," & CChrQ(Cd_Iva) & ",1," & CChrQ(dbReader1("Codice_Area")) _
                                             & ")"
                                                    RunCommandFromSQL(sSQL, Nothing, 30)

                                                Case 10, 11, 12, 21, 22, 23

                                                    ' Every deadline kind shares Tipologia 5. Codice is
                                                    ' the AnagraficaC_Clienti row ID staged in Codice.
                                                    sSQL = "INSERT INTO Gestione_Vendite (Cd_Transazione,Data_Transazione,Codice_Cliente,Codice,Tipologia,Importo,Sconto,Codice_Operatore,Ora_Transazione,ID_Conv,DesVendita,Cd_Intestazione,CodiceContatore_RI,CodiceContatore_FA,CodiceContatore_SC,Note_Sconto,ID_Pacchetto,Cd_Iva,Web_Pren,Codice_Centro) " _
                                             & " VALUES (" & Num_SqlQ(Contatore_Fatture) & "," & Data_SqlQ(Data_Oggi) & "," & CChrQ(Cliente) & "," & Num_SqlQ(dbReader1("Codice")) & ",5," & Num_SqlQ(dbReader1("Importo")) & "," & Num_SqlQ(dbReader1("Sconto")) & ",'WEB'," & Ora_SqlQ(Ora_Oggi) & ",0," & CChrQ(dbReader1("Descrizione")) & "," & Num_SqlQ(Cd_Intestazione) & "," & CChrQ(dbReader1("CodiceContatore_RI")) & "," & CChrQ(dbReader1("CodiceContatore_FA")) & "," & CChrQ(dbReader1("CodiceContatore_SC")) & "," & CChrQ(dbReader1("Note_Sconto")) & ",0," & CChrQ(Cd_Iva) & ",1," & CChrQ(dbReader1("Codice_Area")) _
                                             & ")"
                                                    RunCommandFromSQL(sSQL, Nothing, 30)

                                            End Select
                                            Descrizione = dbReader1("Descrizione")
                                            ' Line value after discount: Importo minus Sconto
                                            ' percent. For example, 50 with Sconto 10 gives 50 −
                                            ' 0.5 × 10 = 45. It is then passed to
                                            ' Conversione_Euro_Dett, which has the same name as
                                            ' the dbo function applied per line in the group
                                            ' query.
                                            ImportoT_R = dbReader1("Importo")-((dbReader1("Importo")/100.00)*dbReader1("Sconto"))
                                            ImportoT = Conversione_Euro_Dett(ImportoT_R)

                                            ' ImportoU collects the numeric line values for this
                                            ' group's total. The addition happens before
                                            ' FormatNumber turns ImportoT into text.
                                            ImportoU = ImportoU + ImportoT


                                            ImportoT = FormatNumber(ImportoT, 2)

                                            BODYHTML = BODYHTML & "<tr style='font-weight: bold;'>"
                                            BODYHTML = BODYHTML & "<td>" & Descrizione & "</td>"
                                            BODYHTML = BODYHTML & "<td style='float: right;'>€" & ImportoT & "</td>"
                                            BODYHTML = BODYHTML & "</tr>"

                                        End While
                                    End If
                                    dbReader1.Close()

                                    ' One unpaid payment row per transaction. Its amount is the
                                    ' group ImportoT computed in SQL, and Data_Dom is both the
                                    ' original and the current due date. Tipo_Scadenza is the
                                    ' payment mode found for op "1", Pagato is 0 and
                                    ' Data_Pagamento is NULL.
                                    sSQL = "INSERT INTO Gestione_Pagamenti (Codice_Cliente,Tipologia,Cd_Transazione,Tipo_Scadenza,Scadenza_Pagamento_Orig,Scadenza_Pagamento,Data_Pagamento,Pagato,Costo_Pagamento,Ricevuta,NRicevuta,Codice_Operatore,Cd_IVA,Ora_Pagamento,Codice_Centro) " _
                                       & " VALUES (" & CChrQ(Cliente) & ",0," & Num_SqlQ(Contatore_Fatture) & "," & Num_SqlQ(Cd_Pagamento_SP) & "," & Data_SqlQ(Data_Dom) & "," & Data_SqlQ(Data_Dom) & ",Null,0," & Num_SqlQ(dbReader("ImportoT")) & ", 0, '','WEB',Null,Null," & CChrQ(dbReader("Codice_Area")) _
                                       & ")"

                                    RunCommandFromSQL(sSQL, Nothing, 30)

                                    ' Records the transaction number under this session in
                                    ' wTmp_VenditeIncas_SQL. The cleanup at the end of the block
                                    ' deletes it with the session filter.
                                    sSQL = "INSERT INTO wTmp_VenditeIncas_SQL (Cd_Transazione, ID_Sessione) " _
                                         & " VALUES (" & Contatore_Fatture & ", " & ID_Sessione & ")"
                                    RunCommandFromSQL(sSQL, Nothing, 30)

                                    ' The HTML total is ImportoU, the sum of the per-line amounts
                                    ' computed in VB. The payment row used the group total
                                    ' computed in SQL. Both apply the same discount formula per
                                    ' line before summing.
                                    TotaleD = ImportoU
                                    TotaleD = FormatNumber(TotaleD, 2)

                                    BODYHTML = BODYHTML & "<tr style='font-weight: bold;'>"
                                    BODYHTML = BODYHTML & "<td>Totale</td>"
                                    BODYHTML = BODYHTML & "<td style='float: right;'>€" & TotaleD & "</td>"
                                    BODYHTML = BODYHTML & "</tr>"

                                    'CHIUDE TABELLA
                                    BODYHTML = BODYHTML & "</table>"
                                    BODYHTML = BODYHTML & "<hr>"

                                    BODYHTML = BODYHTML & "<br>"
                                    BODYHTML = BODYHTML & "<br>"

                                    BODYHTML = BODYHTML & "<h3>Intestato a</h3>"

                                    BODYHTML = BODYHTML & NomeFattura
                                    BODYHTML = BODYHTML & "<br>"
                                    BODYHTML = BODYHTML & CognomeFattura
                                    BODYHTML = BODYHTML & "<br>"
                                    BODYHTML = BODYHTML & EMailFattura
                                    BODYHTML = BODYHTML & "<br>"
                                    BODYHTML = BODYHTML & IndirizzoFattura

                                    ' Line breaks in the issuer description become <br> so that a
                                    ' multi-line description keeps its layout in the HTML body.
                                    RagSoc = Replace(RagSoc, vbLf, "<br>")

                                    BODYHTML = BODYHTML & "<h3>Emesso da</h3>"
                                    BODYHTML = BODYHTML & RagSoc
                                    BODYHTML = BODYHTML & "</div>"
                                    BODYHTML = BODYHTML & "</body>"
                                    ' Each group closes its own CDATA section. With several
                                    ' transactions, BODYHTML therefore holds several consecutive
                                    ' BODY elements inside BODYHTML.
                                    BODYHTML = BODYHTML & "]]></BODY>"

                                End While
                            End If
                            dbReader.Close()

                            ' Gestione_ServicePay_New(10) is called once, after every transaction
                            ' has been written. A negative result sets TuttoOK to 0 and removes
                            ' what this session wrote. MsgErrore is not set on this path, so
                            ' ERRMSG carries whatever it held before.
                            If Gestione_ServicePay_New(10) < 0 Then
                                TuttoOK = 0
                                sSQL = "SELECT Codice_Cliente, Cd_Transazione " _
                                    & " FROM wTmp_VenditeIncas " _
                                    & " WHERE ID_Sessione=" & ID_Sessione
                                dbReader = GetReaderFromSQL(sSQL, Nothing, 30)
                                If dbReader.HasRows Then
                                    While dbReader.Read
                                        ' For each transaction listed in wTmp_VenditeIncas under
                                        ' this session, removes the client's sale rows with that
                                        ' Cd_Transazione.
                                        sSQL = "DELETE FROM Gestione_Vendite " _
                                            & " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Cd_Transazione=" & Num_SqlQ(dbReader("Cd_Transazione"))
                                        RunCommandFromSQL(sSQL, Nothing, 30)
                                        ' Only unpaid payment rows with Tipologia 0 are removed,
                                        ' so a payment already marked paid for that transaction is
                                        ' kept.
                                        sSQL = "DELETE FROM Gestione_Pagamenti " _
                                            & " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Tipologia=0 AND Pagato=0 AND Cd_Transazione=" & Num_SqlQ(dbReader("Cd_Transazione"))
                                        RunCommandFromSQL(sSQL, Nothing, 30)
                                        ' Also removes today's log entries with Op 20 whose
                                        ' Descrizi is the transaction number. This is the same
                                        ' shape as the log entry the money-card branch writes per
                                        ' transaction.
                                        sSQL = "DELETE FROM Log_Operatore " _
                                            & " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Op=20 AND Descrizi=" & CChrQ(dbReader("Cd_Transazione")) & " AND Data_Log=" & Data_SqlQ(Data_Oggi)
                                        RunCommandFromSQL(sSQL, Nothing, 30)
                                    End While
                                End If
                                dbReader.Close()

                            End If

                        Case "2"

                            ' The money-card route works in two passes. First, every staged line
                            ' except 'Ricarica' is covered by card credit in memory, with each
                            ' draw recorded in arMC. Only if every line is covered are the sales,
                            ' ledger rows and card balances written. Num_MC is the index of the
                            ' next free slot in arMC.
                            Num_MC = 0

                            ' ReDim Preserve creates the first, empty slot. After each draw the
                            ' array grows by one, so one unused slot stays at the end until Num_MC
                            ' is decremented after the pass.
                            ReDim Preserve arMC(Num_MC)

                            ' Lines are read in no stated order, so which cards cover which line
                            ' depends on the order the database returns.
                            sSQL = "SELECT IDk AS ID, Modalita, Codice, Descrizione, Importo, Sconto, Codice_Consulente, ID_Pacchetto " _
                                & " FROM wTmp_Vendite_SQL " _
                                & " WHERE Modalita<>9 AND " & Dom
                            dbReader = GetReaderFromSQL(sSQL, Nothing, 30)
                            If dbReader.HasRows Then
                                ' The loop stops after the first line that cannot be fully
                                ' covered. And does not short-circuit, so Read is still called,
                                ' but the body is not entered once TuttoOK is 0. Nothing has been
                                ' written at that point, so a shortfall leaves card balances and
                                ' source items unchanged.
                                While dbReader.Read And TuttoOK = 1

                                    ' IDRif is the staging IDk. It ties each draw in arMC back to
                                    ' its line when the ledger rows are written later.
                                    IDRif = dbReader("ID")
                                    ImportoT_R = dbReader("Importo")

                                    ' The key looked up in Gestione_MoneyCard_Associa is the
                                    ' item's catalogue code. Deadline lines have none, so they use
                                    ' Modalita and ID_Pacchetto joined as text: Modalita 10 with
                                    ' ID_Pacchetto 7 gives "107".
                                    If Nullo_Vuoto(dbReader("Codice_Consulente")) Then
                                        Descrizione = dbReader("Modalita") & dbReader("ID_Pacchetto")
                                    Else
                                        Descrizione = dbReader("Codice_Consulente")
                                    End If

                                    ' The amount still to cover for this line after discount. For
                                    ' example, 60 with Sconto 25 leaves 45.
                                    ImportoT = ImportoT_R - ((ImportoT_R / 100.00) * dbReader("Sconto"))

                                    Residuo = 0


                                    'CONTROLLA LE MONEY card attive
                                    sSQL = "SELECT Gestione_MoneyCard.Cd_MoneyCard, Gestione_MoneyCard.ID_TipoMC, (Gestione_MoneyCard.Importo-Gestione_MoneyCard.Importo_Usato+Gestione_MoneyCard.Importo_Omaggio) AS Residuo, Tabella_MoneyCard.Descrizi " _
                                        & " FROM Gestione_MoneyCard INNER JOIN Gestione_MoneyCard_Associa ON Gestione_MoneyCard.ID_TipoMC=Gestione_MoneyCard_Associa.ID_TipoMC INNER JOIN Tabella_MoneyCard ON Gestione_MoneyCard.ID_TipoMC=Tabella_MoneyCard.ID_TipoMC " _
                                        & " WHERE Gestione_MoneyCard.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_MoneyCard.Data_Inizio<=" & Data_SqlQ(Data_Oggi) _
                                        & " AND (Gestione_MoneyCard.Data_Fine Is Null Or Gestione_MoneyCard.Data_Fine>=" & Data_SqlQ(Data_Oggi) & ") AND (Gestione_MoneyCard.Importo+Gestione_MoneyCard.Importo_Omaggio-Gestione_MoneyCard.Importo_Usato>0) " _
                                        & " AND Gestione_MoneyCard_Associa.Codice=" & CChrQ(Descrizione)
                                    ' First choice: the client's cards that are valid today
                                    ' (started and not ended), have a positive balance, and whose
                                    ' card type is associated with this line's key. Residuo is
                                    ' Importo − Importo_Usato + Importo_Omaggio, so 100 − 30 + 10
                                    ' gives 80.
                                    dbReaderAux = GetReaderFromSQL(sSQL, Nothing, 30)
                                    If dbReaderAux.HasRows Then
                                        While dbReaderAux.Read
                                            Cd_MoneyCard = dbReaderAux("Cd_MoneyCard")
                                            IDM = dbReaderAux("ID_TipoMC")
                                            Descrizi = dbReaderAux("Descrizi")
                                            Residuo = dbReaderAux("Residuo")

                                            ' Before drawing, the card's balance is reduced by
                                            ' what earlier lines of this call already took from
                                            ' it. This is needed because Importo_Usato is updated
                                            ' only after every line is allocated. Example: a
                                            ' balance of 80 with 50 already drawn for a previous
                                            ' line leaves 30.
                                            If Residuo > 0 Then
                                                'Cerca tra le MoneyCard già aggiunte
                                                For var_i = 0 To Num_MC
                                                    If arMC(var_i).Cd_MoneyCard = Cd_MoneyCard Then
                                                        Residuo = Residuo - arMC(var_i).ImportoUti
                                                    End If
                                                Next


                                                'modifica 07.07
                                                If Residuo >= ImportoT Then
                                                    ' The card covers the whole remainder: the remainder
                                                    ' is drawn, set to 0, and the search for this line
                                                    ' ends. Example: remainder 20 with 30 available
                                                    ' draws 20.
                                                    arMC(Num_MC).Cd_MoneyCard = Cd_MoneyCard
                                                    arMC(Num_MC).ID_TipoMC = IDM
                                                    arMC(Num_MC).Descrizi = Descrizi
                                                    arMC(Num_MC).IDRif = IDRif
                                                    arMC(Num_MC).ImportoUti = ImportoT
                                                    ImportoT = 0
                                                    'nuovo residuo = cancellato residuo
                                                    Num_MC = Num_MC + 1
                                                    ReDim Preserve arMC(Num_MC)
                                                    Exit While
                                                Else
                                                    'nuovo residuo = residuo parziale
                                                    arMC(Num_MC).Cd_MoneyCard = Cd_MoneyCard
                                                    ' Partial cover: the whole available amount is drawn
                                                    ' and the loop moves on to the next eligible card.
                                                    ' Example: remainder 45 with 30 available draws 30
                                                    ' and leaves 15.
                                                    arMC(Num_MC).ID_TipoMC = IDM
                                                    arMC(Num_MC).Descrizi = Descrizi
                                                    arMC(Num_MC).IDRif = IDRif
                                                    arMC(Num_MC).ImportoUti = Residuo
                                                    ImportoT = ImportoT - Residuo
                                                    'nuovo residuo = cancellato residuo
                                                    Num_MC = Num_MC + 1
                                                    ReDim Preserve arMC(Num_MC)
                                                End If

                                            End If

                                        End While
                                    End If
                                    dbReaderAux.Close()

                                    Residuo = 0

                                    ' Second choice when the associated cards were not enough:
                                    ' cards whose type has no Gestione_MoneyCard_Associa row at
                                    ' all, found with a LEFT JOIN and ID_TipoMC IS NULL. Only the
                                    ' first card returned is considered, because every path
                                    ' through the loop body ends with Exit While.
                                    If ImportoT > 0 Then
                                        'CONTROLLA
                                        sSQL = "SELECT Gestione_MoneyCard.Cd_MoneyCard, Gestione_MoneyCard.ID_TipoMC, (Gestione_MoneyCard.Importo-Gestione_MoneyCard.Importo_Usato+Gestione_MoneyCard.Importo_Omaggio) AS Residuo, Tabella_MoneyCard.Descrizi " _
                                            & " FROM Gestione_MoneyCard LEFT JOIN Gestione_MoneyCard_Associa ON Gestione_MoneyCard.ID_TipoMC=Gestione_MoneyCard_Associa.ID_TipoMC LEFT JOIN Tabella_MoneyCard ON Gestione_MoneyCard.ID_TipoMC=Tabella_MoneyCard.ID_TipoMC " _
                                            & " WHERE Gestione_MoneyCard.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_MoneyCard.Data_Inizio<=" & Data_SqlQ(Data_Oggi) _
                                            & " AND (Gestione_MoneyCard.Data_Fine Is Null Or Gestione_MoneyCard.Data_Fine>=" & Data_SqlQ(Data_Oggi) & ") AND (Gestione_MoneyCard.Importo+Gestione_MoneyCard.Importo_Omaggio-Gestione_MoneyCard.Importo_Usato>0) " _
                                            & " AND Gestione_MoneyCard_Associa.ID_TipoMC Is Null "
                                        dbReaderAux = GetReaderFromSQL(sSQL, Nothing, 30)
                                        If dbReaderAux.HasRows Then
                                            While dbReaderAux.Read
                                                Cd_MoneyCard = dbReaderAux("Cd_MoneyCard")
                                                IDM = dbReaderAux("ID_TipoMC")
                                                Descrizi = dbReaderAux("Descrizi")
                                                Residuo = dbReaderAux("Residuo")

                                                If Residuo > 0 Then
                                                    'Cerca tra le MoneyCard già aggiunte
                                                    For var_i = 0 To Num_MC
                                                        If arMC(var_i).Cd_MoneyCard = Cd_MoneyCard Then
                                                            Residuo = Residuo - arMC(var_i).ImportoUti
                                                        End If
                                                    Next

                                                    'modifica 07.07
                                                    If Residuo >= ImportoT Then
                                                        arMC(Num_MC).Cd_MoneyCard = Cd_MoneyCard
                                                        arMC(Num_MC).ID_TipoMC = IDM
                                                        arMC(Num_MC).Descrizi = Descrizi
                                                        arMC(Num_MC).IDRif = IDRif
                                                        arMC(Num_MC).ImportoUti = ImportoT
                                                        ImportoT = 0
                                                        'nuovo residuo = cancellato residuo
                                                        Num_MC = Num_MC + 1
                                                        ReDim Preserve arMC(Num_MC)
                                                        Exit While
                                                    Else
                                                        'nuovo residuo = residuo parziale
                                                        arMC(Num_MC).Cd_MoneyCard = Cd_MoneyCard
                                                        arMC(Num_MC).ID_TipoMC = IDM
                                                        arMC(Num_MC).Descrizi = Descrizi
                                                        arMC(Num_MC).IDRif = IDRif
                                                        arMC(Num_MC).ImportoUti = Residuo
                                                        ImportoT = ImportoT - Residuo
                                                        'nuovo residuo = cancellato residuo
                                                        Num_MC = Num_MC + 1
                                                        ReDim Preserve arMC(Num_MC)
                                                        Exit While
                                                    End If

                                                End If
                                                Exit While

                                            End While
                                        End If
                                        dbReaderAux.Close()

                                    End If

                                    ' Any amount left after both choices fails the whole payment
                                    ' with a credit message. Allocation has happened only in
                                    ' memory, so there is nothing to undo.
                                    If ImportoT > 0 Then
                                        TuttoOK = 0
                                        MsgErrore = "Attenzione! Credito insufficiente o money card non abilitata."
                                    End If


                                End While
                            End If
                            dbReader.Close()

                            ' Num_MC now points at the last filled slot, so the loops 0 To Num_MC
                            ' below visit the recorded draws. With no draw at all Num_MC stays 0,
                            ' and slot 0 is the empty initial one.
                            If Num_MC > 0 Then
                                Num_MC = Num_MC - 1
                            End If


                            ' Writing phase, entered only when every line was covered by card
                            ' credit.
                            If TuttoOK = 1 Then

                                BODYHTML = BODYHTML & "<BODY><![CDATA["
                                BODYHTML = BODYHTML & "<head>"
                                BODYHTML = BODYHTML & "<meta charset='utf-8'>"
                                BODYHTML = BODYHTML & "</head>"
                                BODYHTML = BODYHTML & "<body>"
                                BODYHTML = BODYHTML & "<div style='padding: 20px; font-size: medium; font-family: Verdana, Geneva, Tahoma, sans-serif;'>"
                                BODYHTML = BODYHTML & "<a href='https://www.gestionale.example' target='_blank'>"
                                BODYHTML = BODYHTML & "<img style='width: auto; height: 100px; margin-top: 10px; margin-left: -10px;' src='https://static.gestionale.example/assets/img/mini_logo.png'></a>"
                                BODYHTML = BODYHTML & "<br><br>"
                                BODYHTML = BODYHTML & "Data " & Data_Oggi & " ora " & Now()
                                BODYHTML = BODYHTML & "<br>"
                                BODYHTML = BODYHTML & "Gentile " & NomeFattura & " " & CognomeFattura & ","
                                BODYHTML = BODYHTML & "<br>"
                                BODYHTML = BODYHTML & "inviamo la presente per confermarti che, come da tua richiesta, è stata avviata la procedura di pagamento dei servizi richiesti presso " & Nome_Palestra
                                BODYHTML = BODYHTML & "<br>"
                                BODYHTML = BODYHTML & "Il pagamento avverrà utilizzando il tuo credito residuo MONEY CARD."
                                BODYHTML = BODYHTML & "<br>"
                                BODYHTML = BODYHTML & "<br>"
                                BODYHTML = BODYHTML & "Grazie."
                                BODYHTML = BODYHTML & "<br>"
                                BODYHTML = BODYHTML & "<br>"
                                BODYHTML = BODYHTML & "La presente non ha validità fiscale. Richiedi copia della ricevuta/fattura direttamente in reception."
                                BODYHTML = BODYHTML & "<br>"
                                BODYHTML = BODYHTML & "<br>"
                                BODYHTML = BODYHTML & "<table style='font-size: 1em;' width = 100%>"

                                ' ImportoU sums across all transactions here. The money-card body
                                ' has one table and one grand total, whereas op "1" restarts the
                                ' sum for each group.
                                ImportoU = 0

                                ' Same grouping rule as op "1". 'Ricarica' lines are excluded
                                ' here, as they were in the allocation pass.
                                If Vendite_Singole = 0 Then
                                    sSQL = "SELECT 0 AS ID, Codice_Area, Cd_Intestazione, CodiceContatore_RI, CodiceContatore_FA, CodiceContatore_SC, SUM(dbo.Conversione_Euro_Dett(Importo-((Importo/100.00)*Sconto))) AS ImportoT " _
                                           & " FROM wTmp_Vendite_SQL " _
                                           & " WHERE Modalita<>9 AND " & Dom
                                    sSQL = sSQL & " GROUP BY Codice_Area, Cd_Intestazione, CodiceContatore_RI, CodiceContatore_FA, CodiceContatore_SC "
                                    sSQL = sSQL & " ORDER BY ImportoT"
                                Else
                                    sSQL = "SELECT IDk AS ID, Codice_Area, Cd_Intestazione, CodiceContatore_RI, CodiceContatore_FA, CodiceContatore_SC, dbo.Conversione_Euro_Dett(Importo-((Importo/100.00)*Sconto)) AS ImportoT " _
                                           & " FROM wTmp_Vendite_SQL " _
                                           & " WHERE Modalita<>9 AND " & Dom _
                                           & " ORDER BY ImportoT"
                                End If
                                dbReader = GetReaderFromSQL(sSQL, Nothing, 30)
                                If dbReader.HasRows Then
                                    While dbReader.Read
                                        ' The issuer of this group goes on every sale row and
                                        ' ledger row written for it.
                                        Cd_Intestazione = dbReader("Cd_Intestazione")

                                        ' Same counter bracket as in op "1": one new transaction
                                        ' number per group.
                                        Semaphore(106, 1)

                                        Err = 2
                                        Contatore_Fatture = Num_Contatore(2, 32) + 1
                                        If Contatore_Fatture = 1 Then
                                            sSQL = "INSERT INTO Contatori (Cd_Tipo,ContatoreN) " _
                                                & " VALUES (32," & Num_SqlQ(Contatore_Fatture) & ")"
                                            RunCommandFromSQL(sSQL, Nothing, 30)
                                        Else
                                            sSQL = "UPDATE Contatori SET ContatoreN = " & Num_SqlQ(Contatore_Fatture) & " WHERE Cd_Tipo = 32"
                                            RunCommandFromSQL(sSQL, Nothing, 30)

                                        End If

                                        Semaphore(106, 0) 'chiude uso tabelle contatori

                                        Err = 1


                                        ' IDk is selected as well, because it is the key to this
                                        ' line's draws in arMC.
                                        If Vendite_Singole = 0 Then
                                            sSQL = "SELECT IDk, Tipologia, Descrizione, Descrizione2, Importo, Codice, Sconto, ID_Conv, Modalita, Cd_Iva, Note_Sconto, Importo_Sconto, Cd_Intestazione, CodiceContatore_RI, CodiceContatore_FA, CodiceContatore_SC, Codice_Area " _
                                           & " FROM wTmp_Vendite_SQL " _
                                           & " WHERE Codice_Area=" & CChrQ(dbReader("Codice_Area")) & " AND Cd_Intestazione=" & dbReader("Cd_Intestazione") & " AND Modalita<>9 AND ID_Sessione=" & ID_Sessione
                                        Else
                                            sSQL = "SELECT IDk, Tipologia, Descrizione, Descrizione2, Importo, Codice, Sconto, ID_Conv, Modalita, Cd_Iva, Note_Sconto, Importo_Sconto, Cd_Intestazione, CodiceContatore_RI, CodiceContatore_FA, CodiceContatore_SC, Codice_Area " _
                                           & " FROM wTmp_Vendite_SQL " _
                                           & " WHERE IDk=" & dbReader("ID") & " AND Cd_Intestazione=" & dbReader("Cd_Intestazione") & " AND Modalita<>9 AND ID_Sessione=" & ID_Sessione
                                        End If
                                        If Nullo_Vuoto(dbReader("CodiceContatore_RI")) = False Then
                                            sSQL = sSQL & " AND CodiceContatore_RI=" & CChrQ(dbReader("CodiceContatore_RI"))
                                        Else
                                            sSQL = sSQL & " AND (CodiceContatore_RI Is Null OR CodiceContatore_RI='')"
                                        End If
                                        If Nullo_Vuoto(dbReader("CodiceContatore_FA")) = False Then
                                            sSQL = sSQL & " AND CodiceContatore_FA=" & CChrQ(dbReader("CodiceContatore_FA"))
                                        Else
                                            sSQL = sSQL & " AND (CodiceContatore_FA Is Null OR CodiceContatore_FA='')"
                                        End If
                                        If Nullo_Vuoto(dbReader("CodiceContatore_SC")) = False Then
                                            sSQL = sSQL & " AND CodiceContatore_SC=" & CChrQ(dbReader("CodiceContatore_SC"))
                                        Else
                                            sSQL = sSQL & " AND (CodiceContatore_SC Is Null OR CodiceContatore_SC='')"
                                        End If
                                        dbReader1 = GetReaderFromSQL(sSQL, Nothing, 30)
                                        If dbReader1.HasRows Then
                                            While dbReader1.Read

                                                Cd_Iva = dbReader1("Cd_Iva")

                                                ' The same discount as elsewhere, written as Importo
                                                ' − Importo × Sconto / 100. For example, 80 with
                                                ' Sconto 25 gives 80 − 20 = 60.
                                                ImportoT_R = dbReader1("Importo") - ((dbReader1("Importo") * dbReader1("Sconto")) / 100)

                                                ' Money-card sales are written with Importo and
                                                ' Sconto 0, and each source item is then set to
                                                ' Automatico 1, cost 0 and Fatto 1. The staging
                                                ' queries require Fatto 0 and a positive cost, so
                                                ' the item is never staged again. The amount paid is
                                                ' recorded instead in PN_Movimenti, one row per card
                                                ' draw, and the item's Giornale rows are deleted.
                                                Select Case dbReader1("Modalita")
                                                    Case 0 'Pacchetto s Abb

                                                        ' The package's catalogue code: the single-package
                                                        ' code first, and the multiple-package code when
                                                        ' that is empty. Cd_Pagamento_PayPal is overwritten
                                                        ' to carry this code into
                                                        ' PN_Movimenti.Codice_Struttura.
                                                        ID_Pacchetto = DLookUpQ("Codice_Pacchetto", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente) & " And ID_Pacchetto=" & Num_SqlQ(dbReader1("Codice")))
                                                        If Nullo_Vuoto(ID_Pacchetto) Then
                                                            ID_Pacchetto = DLookUpQ("Codice_PacchettoM", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente) & " And ID_Pacchetto=" & Num_SqlQ(dbReader1("Codice")))
                                                        End If
                                                        Cd_Pagamento_PayPal = ID_Pacchetto

                                                        ID_T = 0
                                                        sSQL = "SELECT TOP 1 Gestione_Aggiunte.ID_Pacchetto, Anagrafica_Pacchetti.Perc_Iva, Anagrafica_Pacchetti.Cd_Iva2, Anagrafica_Pacchetti.Cd_Iva_S " _
                                            & " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti ON Gestione_Aggiunte.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto " _
                                            & " WHERE Gestione_Aggiunte.ID_Pacchetto=" & Num_SqlQ(dbReader1("Codice"))
                                                        dbReaderAux = GetReaderFromSQL(sSQL, Nothing, 30)
                                                        If dbReaderAux.HasRows Then
                                                            While dbReaderAux.Read
                                                                ID_T = dbReaderAux("ID_Pacchetto")
                                                                Pre_Iva = dbReaderAux("Perc_Iva")
                                                                Cd_Iva2 = dbReaderAux("Cd_Iva2")
                                                                Cd_Iva_S = dbReaderAux("Cd_Iva_S")
                                                                Exit While
                                                            End While
                                                        End If
                                                        dbReaderAux.Close()

                                                        If ID_T = 0 Then
                                                            sSQL = "SELECT TOP 1 Gestione_Aggiunte.ID_Pacchetto, Anagrafica_Pacchetti_Multipli.Perc_Iva, Anagrafica_Pacchetti_Multipli.Cd_Iva2, Anagrafica_Pacchetti_Multipli.Cd_Iva_S " _
                                            & " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti_Multipli ON Gestione_Aggiunte.Codice_PacchettoM=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " _
                                            & " WHERE Gestione_Aggiunte.ID_Pacchetto=" & Num_SqlQ(dbReader1("Codice"))
                                                            dbReaderAux = GetReaderFromSQL(sSQL, Nothing, 30)
                                                            If dbReaderAux.HasRows Then
                                                                While dbReaderAux.Read
                                                                    ID_T = dbReaderAux("ID_Pacchetto")
                                                                    Pre_Iva = dbReaderAux("Perc_Iva")
                                                                    Cd_Iva2 = dbReaderAux("Cd_Iva2")
                                                                    Cd_Iva_S = dbReaderAux("Cd_Iva_S")
                                                                    Exit While
                                                                End While
                                                            End If
                                                            dbReaderAux.Close()
                                                        End If

                                                        sSQL = "INSERT INTO Gestione_Vendite (Cd_Transazione,Data_Transazione,Codice_Cliente,Codice,Tipologia,Importo,Sconto,Codice_Operatore,Ora_Transazione,ID_Conv,DesVendita,DesVendita_EF,Cd_Intestazione,CodiceContatore_RI,CodiceContatore_FA,CodiceContatore_SC,Note_Sconto,ID_Pacchetto,Cd_Iva,cd_Iva2,Cd_Iva_S,Perc_Iva,Web_Pren,Codice_Centro) " _
                                            & " SELECT " & Num_SqlQ(Contatore_Fatture) & "," & Data_SqlQ(Data_Oggi) & "," & CChrQ(Cliente) & ",Gestione_Aggiunte.ID,2,0,0,'WEB'," & Ora_SqlQ(Ora_Oggi) & ",0," & CChrQ(dbReader1("Descrizione")) & "," & CChrQ(dbReader1("Descrizione2")) & "," & Num_SqlQ(Cd_Intestazione) & "," & CChrQ(dbReader1("CodiceContatore_RI")) & "," & CChrQ(dbReader1("CodiceContatore_FA")) & "," & CChrQ(dbReader1("CodiceContatore_SC")) & "," & CChrQ(dbReader1("Note_Sconto")) & ",Gestione_Aggiunte.ID_Pacchetto," & CChrQ(Cd_Iva) & "," & CChrQ(Cd_Iva2) & "," & CChrQ(Cd_Iva_S) & "," & Num_SqlQ(Pre_Iva) & ",1," & CChrQ(dbReader1("Codice_Area")) _
                                            & " FROM Gestione_Aggiunte " _
                                            & " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.ID_Pacchetto=" & Num_SqlQ(dbReader1("Codice"))
                                                        RunCommandFromSQL(sSQL, Nothing, 30)

                                                        ' Every Gestione_Aggiunte row with this ID_Pacchetto
                                                        ' is updated, the same set of rows the sale insert
                                                        ' above produced one row each for.
                                                        sSQL = "UPDATE Gestione_Aggiunte " _
                                            & " SET Automatico=1, Costo_Aggiunta=0, Fatto=1 " _
                                            & " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID_Pacchetto=" & Num_SqlQ(dbReader1("Codice"))


                                                        RunCommandFromSQL(sSQL, Nothing, 30)

                                                        'GIROCONTO SU CONTI INTERNI
                                                        'conto passivo
                                                        For var_i = 0 To Num_MC
                                                            ' Each draw recorded for this staging line (IDRif
                                                            ' equal to IDk) becomes one ledger row, so a line
                                                            ' paid from two cards gets two rows.
                                                            If arMC(var_i).IDRif = dbReader1("IDk") Then
                                                                Cd_MoneyCard = arMC(var_i).Cd_MoneyCard
                                                                ' Codice is reused to hold the pre-discount
                                                                ' equivalent of the drawn amount, which is stored as
                                                                ' Importo_MC. Example: a draw of 45 with Sconto 10
                                                                ' gives 45 × 100 / 90 = 50.
                                                                Codice = (arMC(var_i).ImportoUti * 100) / (100 - dbReader1("Sconto"))

                                                                ' Ledger row with Tipologia 13. It stores the card
                                                                ' in CodiceN, the staged item ID in Codice2N and the
                                                                ' item code in Codice_Struttura. The drawn amount
                                                                ' goes into both Prezzo_Unitario and Importo, the
                                                                ' transaction number into Cd_Transazione and the
                                                                ' card type into ID_TipoMC.
                                                                sSQL = "INSERT INTO PN_Movimenti (Tipologia, Codice_Cliente, Codice_Struttura, CodiceN, Codice2N, Data_Mov, Ora_Mov, Qta, Prezzo_Unitario, Importo, DareAvere, Automatico, Data_Pagamento, Ora_Pagamento, Codice_Operatore, Importo_MC, Pagato, Tipo_Scadenza, ID_Conv, Cd_Intestazione, Cd_Iva, Cd_Transazione, ID_TipoMC, Codice_Centro) " _
                                                & " VALUES (13, " & CChrQ(Cliente) & ", " & CChrQ(Cd_Pagamento_PayPal) & ", " & Num_SqlQ(Cd_MoneyCard) & ", " & Num_SqlQ(dbReader1("Codice")) & ", " & Data_SqlQ(Data_Oggi) & ", " & Ora_SqlQ(Ora_Oggi) _
                                                & ", 1, " & Num_SqlQ(arMC(var_i).ImportoUti) & ", " & Num_SqlQ(arMC(var_i).ImportoUti) & ",1 ,-1 ," & Data_SqlQ(Data_Oggi) & ", " & Ora_SqlQ(Ora_Oggi) _
                                                & ", 'WEB', " & Num_SqlQ(Codice) & ", -1, 0, 0, " & Num_SqlQ(Cd_Intestazione) & ", " & CChrQ(Cd_Iva) & ", " & Num_SqlQ(Contatore_Fatture) & ", " & Num_SqlQ(arMC(var_i).ID_TipoMC) & ", " & CChrQ(dbReader1("Codice_Area")) _
                                                & ")"

                                                                RunCommandFromSQL(sSQL, Nothing, 30)


                                                            End If
                                                        Next

                                                        ' Removes the client's Giornale rows with Modalita
                                                        ' 6, 7 or 9 whose Codice2_N is this package ID.
                                                        sSQL = "DELETE FROM Giornale " _
                                                        & " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Modalita In (6,7,9) AND Codice2_N=" & Num_SqlQ(dbReader1("Codice"))

                                                        RunCommandFromSQL(sSQL, Nothing, 30)
                                                    Case 3  'Prenot
                                                        ' For bookings the item code is the booked
                                                        ' Codice_Struttura. Codice gets it too, but the draw
                                                        ' loop overwrites Codice with the gross amount.
                                                        Cd_Pagamento_PayPal = DLookUpQ("Codice_Struttura", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente) & " And ID=" & Num_SqlQ(dbReader1("Codice")))
                                                        Codice = Cd_Pagamento_PayPal

                                                        sSQL = "INSERT INTO Gestione_Vendite (Cd_Transazione,Data_Transazione,Codice_Cliente,Codice,Tipologia,Importo,Sconto,Codice_Operatore,Ora_Transazione,ID_Conv,DesVendita,Cd_Intestazione,CodiceContatore_RI,CodiceContatore_FA,CodiceContatore_SC,Note_Sconto,ID_Pacchetto,Cd_Iva,Web_Pren,Codice_Centro) " _
                                            & " SELECT " & Num_SqlQ(Contatore_Fatture) & "," & Data_SqlQ(Data_Oggi) & "," & CChrQ(Cliente) & ",Gestione_Aggiunte.ID,3,0,0,'WEB'," & Ora_SqlQ(Ora_Oggi) & ",0," & CChrQ(dbReader1("Descrizione")) & "," & Num_SqlQ(Cd_Intestazione) & "," & CChrQ(dbReader1("CodiceContatore_RI")) & "," & CChrQ(dbReader1("CodiceContatore_FA")) & "," & CChrQ(dbReader1("CodiceContatore_SC")) & "," & CChrQ(dbReader1("Note_Sconto")) & ",0," & CChrQ(Cd_Iva) & ",1," & CChrQ(dbReader1("Codice_Area")) _
                                            & " FROM Gestione_Aggiunte " _
                                            & " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.ID=" & Num_SqlQ(dbReader1("Codice"))
                                                        RunCommandFromSQL(sSQL, Nothing, 30)

                                                        ' The booking row is settled the same way as
                                                        ' packages: Automatico 1, cost 0, Fatto 1.
                                                        sSQL = "UPDATE Gestione_Aggiunte " _
                                            & " SET Automatico=1, Costo_Aggiunta=0, Fatto=1 " _
                                            & " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & Num_SqlQ(dbReader1("Codice"))


                                                        RunCommandFromSQL(sSQL, Nothing, 30)

                                                        'GIROCONTO SU CONTI INTERNI
                                                        'conto passivo
                                                        For var_i = 0 To Num_MC
                                                            If arMC(var_i).IDRif = dbReader1("IDk") Then
                                                                Cd_MoneyCard = arMC(var_i).Cd_MoneyCard
                                                                Codice = (arMC(var_i).ImportoUti * 100) / (100 - dbReader1("Sconto"))

                                                                sSQL = "INSERT INTO PN_Movimenti (Tipologia, Codice_Cliente, Codice_Struttura, CodiceN, Codice2N, Data_Mov, Ora_Mov, Qta, Prezzo_Unitario, Importo, DareAvere, Automatico, Data_Pagamento, Ora_Pagamento, Codice_Operatore, Importo_MC, Pagato, Tipo_Scadenza, ID_Conv, Cd_Intestazione, Cd_Iva, Cd_Transazione, ID_TipoMC, Codice_Centro) " _
                                                 & " VALUES (13, " & CChrQ(Cliente) & ", " & CChrQ(Cd_Pagamento_PayPal) & ", " & Num_SqlQ(Cd_MoneyCard) & ", " & Num_SqlQ(dbReader1("Codice")) & ", " & Data_SqlQ(Data_Oggi) & ", " & Ora_SqlQ(Ora_Oggi) _
                                                 & ", 1, " & Num_SqlQ(arMC(var_i).ImportoUti) & ", " & Num_SqlQ(arMC(var_i).ImportoUti) & ",1 ,-1 ," & Data_SqlQ(Data_Oggi) & ", " & Ora_SqlQ(Ora_Oggi) _
                                                 & ", 'WEB', " & Num_SqlQ(Codice) & ", -1, 0, 0, " & Num_SqlQ(Cd_Intestazione) & ", " & CChrQ(Cd_Iva) & ", " & Num_SqlQ(Contatore_Fatture) & ", " & Num_SqlQ(arMC(var_i).ID_TipoMC) & ", " & CChrQ(dbReader1("Codice_Area")) _
                                                 & ")"

                                                                RunCommandFromSQL(sSQL, Nothing, 30)


                                                            End If
                                                        Next

                                                        ' Removes the client's Giornale rows with Modalita 8
                                                        ' for this booking ID.
                                                        sSQL = "DELETE FROM Giornale " _
                                                        & " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Modalita=8 AND Codice2_N=" & Num_SqlQ(dbReader1("Codice"))

                                                        RunCommandFromSQL(sSQL, Nothing, 30)


                                                    Case 4 'Iscr
                                                        ' For memberships, the subscription type goes to
                                                        ' Codice_Struttura through Cd_Pagamento_PayPal.
                                                        ' Codice briefly holds Codice_Iscrizione for the
                                                        ' Iscrizioni_Strutture update.
                                                        Cd_Pagamento_PayPal = DLookUpQ("Codice_Abbonamento", "Gestione_Iscrizioni", "Codice_Cliente=" & CChrQ(Cliente) & " And Cd_Iscrizione=" & Num_SqlQ(dbReader1("Codice")))
                                                        Codice = DLookUpQ("Codice_Iscrizione", "Gestione_Iscrizioni", "Codice_Cliente=" & CChrQ(Cliente) & " And Cd_Iscrizione=" & Num_SqlQ(dbReader1("Codice")))

                                                        sSQL = "INSERT INTO Gestione_Vendite (Cd_Transazione,Data_Transazione,Codice_Cliente,Codice,Tipologia,Importo,Sconto,Codice_Operatore,Ora_Transazione,ID_Conv,DesVendita,DesVendita_EF,Cd_Intestazione,CodiceContatore_RI,CodiceContatore_FA,CodiceContatore_SC,Note_Sconto,ID_Pacchetto,Cd_Iva,Cd_Iva2,Cd_Iva_S,Perc_Iva,Web_Pren,Codice_Centro) " _
                                        & " SELECT " & Num_SqlQ(Contatore_Fatture) & "," & Data_SqlQ(Data_Oggi) & "," & CChrQ(Cliente) & ",Gestione_Iscrizioni.Cd_Iscrizione,1,0,0,'WEB'," & Ora_SqlQ(Ora_Oggi) & ",0," & CChrQ(dbReader1("Descrizione")) & "," & CChrQ(dbReader1("Descrizione2")) & "," & Num_SqlQ(Cd_Intestazione) & "," & CChrQ(dbReader1("CodiceContatore_RI")) & "," & CChrQ(dbReader1("CodiceContatore_FA")) & "," & CChrQ(dbReader1("CodiceContatore_SC")) & "," & CChrQ(dbReader1("Note_Sconto")) & ",0," & CChrQ(Cd_Iva) & ",Anagrafica_Abbonamenti.Cd_Iva2,Anagrafica_Abbonamenti.Cd_Iva_S,Anagrafica_Abbonamenti.Perc_Iva,1," & CChrQ(dbReader1("Codice_Area")) _
                                        & " FROM Gestione_Iscrizioni INNER JOIN Anagrafica_Abbonamenti ON Gestione_Iscrizioni.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " _
                                        & " WHERE Gestione_Iscrizioni.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Iscrizioni.Cd_Iscrizione=" & Num_SqlQ(dbReader1("Codice"))
                                                        RunCommandFromSQL(sSQL, Nothing, 30)

                                                        ' The enrolment is settled: Automatico 1,
                                                        ' Costo_Iscrizione 0, Fatto 1.
                                                        sSQL = "UPDATE Gestione_Iscrizioni " _
                                        & " SET Automatico=1, Costo_Iscrizione=0, Fatto=1 " _
                                        & " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Cd_Iscrizione=" & Num_SqlQ(dbReader1("Codice"))
                                                        RunCommandFromSQL(sSQL, Nothing, 30)

                                                        ' This update must run before the draw loop, because
                                                        ' the loop overwrites Codice with the gross amount.
                                                        ' Run after it, the statement would compare
                                                        ' Codice_Iscrizione with that number instead.
                                                        sSQL = "UPDATE Iscrizioni_Strutture " _
                                            & " SET Importo_Riga=0 " _
                                            & " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Codice_Iscrizione=" & CChrQ(Codice)
                                                        RunCommandFromSQL(sSQL, Nothing, 30)

                                                        'GIROCONTO SU CONTI INTERNI
                                                        'conto passivo
                                                        For var_i = 0 To Num_MC
                                                            If arMC(var_i).IDRif = dbReader1("IDk") Then
                                                                Cd_MoneyCard = arMC(var_i).Cd_MoneyCard
                                                                Codice = (arMC(var_i).ImportoUti * 100) / (100 - dbReader1("Sconto"))

                                                                sSQL = "INSERT INTO PN_Movimenti (Tipologia, Codice_Cliente, Codice_Struttura, CodiceN, Codice2N, Data_Mov, Ora_Mov, Qta, Prezzo_Unitario, Importo, DareAvere, Automatico, Data_Pagamento, Ora_Pagamento, Codice_Operatore, Importo_MC, Pagato, Tipo_Scadenza, ID_Conv, Cd_Intestazione, Cd_Iva, Cd_Transazione, ID_TipoMC, Codice_Centro) " _
                                                & " VALUES (13, " & CChrQ(Cliente) & ", " & CChrQ(Cd_Pagamento_PayPal) & ", " & Num_SqlQ(Cd_MoneyCard) & ", " & Num_SqlQ(dbReader1("Codice")) & ", " & Data_SqlQ(Data_Oggi) & ", " & Ora_SqlQ(Ora_Oggi) _
                                                & ", 1, " & Num_SqlQ(arMC(var_i).ImportoUti) & ", " & Num_SqlQ(arMC(var_i).ImportoUti) & ",1 ,-1 ," & Data_SqlQ(Data_Oggi) & ", " & Ora_SqlQ(Ora_Oggi) _
                                                & ", 'WEB', " & Num_SqlQ(Codice) & ", -1, 0, 0, " & Num_SqlQ(Cd_Intestazione) & ", " & CChrQ(Cd_Iva) & ", " & Num_SqlQ(Contatore_Fatture) & ", " & Num_SqlQ(arMC(var_i).ID_TipoMC) & ", " & CChrQ(dbReader1("Codice_Area")) _
                                                & ")"

                                                                RunCommandFromSQL(sSQL, Nothing, 30)


                                                            End If
                                                        Next

                                                        ' Removes the client's Giornale rows with Modalita 4
                                                        ' for this enrolment.
                                                        sSQL = "DELETE FROM Giornale " _
                                            & " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Modalita=4 AND Codice2_N=" & Num_SqlQ(dbReader1("Codice"))

                                                        RunCommandFromSQL(sSQL, Nothing, 30)

                                                    Case 5 'Serv
                                                        ' For articles the item code is Codice_Articolo. The
                                                        ' sale row is built from Gestione_Bar joined to the
                                                        ' article catalogue, so an article missing from the
                                                        ' catalogue gives no sale row.
                                                        Cd_Pagamento_PayPal = DLookUpQ("Codice_Articolo", "Gestione_Bar", "Codice_Cliente=" & CChrQ(Cliente) & " And ID=" & Num_SqlQ(dbReader1("Codice")))
                                                        Codice = Cd_Pagamento_PayPal

                                                        sSQL = "INSERT INTO Gestione_Vendite (Cd_Transazione,Data_Transazione,Codice_Cliente,Codice,Tipologia,Importo,Sconto,Codice_Operatore,Ora_Transazione,ID_Conv,DesVendita,Cd_Intestazione,CodiceContatore_RI,CodiceContatore_FA,CodiceContatore_SC,Note_Sconto,ID_Pacchetto,Cd_Iva,Web_Pren,Codice_Centro) " _
                                        & " SELECT " & Num_SqlQ(Contatore_Fatture) & "," & Data_SqlQ(Data_Oggi) & "," & CChrQ(Cliente) & ",Gestione_Bar.ID,4,0,0,'WEB'," & Ora_SqlQ(Ora_Oggi) & ",0," & CChrQ(dbReader1("Descrizione")) & "," & Num_SqlQ(Cd_Intestazione) & "," & CChrQ(dbReader1("CodiceContatore_RI")) & "," & CChrQ(dbReader1("CodiceContatore_FA")) & "," & CChrQ(dbReader1("CodiceContatore_SC")) & "," & CChrQ(dbReader1("Note_Sconto")) & ",0," & CChrQ(Cd_Iva) & ",1," & CChrQ(dbReader1("Codice_Area")) _
                                        & " FROM Gestione_Bar INNER JOIN Anagrafica_Articoli ON Gestione_Bar.Codice_Articolo=Anagrafica_Articoli.Codice_Articolo " _
                                        & " WHERE Gestione_Bar.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Bar.ID=" & Num_SqlQ(dbReader1("Codice"))
                                                        RunCommandFromSQL(sSQL, Nothing, 30)

                                                        ' The article is settled with Prezzo_Unitario and
                                                        ' Totale 0, Fatto 1 and Pagato −1.
                                                        sSQL = "UPDATE Gestione_Bar " _
                                            & " SET Automatico=1, Prezzo_Unitario=0, Totale=0, Fatto=1, Pagato=-1 " _
                                            & " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & Num_SqlQ(dbReader1("Codice"))
                                                        RunCommandFromSQL(sSQL, Nothing, 30)


                                                        'GIROCONTO SU CONTI INTERNI
                                                        'conto passivo
                                                        For var_i = 0 To Num_MC
                                                            If arMC(var_i).IDRif = dbReader1("IDk") Then
                                                                Cd_MoneyCard = arMC(var_i).Cd_MoneyCard
                                                                Codice = (arMC(var_i).ImportoUti * 100) / (100 - dbReader1("Sconto"))

                                                                sSQL = "INSERT INTO PN_Movimenti (Tipologia, Codice_Cliente, Codice_Struttura, CodiceN, Codice2N, Data_Mov, Ora_Mov, Qta, Prezzo_Unitario, Importo, DareAvere, Automatico, Data_Pagamento, Ora_Pagamento, Codice_Operatore, Importo_MC, Pagato, Tipo_Scadenza, ID_Conv, Cd_Intestazione, Cd_Iva, Cd_Transazione, ID_TipoMC, Codice_Centro) " _
                                                & " VALUES (13, " & CChrQ(Cliente) & ", " & CChrQ(Cd_Pagamento_PayPal) & ", " & Num_SqlQ(Cd_MoneyCard) & ", " & Num_SqlQ(dbReader1("Codice")) & ", " & Data_SqlQ(Data_Oggi) & ", " & Ora_SqlQ(Ora_Oggi) _
                                                & ", 1, " & Num_SqlQ(arMC(var_i).ImportoUti) & ", " & Num_SqlQ(arMC(var_i).ImportoUti) & ",1 ,-1 ," & Data_SqlQ(Data_Oggi) & ", " & Ora_SqlQ(Ora_Oggi) _
                                                & ", 'WEB', " & Num_SqlQ(Codice) & ", -1, 0, 0, " & Num_SqlQ(Cd_Intestazione) & ", " & CChrQ(Cd_Iva) & ", " & Num_SqlQ(Contatore_Fatture) & ", " & Num_SqlQ(arMC(var_i).ID_TipoMC) & ", " & CChrQ(dbReader1("Codice_Area")) _
                                                & ")"

                                                                RunCommandFromSQL(sSQL, Nothing, 30)


                                                            End If
                                                        Next

                                                        ' Removes the client's Giornale rows with Modalita
                                                        ' 15 for this Gestione_Bar ID.
                                                        sSQL = "DELETE FROM Giornale " _
                                            & " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Modalita=15 AND Codice2_N=" & Num_SqlQ(dbReader1("Codice"))

                                                        RunCommandFromSQL(sSQL, Nothing, 30)


                                                    ' Not reached on this path, because both queries
                                                    ' here exclude Modalita 9.
                                                    Case 9 'Scad
                                                        'nulla
                                                    Case 10, 11, 12, 21, 22, 23 'Scad

                                                        ' Deadline lines have no catalogue code, so a fixed
                                                        ' two-letter code per Modalita value takes its place
                                                        ' in PN_Movimenti.Codice_Struttura.
                                                        Select Case dbReader1("Modalita")
                                                            Case 10
                                                                Cd_Pagamento_PayPal = "QA"
                                                            Case 11
                                                                Cd_Pagamento_PayPal = "CM"
                                                            Case 12
                                                                Cd_Pagamento_PayPal = "QS"
                                                            Case 21
                                                                Cd_Pagamento_PayPal = "S4"
                                                            Case 22
                                                                Cd_Pagamento_PayPal = "S5"
                                                            Case 23
                                                                Cd_Pagamento_PayPal = "S6"
                                                        End Select

                                                        ' Sale row for the deadline, keyed by the
                                                        ' AnagraficaC_Clienti ID and written with Tipologia
                                                        ' 5. The INNER JOIN requires the deadline's
                                                        ' ID_Scadenza to exist in ScadenzeFisse_Dettaglio.
                                                        sSQL = "INSERT INTO Gestione_Vendite (Cd_Transazione,Data_Transazione,Codice_Cliente,Codice,Tipologia,Importo,Sconto,Codice_Operatore,Ora_Transazione,ID_Conv,DesVendita,Cd_Intestazione,CodiceContatore_RI,CodiceContatore_FA,CodiceContatore_SC,Note_Sconto,ID_Pacchetto,Cd_Iva,Web_Pren,Codice_Centro) " _
                                            & " SELECT " & Num_SqlQ(Contatore_Fatture) & "," & Data_SqlQ(Data_Oggi) & "," & CChrQ(Cliente) & ",AnagraficaC_Clienti.ID,5,0,0,'WEB'," & Ora_SqlQ(Ora_Oggi) & ",0," & CChrQ(dbReader1("Descrizione")) & "," & Num_SqlQ(Cd_Intestazione) & "," & CChrQ(dbReader1("CodiceContatore_RI")) & "," & CChrQ(dbReader1("CodiceContatore_FA")) & "," & CChrQ(dbReader1("CodiceContatore_SC")) & "," & CChrQ(dbReader1("Note_Sconto")) & ",0," & CChrQ(Cd_Iva) & ",1," & CChrQ(dbReader1("Codice_Area")) _
                                            & " FROM AnagraficaC_Clienti INNER JOIN ScadenzeFisse_Dettaglio ON AnagraficaC_Clienti.ID_Scadenza=ScadenzeFisse_Dettaglio.ID_Scadenza " _
                                            & " WHERE AnagraficaC_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " AND AnagraficaC_Clienti.ID=" & Num_SqlQ(dbReader1("Codice"))
                                                        RunCommandFromSQL(sSQL, Nothing, 30)

                                                        ' The deadline is settled: Costo_Certificato 0,
                                                        ' Fatto 1, Pagato −1.
                                                        sSQL = "UPDATE AnagraficaC_Clienti " _
                                            & " SET Automatico=1, Costo_Certificato=0, Fatto=1, Pagato=-1 " _
                                            & " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & Num_SqlQ(dbReader1("Codice"))
                                                        RunCommandFromSQL(sSQL, Nothing, 30)


                                                        ' This line's draws become ledger rows as in the
                                                        ' other branches, with the two-letter code as
                                                        ' Codice_Struttura.
                                                        For var_i = 0 To Num_MC
                                                            If arMC(var_i).IDRif = dbReader1("IDk") Then
                                                                Cd_MoneyCard = arMC(var_i).Cd_MoneyCard
                                                                Codice = (arMC(var_i).ImportoUti * 100) / (100 - dbReader1("Sconto"))

                                                                sSQL = "INSERT INTO PN_Movimenti (Tipologia, Codice_Cliente, Codice_Struttura, CodiceN, Codice2N, Data_Mov, Ora_Mov, Qta, Prezzo_Unitario, Importo, DareAvere, Automatico, Data_Pagamento, Ora_Pagamento, Codice_Operatore, Importo_MC, Pagato, Tipo_Scadenza, ID_Conv, Cd_Intestazione, Cd_Iva, Cd_Transazione, Codice_Centro) " _
                                                  & " VALUES (13, " & CChrQ(Cliente) & ", " & CChrQ(Cd_Pagamento_PayPal) & ", " & Num_SqlQ(Cd_MoneyCard) & ", " & Num_SqlQ(dbReader1("Codice")) & ", " & Data_SqlQ(Data_Oggi) & ", " & Ora_SqlQ(Ora_Oggi) _
                                                  & ", 1, " & Num_SqlQ(arMC(var_i).ImportoUti) & ", " & Num_SqlQ(arMC(var_i).ImportoUti) & ",1 ,-1 ," & Data_SqlQ(Data_Oggi) & ", " & Ora_SqlQ(Ora_Oggi) _
                                                  & ", 'WEB', " & Num_SqlQ(Codice) & ", -1, 0, 0, " & Num_SqlQ(Cd_Intestazione) & ", " & CChrQ(Cd_Iva) & ", " & Num_SqlQ(Contatore_Fatture) & ", " & CChrQ(dbReader1("Codice_Area")) _
                                                  & ")"

                                                                RunCommandFromSQL(sSQL, Nothing, 30)
                                                            End If
                                                        Next

                                                        ' Removes the client's Giornale rows with any
                                                        ' deadline Modalita for this AnagraficaC_Clienti ID.
                                                        sSQL = "DELETE FROM Giornale " _
                                                            & " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Modalita In (10,11,12,21,22,23) AND Codice2_N=" & Num_SqlQ(dbReader1("Codice"))

                                                        RunCommandFromSQL(sSQL, Nothing, 30)
                                                End Select

                                                ' Each line's discounted, converted value is added
                                                ' to the grand total while it is still numeric, then
                                                ' shown with two decimals.
                                                Descrizione = dbReader1("Descrizione")
                                                ImportoT = Conversione_Euro_Dett(ImportoT_R)

                                                ImportoU = ImportoU + ImportoT


                                                ImportoT = FormatNumber(ImportoT, 2)

                                                BODYHTML = BODYHTML & "<tr style='font-weight: bold;'>"
                                                BODYHTML = BODYHTML & "<td>" & Descrizione & "</td>"
                                                BODYHTML = BODYHTML & "<td style='float: right;'>€" & ImportoT & "</td>"
                                                BODYHTML = BODYHTML & "</tr>"
                                            End While
                                        End If
                                        dbReader1.Close()

                                        ' One Log_Operatore entry per transaction, with Op 20 and
                                        ' the transaction number as Descrizi. Cognome supplies the
                                        ' client label.
                                        sSQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " _
                                        & " VALUES ('WEB', 'SERVER WEB', " & CChrQ(Cliente) & ", " & CChrQ(Cognome) & ", 20, " & CChrQ(Contatore_Fatture) & ", " & Data_SqlQ(Data_Oggi) & ", " & Ora_SqlQ(Ora_Oggi) & ")"
                                        RunCommandFromSQL(sSQL, Nothing, 30)

                                    End While
                                End If
                                dbReader.Close()

                                ' The grand total is formatted only after every group has been
                                ' summed.
                                ImportoU = FormatNumber(ImportoU, 2)

                                BODYHTML = BODYHTML & "<tr style='font-weight: bold;'>"
                                BODYHTML = BODYHTML & "<td>Totale</td>"
                                BODYHTML = BODYHTML & "<td style='float: right;'>€" & ImportoU & "</td>"
                                BODYHTML = BODYHTML & "</tr>"

                                BODYHTML = BODYHTML & "</table>"
                                BODYHTML = BODYHTML & "<br>"
                                BODYHTML = BODYHTML & "<br>"
                                BODYHTML = BODYHTML & "<h3>Intestato a</h3>"

                                BODYHTML = BODYHTML & NomeFattura
                                BODYHTML = BODYHTML & "<br>"
                                BODYHTML = BODYHTML & CognomeFattura
                                BODYHTML = BODYHTML & "<br>"
                                BODYHTML = BODYHTML & EMailFattura
                                BODYHTML = BODYHTML & "<br>"
                                BODYHTML = BODYHTML & IndirizzoFattura

                                ' The issuer block lists every distinct issuer of the billed
                                ' lines, separated by a blank line, and the newlines then become
                                ' <br>. Two issuers A and B give "A<br><br>B".
                                RagSoc = ""
                                sSQL = "SELECT DISTINCT Anagrafica_Intestazioni_FA.Descrizione " _
                                    & " FROM wTmp_Vendite_SQL INNER JOIN Anagrafica_Intestazioni_FA ON wTmp_Vendite_SQL.Cd_Intestazione=Anagrafica_Intestazioni_FA.Cd_Intestazione " _
                                    & " WHERE wTmp_Vendite_SQL.Modalita<>9 AND " & Dom
                                dbReaderAux = GetReaderFromSQL(sSQL, Nothing, 30)
                                While dbReaderAux.Read
                                    If RagSoc <> "" Then RagSoc = RagSoc & vbLf & vbLf
                                    RagSoc = RagSoc & dbReaderAux("Descrizione")
                                End While
                                dbReaderAux.Close()
                                RagSoc = Replace(RagSoc, vbLf, "<br>")

                                BODYHTML = BODYHTML & "<h3>Emesso da</h3>"
                                BODYHTML = BODYHTML & RagSoc
                                BODYHTML = BODYHTML & "</div>"
                                BODYHTML = BODYHTML & "</body>"
                                BODYHTML = BODYHTML & "]]></BODY>"

                                ' Card balances change only here, after every sale and ledger row
                                ' exists. Each draw adds its amount to Importo_Usato and sets
                                ' Ultimo_Utilizzo to today, so two draws from one card add up.
                                ' Each draw also writes a Log_Operatore entry with Op 47.
                                For var_i = 0 To Num_MC
                                    'Aggiorna MoneyCard
                                    sSQL = "UPDATE Gestione_MoneyCard " _
                                    & " SET Ultimo_Utilizzo=" & Data_SqlQ(Data_Oggi) & ", Importo_Usato = Importo_Usato + " & Num_SqlQ(arMC(var_i).ImportoUti) _
                                    & " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Cd_MoneyCard=" & Num_SqlQ(arMC(var_i).Cd_MoneyCard)
                                    RunCommandFromSQL(sSQL, Nothing, 30)

                                    ' Descrizione is reused as the log text: the card description
                                    ' plus the drawn amount, formatted with two decimals and
                                    ' thousands grouping according to the current culture.
                                    Descrizione = "Pagamento money card " & arMC(var_i).Descrizi & " € " & Format(arMC(var_i).ImportoUti, "#,##0.00")
                                    sSQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " _
                                    & " VALUES ('WEB', 'SERVER WEB', " & CChrQ(Cliente) & ", " & CChrQ(Cognome) & ", 47, " & CChrQ(Descrizione) & ", " & Data_SqlQ(Data_Oggi) & ", " & Ora_SqlQ(Ora_Oggi) & ")"
                                    RunCommandFromSQL(sSQL, Nothing, 30)

                                Next
                            End If

                    End Select

                End If

                ' The staging rows of this session are deleted whenever the client stage was
                ' reached, even if a later step set TuttoOK to 0. An exception jumps to Catch
                ' first, and then these deletes do not run.
                sSQL = "DELETE FROM wTmp_Vendite_SQL WHERE " & Dom
                RunCommandFromSQL(sSQL, Nothing, 30)

                sSQL = "DELETE FROM wTmp_VenditeIncas_SQL WHERE " & Dom
                RunCommandFromSQL(sSQL, Nothing, 30)
            End If

        Catch ex As Exception
            ' Releases the counter semaphore only when the exception struck while it was held,
            ' that is when Err is 2.
            If Err = 2 Then 'chiude uso tabelle contatori
                Semaphore(106, 0)
            End If
            TuttoOK = 0
            MsgErrore = ex.Message.ToString

            '------------------ SCRIVE IN LOG -------------------

            Dim WriteLog As String

            ' Information.Err is named in full because the local Err variable hides the Err
            ' object.
            WriteLog = "Funzione: " & "Carrello_Vendite_Regolarizza" & " Numero errore: " & Information.Err.Number & " Messaggio errore: " & MsgErrore
            Call modCommonFun.WriteLog(WriteLog)

        Finally
            'chiude

            BODYHTML = BODYHTML & "</BODYHTML>"

            ' The envelope is closed the same way on success, on validation failure and after an
            ' exception. It carries OGGETTO, the client and gym emails in CDATA, ESITO with
            ' TuttoOK and ERRMSG with MsgErrore.
            BODYHTML = BODYHTML & "<OGGETTO><![CDATA[" & StringaZeroSeNullo(Tit_SP) & "]]></OGGETTO>"
            BODYHTML = BODYHTML & "<EMAILCLIENTE><![CDATA[" & StringaZeroSeNullo(EMailFattura) & "]]></EMAILCLIENTE>"
            BODYHTML = BODYHTML & "<EMAILCENTRO><![CDATA[" & StringaZeroSeNullo(Email_Palestra) & "]]></EMAILCENTRO>"

            BODYHTML = BODYHTML & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"

            BODYHTML = BODYHTML & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"

            BODYHTML = BODYHTML & "</PAGAMENTO>"

            ' The assembled XML is the return value in every case. ESITO tells 1 from 0, and
            ' ERRMSG holds the reason when there is one.
            Carrello_Vendite_Regolarizza = BODYHTML

            dbReader1 = Nothing
            dbReader = Nothing
            dbReaderAux = Nothing

            ' cnGlob is closed whenever it is open, including when it was already open on entry.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try
    End Function

End Class
