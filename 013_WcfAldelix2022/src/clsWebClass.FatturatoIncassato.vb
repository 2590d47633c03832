Imports System.ServiceModel.Web
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Script.Serialization
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Search
Imports MailKit.Security
Imports MimeKit

Partial Public Class clsWebClass

    ''' <summary>
    ''' Builds the day's figures for Datarif as XML rooted at DATIECON: VENDUTO, INCASSATO, a
    ''' per-method XTIPOLOGIA list, USCITE and INSOLUTI, followed by ESITO and ERRMSG. Datarif is
    ''' only read, so the ByRef never changes the caller's value.
    ''' </summary>
    Public Function FatturatoIncassato(ByRef Datarif As String) As String
        ' Names this method in the log line that the Catch block writes, so a logged failure can
        ' be traced to this report.
        Dim FunctionName As String = "FatturatoIncassato"

        ' Rs is the outer reader, holding per-transaction totals and later the summary queries.
        ' Rs2 is opened and closed once for each row read from Rs during the earlier-payments
        ' allocation.
        Dim Rs As SqlClient.SqlDataReader
        Dim Rs2 As SqlClient.SqlDataReader
        ' Cm, ds1 and adp serve only the allocation of the day's payments. The adapter copies a
        ' transaction's sale lines into ds1, so the UPDATEs run while those rows are held in
        ' memory rather than read from an open reader.
        Dim Cm As SqlClient.SqlCommand
        Dim ds1 As DataSet
        Dim adp As SqlClient.SqlDataAdapter
        ' Row index into ds1.Tables(0). It is set back to 0 for each transaction before its sale
        ' lines are walked.
        Dim I As Long
        ' Val1 receives the Venduto total. Val2 first receives the Incassato total and, once
        ' INCASSATO has been written, is reused for each payment method's amount in the XTIPOLOGIA
        ' loop.
        Dim Val1 As Double
        Dim Val2 As Double
        ' Valore ends up as the INSOLUTI amount and Totale as the USCITE amount. Both start at 0,
        ' so a summary step that finds no rows still formats as 0.00.
        Dim Valore As Double
        Dim strTable As String
        Dim Totale As Double
        ' Amount of one transaction's payments still waiting to be spread over its sale lines.
        ' Each allocation loop lowers it and stops once it reaches 0.
        Dim SommaPagata As Object
        Dim TipoPagamento As String
        Dim sqlStr1 As String
        ' IDVendita is the work-table row that receives the next share of a payment.
        ' VenditaRestante is that row's open amount, Venduto minus IncassatoEff.
        Dim IDVendita As Object
        Dim VenditaRestante As Double
        ' Default header used as the last fallback for rows that no other rule assigns a header
        ' to, or 0 when no default exists.
        Dim Cd_Intestazione_Generica As Object
        ' Optional header filter checked before the totals are summed. This method sets it only to
        ' Nothing.
        Dim wIntestazione As Object

        Dim Datarif1 As Object
        Dim Datarif2 As Object
        Dim Datarif3 As Object
        Dim Datarif4 As Object
        Dim wDataTransazione As Date

        ' Read as Object, so the later test against 0 is done through late binding on whatever
        ' value the lookup returns.
        Dim EscludiCarrello As Object
        ' Session filter shared by nearly every statement below. Only this call's rows in the work
        ' tables are read, updated or deleted.
        Dim WhereStr As String

        ' Every row this call writes to the work tables carries this value, and every later
        ' statement filters on it through WhereStr. Rows from different calls sharing those tables
        ' therefore stay apart.
        ID_Sessione = Genera_Random()
        ' The value is concatenated unquoted. The leading space lets the filter follow AND or
        ' WHERE directly, and also follow the "wTmp_MovimentiPN." prefix in the per-method query.
        WhereStr = " ID_Sessione=" & ID_Sessione

        wDataTransazione = Today


        ' XML is built by plain string concatenation. The DATIECON root opened here is closed in
        ' Finally, so the reply is well-formed even when a step throws.
        strTable = "<DATIECON>"
        Try
            ' The shared connection is opened only when it is not already open, and Finally closes
            ' it. Each call therefore opens and closes cnGlob itself.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Reset before any work so the ESITO and ERRMSG written in Finally reflect only this
            ' call. A message left over from an earlier call would otherwise be returned again.
            TuttoOK = 1
            MsgErrore = Nothing

            Val1 = 0
            Val2 = 0
            Totale = 0
            Valore = 0

            ' With the filter cleared, the per-header DELETE block below does not run and the
            ' figures cover every header.
            wIntestazione = Nothing


            ' All four copies hold the same value, so every BETWEEN below covers one single day.
            ' Datarif1/2 bound Data_Mov, and Datarif3/4 bound Data_Pagamento.
            Datarif1 = Datarif
            Datarif2 = Datarif
            Datarif3 = Datarif
            Datarif4 = Datarif

            ' The settings table is read with an always-true condition. The result decides whether
            ' the first insert drops unpaid sale rows that belong to no transaction.
            EscludiCarrello = DLookUpQ("Escludi_Carrello", "Impostazioni_Funzionamento", "(1=1)")

            ' Sales of the day, marked Stato 'V'. Fatturato is net of commission and Fatturato2
            ' keeps the gross amount. Example: Importo 100 with Provvigione 10 gives
            ' 100-(100/100.00*10) = 90. The literal 100.00 keeps SQL Server from doing integer
            ' division when both columns are integers.
            sqlStr1 = "INSERT INTO wTmp_FatturatoIncassato_SQL" _
                      & " (ID, Tipologia, Codice_Struttura, Fatturato2, Fatturato, Codice_Cliente," _
                      & " Codice_Abbonamento, Cd_Intestazione, Stato, Data_Mov, IDRif, Codice_Operatore, ID_Pacchetto," _
                      & " Cd_Transazione, ID_Sessione) " _
                      & " SELECT PN_Movimenti.ID, PN_Movimenti.Tipologia, " _
                      & " CASE PN_Movimenti.Tipologia" _
                      & "    WHEN 4 THEN PN_Movimenti.Codice_Abbonamento" _
                      & "    WHEN 6 THEN 'AL'" _
                      & "    WHEN 9 THEN 'RT'" _
                      & "    WHEN 10 THEN 'QA'" _
                      & "    WHEN 11 THEN 'CM'" _
                      & "    WHEN 12 THEN 'QS'" _
                      & "    WHEN 18 THEN 'CZ'" _
                      & "    WHEN 21 THEN 'S4'" _
                      & "    WHEN 22 THEN 'S5'" _
                      & "    WHEN 23 THEN 'S6'" _
                      & "    ELSE PN_Movimenti.Codice_Struttura" _
                      & " END AS Codice," _
                      & " PN_Movimenti.Importo, " _
                      & " (PN_Movimenti.Importo-(PN_Movimenti.Importo/100.00*PN_Movimenti.Provvigione))," _
                      & " PN_Movimenti.Codice_Cliente, " _
                      & " CASE PN_Movimenti.Tipologia" _
                      & "    WHEN 1 THEN PN_Movimenti.Codice_Abbonamento" _
                      & "    WHEN 2 THEN PN_Movimenti.Codice_Abbonamento" _
                      & "    WHEN 3 THEN PN_Movimenti.Codice_Abbonamento" _
                      & "    ELSE PN_Movimenti.Codice_Struttura" _
                      & " END AS Codice_Abbonamento, " _
                      & " PN_Movimenti.Cd_Intestazione, 'V', PN_Movimenti.Data_Mov, PN_Movimenti.CodiceN," _
                      & " PN_Movimenti.Codice_Operatore, PN_Movimenti.ID_Pacchetto, PN_Movimenti.Cd_Transazione, " & ID_Sessione _
                      & " FROM PN_Movimenti " _
                      & " WHERE (PN_Movimenti.DareAvere=1) AND PN_Movimenti.Tipologia Not In(8,13,14) " _
                      & " AND PN_Movimenti.Data_Mov BETWEEN " & Data_SqlQ(Datarif1) & " AND " & Data_SqlQ(Datarif2)
            ' When the setting is nonzero, only sale rows of the first insert are filtered: they
            ' must belong to a transaction or already be paid.
            If EscludiCarrello <> 0 Then
                sqlStr1 = sqlStr1 _
                          & " AND (PN_Movimenti.Cd_Transazione>0 OR PN_Movimenti.Pagato<>0)"
            End If
            ' The 'V' rows inserted here are the only ones that set Fatturato, so they alone make
            ' up VENDUTO. The CASE mappings are repeated in the third and fourth inserts, so a
            ' movement gets the same code in every work table: a Tipologia 6 row, for instance, is
            ' stored with code 'AL' whatever its own Codice_Struttura.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Outgoing movements, DareAvere -1, are stored as 'U' rows with the amount in Ricevuto
            ' and the description from Causale. Their Codice_Struttura is copied without the CASE
            ' mapping.
            sqlStr1 = "INSERT INTO wTmp_FatturatoIncassato_SQL" _
                      & " (ID, Tipologia, Codice_Struttura, Ricevuto, Codice_Cliente, Codice_Abbonamento," _
                      & " Cd_Intestazione, Stato, Data_Mov, IDRif, Codice_Operatore, Descrizione, ID_Pacchetto," _
                      & " Cd_Transazione, ID_Sessione) " _
                      & " SELECT PN_Movimenti.ID, PN_Movimenti.Tipologia, PN_Movimenti.Codice_Struttura," _
                      & " PN_Movimenti.Importo, PN_Movimenti.Codice_Cliente, PN_Movimenti.Codice_Struttura," _
                      & " PN_Movimenti.Cd_Intestazione, 'U', PN_Movimenti.Data_Mov, PN_Movimenti.CodiceN, PN_Movimenti.Codice_Operatore," _
                      & " PN_Movimenti.Causale, PN_Movimenti.ID_Pacchetto, PN_Movimenti.Cd_Transazione, " & ID_Sessione _
                      & " FROM PN_Movimenti " _
                      & " WHERE (PN_Movimenti.DareAvere=-1)" _
                      & " AND PN_Movimenti.Data_Mov BETWEEN " & Data_SqlQ(Datarif1) & " AND " & Data_SqlQ(Datarif2)
            ' The 'U' rows inserted here are later copied into wTmp_MovimentiPN for the USCITE
            ' total and then deleted from this table, so they never count towards VENDUTO or
            ' INCASSATO.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Collections that belong to no transaction, selected and dated by Data_Pagamento,
            ' which is stored in the Data_Mov column. Collections tied to a transaction come in
            ' through wTmp_VenditeIncas instead, so they are not counted twice.
            sqlStr1 = "INSERT INTO wTmp_FatturatoIncassato_SQL" _
                      & " (ID, Tipologia, Codice_Struttura, Incassato, Codice_Cliente, Codice_Abbonamento, Data_Mov," _
                      & " Descrizione, Cd_Intestazione, IDRif, Codice_Operatore, Automatico, ID_Pacchetto, Tipo_Scadenza," _
                      & " Cd_Transazione, ID_Sessione) " _
                      & " SELECT PN_Movimenti.ID, PN_Movimenti.Tipologia, " _
                      & " CASE PN_Movimenti.Tipologia" _
                      & "    WHEN 4 THEN PN_Movimenti.Codice_Abbonamento" _
                      & "    WHEN 6 THEN 'AL'" _
                      & "    WHEN 9 THEN 'RT'" _
                      & "    WHEN 10 THEN 'QA'" _
                      & "    WHEN 11 THEN 'CM'" _
                      & "    WHEN 12 THEN 'QS'" _
                      & "    WHEN 18 THEN 'CZ'" _
                      & "    WHEN 21 THEN 'S4'" _
                      & "    WHEN 22 THEN 'S5'" _
                      & "    WHEN 23 THEN 'S6'" _
                      & "    ELSE PN_Movimenti.Codice_Struttura" _
                      & " END AS Codice, " _
                      & " PN_Movimenti.Importo, PN_Movimenti.Codice_Cliente, " _
                      & " CASE PN_Movimenti.Tipologia" _
                      & "    WHEN 1 THEN PN_Movimenti.Codice_Abbonamento" _
                      & "    WHEN 2 THEN PN_Movimenti.Codice_Abbonamento" _
                      & "    WHEN 3 THEN PN_Movimenti.Codice_Abbonamento" _
                      & "    ELSE PN_Movimenti.Codice_Struttura" _
                      & " END AS Codice_Abbonamento, " _
                      & " PN_Movimenti.Data_Pagamento," _
                      & " PN_Movimenti.Causale, PN_Movimenti.Cd_Intestazione, PN_Movimenti.CodiceN, PN_Movimenti.Codice_Operatore," _
                      & " PN_Movimenti.Automatico, PN_Movimenti.ID_Pacchetto, PN_Movimenti.Tipo_Scadenza, PN_Movimenti.Cd_Transazione," _
                      & " " & ID_Sessione _
                      & " FROM PN_Movimenti " _
                      & " WHERE (1=1) AND (PN_Movimenti.Cd_Transazione=0)" _
                      & " AND (PN_Movimenti.DareAvere=1) AND (PN_Movimenti.Pagato<>0) AND (PN_Movimenti.Tipologia Not In(8,13,14)) " _
                      & " AND PN_Movimenti.Data_Pagamento BETWEEN " & Data_SqlQ(Datarif3) & " AND " & Data_SqlQ(Datarif4)
            ' These rows carry Incassato and Tipo_Scadenza. That lets them feed both the INCASSATO
            ' total and, through wTmp_MovimentiPN, the per-method breakdown.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Sale lines of every transaction that received a Tipologia 8 or 14 payment on the
            ' day, whatever the sale date. Venduto is net of commission and Incassato starts at 0,
            ' to be filled in by the steps that follow.
            sqlStr1 = "INSERT INTO wTmp_VenditeIncas_SQL" _
                      & " (ID, Cd_Transazione, Tipologia, Codice, Venduto, Incassato, Codice_Cliente, Codice_Abbonamento," _
                      & " Cd_Intestazione, IDRif, Codice_Operatore, ID_Pacchetto, ID_Sessione) " _
                      & " SELECT PN_Movimenti.ID, PN_Movimenti.Cd_Transazione, PN_Movimenti.Tipologia, " _
                      & " CASE PN_Movimenti.Tipologia" _
                      & "    WHEN 4 THEN PN_Movimenti.Codice_Abbonamento" _
                      & "    WHEN 6 THEN 'AL'" _
                      & "    WHEN 9 THEN 'RT'" _
                      & "    WHEN 10 THEN 'QA'" _
                      & "    WHEN 11 THEN 'CM'" _
                      & "    WHEN 12 THEN 'QS'" _
                      & "    WHEN 18 THEN 'CZ'" _
                      & "    WHEN 21 THEN 'S4'" _
                      & "    WHEN 22 THEN 'S5'" _
                      & "    WHEN 23 THEN 'S6'" _
                      & "    ELSE PN_Movimenti.Codice_Struttura" _
                      & " END AS Codice, (PN_Movimenti.Importo-(PN_Movimenti.Importo/100.00*PN_Movimenti.Provvigione)), 0," _
                      & " PN_Movimenti.Codice_Cliente, " _
                      & " CASE PN_Movimenti.Tipologia" _
                      & "    WHEN 1 THEN PN_Movimenti.Codice_Abbonamento" _
                      & "    WHEN 2 THEN PN_Movimenti.Codice_Abbonamento" _
                      & "    WHEN 3 THEN PN_Movimenti.Codice_Abbonamento" _
                      & "    ELSE PN_Movimenti.Codice_Struttura" _
                      & " END AS Codice_Abbonamento, " _
                      & " PN_Movimenti.Cd_Intestazione, PN_Movimenti.CodiceN, PN_Movimenti.Codice_Operatore, PN_Movimenti.ID_Pacchetto," _
                      & " " & ID_Sessione _
                      & " FROM PN_Movimenti " _
                      & " WHERE (PN_Movimenti.Cd_Transazione>0) AND (PN_Movimenti.DareAvere=1) AND (PN_Movimenti.Tipologia Not In (8,13,14)) " _
                      & " AND PN_Movimenti.Cd_Transazione In (SELECT DISTINCT PN_Movimenti.Cd_Transazione" _
                      & " FROM PN_Movimenti " _
                      & " WHERE PN_Movimenti.Cd_Transazione>0 AND PN_Movimenti.DareAvere=1 AND PN_Movimenti.Tipologia In (8,14) AND PN_Movimenti.Pagato<>0 " _
                      & " AND PN_Movimenti.Data_Pagamento BETWEEN " & Data_SqlQ(Datarif3) & " AND " & Data_SqlQ(Datarif4) & ")"
            ' A transaction qualifies through its Tipologia 8 or 14 payment rows on the day, but
            ' its sale lines are taken whatever their Data_Mov. A sale made on an earlier day can
            ' therefore still receive collections here.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' ************************************************
            ' AGGIORNO I MOVIMENTI DI MC
            ' ************************************************

            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.GRinnovo=Gestione_MoneyCard.ID_TipoMC " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN Gestione_MoneyCard_Ricarica ON wTmp_FatturatoIncassato.IDRif=Gestione_MoneyCard_Ricarica.ID" _
                      & " INNER JOIN Gestione_MoneyCard ON Gestione_MoneyCard_Ricarica.Cd_MoneyCard=Gestione_MoneyCard.Cd_MoneyCard " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia=9 AND Gestione_MoneyCard.ID_TipoMC>0 " _
                      & " AND " & WhereStr
            ' Tipologia 9 rows keep the recharge ID in IDRif, and it is joined here to reach the
            ' card type.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Same card-type lookup as the previous update, applied to the transaction sale lines
            ' so their GRinnovo can later match Gestione_Ragioni_Sociali as well.
            sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                      & " SET wTmp_VenditeIncas.GRinnovo=Gestione_MoneyCard.ID_TipoMC " _
                      & " FROM wTmp_VenditeIncas INNER JOIN Gestione_MoneyCard_Ricarica ON wTmp_VenditeIncas.IDRif=Gestione_MoneyCard_Ricarica.ID" _
                      & " INNER JOIN Gestione_MoneyCard ON Gestione_MoneyCard_Ricarica.Cd_MoneyCard=Gestione_MoneyCard.Cd_MoneyCard " _
                      & " WHERE wTmp_VenditeIncas.Tipologia=9 AND Gestione_MoneyCard.ID_TipoMC>0 " _
                      & " AND " & WhereStr
            ' Only rows whose recharge links to a card with ID_TipoMC above 0 are changed. The
            ' others keep their existing GRinnovo, and the description step later tests that value
            ' for 0.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' ************************************************
            ' AGGIORNO I MOVIMENTI DI FISSO MENSILE
            ' ************************************************

            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.GRinnovo=AnagraficaC_Clienti.ID_Scadenza " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN AnagraficaC_Clienti ON wTmp_FatturatoIncassato.IDRif=AnagraficaC_Clienti.ID " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia In (10,11,12,21,22,23) AND AnagraficaC_Clienti.ID_Scadenza>0 " _
                      & " AND " & WhereStr
            ' Fixed-fee Tipologie keep the client record ID in IDRif, and its ID_Scadenza becomes
            ' GRinnovo. It is read again by the header matching and by the description updates.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                      & " SET wTmp_VenditeIncas.GRinnovo=AnagraficaC_Clienti.ID_Scadenza " _
                      & " FROM wTmp_VenditeIncas INNER JOIN AnagraficaC_Clienti ON wTmp_VenditeIncas.IDRif=AnagraficaC_Clienti.ID " _
                      & " WHERE wTmp_VenditeIncas.Tipologia In (10,11,12,21,22,23) AND AnagraficaC_Clienti.ID_Scadenza>0 " _
                      & " AND " & WhereStr
            ' Same ID_Scadenza lookup for the transaction sale lines, so both work tables carry
            ' GRinnovo before the header matching that relies on it.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Looks up the header flagged as default. Lookup and cleanup both happen before any
            ' header update, but the value is used only by the final fallback.
            Cd_Intestazione_Generica = DLookUpQ("Cd_Intestazione", "Anagrafica_Intestazioni_FA", "[Default]<>0")
            ' When Nullo_Vuoto flags the lookup result, 0 is used, so the fallback updates below
            ' always write a number.
            If Nullo_Vuoto(Cd_Intestazione_Generica) <> 0 Then
                ' Nullo_Vuoto returned nonzero, so there is no usable default. The fallback then
                ' writes 0, and rows it reaches end with header 0.
                Cd_Intestazione_Generica = 0
            End If

            ' A header taken from the sale transaction overwrites any other value. The updates
            ' that follow only fill rows whose Cd_Intestazione is still Null or 0, so the first
            ' match wins, and their order sets the precedence.
            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Cd_Intestazione=Gestione_Vendite.Cd_Intestazione " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN Gestione_Vendite ON wTmp_FatturatoIncassato.Cd_Transazione=Gestione_Vendite.Cd_Transazione " _
                      & " WHERE wTmp_FatturatoIncassato.Cd_Transazione>0 " _
                      & " AND " & WhereStr
            ' Rows tied to a transaction take the header of the sale transaction. The later rules
            ' all require Cd_Transazione=0, so none of them can replace this value.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                      & " SET wTmp_VenditeIncas.Cd_Intestazione=Gestione_Vendite.Cd_Intestazione " _
                      & " FROM wTmp_VenditeIncas INNER JOIN Gestione_Vendite ON wTmp_VenditeIncas.Cd_Transazione=Gestione_Vendite.Cd_Transazione " _
                      & " WHERE wTmp_VenditeIncas.Cd_Transazione>0 " _
                      & " AND " & WhereStr
            ' Same transaction header for the sale lines. These all have Cd_Transazione above 0,
            ' so of the later steps only the final fallback can still reach them.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' BAR
            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Cd_Intestazione=Gestione_Bar.Cd_Intestazione " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN Gestione_Bar ON wTmp_FatturatoIncassato.IDRif=Gestione_Bar.ID " _
                      & " WHERE wTmp_FatturatoIncassato.Cd_Transazione=0 AND wTmp_FatturatoIncassato.Tipologia=5 " _
                      & " AND " & WhereStr
            ' Bar rows outside a transaction take the header of their Gestione_Bar record through
            ' IDRif. This update has no Null-or-0 condition; the later rules skip those rows only
            ' when the header found is nonzero.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                      & " SET wTmp_VenditeIncas.Cd_Intestazione=Gestione_Bar.Cd_Intestazione " _
                      & " FROM wTmp_VenditeIncas INNER JOIN Gestione_Bar ON wTmp_VenditeIncas.IDRif=Gestione_Bar.ID " _
                      & " WHERE wTmp_VenditeIncas.Cd_Transazione=0 AND wTmp_VenditeIncas.Tipologia=5 " _
                      & " AND " & WhereStr
            ' Applies the Bar rule to wTmp_VenditeIncas. Its Cd_Transazione=0 condition can match
            ' no rows there, since every sale line inserted into that table has Cd_Transazione
            ' above 0.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' BIGLIETTI
            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Cd_Intestazione=Gestione_Biglietti.Cd_Intestazione " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN Gestione_Biglietti ON wTmp_FatturatoIncassato.IDRif=Gestione_Biglietti.ID " _
                      & " WHERE wTmp_FatturatoIncassato.Cd_Transazione=0 AND wTmp_FatturatoIncassato.Tipologia=15 " _
                      & " AND " & WhereStr
            ' Ticket rows, Tipologia 15, outside a transaction take the header of their
            ' Gestione_Biglietti record through IDRif. Like the Bar update, it does not check
            ' whether a header is already set.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                      & " SET wTmp_VenditeIncas.Cd_Intestazione=Gestione_Biglietti.Cd_Intestazione " _
                      & " FROM wTmp_VenditeIncas INNER JOIN Gestione_Biglietti ON wTmp_VenditeIncas.IDRif=Gestione_Biglietti.ID " _
                      & " WHERE wTmp_VenditeIncas.Cd_Transazione=0 AND wTmp_VenditeIncas.Tipologia=15 " _
                      & " AND " & WhereStr
            ' Ticket rule for wTmp_VenditeIncas. It has the same Cd_Transazione=0 condition as the
            ' Bar rule, so it can match no rows there either.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Abbonamenti/Pacchetti - correzione per iscrizione in prova
            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Cd_Intestazione=Gestione_Ragioni_Sociali.Cd_Intestazione " _
                      & " FROM wTmp_FatturatoIncassato, Gestione_Ragioni_Sociali " _
                      & " WHERE wTmp_FatturatoIncassato.Cd_Transazione=0 AND wTmp_FatturatoIncassato.Codice_Abbonamento=Gestione_Ragioni_Sociali.Codice" _
                      & " AND (wTmp_FatturatoIncassato.Cd_Intestazione Is Null OR wTmp_FatturatoIncassato.Cd_Intestazione=0)" _
                      & " AND Gestione_Ragioni_Sociali.Tipologia=0 AND wTmp_FatturatoIncassato.Tipologia In (1,2,3) " _
                      & " AND " & WhereStr
            ' Runs before the match by Tipologia so that a code found in Gestione_Ragioni_Sociali
            ' with Tipologia 0 takes precedence.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Abbonamenti/Pacchetti - correzione per iscrizione in prova
            sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                      & " SET wTmp_VenditeIncas.Cd_Intestazione=Gestione_Ragioni_Sociali.Cd_Intestazione " _
                      & " FROM wTmp_VenditeIncas, Gestione_Ragioni_Sociali " _
                      & " WHERE wTmp_VenditeIncas.Cd_Transazione=0 AND wTmp_VenditeIncas.Codice_Abbonamento=Gestione_Ragioni_Sociali.Codice" _
                      & " AND (wTmp_VenditeIncas.Cd_Intestazione Is Null OR wTmp_VenditeIncas.Cd_Intestazione=0)" _
                      & " AND Gestione_Ragioni_Sociali.Tipologia=0 AND wTmp_VenditeIncas.Tipologia In (1,2,3) " _
                      & " AND " & WhereStr
            ' Trial-enrolment correction for sale lines. It compares Codice_Abbonamento with
            ' entries whose Tipologia is 0 in Gestione_Ragioni_Sociali, while the general package
            ' rule below compares the code with the row's own Tipologia.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' MoneyCard
            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Cd_Intestazione=Gestione_Ragioni_Sociali.Cd_Intestazione " _
                      & " FROM wTmp_FatturatoIncassato, Gestione_Ragioni_Sociali " _
                      & " WHERE wTmp_FatturatoIncassato.Cd_Transazione=0 AND wTmp_FatturatoIncassato.Tipologia=Gestione_Ragioni_Sociali.Tipologia" _
                      & " AND wTmp_FatturatoIncassato.GRinnovo=Gestione_Ragioni_Sociali.ID_Scadenza" _
                      & " AND (wTmp_FatturatoIncassato.Cd_Intestazione Is Null OR wTmp_FatturatoIncassato.Cd_Intestazione=0)" _
                      & " AND Gestione_Ragioni_Sociali.Tipologia In (9,10,11,12,21,22,23) " _
                      & " AND " & WhereStr
            ' Money card recharges and fixed fees are matched through GRinnovo, so the GRinnovo
            ' updates above must run first.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' MoneyCard
            sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                      & " SET wTmp_VenditeIncas.Cd_Intestazione=Gestione_Ragioni_Sociali.Cd_Intestazione " _
                      & " FROM wTmp_VenditeIncas, Gestione_Ragioni_Sociali " _
                      & " WHERE wTmp_VenditeIncas.Cd_Transazione=0 AND wTmp_VenditeIncas.Tipologia=Gestione_Ragioni_Sociali.Tipologia" _
                      & " AND wTmp_VenditeIncas.GRinnovo=Gestione_Ragioni_Sociali.ID_Scadenza" _
                      & " AND (wTmp_VenditeIncas.Cd_Intestazione Is Null OR wTmp_VenditeIncas.Cd_Intestazione=0)" _
                      & " AND Gestione_Ragioni_Sociali.Tipologia In (9,10,11,12,21,22,23) " _
                      & " AND " & WhereStr
            ' Sale-line version of the GRinnovo match. Both sides must agree on Tipologia and on
            ' ID_Scadenza, so a row whose GRinnovo stayed unset finds no match through this rule.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Abbonamenti/Pacchetti
            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Cd_Intestazione=Gestione_Ragioni_Sociali.Cd_Intestazione " _
                      & " FROM wTmp_FatturatoIncassato, Gestione_Ragioni_Sociali " _
                      & " WHERE wTmp_FatturatoIncassato.Cd_Transazione=0 AND wTmp_FatturatoIncassato.Tipologia=Gestione_Ragioni_Sociali.Tipologia" _
                      & " AND wTmp_FatturatoIncassato.Codice_Struttura=Gestione_Ragioni_Sociali.Codice" _
                      & " AND (wTmp_FatturatoIncassato.Cd_Intestazione Is Null OR wTmp_FatturatoIncassato.Cd_Intestazione=0)" _
                      & " AND Gestione_Ragioni_Sociali.Tipologia In (1,2,3) " _
                      & " AND " & WhereStr
            ' For Tipologie 1 to 3 the first and third inserts copy Codice_Struttura through the
            ' CASE's ELSE branch. This rule therefore matches the structure, course or service
            ' code, not the subscription code used by the correction above.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Abbonamenti/Pacchetti
            sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                      & " SET wTmp_VenditeIncas.Cd_Intestazione=Gestione_Ragioni_Sociali.Cd_Intestazione " _
                      & " FROM wTmp_VenditeIncas, Gestione_Ragioni_Sociali " _
                      & " WHERE wTmp_VenditeIncas.Cd_Transazione=0 AND wTmp_VenditeIncas.Tipologia=Gestione_Ragioni_Sociali.Tipologia" _
                      & " AND wTmp_VenditeIncas.Codice=Gestione_Ragioni_Sociali.Codice" _
                      & " AND (wTmp_VenditeIncas.Cd_Intestazione Is Null OR wTmp_VenditeIncas.Cd_Intestazione=0)" _
                      & " AND Gestione_Ragioni_Sociali.Tipologia In (1,2,3) " _
                      & " AND " & WhereStr
            ' Codice in wTmp_VenditeIncas holds the same mapped code that the inserts store in
            ' Codice_Struttura of wTmp_FatturatoIncassato.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Altre tipologie
            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Cd_Intestazione=Gestione_Ragioni_Sociali.Cd_Intestazione " _
                      & " FROM wTmp_FatturatoIncassato, Gestione_Ragioni_Sociali " _
                      & " WHERE wTmp_FatturatoIncassato.Cd_Transazione=0 AND wTmp_FatturatoIncassato.Tipologia=Gestione_Ragioni_Sociali.Tipologia" _
                      & " AND wTmp_FatturatoIncassato.Codice_Struttura=Gestione_Ragioni_Sociali.Codice" _
                      & " AND (wTmp_FatturatoIncassato.Cd_Intestazione Is Null OR wTmp_FatturatoIncassato.Cd_Intestazione=0)" _
                      & " AND Gestione_Ragioni_Sociali.Tipologia Not In (0,1,2,3,9,10,11,12,21,22,23) " _
                      & " AND " & WhereStr
            ' Catch-all for every Tipologia not handled by the earlier Gestione_Ragioni_Sociali
            ' rules. It matches Tipologia together with the mapped code, for example 'AL' for
            ' Tipologia 6.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Altre tipologie
            sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                      & " SET wTmp_VenditeIncas.Cd_Intestazione=Gestione_Ragioni_Sociali.Cd_Intestazione " _
                      & " FROM wTmp_VenditeIncas, Gestione_Ragioni_Sociali " _
                      & " WHERE wTmp_VenditeIncas.Cd_Transazione=0 AND wTmp_VenditeIncas.Tipologia=Gestione_Ragioni_Sociali.Tipologia" _
                      & " AND wTmp_VenditeIncas.Codice=Gestione_Ragioni_Sociali.Codice" _
                      & " AND (wTmp_VenditeIncas.Cd_Intestazione Is Null OR wTmp_VenditeIncas.Cd_Intestazione=0)" _
                      & " AND Gestione_Ragioni_Sociali.Tipologia Not In (0,1,2,3,9,10,11,12,21,22,23) " _
                      & " AND " & WhereStr
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Last fallback: any row still without a header gets the default header, or 0 when
            ' there is none. This must stay after every other header update.
            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Cd_Intestazione = " & Num_SqlQ(Cd_Intestazione_Generica) _
                      & " WHERE (wTmp_FatturatoIncassato.Cd_Intestazione Is Null OR wTmp_FatturatoIncassato.Cd_Intestazione=0) " _
                      & " AND " & WhereStr
            ' Runs after every specific rule. Rows no rule matched get the default header, or 0
            ' when there is no default.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                      & " SET wTmp_VenditeIncas.Cd_Intestazione = " & Num_SqlQ(Cd_Intestazione_Generica) _
                      & " WHERE (wTmp_VenditeIncas.Cd_Intestazione Is Null OR wTmp_VenditeIncas.Cd_Intestazione=0) " _
                      & " AND " & WhereStr
            ' Same fallback for the sale lines, so every row in both work tables has a header
            ' before any header filtering.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "INSERT INTO wTmp_MovimentiPN_SQL" _
                      & " (Codice_Cliente, Tipologia, Importo, ID, Data_Pagamento, Cd_Intestazione, Causale, Tipo_Scadenza, ID_Sessione) " _
                      & " SELECT Codice_Cliente, Tipologia, Incassato, 0, Data_Mov, Cd_Intestazione, Descrizione, Tipo_Scadenza, " & ID_Sessione _
                      & " FROM wTmp_FatturatoIncassato " _
                      & " WHERE Incassato>0 AND Cd_Transazione=0 " _
                      & " AND " & WhereStr
            ' Only collections outside transactions are copied here. Transaction payments are
            ' added to wTmp_MovimentiPN later, straight from PN_Movimenti. ID is written as 0 and
            ' Tipo_Scadenza is kept, which is the column the per-method breakdown joins on.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "INSERT INTO wTmp_MovimentiPN_SQL" _
                      & " (Codice_Cliente, Tipologia, Importo_Provv, ID, Data_Pagamento, Cd_Intestazione, Causale, ID_Sessione) " _
                      & " SELECT Codice_Cliente, Tipologia, Ricevuto, 0, Data_Mov, Cd_Intestazione, Descrizione, " & ID_Sessione _
                      & " FROM wTmp_FatturatoIncassato " _
                      & " WHERE Stato='U' AND Ricevuto>0 " _
                      & " AND " & WhereStr
            ' Outgoing amounts go into Importo_Provv rather than Importo. They reach USCITE
            ' through the Importo_Provv sum and add nothing to the per-method Importo sums.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "DELETE FROM wTmp_FatturatoIncassato_SQL " _
                      & " WHERE Stato='U' " _
                      & " AND " & WhereStr
            ' Must follow the copy above, which is the only place the 'U' rows are read. From here
            ' on wTmp_FatturatoIncassato holds sales and collections only.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Finds transactions that the day's payments settle exactly, with a tolerance of 0.1
            ' for rounding. Example: TotaleEff 50.00 and 49.95 paid on the day leave 0.05, which
            ' counts as fully paid.
            sqlStr1 = "INSERT INTO wTmp_Booking_SQL" _
                      & " (CodiceN, ID_Sessione) " _
                      & " SELECT Q_Transazioni.Cd_Transazione, " & ID_Sessione _
                      & " FROM Q_Transazioni INNER JOIN Gestione_Pagamenti ON Q_Transazioni.Cd_Transazione = Gestione_Pagamenti.Cd_Transazione " _
                      & " WHERE (Gestione_Pagamenti.Pagato <> 0) AND Gestione_Pagamenti.Data_Pagamento>=" & Data_SqlQ(Datarif3) _
                      & " AND Gestione_Pagamenti.Data_Pagamento<=" & Data_SqlQ(Datarif4) _
                      & " AND Q_Transazioni.Cd_Transazione IN (SELECT DISTINCT Cd_Transazione FROM wTmp_VenditeIncas WHERE " & WhereStr & ") " _
                      & " GROUP BY Q_Transazioni.Data_Transazione, Q_Transazioni.Cd_Transazione, Q_Transazioni.TotaleEff " _
                      & " HAVING (Q_Transazioni.TotaleEff - SUM(Gestione_Pagamenti.Costo_Pagamento)) >= 0" _
                      & " AND (Q_Transazioni.TotaleEff - SUM(Gestione_Pagamenti.Costo_Pagamento)) < 0.1"
            ' The amounts paid are summed only over payments dated on the day. A transaction
            ' partly paid on an earlier day therefore shows a larger remainder and is not taken as
            ' settled here.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Sale lines of a transaction settled on the day count as fully collected, so
            ' Incassato becomes the commission-net Venduto.
            sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                      & " SET wTmp_VenditeIncas.Incassato=wTmp_VenditeIncas.Venduto " _
                      & " FROM wTmp_VenditeIncas, wTmp_Booking " _
                      & " WHERE wTmp_VenditeIncas.Cd_Transazione=wTmp_Booking.CodiceN " _
                      & " AND wTmp_VenditeIncas.ID_Sessione=" & ID_Sessione _
                      & " AND wTmp_Booking.ID_Sessione=" & ID_Sessione
            ' Both tables are filtered by session explicitly, because this statement joins two
            ' work tables and the shared WhereStr would name neither.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' wTmp_Booking is reused below with another meaning: Costo holds the transaction total
            ' and CostoTmp the amount paid. The first set of rows must be gone before that.
            sqlStr1 = "DELETE FROM wTmp_Booking_SQL" _
                      & " WHERE " & WhereStr
            ' Clears this session's exact-settlement list. Without this delete, the overpayment
            ' update below would also join those rows.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Overpaid transactions only: the day's payments exceed TotaleEff. Because of this
            ' HAVING, Costo<=CostoTmp holds for every row inserted here.
            sqlStr1 = "INSERT INTO wTmp_Booking_SQL" _
                      & " (CodiceN, Costo, CostoTmp, ID_Sessione) " _
                      & " SELECT Q_Transazioni.Cd_Transazione, Q_Transazioni.TotaleEff AS Venduto, " _
                      & " SUM(Gestione_Pagamenti.Costo_Pagamento) As Incassato, " & ID_Sessione _
                      & " FROM Q_Transazioni INNER JOIN Gestione_Pagamenti ON Q_Transazioni.Cd_Transazione = Gestione_Pagamenti.Cd_Transazione " _
                      & " WHERE (Gestione_Pagamenti.Pagato <> 0) AND Gestione_Pagamenti.Data_Pagamento>=" & Data_SqlQ(Datarif3) _
                      & " AND Gestione_Pagamenti.Data_Pagamento<=" & Data_SqlQ(Datarif4) _
                      & " AND Q_Transazioni.Cd_Transazione IN (SELECT DISTINCT Cd_Transazione FROM wTmp_VenditeIncas WHERE " & WhereStr & ") " _
                      & " GROUP BY Q_Transazioni.Data_Transazione, Q_Transazioni.Cd_Transazione, Q_Transazioni.TotaleEff " _
                      & " HAVING (Q_Transazioni.TotaleEff - SUM(Gestione_Pagamenti.Costo_Pagamento)) < 0"
            ' Costo receives TotaleEff and CostoTmp the sum paid on the day. Only transactions
            ' whose payments exceed their total are inserted.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                      & " SET wTmp_VenditeIncas.Incassato=wTmp_VenditeIncas.Venduto " _
                      & " FROM wTmp_VenditeIncas, wTmp_Booking " _
                      & " WHERE wTmp_VenditeIncas.Cd_Transazione=wTmp_Booking.CodiceN AND wTmp_Booking.Costo<=wTmp_Booking.CostoTmp " _
                      & " AND wTmp_VenditeIncas.ID_Sessione=" & ID_Sessione _
                      & " AND wTmp_Booking.ID_Sessione=" & ID_Sessione
            ' Every sale line of an overpaid transaction counts as fully collected at its
            ' commission-net Venduto, before the excess is added.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' The excess (CostoTmp-Costo) is stored per transaction. Example: TotaleEff 100 and
            ' 120 paid give an excess of 20, which the next update adds to Incassato.
            sqlStr1 = "INSERT INTO wTmp_Vendite2_SQL" _
                      & " (Codice, Cd_Transazione, Importo, ID_Sessione) " _
                      & " SELECT MIN(wTmp_VenditeIncas.ID), wTmp_VenditeIncas.Cd_Transazione, (wTmp_Booking.CostoTmp-wTmp_Booking.Costo), " & ID_Sessione _
                      & " FROM wTmp_VenditeIncas, wTmp_Booking " _
                      & " WHERE wTmp_VenditeIncas.Cd_Transazione=wTmp_Booking.CodiceN AND (wTmp_Booking.Costo<wTmp_Booking.CostoTmp) " _
                      & " AND wTmp_VenditeIncas.ID_Sessione=" & ID_Sessione _
                      & " AND wTmp_Booking.ID_Sessione=" & ID_Sessione _
                      & " GROUP BY wTmp_VenditeIncas.Cd_Transazione, (wTmp_Booking.CostoTmp-wTmp_Booking.Costo)"
            ' Grouping by transaction and by excess leaves one row per overpaid transaction.
            ' MIN(ID) stores the lowest sale-line ID of that transaction in Codice.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Matches on Cd_Transazione only, not on the Codice column filled with MIN(ID) above.
            sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                      & " SET wTmp_VenditeIncas.Incassato=wTmp_VenditeIncas.Incassato+wTmp_Vendite2.Importo " _
                      & " FROM wTmp_VenditeIncas, wTmp_Vendite2 " _
                      & " WHERE wTmp_VenditeIncas.Cd_Transazione=wTmp_Vendite2.Cd_Transazione " _
                      & " AND wTmp_VenditeIncas.ID_Sessione=" & ID_Sessione _
                      & " AND wTmp_Vendite2.ID_Sessione=" & ID_Sessione
            ' Must run after Incassato was set to Venduto above, because it adds to that value
            ' rather than replacing it.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Transactions that still have a sale line short of Venduto by 1 or more go on to the
            ' line-by-line allocation below. Smaller gaps are left as they are.
            sqlStr1 = "INSERT INTO wTmp_Storico_Archivi1_SQL" _
                      & " (Cd_Transazione, ID_Sessione) " _
                      & " SELECT DISTINCT Cd_Transazione, ID_Sessione " _
                      & " FROM wTmp_VenditeIncas " _
                      & " WHERE (Venduto-Incassato)>=1 AND " & WhereStr
            ' Only transactions listed here enter the line-by-line allocation. Lines of settled or
            ' overpaid transactions normally have Incassato equal to Venduto or above it, so they
            ' drop out of this list.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' The earlier-payments step is skipped when the reference date is empty. The day's
            ' allocation below then works against the full Venduto, because IncassatoEff is never
            ' filled.
            If Not Nullo_Vuoto(Datarif1) Then
                ' Payments made before the day are allocated first, into IncassatoEff, so the
                ' day's payments only count against what they left open. Lines are taken largest
                ' Venduto first, then by ID. Example: lines of 60 and 40 with 70 paid earlier give
                ' 60 and 10.
                sqlStr1 = "SELECT wTmp_Storico_Archivi1.Cd_Transazione, IsNull(Sum(PN_Movimenti.Importo),0) AS SommaPagata " _
                          & " FROM wTmp_Storico_Archivi1 INNER JOIN PN_Movimenti ON wTmp_Storico_Archivi1.Cd_Transazione = PN_Movimenti.Cd_Transazione " _
                          & " WHERE PN_Movimenti.Data_Pagamento<" & Data_SqlQ(Datarif3) _
                          & " AND PN_Movimenti.Tipologia In (8,14) AND (PN_Movimenti.Pagato<>0) " _
                          & " AND " & WhereStr _
                          & " GROUP BY wTmp_Storico_Archivi1.Cd_Transazione " _
                          & " HAVING IsNull(Sum(PN_Movimenti.Importo),0)>0"
                ' Sums, per transaction still open, the Tipologia 8 and 14 payments made before
                ' the day. Transactions whose earlier total is 0 are left out by the HAVING.
                Rs = GetReaderFromSQL(sqlStr1, , 30)
                ' When no transaction had earlier payments, nothing is written to IncassatoEff, so
                ' the day's allocation sees each line's full Venduto as open.
                If Rs.HasRows Then
                    Do While Rs.Read
                        ' Start amount for this transaction. The inner loop takes it down, line by
                        ' line, to 0.
                        SommaPagata = Rs("SommaPagata")
                        sqlStr1 = "SELECT ID, Venduto, IncassatoEff " _
                                  & " FROM wTmp_VenditeIncas " _
                                  & " WHERE Cd_Transazione=" & Num_SqlQ(Rs("Cd_Transazione")) _
                                  & " AND " & WhereStr _
                                  & " ORDER BY Venduto DESC, ID"
                        ' Lines are read largest Venduto first, so earlier payments fill the
                        ' biggest lines before the smaller ones.
                        Rs2 = GetReaderFromSQL(sqlStr1, , 30)
                        If Rs2.HasRows Then
                            ' The loop stops when the reader runs out of lines or the amount
                            ' reaches 0. Any earlier payment beyond the total of all lines is not
                            ' recorded anywhere.
                            Do While Rs2.Read And SommaPagata > 0
                                ' This row's ID is the key of the UPDATE that records its share.
                                IDVendita = Rs2("ID")
                                ' When the remaining payment fits within this line, the line takes
                                ' all of it and SommaPagata drops to 0, which ends the loop.
                                If Rs2("Venduto") >= SommaPagata Then
                                    sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                                              & " SET IncassatoEff=IncassatoEff+" & Num_SqlQ(SommaPagata) _
                                              & " WHERE ID=" & Num_SqlQ(IDVendita) _
                                              & " AND " & WhereStr
                                    Call RunCommandFromSQL(sqlStr1, , 30)
                                    SommaPagata = 0
                                Else
                                    sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                                              & " SET IncassatoEff=IncassatoEff+" & Num_SqlQ(Rs2("Venduto")) _
                                              & " WHERE ID=" & Num_SqlQ(IDVendita) _
                                              & " AND " & WhereStr
                                    Call RunCommandFromSQL(sqlStr1, , 30)
                                    ' The line is fully covered by earlier payments, and the rest
                                    ' moves on to the next line in Venduto order.
                                    SommaPagata = SommaPagata - Rs2("Venduto")
                                End If
                            Loop
                        End If
                        ' Closed before the next transaction's lines are read, so only one inner
                        ' reader exists at a time.
                        Rs2.Close()
                    Loop
                End If
                ' Closed inside the If, so the reader exists only when the earlier-payments step
                ' ran.
                Rs.Close()
            End If

            ' Built once and reused for every transaction. Only CommandText changes between fills.
            Cm = New SqlClient.SqlCommand
            ds1 = New DataSet
            adp = New SqlClient.SqlDataAdapter
            I = 0

            ' The command runs on the same shared connection as the other statements of this
            ' method.
            Cm.Connection = cnGlob
            Cm.CommandType = CommandType.Text

            ' Spreads each transaction's payments made on the day over its sale lines, largest
            ' Venduto first, using only the part not already covered by earlier payments
            ' (Venduto-IncassatoEff). The last line takes whatever is left, even beyond its own
            ' remainder. Example: remainders 30 and 20 with 60 paid on the day give the first line
            ' +30 and the second line +30.
            sqlStr1 = "SELECT wTmp_Storico_Archivi1.Cd_Transazione, IsNull(Sum(PN_Movimenti.Importo),0) AS SommaPagata " _
                      & " FROM wTmp_Storico_Archivi1 INNER JOIN PN_Movimenti ON wTmp_Storico_Archivi1.Cd_Transazione = PN_Movimenti.Cd_Transazione " _
                      & " WHERE PN_Movimenti.Tipologia In (8,14) AND (PN_Movimenti.Pagato<>0)" _
                      & " AND PN_Movimenti.Data_Pagamento BETWEEN " & Data_SqlQ(Datarif3) & " AND " & Data_SqlQ(Datarif4) _
                      & " AND " & WhereStr _
                      & " GROUP BY wTmp_Storico_Archivi1.Cd_Transazione " _
                      & " HAVING IsNull(Sum(PN_Movimenti.Importo),0)>0"
            ' Same grouping as the earlier-payments query, but it sums only the payments dated on
            ' the day. Those amounts are what gets spread into Incassato.
            Rs = GetReaderFromSQL(sqlStr1, , 30)
            If Rs.HasRows Then
                Do While Rs.Read
                    ' Start amount for the current transaction. Each allocation step takes it down
                    ' until it reaches 0.
                    SommaPagata = Rs("SommaPagata")
                    sqlStr1 = "SELECT ID, (Venduto-IncassatoEff) AS VendutoEff, Cd_Intestazione " _
                              & " FROM wTmp_VenditeIncas " _
                              & " WHERE Cd_Transazione=" & Num_SqlQ(Rs("Cd_Transazione")) _
                              & " AND (Venduto-IncassatoEff)>0 " _
                              & " AND " & WhereStr _
                              & " ORDER BY Venduto DESC, ID"
                    ' Lines already covered by earlier payments, where Venduto-IncassatoEff is 0
                    ' or below, are left out, so the day's money goes only to lines with an open
                    ' remainder.
                    Cm.CommandText = sqlStr1
                    adp.SelectCommand = Cm
                    ' Fill puts this transaction's lines into Tables(0). The DataSet is reset
                    ' after each transaction, so the table holds only the current transaction's
                    ' lines.
                    adp.Fill(ds1)
                    ' Each transaction walks its lines from the first row, largest Venduto first.
                    I = 0
                    ' Stops when the amount reaches 0 or the index moves past the rows filled for
                    ' this transaction. The row-count test also keeps the loop from running when
                    ' the transaction has no open lines.
                    Do While ds1.Tables(0).Rows.Count > 0 And I <= ds1.Tables(0).Rows.Count And SommaPagata > 0
                        ' Column 0 is ID and column 1 is VendutoEff, in the order of the SELECT
                        ' above.
                        IDVendita = ds1.Tables(0).Rows(I).Item(0)
                        VenditaRestante = ds1.Tables(0).Rows(I).Item(1)

                        ' The remaining payment fits within this line, so the line takes all of
                        ' it. The amount drops to 0, and that ends the loop.
                        If VenditaRestante >= SommaPagata Then
                            sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                                      & " SET Incassato=Incassato+" & Num_SqlQ(SommaPagata) _
                                      & " WHERE ID=" & Num_SqlQ(IDVendita) _
                                      & " AND " & WhereStr
                            Call RunCommandFromSQL(sqlStr1, , 30)
                            ' Setting the amount to 0 ends the loop at its next test, even if more
                            ' rows follow.
                            SommaPagata = 0
                        Else
                            I = I + 1
                            If I = ds1.Tables(0).Rows.Count Then
                                ' Last line: it takes the whole remainder even beyond its own
                                ' VendutoEff, so none of the day's payment is left unallocated.
                                sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                                          & " SET Incassato=Incassato+" & Num_SqlQ(SommaPagata) _
                                          & " WHERE ID=" & Num_SqlQ(IDVendita) _
                                          & " AND " & WhereStr
                                Call RunCommandFromSQL(sqlStr1, , 30)
                                SommaPagata = 0
                            Else
                                ' Not the last line: it takes exactly its open remainder, and the
                                ' rest moves on to the next line.
                                sqlStr1 = "UPDATE wTmp_VenditeIncas " _
                                          & " SET Incassato=Incassato+" & Num_SqlQ(VenditaRestante) _
                                          & " WHERE ID=" & Num_SqlQ(IDVendita) _
                                          & " AND " & WhereStr
                                Call RunCommandFromSQL(sqlStr1, , 30)
                                ' Example: a remainder of 30 against 60 still to place leaves 30
                                ' for the next line.
                                SommaPagata = SommaPagata - VenditaRestante
                            End If
                            I = I - 1
                        End If
                        I = I + 1
                    Loop
                    ' Reset clears the DataSet before the next Fill. Otherwise rows of the
                    ' previous transaction would stay in Tables(0) and be allocated again.
                    ds1.Reset()
                Loop
            End If
            ' Closed on the HasRows and empty paths alike, so the reader used for the summary
            ' queries below does not overlap it.
            Rs.Close()

            ' Adds the allocated collections of transaction sales. Fatturato is not set on these
            ' rows, so they add to INCASSATO only, and the sale itself is counted in VENDUTO
            ' through the first insert.
            sqlStr1 = "INSERT INTO wTmp_FatturatoIncassato_SQL" _
                      & " (ID, Tipologia, Codice_Struttura, Incassato, Codice_Cliente, Codice_Abbonamento, Cd_Intestazione, IDRif," _
                      & " Codice_Operatore, GRinnovo, ID_Pacchetto, Cd_Transazione, ID_Sessione) " _
                      & " SELECT ID, Tipologia, Codice, Incassato, Codice_Cliente, Codice_Abbonamento, Cd_Intestazione, IDRif," _
                      & " Codice_Operatore, GRinnovo, ID_Pacchetto, Cd_Transazione, ID_Sessione " _
                      & " FROM wTmp_VenditeIncas " _
                      & " WHERE " & WhereStr
            ' Copies every sale line of the session, including lines whose Incassato stayed 0.
            ' Those add nothing to INCASSATO, because they carry no Fatturato.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Keeps only the rows of one header when wIntestazione holds a value. It is Nothing at
            ' the start of this function.
            If Not Nullo_Vuoto(wIntestazione) Then
                ' The DELETEs run before any total is summed, so VENDUTO, INCASSATO, the breakdown
                ' and USCITE all cover the chosen header only.
                sqlStr1 = "DELETE FROM wTmp_FatturatoIncassato_SQL " _
                          & " WHERE Cd_Intestazione<>" & Num_SqlQ(wIntestazione) _
                          & " AND " & WhereStr
                Call RunCommandFromSQL(sqlStr1, , 30)

                sqlStr1 = "DELETE FROM wTmp_VenditeIncas_SQL " _
                          & " WHERE Cd_Intestazione<>" & Num_SqlQ(wIntestazione) _
                          & " AND " & WhereStr
                Call RunCommandFromSQL(sqlStr1, , 30)

                sqlStr1 = "DELETE FROM wTmp_MovimentiPN_SQL " _
                          & " WHERE Cd_Intestazione<>" & Num_SqlQ(wIntestazione) _
                          & " AND " & WhereStr
                Call RunCommandFromSQL(sqlStr1, , 30)
            End If

            ' Importo_Provv is filled only by the copy of 'U' rows, so this is the outgoing total
            ' behind USCITE. It is summed after any header filter, and before the transaction
            ' payments are added, which fill Importo rather than Importo_Provv.
            Totale = DSumQ("Importo_Provv", "wTmp_MovimentiPN", "Importo_Provv>0 AND " & WhereStr)

            ' Adds the day's transaction payments to the per-method breakdown. The join repeats a
            ' payment once for each sale line of its transaction, and DISTINCT removes those
            ' repeats.
            sqlStr1 = "INSERT INTO wTmp_MovimentiPN_SQL" _
                      & " (Codice_Cliente, Tipologia, Importo, ID, Data_Pagamento, Causale, Cd_Intestazione, Tipo_Scadenza, ID_Sessione) " _
                      & " SELECT DISTINCT PN_Movimenti.Codice_Cliente, PN_Movimenti.Tipologia, PN_Movimenti.Importo," _
                      & " PN_Movimenti.CodiceN, PN_Movimenti.Data_Pagamento, PN_Movimenti.Causale, wTmp_VenditeIncas.Cd_Intestazione," _
                      & " PN_Movimenti.Tipo_Scadenza, wTmp_VenditeIncas.ID_Sessione " _
                      & " FROM wTmp_VenditeIncas INNER JOIN PN_Movimenti ON wTmp_VenditeIncas.Cd_Transazione = PN_Movimenti.Cd_Transazione " _
                      & " WHERE PN_Movimenti.DareAvere=1 AND PN_Movimenti.Importo>0 AND PN_Movimenti.Tipologia In (8,14) AND (PN_Movimenti.Pagato<>0)" _
                      & " AND PN_Movimenti.Data_Pagamento BETWEEN " & Data_SqlQ(Datarif3) & " AND " & Data_SqlQ(Datarif4) _
                      & " AND " & WhereStr
            ' The header comes from the sale line the payment joins to. The day's transaction
            ' payments then enter the breakdown under the same header as the sales they paid.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Subscriptions, courses and services that have a package code are relabelled as
            ' Tipologia 0, so the two updates that follow take the description from the package
            ' tables. This must come before them.
            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Tipologia=0, wTmp_FatturatoIncassato.Codice_Struttura=wTmp_FatturatoIncassato.Codice_Abbonamento " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia In (1,2,3) AND wTmp_FatturatoIncassato.Codice_Abbonamento IS NOT NULL " _
                      & " AND " & WhereStr
            ' Codice_Struttura is overwritten with Codice_Abbonamento, so after this the code
            ' column of these rows holds the package code.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Descrizione=Anagrafica_Pacchetti.Descrizione " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN Anagrafica_Pacchetti ON wTmp_FatturatoIncassato.Codice_Abbonamento=Anagrafica_Pacchetti.Codice_Pacchetto " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia=0 " _
                      & " AND " & WhereStr
            ' Package descriptions come from Anagrafica_Pacchetti when Codice_Abbonamento matches
            ' Codice_Pacchetto.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Descrizione=Anagrafica_Pacchetti_Multipli.Descrizione " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN Anagrafica_Pacchetti_Multipli ON wTmp_FatturatoIncassato.Codice_Abbonamento=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia=0 " _
                      & " AND " & WhereStr
            ' Runs after the single-package lookup. A code found in both tables ends with the
            ' Anagrafica_Pacchetti_Multipli description.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Descrizione=Anagrafica_Strutture.Descrizione " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN Anagrafica_Strutture ON wTmp_FatturatoIncassato.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia=1 " _
                      & " AND " & WhereStr
            ' Runs after the relabelling, so only Tipologia 1 rows without a package code still
            ' match here.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Descrizione=Anagrafica_Corsi.Descrizione " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN Anagrafica_Corsi ON wTmp_FatturatoIncassato.Codice_Struttura=Anagrafica_Corsi.Codice_Corso " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia=2 " _
                      & " AND " & WhereStr
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Descrizione=Anagrafica_Servizi.Descrizione " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN Anagrafica_Servizi ON wTmp_FatturatoIncassato.Codice_Struttura=Anagrafica_Servizi.Codice_Servizio " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia=3 " _
                      & " AND " & WhereStr
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Descrizione=Gestione_Iscrizioni.Descrizione " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN Gestione_Iscrizioni ON wTmp_FatturatoIncassato.Codice_Abbonamento=Gestione_Iscrizioni.Codice_Iscrizione " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia=4 " _
                      & " AND " & WhereStr
            ' Tipologia 4 rows match through Codice_Abbonamento. That is also the value their code
            ' column received in the CASE mapping.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Descrizione=Anagrafica_Articoli.Descrizione " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN Anagrafica_Articoli ON wTmp_FatturatoIncassato.Codice_Struttura=Anagrafica_Articoli.Codice_Articolo " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia=5 " _
                      & " AND " & WhereStr
            ' Tipologia 5 rows are described from the item catalogue through their code.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Descrizione='ALTRO' " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia=6 " _
                      & " AND " & WhereStr
            ' Tipologie 6 and 7 get fixed texts instead of a lookup.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Descrizione='VOCE DI SPESA' " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia=7 " _
                      & " AND " & WhereStr
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Descrizione='RICARICA MONEY CARD' " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia=9 AND wTmp_FatturatoIncassato.GRinnovo=0 " _
                      & " AND " & WhereStr
            ' The card-type updates run before this, so GRinnovo is already final here. Only 0
            ' means no card type was found.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Only rows with a card type get the type name appended. Rows with GRinnovo=0 got the
            ' generic text in the update above.
            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Descrizione='RICARICA ' + Tabella_MoneyCard.Descrizi " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN Tabella_MoneyCard ON wTmp_FatturatoIncassato.GRinnovo=Tabella_MoneyCard.ID_TipoMC " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia=9 AND wTmp_FatturatoIncassato.GRinnovo>0 " _
                      & " AND " & WhereStr
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Descrizione=Anagrafica_Biglietti.Descrizione " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN Anagrafica_Biglietti ON wTmp_FatturatoIncassato.Codice_Struttura=Anagrafica_Biglietti.Codice_Biglietto " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia=15 " _
                      & " AND " & WhereStr
            ' Tipologia 15 rows take the ticket description through their code.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Descrizione='VERSAMENTO CAUZIONE' " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia=18 " _
                      & " AND " & WhereStr
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Descrizione=Anagrafica_DCard.Descrizione " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN Anagrafica_DCard ON wTmp_FatturatoIncassato.Codice_Struttura=Anagrafica_DCard.Codice_DCard " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia=20 " _
                      & " AND " & WhereStr
            ' Tipologia 20 rows take the Anagrafica_DCard description through their code.
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Descrizione=Tabella_ScadenzeFisse.Scadenza " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN Tabella_ScadenzeFisse ON wTmp_FatturatoIncassato.Tipologia=Tabella_ScadenzeFisse.Cd_Scadenza " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia In (10,11,12,21,22,23) AND wTmp_FatturatoIncassato.GRinnovo=0 " _
                      & " AND " & WhereStr
            ' The join uses Tipologia itself as Cd_Scadenza, giving rows with no specific due-date
            ' entry the generic name of their fixed-fee type.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Fixed fees with a specific due-date entry take that entry's name. The others got the
            ' generic name of their Tipologia in the previous update.
            sqlStr1 = "UPDATE wTmp_FatturatoIncassato " _
                      & " SET wTmp_FatturatoIncassato.Descrizione=ScadenzeFisse_Dettaglio.Scadenza " _
                      & " FROM wTmp_FatturatoIncassato INNER JOIN ScadenzeFisse_Dettaglio ON wTmp_FatturatoIncassato.GRinnovo=ScadenzeFisse_Dettaglio.ID_Scadenza " _
                      & " WHERE wTmp_FatturatoIncassato.Tipologia In (10,11,12,21,22,23) AND wTmp_FatturatoIncassato.GRinnovo>0 " _
                      & " AND " & WhereStr
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' ************************************************

            sqlStr1 = "SELECT IsNull(Sum(Fatturato),0) AS Venduto, IsNull(Sum(Incassato),0) AS Incassato " _
                      & " FROM wTmp_FatturatoIncassato " _
                      & " WHERE " & WhereStr
            ' IsNull turns an empty session into 0 rather than DBNull, so the Double assignments
            ' below do not fail when nothing matched the day.
            Rs = GetReaderFromSQL(sqlStr1, , 30)
            If Rs.HasRows Then
                Do While Rs.Read
                    ' Fatturato is set only on the 'V' rows, so this total is the day's
                    ' commission-net sales.
                    Val1 = Rs("Venduto")
                    Val2 = Rs("Incassato")
                    ' The aggregate returns a single row, so reading it once is enough.
                    Exit Do
                Loop
            End If
            Rs.Close()

            ' INSOLUTI counts unpaid instalments due exactly on Datarif, not over a range.
            Valore = DSumQ("Costo_Pagamento", "Gestione_Pagamenti", "Pagato=0 And Scadenza_Pagamento=" & Data_SqlQ(Datarif))

            ' Format uses the current culture's separators. Example: 1234.5 gives "1,234.50" under
            ' en-US and "1.234,50" under it-IT.
            strTable = strTable & "<VENDUTO>" & Format(Val1, "#,##0.00") & "</VENDUTO>"
            ' INCASSATO adds up collections outside transactions and the allocated sale lines of
            ' transactions.
            strTable = strTable & "<INCASSATO>" & Format(Val2, "#,##0.00") & "</INCASSATO>"

            ' The wrapper element is written even when the query below returns no rows, so the
            ' reply always holds an XTIPOLOGIA element, which may be empty.
            strTable = strTable & "<XTIPOLOGIA>"
            ' WhereStr begins with a space, and T-SQL accepts "wTmp_MovimentiPN. ID_Sessione", so
            ' the session filter is tied to the work table.
            sqlStr1 = "SELECT Tabella_Pagamento.Pagamento, IsNull(Sum(wTmp_MovimentiPN.Importo),0) As Incassato " _
                      & " FROM wTmp_MovimentiPN INNER JOIN Tabella_Pagamento On wTmp_MovimentiPN.Tipo_Scadenza=Tabella_Pagamento.Cd_Pagamento " _
                      & " WHERE wTmp_MovimentiPN." & WhereStr _
                      & " GROUP BY Tabella_Pagamento.Pagamento"
            ' The inner join leaves out rows whose Tipo_Scadenza matches no Tabella_Pagamento
            ' entry, including the outgoing rows, which are copied without one. Amounts are
            ' grouped by the method's name, not its code.
            Rs = GetReaderFromSQL(sqlStr1, , 30)
            If Rs.HasRows Then
                Do While Rs.Read
                    ' Payment method name for this group. StringaZeroSeNullo is applied to it
                    ' before it goes into TIPO.
                    TipoPagamento = Rs("Pagamento")
                    ' Val2 is reused here once INCASSATO has already been written.
                    Val2 = Rs("Incassato")
                    strTable = strTable & "<PAGAMENTO>"
                    strTable = strTable & "<TIPO>" & StringaZeroSeNullo(TipoPagamento) & "</TIPO>"
                    strTable = strTable & "<IMPORTO>" & Format(Val2, "#,##0.00") & "</IMPORTO>"
                    strTable = strTable & "</PAGAMENTO>"
                Loop
            End If
            Rs.Close()
            ' Closed after the loop, so the element wraps every PAGAMENTO child.
            strTable = strTable & "</XTIPOLOGIA>"

            ' Totale may be the value DSumQ returned; Format then writes it with two decimals and
            ' culture group separators.
            strTable = strTable & "<USCITE>" & Format(Totale, "#,##0.00") & "</USCITE>"

            strTable = strTable & "<INSOLUTI>" & Format(Valore, "#,##0.00") & "</INSOLUTI>"

            ' ************************************************

            sqlStr1 = "DELETE FROM wTmp_FatturatoIncassato_SQL WHERE " & WhereStr
            ' The cleanup deletes sit inside the Try, so they run only when no earlier step has
            ' thrown. After an error, this session's rows stay in the work tables.
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Each work table is cleared by session filter only, so rows of other sessions stay.
            sqlStr1 = "DELETE FROM wTmp_VenditeIncas_SQL WHERE " & WhereStr
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "DELETE FROM wTmp_Storico_Archivi1_SQL WHERE " & WhereStr
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "DELETE FROM wTmp_MovimentiPN_SQL WHERE " & WhereStr
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "DELETE FROM wTmp_Vendite2_SQL WHERE " & WhereStr
            Call RunCommandFromSQL(sqlStr1, , 30)

            sqlStr1 = "DELETE FROM wTmp_Booking_SQL WHERE " & WhereStr
            Call RunCommandFromSQL(sqlStr1, , 30)

            ' Leaves the Try at once. Finally still runs and completes the XML.
            Exit Try

        Catch ex As Exception
            ' The error text is returned in ERRMSG, and ESITO becomes 0. Any figures already
            ' appended to strTable stay in the response.
            TuttoOK = 0
            ' The exception text is kept in MsgErrore, which Finally writes into ERRMSG.
            MsgErrore = ex.Message.ToString
            ' Err.Number is logged next to the text. The reply carries only MsgErrore.
            WriteLog("Funzione: " & FunctionName & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' Finally always closes the DATIECON element, so callers get the ESITO and ERRMSG tags
            ' on success and on failure alike.
            strTable = strTable & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"

            ' Inside CDATA, characters such as < and & in the message need no escaping.
            strTable = strTable & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"

            ' Closing the root after ESITO and ERRMSG makes those the last two elements on every
            ' path.
            strTable = strTable & "</DATIECON>"

            ' Assigning to the function name sets the return value from inside Finally, so the
            ' caller gets the XML on both paths.
            FatturatoIncassato = strTable

            ' Only the variables are cleared here. The readers were closed earlier on the success
            ' path.
            Rs = Nothing
            Rs2 = Nothing

            ' Closing here means the next call that finds the connection closed sets strConnection
            ' again and opens it.
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try

    End Function

End Class
