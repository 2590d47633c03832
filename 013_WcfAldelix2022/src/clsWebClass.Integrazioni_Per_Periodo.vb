Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports System.Web.Script.Serialization

Partial Public Class clsWebClass

    ''' <summary>
    ''' Builds the takings summary for additions (Tipologia 1, 2 or 3) bought on Datarif. It fills
    ''' session-tagged work tables through a fixed chain of SQL steps, reads one totals row and
    ''' returns it as an &lt;INTVENDUTE&gt; XML string with TOTINT, VENDUTO, INCASSATO and TOTPASS.
    ''' ESITO and ERRMSG are always appended, even when a step throws.
    ''' </summary>
    Public Function Integrazioni_Per_Periodo(ByRef Datarif As String) As String
        Dim FncName As String = "Integrazioni_Per_Periodo"
        Dim Str As String
        Dim DataTmp As Date
        Dim strSQL As String
        Dim RdPagato As SqlDataReader

        Dim Rs As SqlDataReader

        Dim CodTransazione As Object
        Dim SommaPagata As Object

        Dim ImportoPagato As Double
        Dim Fatturato As Double
        Dim NumFatturato As Object
        Dim TotPass As Object
        Dim StrWhere As String
        Dim Escludi_Carrello As Object

        ' The random session ID is written into every work-table row and used in every WHERE
        ' clause, so concurrent calls sharing the same work tables only see and delete their own
        ' rows.
        ID_Sessione = Genera_Random()
        StrWhere = " ID_Sessione=" & ID_Sessione
        DataTmp = Today

        Str = "<INTVENDUTE>"
        Try
            ' Opens the shared connection only if it is not already open; the Finally block closes
            ' it again whatever the outcome.
            If (cnGlob.State <> ConnectionState.Open) Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Only the first settings row is read. If the table is empty, Escludi_Carrello stays
            ' Nothing, which compares equal to 0, so the extra Fatto filter further down is not
            ' added.
            strSQL = "SELECT Escludi_Carrello  FROM Impostazioni_Funzionamento"
            Rs = GetReaderFromSQL(strSQL, Nothing, 30)
            If (Rs.HasRows) Then
                Do While Rs.Read
                    Escludi_Carrello = Rs.Item("Escludi_Carrello")
                    Exit Do
                Loop
            End If
            Rs.Close()

            ' These start as success; the Catch block turns them into the failure flag and message
            ' that the Finally block writes into the XML.
            TuttoOK = 1
            MsgErrore = Nothing

            NumFatturato = 0
            Fatturato = 0
            ImportoPagato = 0
            TotPass = 0


            ' Seeds the session with one row per qualifying addition on the reference date, joined
            ' to an existing customer. The package code falls back from Codice_Pacchetto to
            ' Codice_PacchettoM when the first is null. Rows whose three Singola flags add up to
            ' anything but 0 are left out.
            strSQL = "INSERT INTO wTmp_FatturatoIncassato_SQL (ID, Codice_Struttura, Tipologia, Data_Mov, Fatturato, Codice_Cliente, Codice_Abbonamento, ID_Pacchetto, Data_Inizio, Data_Fine, Sedute, ID_Sessione) " _
                & " SELECT DISTINCT Gestione_Aggiunte.ID, Gestione_Aggiunte.Codice_Struttura, Gestione_Aggiunte.Tipologia, Gestione_Aggiunte.Data_Acquisto, Gestione_Aggiunte.Costo_Aggiunta, Gestione_Aggiunte.Codice_Cliente," _
               & " CASE WHEN Gestione_Aggiunte.Codice_Pacchetto Is Null THEN Gestione_Aggiunte.Codice_PacchettoM ELSE Gestione_Aggiunte.Codice_Pacchetto END, Gestione_Aggiunte.ID_Pacchetto, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Fine, Gestione_Aggiunte.Sedute, " & ID_Sessione _
                & " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Clienti ON Gestione_Aggiunte.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " _
                & " WHERE Gestione_Aggiunte.Tipologia In (1,2,3) AND (Gestione_Aggiunte.Singola+Gestione_Aggiunte.Singola_Corsi+Gestione_Aggiunte.Singola_Servizi=0) AND (Gestione_Aggiunte.Data_Acquisto = " & Data_SqlQ(Datarif) & ")"
            ' With the setting on, only additions whose Fatto flag is set are counted.
            If (Escludi_Carrello <> 0) Then strSQL = strSQL & " AND Gestione_Aggiunte.Fatto<>0"
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Applies the sale's percentage discount to the seeded amount. For example, Fatturato
            ' 100 with Sconto 10 becomes 100 - 100/100*10 = 90. Only sales with a positive
            ' discount are touched.
            strSQL = "UPDATE wTmp_FatturatoIncassato " _
             & " SET wTmp_FatturatoIncassato.Fatturato=wTmp_FatturatoIncassato.Fatturato-(wTmp_FatturatoIncassato.Fatturato/100.00*Gestione_Vendite.Sconto) " _
             & " FROM wTmp_FatturatoIncassato INNER JOIN Gestione_Vendite ON wTmp_FatturatoIncassato.ID=Gestione_Vendite.Codice " _
             & " WHERE Gestione_Vendite.Tipologia In (2,3) AND Gestione_Vendite.Sconto>0 " _
             & " AND " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Links each seeded row to its sales transaction. The later steps select PN_Movimenti
            ' and payment rows by this Cd_Transazione.
            strSQL = "UPDATE wTmp_FatturatoIncassato " _
             & " SET wTmp_FatturatoIncassato.Cd_Transazione=Gestione_Vendite.Cd_Transazione " _
             & " FROM wTmp_FatturatoIncassato INNER JOIN Gestione_Vendite ON wTmp_FatturatoIncassato.ID=Gestione_Vendite.Codice " _
             & " WHERE Gestione_Vendite.Tipologia In (2,3) " _
             & " AND " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Copies every credit movement (DareAvere=1, Tipologia not 8, 13 or 14) of the linked
            ' transactions into wTmp_VenditeIncas. Each starts with Incassato 0, and CodiceN is
            ' kept as IDRif so later steps can match it back to the seeded rows.
            strSQL = "INSERT INTO wTmp_VenditeIncas_SQL (ID, Cd_Transazione, Tipologia, Codice, Venduto, Incassato, Codice_Cliente, Codice_Abbonamento, Cd_Intestazione, IDRif, Codice_Operatore, ID_Pacchetto, ID_Sessione) " _
           & " SELECT PN_Movimenti.ID, PN_Movimenti.Cd_Transazione, PN_Movimenti.Tipologia, "
            ' Codice is chosen by movement type: the subscription code for type 4, a fixed
            ' two-letter code for the listed types, otherwise the structure code. Venduto is the
            ' amount net of commission before dbo.Conversione_Euro_Dett, e.g. Importo 50 with
            ' Provvigione 10 gives 50 - 5 = 45.
            strSQL = strSQL _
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
                    & " END AS Codice, dbo.Conversione_Euro_Dett(PN_Movimenti.Importo-(PN_Movimenti.Importo/100.00*PN_Movimenti.Provvigione)), 0, PN_Movimenti.Codice_Cliente, "
            ' Types 1 to 3 carry their subscription code and every other type the structure code;
            ' the grouping into packages further down relies on this Codice_Abbonamento.
            strSQL = strSQL _
                    & " CASE PN_Movimenti.Tipologia" _
                    & "    WHEN 1 THEN PN_Movimenti.Codice_Abbonamento" _
                    & "    WHEN 2 THEN PN_Movimenti.Codice_Abbonamento" _
                    & "    WHEN 3 THEN PN_Movimenti.Codice_Abbonamento" _
                    & "    ELSE PN_Movimenti.Codice_Struttura" _
                    & " END AS Codice_Abbonamento, " _
                    & " PN_Movimenti.Cd_Intestazione, PN_Movimenti.CodiceN, PN_Movimenti.Codice_Operatore, PN_Movimenti.ID_Pacchetto, " & ID_Sessione _
                & " FROM PN_Movimenti " _
                & " WHERE (PN_Movimenti.Cd_Transazione>0) AND (PN_Movimenti.DareAvere=1) AND (PN_Movimenti.Tipologia Not In (8,13,14)) " _
                & " AND PN_Movimenti.Cd_Transazione In (SELECT DISTINCT Cd_Transazione FROM wTmp_FatturatoIncassato WHERE " & StrWhere & ")"
            RunCommandFromSQL(strSQL, Nothing, 30)


            ' Collects transactions whose paid payments cover the effective total to within a
            ' tenth. For example, TotaleEff 100 with 99.95 paid leaves a difference of 0.05, which
            ' falls in the range from 0 (inclusive) to 0.1 (exclusive), so the transaction counts
            ' as fully collected.
            strSQL = "INSERT INTO wTmp_Booking_SQL (CodiceN, ID_Sessione) " _
                    & " SELECT Q_Transazioni.Cd_Transazione, " & ID_Sessione _
                    & " FROM Q_Transazioni INNER JOIN Gestione_Pagamenti ON Q_Transazioni.Cd_Transazione = Gestione_Pagamenti.Cd_Transazione " _
                    & " WHERE (Gestione_Pagamenti.Pagato <> 0) " _
                    & " AND Q_Transazioni.Cd_Transazione IN (SELECT DISTINCT Cd_Transazione FROM wTmp_FatturatoIncassato WHERE " & StrWhere & ") " _
                    & " GROUP BY Q_Transazioni.Data_Transazione, Q_Transazioni.Cd_Transazione, Q_Transazioni.TotaleEff " _
                    & " HAVING (Q_Transazioni.TotaleEff - SUM(Gestione_Pagamenti.Costo_Pagamento)) >= 0 AND (Q_Transazioni.TotaleEff - SUM(Gestione_Pagamenti.Costo_Pagamento)) < 0.1"
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Every movement of a fully collected transaction is marked as collected in full
            ' (Incassato = Venduto).
            strSQL = "UPDATE wTmp_VenditeIncas " _
             & " SET wTmp_VenditeIncas.Incassato=wTmp_VenditeIncas.Venduto " _
             & " FROM wTmp_VenditeIncas, wTmp_Booking " _
             & " WHERE wTmp_VenditeIncas.Cd_Transazione=wTmp_Booking.CodiceN " _
             & " AND wTmp_VenditeIncas.ID_Sessione=" & ID_Sessione _
             & " AND wTmp_Booking.ID_Sessione=" & ID_Sessione
            RunCommandFromSQL(strSQL, Nothing, 30)
            ' The booking rows are cleared before the next batch. Otherwise the Costo/CostoTmp
            ' test below would also run against the fully-collected transactions.
            strSQL = "DELETE FROM wTmp_Booking_SQL WHERE " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Collects overpaid transactions, where the paid sum exceeds TotaleEff. Costo holds
            ' the effective total and CostoTmp the sum paid, e.g. 100 and 120.
            strSQL = "INSERT INTO wTmp_Booking_SQL (CodiceN, Costo, CostoTmp, ID_Sessione) " _
                    & " SELECT Q_Transazioni.Cd_Transazione, Q_Transazioni.TotaleEff AS Venduto, SUM(Gestione_Pagamenti.Costo_Pagamento) As Incassato, " & ID_Sessione _
                    & " FROM Q_Transazioni INNER JOIN Gestione_Pagamenti ON Q_Transazioni.Cd_Transazione = Gestione_Pagamenti.Cd_Transazione " _
                    & " WHERE (Gestione_Pagamenti.Pagato <> 0) " _
                    & " AND Q_Transazioni.Cd_Transazione IN (SELECT DISTINCT Cd_Transazione FROM wTmp_FatturatoIncassato WHERE " & StrWhere & ") " _
                    & " GROUP BY Q_Transazioni.Data_Transazione, Q_Transazioni.Cd_Transazione, Q_Transazioni.TotaleEff " _
                    & " HAVING (Q_Transazioni.TotaleEff - SUM(Gestione_Pagamenti.Costo_Pagamento)) < 0"
            RunCommandFromSQL(strSQL, Nothing, 30)
            ' Overpaid transactions are first marked as collected in full, movement by movement.
            strSQL = "UPDATE wTmp_VenditeIncas " _
             & " SET wTmp_VenditeIncas.Incassato=wTmp_VenditeIncas.Venduto " _
             & " FROM wTmp_VenditeIncas, wTmp_Booking " _
             & " WHERE wTmp_VenditeIncas.Cd_Transazione=wTmp_Booking.CodiceN AND wTmp_Booking.Costo<=wTmp_Booking.CostoTmp " _
             & " AND wTmp_VenditeIncas.ID_Sessione=" & ID_Sessione _
             & " AND wTmp_Booking.ID_Sessione=" & ID_Sessione
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Stores the surplus once per overpaid transaction (CostoTmp - Costo, e.g. 120 - 100 =
            ' 20), keyed to the lowest movement ID of that transaction.
            strSQL = "INSERT INTO wTmp_Vendite2_SQL (Codice, Cd_Transazione, Importo, ID_Sessione) " _
                & " SELECT MIN(wTmp_VenditeIncas.ID), wTmp_VenditeIncas.Cd_Transazione, (wTmp_Booking.CostoTmp-wTmp_Booking.Costo), " & ID_Sessione _
                & " FROM wTmp_VenditeIncas, wTmp_Booking " _
                & " WHERE wTmp_VenditeIncas.Cd_Transazione=wTmp_Booking.CodiceN AND (wTmp_Booking.Costo<wTmp_Booking.CostoTmp) " _
                & " AND wTmp_VenditeIncas.ID_Sessione=" & ID_Sessione _
                & " AND wTmp_Booking.ID_Sessione=" & ID_Sessione _
                & " GROUP BY wTmp_VenditeIncas.Cd_Transazione, (wTmp_Booking.CostoTmp-wTmp_Booking.Costo)"
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Adds the stored surplus to Incassato of the session's movements that share the
            ' transaction code. The join is on Cd_Transazione only.
            strSQL = "UPDATE wTmp_VenditeIncas " _
                & " SET wTmp_VenditeIncas.Incassato=wTmp_VenditeIncas.Incassato+wTmp_Vendite2.Importo " _
                & " FROM wTmp_VenditeIncas, wTmp_Vendite2 " _
                & " WHERE wTmp_VenditeIncas.Cd_Transazione=wTmp_Vendite2.Cd_Transazione " _
                & " AND wTmp_VenditeIncas.ID_Sessione=" & ID_Sessione _
                & " AND wTmp_Vendite2.ID_Sessione=" & ID_Sessione
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Lists the transactions in which any movement is still short by at least 1 after the
            ' steps above. Only these get the extra payment pass below.
            strSQL = "INSERT INTO wTmp_Storico_Archivi1_SQL (Cd_Transazione, ID_Sessione) " & _
            " SELECT DISTINCT Cd_Transazione, ID_Sessione " & _
                    " FROM wTmp_VenditeIncas " & _
                " WHERE (Venduto-Incassato)>=1 " & _
                " AND " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' For each still-short transaction, sums the paid movements of types 8 and 14.
            ' Transactions whose sum is not positive are dropped by the HAVING clause.
            strSQL = "SELECT wTmp_Storico_Archivi1.Cd_Transazione, IsNull(Sum(PN_Movimenti.Importo),0) AS SommaPagata " & _
                    " FROM wTmp_Storico_Archivi1 INNER JOIN PN_Movimenti ON wTmp_Storico_Archivi1.Cd_Transazione = PN_Movimenti.Cd_Transazione " & _
                " WHERE PN_Movimenti.Tipologia In (8,14) AND (PN_Movimenti.Pagato<>0) " & _
                " AND " & StrWhere & _
                " GROUP BY wTmp_Storico_Archivi1.Cd_Transazione " & _
                " HAVING IsNull(Sum(PN_Movimenti.Importo),0)>0"
            Rs = GetReaderFromSQL(strSQL, Nothing, 30)
            If (Rs.HasRows) Then
                Do While Rs.Read
                    SommaPagata = Rs.Item("SommaPagata")

                    ' Movements are visited largest Venduto first, with ID as the tie-break, so
                    ' the payment is spent on the biggest sales before the smaller ones.
                    strSQL = "SELECT ID, Venduto, Incassato " & _
                            " FROM wTmp_VenditeIncas " & _
                        " WHERE Cd_Transazione=" & Num_SqlQ(Rs.Item("Cd_Transazione")) & " AND " & StrWhere & _
                        " ORDER BY Venduto DESC, ID"
                    RdPagato = GetReaderFromSQL(strSQL, Nothing, 30)
                    If (RdPagato.HasRows) Then
                        ' Spends SommaPagata greedily and stops as soon as it reaches 0. For
                        ' example, with 70 paid and movements of 50 and 40, the first gets 50 (20
                        ' left) and the second gets 20.
                        Do While (RdPagato.Read And SommaPagata > 0)
                            CodTransazione = RdPagato.Item("ID")
                            ' When the movement's Venduto covers what is left of the payment, the
                            ' rest goes to this movement and the payment is used up.
                            If (RdPagato.Item("Venduto") >= SommaPagata) Then
                                strSQL = "UPDATE wTmp_VenditeIncas " & _
                                        " SET Incassato=Incassato+" & Num_SqlQ(SommaPagata) & _
                                    " WHERE ID=" & Num_SqlQ(CodTransazione) & " AND " & StrWhere
                                RunCommandFromSQL(strSQL, Nothing, 30)
                                SommaPagata = 0
                            Else
                                ' Otherwise the movement gets its full Venduto, whatever Incassato
                                ' it already had, and the amount left over moves on to the next
                                ' movement.
                                strSQL = "UPDATE wTmp_VenditeIncas " & _
                                        " SET Incassato=Incassato+" & Num_SqlQ(RdPagato.Item("Venduto")) & _
                                    " WHERE ID=" & Num_SqlQ(CodTransazione) & " AND " & StrWhere
                                RunCommandFromSQL(strSQL, Nothing, 30)

                                SommaPagata = SommaPagata - RdPagato.Item("Venduto")
                            End If
                        Loop
                    End If
                    RdPagato.Close()
                Loop
            End If
            Rs.Close()

            ' Copies the collected amount back to the seeded row. The match is on the same
            ' transaction, movement types 1 to 3, and IDRif equal to the seeded ID.
            strSQL = "UPDATE wTmp_FatturatoIncassato " & _
                    " SET wTmp_FatturatoIncassato.Fatturato2=wTmp_VenditeIncas.Incassato " & _
                " FROM wTmp_VenditeIncas, wTmp_FatturatoIncassato " & _
                " WHERE wTmp_VenditeIncas.Cd_Transazione=wTmp_FatturatoIncassato.Cd_Transazione AND wTmp_VenditeIncas.Tipologia In (1,2,3) AND wTmp_FatturatoIncassato.ID=wTmp_VenditeIncas.IDRif " & _
                " AND wTmp_VenditeIncas.ID_Sessione=" & ID_Sessione & _
                " AND wTmp_FatturatoIncassato.ID_Sessione=" & ID_Sessione
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Rows belonging to a package are flagged so they can be folded into one row per
            ' package below.
            strSQL = "UPDATE wTmp_FatturatoIncassato " & _
                    " SET wTmp_FatturatoIncassato.Automatico=1 " & _
                " FROM wTmp_FatturatoIncassato " & _
                " WHERE wTmp_FatturatoIncassato.ID_Pacchetto>0 " & _
                " AND " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Folds the flagged rows into one Tipologia-0 row per package, subscription, customer
            ' and transaction, adding up both amounts. Codice_Struttura takes the subscription
            ' code, so the package lookups that follow can match it.
            strSQL = "INSERT INTO wTmp_FatturatoIncassato_SQL (ID, Codice_Struttura, Tipologia, Data_Mov, Fatturato, Fatturato2, Codice_Cliente, Codice_Iscrizione, ID_Pacchetto, Cd_Transazione, Data_Inizio, Data_Fine, Sedute, ID_Sessione) " & _
                " SELECT MIN(ID), Codice_Abbonamento, 0, MIN(Data_Mov), SUM(Fatturato), SUM(Fatturato2), Codice_Cliente, Codice_Abbonamento, ID_Pacchetto, " & _
                    "Cd_Transazione, MIN(Data_Inizio), MAX(Data_Fine), MAX(Sedute), wTmp_FatturatoIncassato.ID_Sessione " & _
                        " FROM wTmp_FatturatoIncassato " & _
                    " WHERE Automatico=1 AND ID_Pacchetto>0 " & _
                    " AND " & StrWhere & " GROUP BY ID_Pacchetto, Codice_Abbonamento, Codice_Cliente, Cd_Transazione, wTmp_FatturatoIncassato.ID_Sessione "
            RunCommandFromSQL(strSQL, Nothing, 30)
            ' Removes the flagged source rows. This must come after the aggregation above, which
            ' reads them, because this delete takes every Automatico=1 row in the session.
            strSQL = "DELETE FROM wTmp_FatturatoIncassato_SQL " & _
                " WHERE Automatico=1 " & _
                " AND " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Quota marks rows whose code is a package with Pass set, in either the single or the
            ' multiple package catalogue. The sum of Quota becomes TOTPASS.
            strSQL = "UPDATE wTmp_FatturatoIncassato " & _
                    " SET wTmp_FatturatoIncassato.Quota=1 " & _
                " FROM wTmp_FatturatoIncassato, Anagrafica_Pacchetti " & _
                " WHERE wTmp_FatturatoIncassato.Codice_Struttura=Anagrafica_Pacchetti.Codice_Pacchetto AND Anagrafica_Pacchetti.Pass<>0 " & _
                " AND " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)

            strSQL = "UPDATE wTmp_FatturatoIncassato " & _
                    " SET wTmp_FatturatoIncassato.Quota=1 " & _
                " FROM wTmp_FatturatoIncassato, Anagrafica_Pacchetti_Multipli " & _
                " WHERE wTmp_FatturatoIncassato.Codice_Struttura=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM AND Anagrafica_Pacchetti_Multipli.Pass<>0 " & _
                " AND " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Descrizione2 is filled by type: packages and multiple packages for type 0,
            ' structures for 1, courses for 2 and services for 3.
            strSQL = "UPDATE wTmp_FatturatoIncassato " & _
                    " SET wTmp_FatturatoIncassato.Descrizione2=Anagrafica_Pacchetti.Descrizione " & _
                " FROM wTmp_FatturatoIncassato INNER JOIN Anagrafica_Pacchetti ON wTmp_FatturatoIncassato.Codice_Struttura=Anagrafica_Pacchetti.Codice_Pacchetto " & _
                " WHERE wTmp_FatturatoIncassato.Tipologia=0 " & _
                " AND " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)

            strSQL = "UPDATE wTmp_FatturatoIncassato " & _
                    " SET wTmp_FatturatoIncassato.Descrizione2=Anagrafica_Pacchetti_Multipli.Descrizione " & _
                " FROM wTmp_FatturatoIncassato INNER JOIN Anagrafica_Pacchetti_Multipli ON wTmp_FatturatoIncassato.Codice_Struttura=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " & _
                " WHERE wTmp_FatturatoIncassato.Tipologia=0 " & _
                " AND " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)

            strSQL = "UPDATE wTmp_FatturatoIncassato " & _
                    " SET wTmp_FatturatoIncassato.Descrizione2=Anagrafica_Strutture.Descrizione " & _
                " FROM wTmp_FatturatoIncassato INNER JOIN Anagrafica_Strutture ON wTmp_FatturatoIncassato.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " & _
                " WHERE wTmp_FatturatoIncassato.Tipologia=1 " & _
                " AND " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)

            strSQL = "UPDATE wTmp_FatturatoIncassato " & _
                    " SET wTmp_FatturatoIncassato.Descrizione2=Anagrafica_Corsi.Descrizione " & _
                " FROM wTmp_FatturatoIncassato INNER JOIN Anagrafica_Corsi ON wTmp_FatturatoIncassato.Codice_Struttura=Anagrafica_Corsi.Codice_Corso " & _
                " WHERE wTmp_FatturatoIncassato.Tipologia=2 " & _
                " AND " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)

            strSQL = "UPDATE wTmp_FatturatoIncassato " & _
                    " SET wTmp_FatturatoIncassato.Descrizione2=Anagrafica_Servizi.Descrizione " & _
                " FROM wTmp_FatturatoIncassato INNER JOIN Anagrafica_Servizi ON wTmp_FatturatoIncassato.Codice_Struttura=Anagrafica_Servizi.Codice_Servizio " & _
                " WHERE wTmp_FatturatoIncassato.Tipologia=3 " & _
                " AND " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Codice_Iscrizione is overwritten for every row with the result of
            ' dbo.Implosione_Gruppi_Pacchetti applied to Codice_Struttura. The next step looks it
            ' up as a group code.
            strSQL = "UPDATE wTmp_FatturatoIncassato " & _
                " SET Codice_Iscrizione=dbo.Implosione_Gruppi_Pacchetti(0, Codice_Struttura) " & _
                " FROM wTmp_FatturatoIncassato " & _
                " WHERE " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Where the computed code is a known group, its group description becomes Descrizione.
            strSQL = "UPDATE wTmp_FatturatoIncassato " & _
                    " SET wTmp_FatturatoIncassato.Descrizione=Tabella_Gruppi.DesGruppo " & _
                " FROM wTmp_FatturatoIncassato INNER JOIN Tabella_Gruppi ON wTmp_FatturatoIncassato.Codice_Iscrizione=Tabella_Gruppi.Codice " & _
                " WHERE " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Where the function returned the code unchanged, the row keeps its own item
            ' description.
            strSQL = "UPDATE wTmp_FatturatoIncassato " & _
                " SET Descrizione=Descrizione2 " & _
                " FROM wTmp_FatturatoIncassato " & _
                " WHERE Codice_Struttura=Codice_Iscrizione " & _
                " AND " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)


            ' Count, both sums and Quota are read as a single row for the session. The IsNull
            ' wrappers turn an empty session into zeros rather than nulls.
            strSQL = "SELECT Count(Codice_Struttura) AS TotInt, IsNull(Sum(Fatturato),0) AS Venduto, IsNull(Sum(Fatturato2),0) AS Incassato, IsNull(Sum(Quota),0) AS Pass " & _
                " FROM wTmp_FatturatoIncassato " & _
                " WHERE " & StrWhere
            Rs = GetReaderFromSQL(strSQL, Nothing, 30)
            If (Rs.HasRows) Then
                Do While Rs.Read
                    NumFatturato = Rs.Item("TotInt")
                    Fatturato = Rs.Item("Venduto")
                    ImportoPagato = Rs.Item("Incassato")
                    TotPass = Rs.Item("Pass")

                    Exit Do
                Loop
            End If
            Rs.Close()

            ' TOTINT and TOTPASS are written as returned by BW_CStr, while the two amounts use two
            ' decimals and group separators.
            Str += "<TOTINT>" & BW_CStr(NumFatturato) & "</TOTINT>"
            ' The output of Format depends on the thread's culture, so the separators can vary
            ' with the server settings.
            Str += "<VENDUTO>" & Format(Fatturato, "#,##0.00") & "</VENDUTO>"
            Str += "<INCASSATO>" & Format(ImportoPagato, "#,##0.00") & "</INCASSATO>"
            Str += "<TOTPASS>" & BW_CStr(TotPass) & "</TOTPASS>"

            ' Clears every work table the session used. If an earlier step throws, these deletes
            ' are skipped and the session's rows stay in the tables.
            strSQL = "DELETE FROM wTmp_FatturatoIncassato_SQL WHERE " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)
            strSQL = "DELETE FROM wTmp_VenditeIncas_SQL WHERE " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)
            strSQL = "DELETE FROM wTmp_Vendite2_SQL WHERE " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)
            strSQL = "DELETE FROM wTmp_Storico_Archivi1_SQL WHERE " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)
            strSQL = "DELETE FROM wTmp_Booking_SQL WHERE " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)
        Catch ex As Exception
            ' Any failure is turned into ESITO 0 plus the exception message, which is also logged
            ' together with Err.Number.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & FncName & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' Runs on success and on failure alike, so the caller always gets ESITO, ERRMSG
            ' (wrapped in CDATA) and the closing tag.
            Str += "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            Str += "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Str += "</INTVENDUTE>"
            Integrazioni_Per_Periodo = Str

            Rs = Nothing
            RdPagato = Nothing
            ' The reader variables are released above, and the shared connection is closed here
            ' whatever the outcome.
            If (cnGlob.State = ConnectionState.Open) Then cnGlob.Close()
        End Try
    End Function

    ''' <summary>
    ''' Counts the distinct customers with an entry on Datarif and, separately, those whose entry
    ''' has a matching Storia_Clienti_Irregolari record. It returns both counts as TOTALE and
    ''' IRREGOLARI in an &lt;ACCESSI&gt; XML string that always ends with ESITO and ERRMSG.
    ''' </summary>
    Public Function Visualizza_Accessi(ByRef Datarif As String) As String
        Dim FncName As String = "Visualizza_Accessi"
        Dim strSQL As String
        Dim Str As String
        Dim DataTmp As Date
        Dim Rs As SqlDataReader

        Dim NumPresenze As Object
        Dim NumPresenzeI As Object
        Dim StrWhere As String

        ' As in the function above, the random session ID separates this call's rows in the shared
        ' wTmp_Presenze table.
        ID_Sessione = Genera_Random()
        StrWhere = " ID_Sessione=" & ID_Sessione
        DataTmp = Today

        Str = "<ACCESSI>"
        Try
            If (cnGlob.State <> ConnectionState.Open) Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            TuttoOK = 1
            MsgErrore = Nothing

            NumPresenzeI = 0
            NumPresenze = 0

            ' One row per entry on the reference date, joined to the customer's personal data;
            ' DISTINCT stops the join from duplicating entries.
            strSQL = "INSERT INTO wTmp_Presenze_SQL (ID_Presenza, Data_Presenza, Ora_Presenza, Codice_Cliente, Cognome, Nome, Struttura, Iscrizione, ID, ID_Sessione) " _
                        & " SELECT DISTINCT Presenze.ID_Presenza, Presenze.Data_Presenza, Presenze.Ora_Presenza, Presenze.Codice_Cliente, Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, 'INGRESSO', '', 0, " & ID_Sessione _
                        & " FROM Anagrafica_Clienti INNER JOIN Presenze ON Anagrafica_Clienti.Codice_Cliente = Presenze.Codice_Cliente " _
                            & " WHERE Presenze.Data_Presenza = " & Data_SqlQ(Datarif)
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' IngressoRegolare becomes 1 when the entry has a record in Storia_Clienti_Irregolari
            ' and 0 when the LEFT JOIN finds none.
            strSQL = "UPDATE wTmp_Presenze " & _
                        " SET wTmp_Presenze.IngressoRegolare=CASE WHEN ISNULL(Storia_Clienti_Irregolari.ID_Presenza,0)=0 THEN 0 ELSE 1 END " & _
                            " FROM wTmp_Presenze LEFT JOIN Storia_Clienti_Irregolari ON wTmp_Presenze.ID_Presenza=Storia_Clienti_Irregolari.ID_Presenza"
            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Counts customers rather than entries, so a customer who came in twice on the same
            ' day counts once.
            strSQL = "SELECT IsNull(Count(Distinct Codice_Cliente),0) AS TotAccessi " & _
                    " FROM wTmp_Presenze " & _
                    " WHERE " & StrWhere
            Rs = GetReaderFromSQL(strSQL, Nothing, 30)
            If (Rs.HasRows) Then
                Do While Rs.Read
                    NumPresenze = Rs.Item("TotAccessi")
                    Exit Do
                Loop
            End If
            Rs.Close()

            Str = Str & "<TOTALE>" & BW_CStr(NumPresenze) & "</TOTALE>"

            ' The same distinct count, limited to flagged entries; it is written to the output as
            ' IRREGOLARI.
            strSQL = "SELECT IsNull(Count(Distinct Codice_Cliente),0) AS TotAccessiI " & _
                    " FROM wTmp_Presenze " & _
                    " WHERE IngressoRegolare=1 AND " & StrWhere
            Rs = GetReaderFromSQL(strSQL, Nothing, 30)
            If (Rs.HasRows) Then
                Do While Rs.Read
                    NumPresenzeI = Rs.Item("TotAccessiI")
                    Exit Do
                Loop
            End If
            Rs.Close()

            Str = Str & "<IRREGOLARI>" & BW_CStr(NumPresenzeI) & "</IRREGOLARI>"

            ' Removes the session's rows. As above, this is skipped if an earlier step throws.
            strSQL = "DELETE FROM wTmp_Presenze_SQL WHERE " & StrWhere
            RunCommandFromSQL(strSQL, Nothing, 30)
        Catch ex As Exception
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & FncName & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' ESITO and ERRMSG are appended on every path, so the reply is well-formed even after
            ' an error.
            Str += "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            Str += "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Str += "</ACCESSI>"
            Visualizza_Accessi = Str

            Rs = Nothing
            If (cnGlob.State = ConnectionState.Open) Then cnGlob.Close()
        End Try
    End Function
End Class
