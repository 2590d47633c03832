' Computes a customer's loyalty points for the most recent campaign that has already started,
' saves them as detail rows and returns an XML-style string holding the total and the campaign's
' active prize catalogue. After an enablement check and a campaign lookup, Calcola_PuntiFedelta
' fills a chain of work tables tagged with a per-call session number: subscription history,
' renewals, changes, attendances, settled transactions and paid ledger movements. Each rule table
' of the campaign then adds point rows to wTmp_PF_Resoconto_Punti_SQL by reading those work
' tables, so the work tables must be filled first. The point rows are capped. They then replace
' the customer's non-manual saved rows for the campaign, and the saved rows are summed. The work
' tables are emptied for the session at the end, or in the Catch. The connection cnGlob and the
' status TuttoOK are class-level state; the connection is opened at the start and closed in the
' Finally.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Text.RegularExpressions
Imports WcfAldelix2022.modCommonFun
Imports System.Data.SqlTypes
Imports System.Security.Cryptography
Imports System.Web
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports System.Web.UI

Partial Public Class clsWebClass

    ''' <summary>
    ''' Returns a string rooted at FEDELTA, with PUNTIFEDELTA and PREMIFEDELTA first and then ESITO
    ''' and ERRMSG, which the Finally appends on every exit, including the early exits and the
    ''' Catch. ESITO carries TuttoOK: 1 when the whole calculation ran, and 0 when the customer is
    ''' not enabled, no campaign has started or an exception occurred. Cliente is passed ByRef but
    ''' is only read, never assigned.
    ''' </summary>
    Public Function Calcola_PuntiFedelta(ByRef Cliente As String) As String
        ' Used only to name the function in the log line written by the Catch.
        Dim NomeFunzione As String = "Calcola_PuntiFedelta"
        Dim strSQL, strMessMail As String

        ' Declared as Object because they take raw reader values. They are set from the selected
        ' campaign row and reused in every later query that filters by campaign or by its date
        ' window.
        Dim cdCampagna, DataDa, DataA As Object
        Dim PuntiTot As Integer
        ' Ends up inside the ERRMSG CDATA. When it stays Nothing, VB string concatenation turns it
        ' into empty text, so a successful run returns an empty ERRMSG.
        Dim MessErrore As String = Nothing
        ' One reader variable is reused for each query, and each reader is closed before the
        ' variable receives the next one.
        Dim rvSQL As SqlDataReader

        Dim xnRitorno As String
        Dim strWhere As String
        ' Holds the position of the last backslash in a prize image path, as returned by InStrRev.
        Dim iFile As Object
        Dim Immagine As String

        ' A new value is drawn for each call. It is concatenated without quotes into every
        ' work-table insert and filter, so it acts as a numeric key that keeps this call's rows
        ' apart from rows written by other calls to the same tables.
        ID_Sessione = Genera_Random()
        ' Shared filter for the final copy into PF_Resoconto_Punti and for every cleanup delete,
        ' so both touch only this call's rows.
        strWhere = " ID_Sessione=" & ID_Sessione

        ' Today's date is used only to choose the campaign. Everything after that is bounded by
        ' the campaign's own start and end dates.
        Dim DaData As Date = Today


        ' The opening tag is added first so that each branch below only appends. The Finally adds
        ' the closing tag.
        xnRitorno = "<FEDELTA>"
        Try
            ' The connection object lives at class level, so it is opened only when it is not
            ' already open. The Finally closes it whatever the outcome.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' TuttoOK and the message are reset because TuttoOK is not local and could still hold
            ' the outcome of an earlier call.
            TuttoOK = 1
            MessErrore = Nothing
            PuntiTot = 0

            'RESOCONTO PUNTI

            'VERIFICO SE IL CLIENTE E' ENABILITATO AI PUNTI FEDELTA
            If DLookUpQ("Punti_Fedelta", "Anagrafica_Clienti", "Codice_Cliente=" & CChrQ(Cliente)) = 0 Then
                ' A Punti_Fedelta value of 0 for the customer stops here. Nothing is written to
                ' the database, and the answer carries empty point and prize elements with ESITO
                ' 0. Any non-zero value continues to the full calculation.
                TuttoOK = 0
                MessErrore = "Attenzione! L'utente non è abilitato alla raccolta punti fedeltà."

                ' Empty elements keep the same layout as a successful answer, so a caller can
                ' parse every reply the same way.
                xnRitorno = xnRitorno & "<PUNTIFEDELTA></PUNTIFEDELTA>"
                xnRitorno = xnRitorno & "<PREMIFEDELTA></PREMIFEDELTA>"
            Else

                'LEGGO L'ULTIMA CAMPAGNA ATTIVA
                strSQL = "SELECT TOP 1 ID, Data_Inizio, Data_Fine " &
                         " FROM PF_Campagne " &
                         " WHERE Data_Inizio<=" & Data_SqlQ(DaData) & " ORDER BY Data_Inizio DESC"
                ' Picks the campaign with the latest start date that is not after today; the end
                ' date is not part of the filter. Example: campaigns starting 40 days ago, 10 days
                ' ago and next week give the one that started 10 days ago, even if its end date
                ' has already passed.
                rvSQL = GetReaderFromSQL(strSQL, Nothing, 30)
                If rvSQL.HasRows Then
                    ' Only the first row is read. Exit While leaves the loop after it, which
                    ' matches the TOP 1 of the query.
                    While rvSQL.Read()
                        cdCampagna = rvSQL("ID")
                        DataDa = rvSQL("Data_Inizio")
                        DataA = rvSQL("Data_Fine")
                        Exit While
                    End While
                Else
                    ' With no started campaign, the GoTo skips all calculation and cleanup. No
                    ' work-table rows exist yet at this point, so nothing needs deleting.
                    TuttoOK = 0
                    MessErrore = "Attenzione! Non sono presenti campagne punti fedeltà."

                    xnRitorno = xnRitorno & "<PUNTIFEDELTA></PUNTIFEDELTA>"
                    xnRitorno = xnRitorno & "<PREMIFEDELTA></PREMIFEDELTA>"

                    GoTo Fine
                End If
                rvSQL.Close()

                'CALCOLO PUNTI FEDELTA


                'calcolo Analisi Iscrizioni
                '--------------------------------------------------------------------
                strSQL = "INSERT INTO wTmp_Analisi_Iscrizioni_SQL (Cd_Iscrizione, Codice_Abbonamento, Codice_Iscrizione, Descrizione, Costo_Iscrizione, Data_Inizio, Data_Fine, Scaduta, Codice_Cliente, Data_Reg, Cambio, Abb_Prec, Scadenza_Prec, ID_Sessione) " &
                         " SELECT a.Cd_Iscrizione, a.Codice_Abbonamento, a.Codice_Iscrizione, a.Descrizione, a.Costo_Iscrizione, a.Data_Inizio, " &
                         " CASE WHEN a.Scaduta = 0 THEN a.Data_Fine ELSE a.Data_Scadenza END AS Data_Fine, a.Scaduta, a.Codice_Cliente, a.Data_Reg, a.Cambio_Iscrizione, " &
                         " (SELECT TOP 1 b.Codice_Abbonamento FROM Gestione_Iscrizioni b WITH (INDEX (Codice_Cliente)) INNER JOIN Anagrafica_Abbonamenti c ON b.Codice_Abbonamento = c.Codice_Abbonamento " &
                         " WHERE a.Codice_Cliente = b.Codice_Cliente AND a.Cd_Iscrizione <> b.Cd_Iscrizione AND ((b.Data_Inizio < a.Data_Inizio) OR (b.Codice_Iscrizione = a.Cambio_Iscrizione)) AND c.Pass = 0 " &
                         " ORDER BY CASE WHEN b.Scaduta = 0 THEN b.Data_Fine ELSE b.Data_Scadenza END DESC, b.Cd_Iscrizione DESC) AS Abb_Prec, " &
                         " (SELECT TOP 1 CASE WHEN b.Scaduta = 0 THEN b.Data_Fine ELSE b.Data_Scadenza END " &
                         " FROM Gestione_Iscrizioni b WITH (INDEX (Codice_Cliente)) INNER JOIN Anagrafica_Abbonamenti c ON b.Codice_Abbonamento = c.Codice_Abbonamento " &
                         " WHERE a.Codice_Cliente = b.Codice_Cliente AND a.Cd_Iscrizione <> b.Cd_Iscrizione AND ((b.Data_Inizio < a.Data_Inizio) OR (b.Codice_Iscrizione = a.Cambio_Iscrizione)) AND c.Pass = 0 " &
                         " ORDER BY CASE WHEN b.Scaduta = 0 THEN b.Data_Fine ELSE b.Data_Scadenza END DESC, b.Cd_Iscrizione DESC) AS Scadenza_Prec, " & ID_Sessione &
                         " FROM Gestione_Iscrizioni a INNER JOIN Anagrafica_Abbonamenti c ON a.Codice_Abbonamento = c.Codice_Abbonamento INNER JOIN Anagrafica_Clienti d ON a.Codice_Cliente=d.Codice_Cliente " &
                         " WHERE (c.Pass = 0) AND (a.Codice_Cliente=" & CChrQ(Cliente) & ") "
                ' Builds the customer's subscription history for plans with Pass=0. Data_Fine
                ' becomes the real end date: Data_Fine while the subscription is not Scaduta,
                ' otherwise Data_Scadenza. The two subqueries share the same filter and order, so
                ' Abb_Prec and Scadenza_Prec describe the same earlier subscription. That
                ' subscription is another Pass=0 subscription of the customer that either started
                ' earlier or was replaced through Cambio_Iscrizione; the latest real end wins, and
                ' the higher Cd_Iscrizione wins a tie. A first subscription gets NULL in both
                ' columns, which later steps use to tell new sign-ups from renewals.
                RunCommandFromSQL(strSQL, Nothing, 30)
                strSQL = "INSERT INTO wTmp_Analisi_Iscrizioni_Rinnovi_SQL (Cd_Iscrizione, Codice_Cliente, Data_Reg, GRinnovo, Codice_Abbonamento, ID_Sessione) " &
                         " SELECT a.Cd_Iscrizione, a.Codice_Cliente, a.Data_Reg, DATEDIFF(day, a.Scadenza_Prec, a.Data_Reg) AS GRinnovo, a.Codice_Abbonamento, a.ID_Sessione " &
                         " FROM wTmp_Analisi_Iscrizioni_SQL a " &
                         " WHERE (DATEDIFF(day, a.Scadenza_Prec, a.Data_Reg) IS NOT NULL) AND (a.Cambio IS NULL) AND a.ID_Sessione=" & ID_Sessione
                ' Keeps only subscriptions that have a predecessor and no Cambio. GRinnovo is
                ' stored as the number of days from the predecessor's end to the registration.
                ' Example: a predecessor ending on day 100 and a Data_Reg on day 95 give -5, a
                ' renewal five days early. A positive value means the registration came after the
                ' predecessor had ended.
                RunCommandFromSQL(strSQL, Nothing, 30)
                strSQL = "INSERT INTO wTmp_Analisi_Iscrizioni_Cambi_SQL (Cd_Iscrizione, Codice_Cliente, Data_Reg, TipoAbb, Codice_Abbonamento, Ret, Ret_Prec, ID_Sessione) " &
                         " SELECT a.Cd_Iscrizione, a.Codice_Cliente, a.Data_Reg, a.TipoAbb, a.Codice_Abbonamento, " &
                         " CASE WHEN b.Codice IS NULL THEN 0 ELSE b.Retention_Level END AS Ret, " &
                         " CASE WHEN c.Codice IS NULL THEN 0 ELSE c.Retention_Level END AS Ret_Prec, a.ID_Sessione " &
                         " FROM wTmp_Analisi_Iscrizioni_SQL a LEFT JOIN " &
                         " Tabella_Gruppi b ON a.TipoAbb = b.Codice LEFT JOIN " &
                         " Tabella_Gruppi c ON a.TipoAbb_Prec = c.Codice " &
                         " WHERE (DateDiff(day, a.Scadenza_Prec, a.Data_Reg) Is Not Null) And (a.Cambio Is Not Null) AND a.ID_Sessione=" & ID_Sessione
                ' Keeps subscriptions that have a predecessor and came from a change (Cambio set).
                ' Ret and Ret_Prec take Retention_Level from Tabella_Gruppi for the current and
                ' the previous TipoAbb, and are 0 when the left join finds no group.
                RunCommandFromSQL(strSQL, Nothing, 30)
                '--------------------------------------------------------------------

                'VERIFICO LE PRESENZE PER LA RACCOLTA FEDELTA
                strSQL = "INSERT INTO wTmp_Presenze_PF_SQL (Codice_Cliente, Data_Presenza, Ora_Presenza, ID_Sessione) " &
                         " SELECT Codice_Cliente, Data_Presenza, Ora_Presenza, " & ID_Sessione &
                         " FROM Presenze " &
                         " WHERE Codice_Cliente=" & CChrQ(Cliente) &
                         " AND Data_Presenza>=" & Data_SqlQ(DataDa) &
                         " AND Data_Presenza<=" & Data_SqlQ(DataA)
                ' Copies the customer's attendances inside the campaign window, both ends
                ' inclusive. The attendance rules below read only this copy.
                RunCommandFromSQL(strSQL, Nothing, 30)

                'PUNTI A SETTIMANA/MESE
                strSQL = "SELECT Cd_Mese, Cd_Settimana, Da_Ora, A_Ora, Punti " &
                         " FROM PF_Punti_Settimana " &
                         " WHERE ID_PF_Campagna=" & cdCampagna
                ' Each weekly or monthly rule of the campaign runs its own insert, so overlapping
                ' rules all add points for the same attendance. DISTINCT limits a rule to one row
                ' per customer and day: three check-ins inside the hour range on one day still
                ' earn the rule's points once. These rows, like the fixed-date rows, are written
                ' with Cd_TipoImp 1.
                rvSQL = GetReaderFromSQL(strSQL, Nothing, 30)
                If rvSQL.HasRows Then
                    While rvSQL.Read
                        strSQL = "INSERT INTO wTmp_PF_Resoconto_Punti_SQL(Cd_TipoImp, Codice_Cliente, Data_Presenza, Punti, ID_Sessione) " &
                                 " SELECT Distinct 1, Codice_Cliente, Data_Presenza, " & Num_SqlQ(rvSQL("Punti")) & ", " & ID_Sessione &
                                 " FROM wTmp_Presenze_PF_SQL " &
                                 " WHERE ID_Sessione=" & ID_Sessione &
                                 " AND Data_Presenza>=" & Data_SqlQ(DataDa) &
                                 " AND Data_Presenza<=" & Data_SqlQ(DataA) &
                                 " AND Ora_Presenza>=" & Ora_SqlQ(rvSQL("Da_Ora")) &
                                 " AND Ora_Presenza<=" & Ora_SqlQ(rvSQL("A_Ora"))

                        ' A Cd_Mese of 0 or less means every month. Month returns 1 to 12, so any
                        ' positive value above 12 matches nothing.
                        If rvSQL("Cd_Mese") > 0 Then
                            strSQL = strSQL & " AND Month(Data_Presenza)=" & rvSQL("Cd_Mese")
                        End If
                        If rvSQL("Cd_Settimana") > 0 Then
                            ' The CASE renumbers DATEPART's weekday: 1 becomes 7, and 2 to 7
                            ' become 1 to 6. With SQL Server's default DATEFIRST of 7, this
                            ' numbers Monday 1 through Sunday 7. A Cd_Settimana of 0 or less means
                            ' any day.
                            strSQL = strSQL & " AND CASE WHEN Datepart(weekDay,Data_Presenza)=1 THEN 7 ELSE Datepart(weekDay,Data_Presenza)-1 END=" & rvSQL("Cd_Settimana")
                        End If

                        RunCommandFromSQL(strSQL, Nothing, 30)
                    End While
                End If
                rvSQL.Close()

                'PUNTI DATA FISSO
                strSQL = "SELECT DataUtente, Da_Ora, A_Ora, Punti " &
                         " FROM PF_Punti_DataFissa " &
                         " WHERE ID_PF_Campagna=" & cdCampagna
                ' Fixed-date rules pay on one calendar day (DataUtente) inside an hour range. This
                ' insert has no DISTINCT, so each matching attendance row of that day adds its own
                ' row.
                rvSQL = GetReaderFromSQL(strSQL, Nothing, 30)
                If rvSQL.HasRows Then
                    While rvSQL.Read
                        strSQL = "INSERT INTO wTmp_PF_Resoconto_Punti_SQL(Cd_TipoImp, Codice_Cliente, Data_Presenza, Punti, ID_Sessione) " &
                                 " SELECT 1, Codice_Cliente, Data_Presenza, " & Num_SqlQ(rvSQL("Punti")) & ", " & ID_Sessione &
                                 " FROM wTmp_Presenze_PF_SQL " &
                                 " WHERE ID_Sessione=" & ID_Sessione &
                                 " AND Data_Presenza=" & Data_SqlQ(rvSQL("DataUtente")) &
                                 " AND Ora_Presenza>=" & Ora_SqlQ(rvSQL("Da_Ora")) &
                                 " AND Ora_Presenza<=" & Ora_SqlQ(rvSQL("A_Ora"))
                        RunCommandFromSQL(strSQL, Nothing, 30)
                    End While
                End If
                rvSQL.Close()


                'PUNTI A N PRESENZE
                strSQL = "SELECT Presenze, Da_Data, A_Data, Punti, Limite_Punti_PF " &
                         " FROM PF_Punti_Presenze " &
                         " WHERE ID_PF_Campagna=" & cdCampagna
                ' Pays points for every full block of Presenze distinct attendance days inside the
                ' rule's window, as FLOOR(days / Presenze) * Punti. Example: 7 distinct days with
                ' Presenze 3 and Punti 10 make 2 whole blocks, so 20 points. The HAVING repeats
                ' the formula, so results below 1 add no row. Limite_Punti is kept on the row for
                ' the cap applied after all rules. A Presenze of 0 makes the division fail and
                ' sends control to the Catch.
                rvSQL = GetReaderFromSQL(strSQL, Nothing, 30)
                If rvSQL.HasRows Then
                    While rvSQL.Read
                        strSQL = "INSERT INTO wTmp_PF_Resoconto_Punti_SQL(Cd_TipoImp, Codice_Cliente, Punti, Limite_Punti, ID_Sessione) " &
                                 " SELECT 8, Codice_Cliente, FLOOR(Count(Distinct Data_Presenza)/" & Num_SqlQ(rvSQL("Presenze")) & ")*" & Num_SqlQ(rvSQL("Punti")) & ", " & rvSQL("Limite_Punti_PF") & ", " & ID_Sessione &
                                 " FROM wTmp_Presenze_PF_SQL " &
                                 " WHERE ID_Sessione=" & ID_Sessione &
                                 " AND Data_Presenza>=" & Data_SqlQ(rvSQL("Da_Data")) &
                                 " AND Data_Presenza<=" & Data_SqlQ(rvSQL("A_Data")) &
                                 " GROUP BY Codice_Cliente " &
                                 " HAVING FLOOR(Count(Distinct Data_Presenza)/" & Num_SqlQ(rvSQL("Presenze")) & ")*" & Num_SqlQ(rvSQL("Punti")) & ">=1"
                        RunCommandFromSQL(strSQL, Nothing, 30)
                    End While
                End If
                rvSQL.Close()

                'PUNTI SEGNALAZIONI
                strSQL = "SELECT DataVal_Inizio, DataVal_Fine, Punti " &
                         " FROM PF_Punti_Segnalazione " &
                         " WHERE ID_PF_Campagna=" & cdCampagna &
                         " AND Cd_TipoImp=5"
                ' Referral points add one row for each customer whose Codice_Cliente_Acc is this
                ' customer and who registered inside the rule's validity. The requesting customer
                ' goes in Codice_Cliente and the referred one in Codice_Cliente2, with
                ' Data_Registrazione as the row date. Several matching rules each add their own
                ' rows.
                rvSQL = GetReaderFromSQL(strSQL, Nothing, 30)
                If rvSQL.HasRows Then
                    While rvSQL.Read
                        strSQL = "INSERT INTO wTmp_PF_Resoconto_Punti_SQL(Cd_TipoImp, Codice_Cliente, Codice_Cliente2, Data_Presenza, Punti, ID_Sessione) " &
                                 " SELECT 5, Codice_Cliente_Acc, Codice_Cliente, Data_Registrazione, " & Num_SqlQ(rvSQL("Punti")) & ", " & ID_Sessione &
                                 " FROM Anagrafica_Clienti " &
                                 " WHERE Codice_Cliente_Acc=" & CChrQ(Cliente) &
                                 " AND Data_Registrazione>=" & Data_SqlQ(rvSQL("DataVal_Inizio")) &
                                 " AND Data_Registrazione<=" & Data_SqlQ(rvSQL("DataVal_Fine"))
                        RunCommandFromSQL(strSQL, Nothing, 30)
                    End While
                End If
                rvSQL.Close()

                'PUNTI ACQUISTI SEGNALAZIONI
                strSQL = "SELECT DataVal_Inizio, DataVal_Fine, GiorniPerVendita, MaxImportoVendita, Punti " &
                         " FROM PF_Punti_Segnalazione " &
                         " WHERE ID_PF_Campagna=" & cdCampagna &
                         " AND Cd_TipoImp=6 " &
                         " ORDER BY Punti DESC"
                ' Rules for sales to referred customers are read highest Punti first. Each insert
                ' skips sale IDs that already have Cd_TipoImp 6 in this session, so a sale matched
                ' by several rules keeps only the richest rule. Example: rules of 50 and 20 points
                ' that both match sale 17 give one row of 50, because the 20-point pass finds ID
                ' 17 already present. Only Tipologia 1 sales tied to a Pass=0 plan count. Here
                ' ID_Vendita holds Gestione_Vendite.ID.
                rvSQL = GetReaderFromSQL(strSQL, Nothing, 30)
                If rvSQL.HasRows Then
                    While rvSQL.Read
                        strSQL = "INSERT INTO wTmp_PF_Resoconto_Punti_SQL(Cd_TipoImp, Codice_Cliente, Codice_Cliente2, Data_Presenza, ID_Vendita, Punti, ID_Sessione) " &
                                 " SELECT 6, Anagrafica_Clienti.Codice_Cliente_Acc, Anagrafica_Clienti.Codice_Cliente, Anagrafica_Clienti.Data_Registrazione, Gestione_Vendite.ID, " & Num_SqlQ(rvSQL("Punti")) & ", " & ID_Sessione &
                                 " FROM Anagrafica_Clienti INNER JOIN Gestione_Vendite ON Anagrafica_Clienti.Codice_Cliente=Gestione_Vendite.Codice_Cliente " &
                                 " INNER JOIN Gestione_Iscrizioni ON Gestione_Vendite.Codice=Gestione_Iscrizioni.Cd_Iscrizione " &
                                 " INNER JOIN Anagrafica_Abbonamenti ON Gestione_Iscrizioni.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " &
                                 " WHERE Anagrafica_Abbonamenti.Pass=0 AND Codice_Cliente_Acc=" & CChrQ(Cliente) &
                                 " AND Data_Registrazione>=" & Data_SqlQ(rvSQL("DataVal_Inizio")) &
                                 " AND Data_Registrazione<=" & Data_SqlQ(rvSQL("DataVal_Fine")) &
                                 " AND Gestione_Vendite.Tipologia=1 " &
                                 " AND Gestione_Vendite.ID Not In (SELECT ID_Vendita FROM wTmp_PF_Resoconto_Punti_SQL WHERE Cd_TipoImp=6 AND ID_Sessione=" & ID_Sessione & ") "
                        ' A positive GiorniPerVendita limits the number of days between the
                        ' referred customer's registration and the sale; 0 or less means no limit.
                        If rvSQL("GiorniPerVendita") > 0 Then strSQL = strSQL & " AND DateDiff(day,Anagrafica_Clienti.Data_Registrazione,Gestione_Vendite.Data_Transazione)<=" & rvSQL("GiorniPerVendita")
                        ' A positive MaxImportoVendita acts as a lower bound on the discounted
                        ' amount, which is Importo less Sconto percent. Example: Importo 200 with
                        ' Sconto 10 gives 200 - 20 = 180, which passes a value of 150 and fails a
                        ' value of 200.
                        If rvSQL("MaxImportoVendita") > 0 Then strSQL = strSQL & " AND (Gestione_Vendite.Importo-((Gestione_Vendite.Importo/100.00)*Gestione_Vendite.Sconto))>=" & Num_SqlQ(rvSQL("MaxImportoVendita"))
                        RunCommandFromSQL(strSQL, Nothing, 30)
                    End While
                End If
                rvSQL.Close()


                'INSERISCO LE VENDITE CHE GENERANO PUNTI FEDELTA
                strSQL = "INSERT INTO wTmp_Vendite_PF_SQL (Codice_Cliente, Cd_Transazione, ID_Sessione) " &
                         " SELECT Q_Transazioni.Codice_Cliente, Q_Transazioni.Cd_Transazione, " & ID_Sessione &
                         " FROM Q_Transazioni INNER JOIN Gestione_Pagamenti ON Q_Transazioni.Cd_Transazione = Gestione_Pagamenti.Cd_Transazione " &
                         " WHERE Q_Transazioni.Codice_Cliente=" & CChrQ(Cliente) &
                         " AND Gestione_Pagamenti.Data_Pagamento>=" & Data_SqlQ(DataDa) &
                         " AND Gestione_Pagamenti.Data_Pagamento<=" & Data_SqlQ(DataA) &
                         " GROUP BY Q_Transazioni.Codice_Cliente, Q_Transazioni.Cd_Transazione, Q_Transazioni.TotaleEff " &
                         " HAVING(Q_Transazioni.TotaleEff-SUM(Gestione_Pagamenti.Costo_Pagamento))<0.1"
                ' Keeps only the customer's transactions settled within the campaign: payments
                ' dated inside the window must cover TotaleEff to within 0.1. Example: TotaleEff
                ' 100 with payments of 60 and 39.95 leaves 0.05 and qualifies, while 60 alone
                ' leaves 40 and does not. Every purchase rule below requires its transaction to be
                ' in this list.
                RunCommandFromSQL(strSQL, Nothing, 30)

                'INSERISCO TUTTI I MOVIMENTI PER LE TRANSAZIONI CHE GENERANO PUNTI FEDELTA
                strSQL = "INSERT INTO wTmp_MovimentiPN_PF_SQL (Codice_Cliente, Data_Mov, Data_Pagamento, Tipologia, Codice_Struttura, Codice_Abbonamento, CodiceN, Importo, Cd_Transazione, Perc_Provv, ID_Scadenza, ID_TipoMC, ID_Pacchetto, ID_Sessione) " &
                         " SELECT Codice_Cliente, Data_Mov, Data_Pagamento, Tipologia, " &
                         "CASE Tipologia WHEN 9 THEN 'RM' WHEN 10 THEN 'QA' WHEN 11 THEN 'CM' " &
                         "WHEN 12 THEN 'QS' WHEN 20 THEN 'S4' WHEN 21 THEN 'S5' " &
                         "WHEN 22 THEN 'S6' ELSE Codice_Struttura END, " &
                         "Codice_Abbonamento, CodiceN, Importo, Cd_Transazione, Provvigione, ID_Scadenza, ID_TipoMC, ID_Pacchetto, " & ID_Sessione &
                         " FROM PN_Movimenti " &
                         " WHERE Pagato<>0 AND Codice_Cliente=" & CChrQ(Cliente) &
                         " AND Data_Mov>=" & Data_SqlQ(DataDa) &
                         " AND Data_Mov<=" & Data_SqlQ(DataA) &
                         " AND Data_Pagamento>=" & Data_SqlQ(DataDa) &
                         " AND Data_Pagamento<=" & Data_SqlQ(DataA)
                ' Copies paid ledger movements whose movement date and payment date both fall
                ' inside the campaign window. For the listed Tipologia values, Codice_Struttura is
                ' replaced by a fixed two-letter code, so purchase rules joined on
                ' Codice_Struttura can target these movement types through
                ' PF_Punti_Acquisti.Codice. Provvigione is stored as Perc_Provv for the spend
                ' rule.
                RunCommandFromSQL(strSQL, Nothing, 30)


                'PUNTI A IMPORTO SPESO

                strSQL = "SELECT Importo, Da_Data, A_Data, Punti, Limite_Punti_PF " &
                         " FROM PF_Punti_Importi " &
                         " WHERE ID_PF_Campagna=" & cdCampagna
                ' Spend rule, Cd_TipoImp 7: each movement counts as Importo less its Perc_Provv
                ' percent, and only Tipologia 8 and 14 movements on settled transactions paid
                ' inside the rule's window count. Points are FLOOR(total / Importo of the rule) *
                ' Punti. Example: movements of 120 at 0% and 100 at 10% sum to 120 + 90 = 210;
                ' with Importo 50 and Punti 5, FLOOR(4.2) = 4 gives 20 points. The HAVING drops
                ' results under 1, and an Importo of 0 raises a division error that the Catch
                ' handles.
                rvSQL = GetReaderFromSQL(strSQL, Nothing, 30)
                If rvSQL.HasRows Then
                    While rvSQL.Read
                        strSQL = "INSERT INTO wTmp_PF_Resoconto_Punti_SQL(Cd_TipoImp, Codice_Cliente, Punti, Limite_Punti, ID_Sessione) " &
                                 " SELECT 7, Codice_Cliente, FLOOR(Sum(Importo-((Importo/100.00)*Perc_Provv))/" & Num_SqlQ(rvSQL("Importo")) & ")*" & Num_SqlQ(rvSQL("Punti")) & ", " & rvSQL("Limite_Punti_PF") & ", " & ID_Sessione &
                                 " FROM wTmp_MovimentiPN_PF_SQL " &
                                 " WHERE ID_Sessione=" & ID_Sessione &
                                 " AND Cd_Transazione IN (SELECT Cd_Transazione FROM wTmp_Vendite_PF_SQL WHERE ID_Sessione=" & ID_Sessione & ") " &
                                 " AND Tipologia In (8,14) " &
                                 " AND Data_Pagamento>=" & Data_SqlQ(rvSQL("Da_Data")) &
                                 " AND Data_Pagamento<=" & Data_SqlQ(rvSQL("A_Data")) &
                                 " GROUP BY Codice_Cliente " &
                                 " HAVING FLOOR(Sum(Importo-((Importo/100.00)*Perc_Provv))/" & Num_SqlQ(rvSQL("Importo")) & ")*" & Num_SqlQ(rvSQL("Punti")) & ">=1"
                        RunCommandFromSQL(strSQL, Nothing, 30)
                    End While
                End If
                rvSQL.Close()


                'PUNTI A NUMERO ACQUISTI
                '------------------------------------------------------------------------------------------
                'PUNTI FEDELTA PER NUOVA ISCRIZIONE
                strSQL = "INSERT INTO wTmp_PF_Resoconto_Punti_SQL(Cd_TipoImp, Codice_Cliente, Data_Presenza, ID_Vendita, Tipo, CodiceN, Punti, ID_Sessione) " &
                         " SELECT 2, wTmp_MovimentiPN_PF_SQL.Codice_Cliente, wTmp_MovimentiPN_PF_SQL.Data_Pagamento, wTmp_MovimentiPN_PF_SQL.Cd_Transazione, 1, wTmp_MovimentiPN_PF_SQL.CodiceN, PF_Punti_Acquisti.Punti, " & ID_Sessione &
                         " FROM wTmp_MovimentiPN_PF_SQL INNER JOIN PF_Punti_Acquisti ON wTmp_MovimentiPN_PF_SQL.Codice_Abbonamento=PF_Punti_Acquisti.Codice " &
                         " WHERE PF_Punti_Acquisti.ID_PF_Campagna=" & cdCampagna & " AND PF_Punti_Acquisti.Cd_TipoImp=2 AND PF_Punti_Acquisti.Modalita=1 " &
                         " AND wTmp_MovimentiPN_PF_SQL.ID_Sessione=" & ID_Sessione &
                         " AND wTmp_MovimentiPN_PF_SQL.Tipologia=4 " &
                         " AND wTmp_MovimentiPN_PF_SQL.CodiceN IN (SELECT Cd_Iscrizione FROM wTmp_Analisi_Iscrizioni_SQL WHERE ID_Sessione=" & ID_Sessione & ") " &
                         " AND wTmp_MovimentiPN_PF_SQL.Codice_Struttura NOT IN (SELECT Cambio FROM wTmp_Analisi_Iscrizioni_SQL WHERE ID_Sessione=" & ID_Sessione & " AND Cambio Is Not Null) " &
                         " AND wTmp_MovimentiPN_PF_SQL.Cd_Transazione IN (SELECT Cd_Transazione FROM wTmp_Vendite_PF_SQL WHERE ID_Sessione=" & ID_Sessione & ") " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov>=PF_Punti_Acquisti.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov<=PF_Punti_Acquisti.DataVal_Fine " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento>=PF_Punti_Acquisti.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento<=PF_Punti_Acquisti.DataVal_Fine"
                ' Purchase rules (Cd_TipoImp 2) come in Modalita variants. Each insert below
                ' handles one variant and stamps its rows with a different Tipo. Modalita 1
                ' matches the movement's Codice_Abbonamento against the rule's Codice. It pays for
                ' Tipologia 4 movements whose CodiceN is one of the analysed subscriptions, except
                ' movements whose Codice_Struttura appears as a Cambio value. All variants need a
                ' settled transaction, with both movement dates inside the rule's validity.
                ' Several matching rules give several rows.
                RunCommandFromSQL(strSQL, Nothing, 30)

                'PUNTI FEDELTA PER NUOVA ISCRIZIONE INT IN ABBONAMENTI
                strSQL = "INSERT INTO wTmp_PF_Resoconto_Punti_SQL(Cd_TipoImp, Codice_Cliente, Data_Presenza, ID_Vendita, Tipo, CodiceN, Punti, ID_Sessione) " &
                         " SELECT DISTINCT 2, wTmp_MovimentiPN_PF_SQL.Codice_Cliente, wTmp_MovimentiPN_PF_SQL.Data_Pagamento, wTmp_MovimentiPN_PF_SQL.Cd_Transazione, 0, wTmp_MovimentiPN_PF_SQL.ID_Pacchetto, PF_Punti_Acquisti.Punti, " & ID_Sessione &
                         " FROM wTmp_MovimentiPN_PF_SQL INNER JOIN PF_Punti_Acquisti ON wTmp_MovimentiPN_PF_SQL.Codice_Abbonamento=PF_Punti_Acquisti.Codice " &
                         " WHERE PF_Punti_Acquisti.ID_PF_Campagna=" & cdCampagna & " AND PF_Punti_Acquisti.Cd_TipoImp=2 AND PF_Punti_Acquisti.Modalita=2 " &
                         " AND wTmp_MovimentiPN_PF_SQL.ID_Sessione=" & ID_Sessione &
                         " AND wTmp_MovimentiPN_PF_SQL.Tipologia In (1,2,3) AND wTmp_MovimentiPN_PF_SQL.ID_Pacchetto>0 " &
                         " AND wTmp_MovimentiPN_PF_SQL.Cd_Transazione IN (SELECT Cd_Transazione FROM wTmp_Vendite_PF_SQL WHERE ID_Sessione=" & ID_Sessione & ") " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov>=PF_Punti_Acquisti.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov<=PF_Punti_Acquisti.DataVal_Fine " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento>=PF_Punti_Acquisti.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento<=PF_Punti_Acquisti.DataVal_Fine"
                ' Modalita 2 covers Tipologia 1 to 3 movements that belong to a package
                ' (ID_Pacchetto above 0). CodiceN receives ID_Pacchetto and Tipo is 0. DISTINCT
                ' collapses a package's movements that share customer, transaction, payment date
                ' and rule points into one row. The second description update below finds these
                ' rows by their Tipo of 0.
                RunCommandFromSQL(strSQL, Nothing, 30)

                'PUNTI FEDELTA PER TUTTI GLI ACQUISTI EFFETTUATI IN DETERMINATE STRUTTURE
                strSQL = "INSERT INTO wTmp_PF_Resoconto_Punti_SQL(Cd_TipoImp, Codice_Cliente, Data_Presenza, ID_Vendita, Tipo, CodiceN, Punti, ID_Sessione) " &
                         " SELECT 2, wTmp_MovimentiPN_PF_SQL.Codice_Cliente, wTmp_MovimentiPN_PF_SQL.Data_Pagamento, wTmp_MovimentiPN_PF_SQL.Cd_Transazione, 4, wTmp_MovimentiPN_PF_SQL.CodiceN, PF_Punti_Acquisti.Punti, " & ID_Sessione &
                         " FROM wTmp_MovimentiPN_PF_SQL INNER JOIN PF_Punti_Acquisti ON wTmp_MovimentiPN_PF_SQL.Codice_Struttura=PF_Punti_Acquisti.Codice " &
                         " WHERE PF_Punti_Acquisti.ID_PF_Campagna=" & cdCampagna & " AND PF_Punti_Acquisti.Cd_TipoImp=2 AND PF_Punti_Acquisti.Modalita=3 " &
                         " AND wTmp_MovimentiPN_PF_SQL.ID_Sessione=" & ID_Sessione &
                         " AND wTmp_MovimentiPN_PF_SQL.Tipologia=5 " &
                         " AND wTmp_MovimentiPN_PF_SQL.Cd_Transazione IN (SELECT Cd_Transazione FROM wTmp_Vendite_PF_SQL WHERE ID_Sessione=" & ID_Sessione & ") " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov>=PF_Punti_Acquisti.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov<=PF_Punti_Acquisti.DataVal_Fine " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento>=PF_Punti_Acquisti.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento<=PF_Punti_Acquisti.DataVal_Fine"
                ' Modalita 3 matches the rule's Codice against Codice_Struttura for Tipologia 5
                ' movements, with Tipo 4.
                RunCommandFromSQL(strSQL, Nothing, 30)

                'PUNTI FEDELTA PER TUTTI GLI INTEGRATORI ACQUISTATI
                strSQL = "INSERT INTO wTmp_PF_Resoconto_Punti_SQL(Cd_TipoImp, Codice_Cliente, Data_Presenza, ID_Vendita, Tipo, CodiceN, Punti, ID_Sessione) " &
                         " SELECT 2, wTmp_MovimentiPN_PF_SQL.Codice_Cliente, wTmp_MovimentiPN_PF_SQL.Data_Pagamento, wTmp_MovimentiPN_PF_SQL.Cd_Transazione, 5, wTmp_MovimentiPN_PF_SQL.CodiceN, PF_Punti_Acquisti.Punti, " & ID_Sessione &
                         " FROM wTmp_MovimentiPN_PF_SQL INNER JOIN PF_Punti_Acquisti ON wTmp_MovimentiPN_PF_SQL.Codice_Struttura=PF_Punti_Acquisti.Codice " &
                         " WHERE PF_Punti_Acquisti.ID_PF_Campagna=" & cdCampagna & " AND PF_Punti_Acquisti.Cd_TipoImp=2 AND PF_Punti_Acquisti.Modalita=4 " &
                         " AND wTmp_MovimentiPN_PF_SQL.ID_Sessione= " & ID_Sessione &
                         " AND wTmp_MovimentiPN_PF_SQL.Tipologia In (10,11,12,20,21,22) " &
                         " AND wTmp_MovimentiPN_PF_SQL.Cd_Transazione IN (SELECT Cd_Transazione FROM wTmp_Vendite_PF_SQL WHERE ID_Sessione=" & ID_Sessione & ") " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov>=PF_Punti_Acquisti.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov<=PF_Punti_Acquisti.DataVal_Fine " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento>=PF_Punti_Acquisti.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento<=PF_Punti_Acquisti.DataVal_Fine " &
                         " AND ((PF_Punti_Acquisti.CodiceTipo=0 AND wTmp_MovimentiPN_PF_SQL.ID_Scadenza>=0) OR (PF_Punti_Acquisti.CodiceTipo>0 AND wTmp_MovimentiPN_PF_SQL.ID_Scadenza=PF_Punti_Acquisti.CodiceTipo))"
                ' Modalita 4 covers the Tipologia values that were remapped to fixed codes, with
                ' Tipo 5. A CodiceTipo of 0 accepts any ID_Scadenza of 0 or more, while a positive
                ' CodiceTipo must equal ID_Scadenza: with CodiceTipo 3, only ID_Scadenza 3 earns
                ' points. A NULL ID_Scadenza passes neither branch.
                RunCommandFromSQL(strSQL, Nothing, 30)

                'PUNTI FEDELTA PER TUTTE LE ALTRE SINGOLE VENDITE
                strSQL = "INSERT INTO wTmp_PF_Resoconto_Punti_SQL(Cd_TipoImp, Codice_Cliente, Data_Presenza, ID_Vendita, Tipo, CodiceN, Punti, ID_Sessione) " &
                         " SELECT 2, wTmp_MovimentiPN_PF_SQL.Codice_Cliente, wTmp_MovimentiPN_PF_SQL.Data_Pagamento, wTmp_MovimentiPN_PF_SQL.Cd_Transazione, 6, wTmp_MovimentiPN_PF_SQL.CodiceN, PF_Punti_Acquisti.Punti, " & ID_Sessione &
                         " FROM wTmp_MovimentiPN_PF_SQL INNER JOIN PF_Punti_Acquisti ON wTmp_MovimentiPN_PF_SQL.Codice_Struttura=PF_Punti_Acquisti.Codice " &
                         " WHERE PF_Punti_Acquisti.ID_PF_Campagna=" & cdCampagna & " AND PF_Punti_Acquisti.Cd_TipoImp=2 AND PF_Punti_Acquisti.Modalita=5 " &
                         " AND wTmp_MovimentiPN_PF_SQL.ID_Sessione=" & ID_Sessione &
                         " AND wTmp_MovimentiPN_PF_SQL.Tipologia=9 " &
                         " AND wTmp_MovimentiPN_PF_SQL.Cd_Transazione IN (SELECT Cd_Transazione FROM wTmp_Vendite_PF_SQL WHERE ID_Sessione=" & ID_Sessione & ") " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov>=PF_Punti_Acquisti.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov<=PF_Punti_Acquisti.DataVal_Fine " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento>=PF_Punti_Acquisti.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento<=PF_Punti_Acquisti.DataVal_Fine " &
                         " AND ((PF_Punti_Acquisti.CodiceTipo=0 AND wTmp_MovimentiPN_PF_SQL.ID_TipoMC>=0) OR (PF_Punti_Acquisti.CodiceTipo>0 AND wTmp_MovimentiPN_PF_SQL.ID_TipoMC=PF_Punti_Acquisti.CodiceTipo))"
                ' Modalita 5 covers Tipologia 9 with Tipo 6. It uses the same CodiceTipo test, but
                ' against ID_TipoMC instead of ID_Scadenza.
                RunCommandFromSQL(strSQL, Nothing, 30)

                'PUNTI FEDELTA PER TUTTI GLI INTEGRATORI BUONO REGALO EFFETTUATI
                strSQL = "INSERT INTO wTmp_PF_Resoconto_Punti_SQL(Cd_TipoImp, Codice_Cliente, Data_Presenza, ID_Vendita, Tipo, CodiceN, Punti, ID_Sessione) " &
                         " SELECT 2, wTmp_MovimentiPN_PF_SQL.Codice_Cliente, wTmp_MovimentiPN_PF_SQL.Data_Pagamento, wTmp_MovimentiPN_PF_SQL.Cd_Transazione, 7, wTmp_MovimentiPN_PF_SQL.CodiceN, PF_Punti_Acquisti.Punti, " & ID_Sessione &
                         " FROM wTmp_MovimentiPN_PF_SQL INNER JOIN PF_Punti_Acquisti ON wTmp_MovimentiPN_PF_SQL.Codice_Struttura=PF_Punti_Acquisti.Codice " &
                         " WHERE PF_Punti_Acquisti.ID_PF_Campagna=" & cdCampagna & " AND PF_Punti_Acquisti.Cd_TipoImp=2 AND PF_Punti_Acquisti.Modalita=7 " &
                         " AND wTmp_MovimentiPN_PF_SQL.ID_Sessione=" & ID_Sessione &
                         " AND wTmp_MovimentiPN_PF_SQL.Tipologia=20 " &
                         " AND wTmp_MovimentiPN_PF_SQL.Cd_Transazione IN (SELECT Cd_Transazione FROM wTmp_Vendite_PF_SQL WHERE ID_Sessione=" & ID_Sessione & ") " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov>=PF_Punti_Acquisti.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov<=PF_Punti_Acquisti.DataVal_Fine " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento>=PF_Punti_Acquisti.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento<=PF_Punti_Acquisti.DataVal_Fine"
                ' Modalita 7 covers Tipologia 20 with Tipo 7. Tipologia 20 is also in the Modalita
                ' 4 list, so one movement can earn under both when both rules exist.
                RunCommandFromSQL(strSQL, Nothing, 30)

                'PUNTI FEDELTA PER NUOVA ISCRIZIONE IN MEDICINA
                strSQL = "INSERT INTO wTmp_PF_Resoconto_Punti_SQL(Cd_TipoImp, Codice_Cliente, Data_Presenza, ID_Vendita, Tipo, CodiceN, Punti, ID_Sessione) " &
                         " SELECT 9, wTmp_MovimentiPN_PF_SQL.Codice_Cliente, wTmp_MovimentiPN_PF_SQL.Data_Pagamento, wTmp_MovimentiPN_PF_SQL.Cd_Transazione, 1, wTmp_MovimentiPN_PF_SQL.CodiceN, PF_Punti_Acquisti.Punti, " & ID_Sessione &
                         " FROM wTmp_MovimentiPN_PF_SQL INNER JOIN PF_Punti_Acquisti ON wTmp_MovimentiPN_PF_SQL.Codice_Abbonamento=PF_Punti_Acquisti.Codice " &
                         " WHERE PF_Punti_Acquisti.ID_PF_Campagna=" & cdCampagna & " AND PF_Punti_Acquisti.Cd_TipoImp=9 " &
                         " AND wTmp_MovimentiPN_PF_SQL.ID_Sessione=" & ID_Sessione &
                         " AND wTmp_MovimentiPN_PF_SQL.Tipologia=4 " &
                         " AND wTmp_MovimentiPN_PF_SQL.CodiceN IN (SELECT Cd_Iscrizione FROM wTmp_Analisi_Iscrizioni_SQL WHERE ID_Sessione=" & ID_Sessione & " AND Abb_Prec Is Null AND Cambio Is Null) " &
                         " AND wTmp_MovimentiPN_PF_SQL.Cd_Transazione IN (SELECT Cd_Transazione FROM wTmp_Vendite_PF_SQL WHERE ID_Sessione=" & ID_Sessione & ") " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov>=PF_Punti_Acquisti.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov<=PF_Punti_Acquisti.DataVal_Fine " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento>=PF_Punti_Acquisti.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento<=PF_Punti_Acquisti.DataVal_Fine"
                ' Cd_TipoImp 9 pays only for Tipologia 4 subscription movements that have no
                ' earlier Pass=0 subscription and no Cambio, so renewals and changes get nothing
                ' here. The rule is found through Codice_Abbonamento and needs no Modalita.
                RunCommandFromSQL(strSQL, Nothing, 30)

                'PUNTI FEDELTA PER RINNOVO ISCRIZIONE NEI GIORNI
                strSQL = "INSERT INTO wTmp_PF_Resoconto_Punti_SQL(Cd_TipoImp, Codice_Cliente, Data_Presenza, ID_Vendita, Tipo, CodiceN, Punti, ID_Sessione) " &
                         " SELECT 3, wTmp_MovimentiPN_PF_SQL.Codice_Cliente, wTmp_MovimentiPN_PF_SQL.Data_Pagamento, wTmp_MovimentiPN_PF_SQL.Cd_Transazione, 1, wTmp_MovimentiPN_PF_SQL.CodiceN, a.Punti, " & ID_Sessione &
                         " FROM wTmp_MovimentiPN_PF_SQL INNER JOIN PF_Punti_Acquisti a ON wTmp_MovimentiPN_PF_SQL.Codice_Abbonamento=a.Codice " &
                         " WHERE a.ID_PF_Campagna=" & cdCampagna & " AND a.Cd_TipoImp=3 " &
                         " AND wTmp_MovimentiPN_PF_SQL.ID_Sessione=" & ID_Sessione &
                         " AND wTmp_MovimentiPN_PF_SQL.Tipologia=4 " &
                         " AND wTmp_MovimentiPN_PF_SQL.CodiceN IN (SELECT Cd_Iscrizione FROM wTmp_Analisi_Iscrizioni_Rinnovi_SQL b " &
                         " WHERE ID_Sessione=" & ID_Sessione & " AND ((a.MinGiorniAnticipo=0 AND b.GRinnovo<=0) OR " &
                         " (b.GRinnovo<=0 AND -b.GRinnovo>=a.MinGiorniAnticipo AND NOT EXISTS(SELECT 1 FROM PF_Punti_Acquisti c " &
                         " WHERE c.IDk<>a.IDk AND c.ID_PF_Campagna=" & cdCampagna & " AND c.Cd_TipoImp=3 AND c.Codice=a.Codice " &
                         " AND b.GRinnovo<=0 AND -b.GRinnovo>=c.MinGiorniAnticipo AND c.MinGiorniAnticipo>=a.MinGiorniAnticipo)))) " &
                         " AND wTmp_MovimentiPN_PF_SQL.Cd_Transazione IN (SELECT Cd_Transazione FROM wTmp_Vendite_PF_SQL WHERE ID_Sessione=" & ID_Sessione & ") " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov>=a.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov<=a.DataVal_Fine " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento>=a.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento<=a.DataVal_Fine"
                ' Renewal rule, Cd_TipoImp 3, for renewals registered on or before the
                ' predecessor's end (GRinnovo 0 or less). A rule with MinGiorniAnticipo 0 applies
                ' to all such renewals. A positive threshold applies when the renewal is at least
                ' that early and no other rule for the same plan with an equal or higher threshold
                ' also qualifies. Example: thresholds 0, 10 and 30 with a renewal 15 days early
                ' (GRinnovo -15). The 0 rule applies. The 10 rule applies because 30 is not
                ' reached. The 30 rule does not apply. The result is two rows.
                RunCommandFromSQL(strSQL, Nothing, 30)

                'PUNTI FEDELTA PER RET UP
                strSQL = "INSERT INTO wTmp_PF_Resoconto_Punti_SQL(Cd_TipoImp, Codice_Cliente, Data_Presenza, ID_Vendita, Tipo, CodiceN, Punti, ID_Sessione) " &
                         " SELECT 4, wTmp_MovimentiPN_PF_SQL.Codice_Cliente, wTmp_MovimentiPN_PF_SQL.Data_Pagamento, wTmp_MovimentiPN_PF_SQL.Cd_Transazione, 1, wTmp_MovimentiPN_PF_SQL.CodiceN, PF_Punti_Acquisti.Punti, " & ID_Sessione &
                         " FROM wTmp_MovimentiPN_PF_SQL INNER JOIN PF_Punti_Acquisti ON wTmp_MovimentiPN_PF_SQL.Codice_Abbonamento=PF_Punti_Acquisti.Codice " &
                         " WHERE PF_Punti_Acquisti.ID_PF_Campagna=" & cdCampagna & " AND PF_Punti_Acquisti.Cd_TipoImp=4 " &
                         " AND wTmp_MovimentiPN_PF_SQL.ID_Sessione=" & ID_Sessione &
                         " AND wTmp_MovimentiPN_PF_SQL.Tipologia=4 " &
                         " AND wTmp_MovimentiPN_PF_SQL.CodiceN IN (SELECT Cd_Iscrizione FROM wTmp_Analisi_Iscrizioni_Cambi_SQL WHERE ID_Sessione=" & ID_Sessione & ") " &
                         " AND wTmp_MovimentiPN_PF_SQL.Cd_Transazione IN (SELECT Cd_Transazione FROM wTmp_Vendite_PF_SQL WHERE ID_Sessione=" & ID_Sessione & ") " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov>=PF_Punti_Acquisti.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Mov<=PF_Punti_Acquisti.DataVal_Fine " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento>=PF_Punti_Acquisti.DataVal_Inizio " &
                         " AND wTmp_MovimentiPN_PF_SQL.Data_Pagamento<=PF_Punti_Acquisti.DataVal_Fine"
                ' Cd_TipoImp 4 pays for Tipologia 4 movements whose subscription is in the change
                ' table built earlier, that is, a change that has a predecessor.
                RunCommandFromSQL(strSQL, Nothing, 30)

                '------------------------------------------------------------------------------------------

                'Verifico eventuali limiti ai punti
                strSQL = "UPDATE wTmp_PF_Resoconto_Punti_SQL " &
                         " SET Punti=Limite_Punti " &
                         " WHERE Cd_TipoImp In (7,8) AND Limite_Punti>0 AND Punti>Limite_Punti " &
                         " AND wTmp_PF_Resoconto_Punti_SQL.ID_Sessione=" & ID_Sessione
                ' Caps only the block rules, Cd_TipoImp 7 and 8, which are the only rows that
                ' store Limite_Punti; a limit of 0 or less means no cap. Example: 20 computed
                ' points with Limite_Punti 15 become 15. The cap must run after those inserts.
                RunCommandFromSQL(strSQL, Nothing, 30)

                'AGGIORNO DesVendita su Scrittura temporanea
                'Campagne
                strSQL = "UPDATE wTmp_PF_Resoconto_Punti_SQL " &
                         " SET wTmp_PF_Resoconto_Punti_SQL.DesVendita=Gestione_Vendite.DesVendita " &
                         " FROM wTmp_PF_Resoconto_Punti_SQL INNER JOIN Gestione_Vendite ON wTmp_PF_Resoconto_Punti_SQL.ID_Vendita=Gestione_Vendite.Cd_Transazione" &
                         " AND wTmp_PF_Resoconto_Punti_SQL.Tipo=Gestione_Vendite.Tipologia AND wTmp_PF_Resoconto_Punti_SQL.CodiceN=Gestione_Vendite.Codice " &
                         " WHERE wTmp_PF_Resoconto_Punti_SQL.ID_Vendita>0 AND wTmp_PF_Resoconto_Punti_SQL.Tipo>0 AND wTmp_PF_Resoconto_Punti_SQL.CodiceN>0 " &
                         " AND wTmp_PF_Resoconto_Punti_SQL.ID_Sessione=" & ID_Sessione
                ' For rows with a transaction, a positive Tipo and a positive CodiceN, takes
                ' DesVendita from the sale line with the same Cd_Transazione, a Tipologia equal to
                ' Tipo and a Codice equal to CodiceN. Rows whose Tipo is NULL, such as the
                ' attendance, referral and block rows, are left untouched, because a comparison
                ' with NULL is never true.
                RunCommandFromSQL(strSQL, Nothing, 30)

                'Integratori / Medicine
                strSQL = "UPDATE wTmp_PF_Resoconto_Punti_SQL " &
                         " SET wTmp_PF_Resoconto_Punti_SQL.DesVendita=Gestione_Vendite.DesVendita " &
                         " FROM wTmp_PF_Resoconto_Punti_SQL INNER JOIN Gestione_Vendite ON wTmp_PF_Resoconto_Punti_SQL.ID_Vendita=Gestione_Vendite.Cd_Transazione" &
                         " AND wTmp_PF_Resoconto_Punti_SQL.CodiceN=Gestione_Vendite.ID_Pacchetto " &
                         " WHERE wTmp_PF_Resoconto_Punti_SQL.ID_Vendita>0 AND wTmp_PF_Resoconto_Punti_SQL.Tipo=0 AND wTmp_PF_Resoconto_Punti_SQL.CodiceN>0 " &
                         " AND wTmp_PF_Resoconto_Punti_SQL.ID_Sessione=" & ID_Sessione
                ' Package rows written with Tipo 0 are matched on ID_Pacchetto instead, because
                ' their CodiceN holds the package number.
                RunCommandFromSQL(strSQL, Nothing, 30)


                'CANCELLO I DATI VECCHI
                'RINNOVI IN LIBERA NON SALVANDO I DATI
                strSQL = "DELETE FROM PF_Resoconto_Punti " &
                         " WHERE ID_PF_Campagna=0 AND Codice_Cliente=" & CChrQ(Cliente)
                ' Campaign 0 rows of the customer are removed on every run, whichever campaign was
                ' chosen.
                RunCommandFromSQL(strSQL, Nothing, 30)
                strSQL = "DELETE FROM PF_Resoconto_Punti " &
                         " WHERE ID_PF_Campagna=" & cdCampagna & " AND Manuale=0 AND Codice_Cliente=" & CChrQ(Cliente)
                ' Only rows of this campaign with Manuale 0 are replaced. Manual rows stay and
                ' still count in the total, and rerunning the calculation does not duplicate the
                ' computed rows.
                RunCommandFromSQL(strSQL, Nothing, 30)

                'INSERISCO I NUOVI DATI SU TABELLA DEFINITIVA
                strSQL = "INSERT INTO PF_Resoconto_Punti(Codice_Cliente, Cd_TipoImp, ID_Presenza, Codice_Cliente2, ID_Vendita, ID_Iscrizione, Punti, Codice_Operatore, ID_PF_Campagna) " &
                         " SELECT Codice_Cliente, Cd_TipoImp, ID_Presenza, Codice_Cliente2, ID_Vendita, ID_Iscrizione, Punti, " & "'" & "WEB" & "', " & cdCampagna &
                         " FROM wTmp_PF_Resoconto_Punti_SQL " &
                         " WHERE " & strWhere
                ' Copies every point row of this call, across all rule types, into the permanent
                ' table, tagged with operator WEB and the chosen campaign.
                RunCommandFromSQL(strSQL, Nothing, 30)

                'CALCOLO I PUNTI TOTALI
                PuntiTot = CInt(DSumQ("Punti", "PF_Resoconto_Punti", "ID_PF_Campagna=" & cdCampagna & " And Codice_Cliente=" & CChrQ(Cliente)))
                ' The total is summed from the permanent table, so it includes manual rows as well
                ' as the rows just written. CInt rounds a fractional sum to the nearest integer,
                ' with halves going to the even number.
                xnRitorno = xnRitorno & "<PUNTIFEDELTA>" & BW_CStr(PuntiTot) & "</PUNTIFEDELTA>"

                'PREMI
                xnRitorno = xnRitorno & "<PREMIFEDELTA>"
                strSQL = "SELECT IDK, Premio, DesPremio, Punti, Immagine " &
                         " FROM PF_Catalogo_Premi " &
                         " WHERE ID_PF_Campagna=" & cdCampagna & " AND Attivo<>0 " &
                         " ORDER BY Punti, Premio"
                ' Lists all active prizes of the campaign, cheapest first and then by code,
                ' whether or not the customer's total reaches them.
                rvSQL = GetReaderFromSQL(strSQL, Nothing, 30)
                If rvSQL.HasRows Then
                    While rvSQL.Read
                        ' Each prize becomes one PREMIO element. The description and the image
                        ' name are wrapped in CDATA.
                        xnRitorno = xnRitorno & "<PREMIO>"

                        xnRitorno = xnRitorno & "<IDPREMIO>" & BW_CStr(rvSQL("IDK")) & "</IDPREMIO>"
                        xnRitorno = xnRitorno & "<CODPREMIO>" + rvSQL("Premio") + "</CODPREMIO>"
                        xnRitorno = xnRitorno & "<DESPREMIO><![CDATA[" & StringaZeroSeNullo(rvSQL("DesPremio")) & "]]></DESPREMIO>"

                        xnRitorno = xnRitorno & "<PUNTIPREMIO>" & BW_CStr(rvSQL("Punti")) & "</PUNTIPREMIO>"

                        ' For a stored path, only the file name after the last backslash is
                        ' returned. Example: img\premi\a.png has its last backslash at position
                        ' 10, so Mid from 11 for 15 - 10 = 5 characters gives a.png. A value with
                        ' no backslash gives InStrRev 0 and is returned whole.
                        If Not Nullo_Vuoto(rvSQL("Immagine")) Then
                            Immagine = rvSQL("Immagine")
                            iFile = InStrRev(Immagine, "\")
                            Immagine = Mid(Immagine, iFile + 1, Len(Immagine) - iFile)
                        Else
                            ' An empty or null image field is passed on as Nothing, and
                            ' StringaZeroSeNullo handles it as it handles a null description.
                            Immagine = Nothing
                        End If
                        xnRitorno = xnRitorno & "<IMGPREMIO><![CDATA[" & StringaZeroSeNullo(Immagine) & "]]></IMGPREMIO>"

                        xnRitorno = xnRitorno & "</PREMIO>"
                    End While
                End If
                rvSQL.Close()
                xnRitorno = xnRitorno & "</PREMIFEDELTA>"


                'svuoto le tabelle temporanee
                strSQL = "DELETE FROM wTmp_PF_Resoconto_Punti_SQL WHERE " & strWhere
                ' Only this session's temp rows are removed. After an error before this point
                ' the Catch removes them.
                RunCommandFromSQL(strSQL, Nothing, 30)
                ' Each remaining work table is emptied for this session in turn. The deletes
                ' filter only by session and do not depend on each other, so their order does not
                ' matter.
                strSQL = "DELETE FROM wTmp_Analisi_Iscrizioni_SQL WHERE " & strWhere
                RunCommandFromSQL(strSQL, Nothing, 30)
                strSQL = "DELETE FROM wTmp_Analisi_Iscrizioni_Rinnovi_SQL WHERE " & strWhere
                RunCommandFromSQL(strSQL, Nothing, 30)
                strSQL = "DELETE FROM wTmp_Analisi_Iscrizioni_Cambi_SQL WHERE " & strWhere
                RunCommandFromSQL(strSQL, Nothing, 30)
                strSQL = "DELETE FROM wTmp_Vendite_PF_SQL WHERE " & strWhere
                RunCommandFromSQL(strSQL, Nothing, 30)
                strSQL = "DELETE FROM wTmp_MovimentiPN_PF_SQL WHERE " & strWhere
                RunCommandFromSQL(strSQL, Nothing, 30)
                strSQL = "DELETE FROM wTmp_Presenze_PF_SQL WHERE " & strWhere
                RunCommandFromSQL(strSQL, Nothing, 30)
            End If
' Target of the no-campaign jump. The disabled-customer branch reaches the same point by leaving
' the If.
Fine:

        Catch ex As Exception
            ' Any failure in the steps above ends here. ESITO becomes 0, ERRMSG gets the exception
            ' text, and a log line records the function name, Err.Number and the message.
            TuttoOK = 0
            MessErrore = ex.Message.ToString()
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MessErrore)
            ' This session's work rows are removed table by table. Each delete runs in its own Try
            ' with an empty Catch, so a failing delete neither stops the others nor replaces the
            ' message already captured.
            For Each strTab As String In {"wTmp_PF_Resoconto_Punti_SQL", "wTmp_Analisi_Iscrizioni_SQL", "wTmp_Analisi_Iscrizioni_Rinnovi_SQL", "wTmp_Analisi_Iscrizioni_Cambi_SQL", "wTmp_Vendite_PF_SQL", "wTmp_MovimentiPN_PF_SQL", "wTmp_Presenze_PF_SQL"}
                Try
                    RunCommandFromSQL("DELETE FROM " & strTab & " WHERE " & strWhere, Nothing, 30)
                Catch
                End Try
            Next
        Finally
            ' Runs on every exit, so the reply always ends with ESITO, ERRMSG and the closing
            ' FEDELTA tag, after whatever was appended before.
            xnRitorno = xnRitorno & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            xnRitorno = xnRitorno & "<ERRMSG><![CDATA[" & MessErrore & "]]></ERRMSG>"

            xnRitorno = xnRitorno & "</FEDELTA>"

            ' The return value is set inside the Finally, after the status elements, so the caller
            ' gets the finished string even when an exception was caught.
            Calcola_PuntiFedelta = xnRitorno

            rvSQL = Nothing
            ' Closes the class-level connection opened at the start, so each call ends with it
            ' closed.
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try

    End Function

End Class
