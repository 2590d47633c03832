' Builds a report of the subscriptions registered on one date and returns it as a tagged string.
' The string holds the count sold, the billed and collected amounts, and counts of new, changed,
' renewed, reacquired, pass and transferred subscriptions. All the work is a chain of SQL
' statements over wTmp_ scratch tables, with every row tagged with the run's ID_Sessione so each
' step joins only its own data. The steps must run in the shown order, because each one reads
' columns set by earlier ones. Registrations are copied with their billed amount, then the ledger
' lines and payments of the same transactions are matched to work out what was collected, then
' each registration is classed by looking up the customer's previous subscription. Finally the
' flags are summed into the result, success or failure is added as ESITO and ERRMSG, and the
' session's scratch rows are deleted.
Imports System.Net.Mime.MediaTypeNames
Imports System.ServiceModel.Web
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Xml.Serialization
Imports System.ServiceModel.Activation
Imports System.Data.SqlTypes
Imports Microsoft.VisualBasic.CallType
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Data.Common
Imports MailKit
Imports MimeKit
Imports System.Web.Hosting
Imports Microsoft.VisualBasic.CompilerServices

Partial Public Class clsWebClass

    ''' <summary>
    ''' Datarif goes straight to Data_SqlQ and is compared for equality with Data_Reg, so only
    ''' registrations recorded on exactly that date are counted; it is never written, despite ByRef.
    ''' Once inside the Try, the closing tags are added in Finally even after an error.
    ''' </summary>
    Public Function Abbonamenti_Per_Periodo(ByRef Datarif As String) As String
        Dim strRitorno As String
        Dim strSQL As String
        ' Held as Object straight from the settings row, so the comparisons made with these two
        ' values below are late-bound.
        Dim EscludiNonOK As Object
        Dim GiorniNONRinnovo As Object
        Dim SommaPagata As Object
        Dim ID As Object
        Dim Rec As SqlDataReader
        Dim Rec2 As SqlDataReader
        Dim TotAbb As Object
        Dim Venduto As Double
        Dim Incassato As Double
        Dim Nuovi As Object
        Dim Rinnovi As Object
        Dim Cambi As Object
        Dim Riacq As Object
        Dim Cessioni As Object
        Dim Pass As Object
        Dim GiorniRinnovo As Integer
        Dim WStr As String
        Const NomeFunzione As String = "Abbonamenti_Per_Periodo"

        ' Fresh session key for this run; every scratch row inserted below carries it and every
        ' later statement filters on it, keeping this run's rows apart from other rows in the same
        ' scratch tables.
        ID_Sessione = Genera_Random()

        ' WStr starts with a space so it can follow WHERE or AND directly; the column is
        ' unqualified, so statements that join two scratch tables spell out both ID_Sessione
        ' conditions instead of using it.
        WStr = " ID_Sessione=" & ID_Sessione

        Dim Datarif_Date As Date = Today

        strRitorno = "<ABBVENDUTI>"
        Try
            ' cnGlob is shared connection state: it is opened here only when not already open and
            ' is closed again in Finally.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Only the first settings row is used (Exit While); with an empty table GiorniRinnovo
            ' stays 0 and the other two settings keep their initial value.
            strSQL = "SELECT Giorni_Riac, Escludi_Carrello, Giorni_Rinnovo " & " FROM Impostazioni_Funzionamento"
            Rec = GetReaderFromSQL(strSQL, Nothing, 30)
            If Rec.HasRows Then
                While Rec.Read()
                    GiorniNONRinnovo = Rec("Giorni_Riac")
                    EscludiNonOK = Rec("Escludi_Carrello")
                    GiorniRinnovo = Rec("Giorni_Rinnovo")
                    Exit While
                End While
            End If
            Rec.Close()

            ' Starts as success; the Catch overwrites both values and Finally reports them as
            ' ESITO and ERRMSG.
            TuttoOK = 1
            MsgErrore = Nothing

            ' Defaults emitted when the summary query returns no row.
            TotAbb = 0
            Venduto = 0
            Incassato = 0
            Nuovi = 0
            Rinnovi = 0
            Cambi = 0
            Riacq = 0
            Pass = 0
            Cessioni = 0


            ' Copies the registrations made on Datarif whose customer is in Anagrafica_Clienti,
            ' with Cd_Iscrizione as IDRif, Costo_Iscrizione as Fatturato, start and end dates as
            ' Data_Reg and Data_Mov, and Cessione as Ricevuto, which later marks transfers;
            ' DISTINCT collapses repeats the customer join would produce.
            strSQL = "INSERT INTO wTmp_FatturatoIncassato_SQL (IDRif, Codice_Struttura, Descrizione2, Codice_Abbonamento, Fatturato, Codice_Cliente, Data_Reg, Data_Mov, " &
                     "Ricevuto, ID_Sessione ) " &
                     " SELECT DISTINCT Gestione_Iscrizioni.Cd_Iscrizione, Gestione_Iscrizioni.Codice_Iscrizione, " &
                     "Gestione_Iscrizioni.Descrizione, Gestione_Iscrizioni.Codice_Abbonamento, Gestione_Iscrizioni.Costo_Iscrizione, " &
                     "Gestione_Iscrizioni.Codice_Cliente, Gestione_Iscrizioni.Data_Inizio, Gestione_Iscrizioni.Data_Fine, Gestione_Iscrizioni.Cessione, " &
                     ID_Sessione &
                     " FROM Gestione_Iscrizioni" &
                     " INNER JOIN Anagrafica_Clienti ON Gestione_Iscrizioni.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " &
                     " WHERE (Gestione_Iscrizioni.Data_Reg = " & Data_SqlQ(Datarif) & ")"

            ' When the Escludi_Carrello setting is non-zero, only registrations with a non-zero
            ' Fatto are copied.
            If EscludiNonOK <> 0 Then
                strSQL = strSQL & " AND Gestione_Iscrizioni.Fatto<>0"
            End If

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Applies the percentage discount of the matching Tipologia 1 sale
            ' (Gestione_Vendite.Codice = IDRif): Fatturato 200 with Sconto 10 becomes 200 -
            ' 200/100.00*10 = 180; the 100.00 literal keeps the division decimal.
            strSQL = "UPDATE wTmp_FatturatoIncassato " &
                     " SET wTmp_FatturatoIncassato.Fatturato=wTmp_FatturatoIncassato.Fatturato-(wTmp_FatturatoIncassato.Fatturato/100.00*Gestione_Vendite.Sconto) " &
                     " FROM wTmp_FatturatoIncassato, Gestione_Vendite " &
                     " WHERE wTmp_FatturatoIncassato.IDRif=Gestione_Vendite.Codice AND Gestione_Vendite.Tipologia=1 AND Gestione_Vendite.Sconto>0 AND " & WStr

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Links each registration to the transaction of its Tipologia 1 sale; the collection
            ' steps below find ledger lines and payments only through this Cd_Transazione.
            strSQL = "UPDATE wTmp_FatturatoIncassato " &
                     " SET wTmp_FatturatoIncassato.Cd_Transazione=Gestione_Vendite.Cd_Transazione " &
                     " FROM wTmp_FatturatoIncassato, Gestione_Vendite " &
                     " WHERE wTmp_FatturatoIncassato.IDRif=Gestione_Vendite.Codice AND Gestione_Vendite.Tipologia=1 AND " & WStr

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Loads the credit-side (DareAvere=1) ledger lines of every linked transaction except
            ' types 8, 13 and 14; 8 and 14 are the payment lines summed in a later step. Venduto
            ' is the amount net of commission, passed through dbo.Conversione_Euro_Dett: Importo
            ' 50 with Provvigione 10 gives 50 - 5 = 45 before conversion. Incassato starts at 0,
            ' and CodiceN becomes IDRif, which later ties the Tipologia 4 line back to its
            ' registration.
            strSQL = "INSERT INTO wTmp_VenditeIncas_SQL (ID, Cd_Transazione, Tipologia, Codice, " &
                     "Venduto, Incassato, Codice_Cliente, Codice_Abbonamento, Cd_Intestazione, IDRif, Codice_Operatore, ID_Pacchetto, ID_Sessione) " &
                     " SELECT PN_Movimenti.ID, PN_Movimenti.Cd_Transazione, PN_Movimenti.Tipologia, " &
                     " CASE PN_Movimenti.Tipologia " &
                     "   WHEN 4 THEN PN_Movimenti.Codice_Abbonamento " &
                     "   WHEN 6 THEN 'AL' " &
                     "   WHEN 9 THEN 'RT' " &
                     "   WHEN 10 THEN 'QA' " &
                     "   WHEN 11 THEN 'CM' " &
                     "   WHEN 12 THEN 'QS' " &
                     "   WHEN 18 THEN 'CZ' " &
                     "   WHEN 21 THEN 'S4' " &
                     "   WHEN 22 THEN 'S5' " &
                     "   WHEN 23 THEN 'S6' " &
                     "   ELSE PN_Movimenti.Codice_Struttura END AS Codice, " &
                     "dbo.Conversione_Euro_Dett(PN_Movimenti.Importo-(PN_Movimenti.Importo/100.00*PN_Movimenti.Provvigione)), " &
                     "0, PN_Movimenti.Codice_Cliente, " &
                     " CASE PN_Movimenti.Tipologia " &
                     "   WHEN 1 THEN PN_Movimenti.Codice_Abbonamento " &
                     "   WHEN 2 THEN PN_Movimenti.Codice_Abbonamento " &
                     "   WHEN 3 THEN PN_Movimenti.Codice_Abbonamento " &
                     "   ELSE PN_Movimenti.Codice_Struttura END AS Codice_Abbonamento, " &
                     " PN_Movimenti.Cd_Intestazione, PN_Movimenti.CodiceN, PN_Movimenti.Codice_Operatore, PN_Movimenti.ID_Pacchetto, " & ID_Sessione &
                     " FROM PN_Movimenti " &
                     " WHERE (PN_Movimenti.Cd_Transazione>0) AND (PN_Movimenti.DareAvere=1) AND (PN_Movimenti.Tipologia Not In (8,13,14)) " &
                     " AND PN_Movimenti.Cd_Transazione In (SELECT DISTINCT Cd_Transazione FROM wTmp_FatturatoIncassato WHERE ID_Sessione=" & ID_Sessione & ")"

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' First payment pass: transactions whose paid total falls short of TotaleEff by less
            ' than 0.1 (difference in [0, 0.1)) count as fully paid; TotaleEff 100.00 against
            ' payments of 99.95 leaves 0.05 and qualifies.
            strSQL = "INSERT INTO wTmp_Booking_SQL (CodiceN, ID_Sessione) " &
                     " SELECT Q_Transazioni.Cd_Transazione, " & ID_Sessione &
                     " FROM Q_Transazioni " &
                     "INNER JOIN Gestione_Pagamenti ON Q_Transazioni.Cd_Transazione = Gestione_Pagamenti.Cd_Transazione " &
                     " WHERE (Gestione_Pagamenti.Pagato <> 0) " &
                     " AND Q_Transazioni.Cd_Transazione IN (SELECT DISTINCT Cd_Transazione FROM wTmp_FatturatoIncassato WHERE " & WStr & ") " &
                     " GROUP BY Q_Transazioni.Data_Transazione, Q_Transazioni.Cd_Transazione, Q_Transazioni.TotaleEff " &
                     " HAVING (Q_Transazioni.TotaleEff - SUM(Gestione_Pagamenti.Costo_Pagamento)) >= 0 AND (Q_Transazioni.TotaleEff - SUM(Gestione_Pagamenti.Costo_Pagamento)) < 0.1"

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Every ledger line of a fully paid transaction counts as entirely collected.
            strSQL = "UPDATE wTmp_VenditeIncas " &
                     " SET wTmp_VenditeIncas.Incassato=wTmp_VenditeIncas.Venduto " &
                     " FROM wTmp_VenditeIncas, wTmp_Booking " &
                     " WHERE wTmp_VenditeIncas.Cd_Transazione=wTmp_Booking.CodiceN " &
                     " AND wTmp_Booking.ID_Sessione=" & ID_Sessione & " AND wTmp_VenditeIncas.ID_Sessione=" & ID_Sessione

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Empties the booking rows before reuse, so the joins below see only the overpaid
            ' transactions inserted next.
            strSQL = "DELETE FROM wTmp_Booking_SQL WHERE " & WStr

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Second pass: transactions whose paid total exceeds TotaleEff, with TotaleEff stored
            ' in Costo and the paid total in CostoTmp; TotaleEff 100 with payments of 120 gives
            ' Costo 100 and CostoTmp 120.
            strSQL = "INSERT INTO wTmp_Booking_SQL (CodiceN, Costo, CostoTmp, ID_Sessione) " &
                     " SELECT Q_Transazioni.Cd_Transazione, Q_Transazioni.TotaleEff AS Venduto, " &
                     " SUM(Gestione_Pagamenti.Costo_Pagamento) As Incassato, " & ID_Sessione &
                     " FROM Q_Transazioni " &
                     "INNER JOIN Gestione_Pagamenti ON Q_Transazioni.Cd_Transazione = Gestione_Pagamenti.Cd_Transazione " &
                     " WHERE (Gestione_Pagamenti.Pagato <> 0) " &
                     " AND Q_Transazioni.Cd_Transazione IN (SELECT DISTINCT Cd_Transazione FROM wTmp_FatturatoIncassato WHERE ID_Sessione=" & ID_Sessione & ") " &
                     " GROUP BY Q_Transazioni.Data_Transazione, Q_Transazioni.Cd_Transazione, Q_Transazioni.TotaleEff " &
                     " HAVING (Q_Transazioni.TotaleEff - SUM(Gestione_Pagamenti.Costo_Pagamento)) < 0"

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Overpaid transactions also have each line counted as fully collected; since the
            ' second pass kept only paid totals above TotaleEff, the Costo<=CostoTmp test holds
            ' for all its rows.
            strSQL = "UPDATE wTmp_VenditeIncas " &
                     " SET wTmp_VenditeIncas.Incassato=wTmp_VenditeIncas.Venduto " &
                     " FROM wTmp_VenditeIncas, wTmp_Booking " &
                     " WHERE wTmp_VenditeIncas.Cd_Transazione=wTmp_Booking.CodiceN AND wTmp_Booking.Costo<=wTmp_Booking.CostoTmp " &
                     " AND wTmp_Booking.ID_Sessione=" & ID_Sessione & " AND wTmp_VenditeIncas.ID_Sessione=" & ID_Sessione

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Records the overpayment per transaction, CostoTmp - Costo (20 in the example above),
            ' with the lowest ledger line ID of that transaction kept in Codice.
            strSQL = "INSERT INTO wTmp_Vendite2_SQL (Codice, Cd_Transazione, Importo, ID_Sessione) " &
                     " SELECT MIN(wTmp_VenditeIncas.ID), wTmp_VenditeIncas.Cd_Transazione, (wTmp_Booking.CostoTmp-wTmp_Booking.Costo), " & ID_Sessione &
                     " FROM wTmp_VenditeIncas, wTmp_Booking " &
                     " WHERE wTmp_VenditeIncas.Cd_Transazione=wTmp_Booking.CodiceN AND (wTmp_Booking.Costo<wTmp_Booking.CostoTmp) " &
                     " AND wTmp_Booking.ID_Sessione=" & ID_Sessione & " AND wTmp_VenditeIncas.ID_Sessione=" & ID_Sessione &
                     " GROUP BY wTmp_VenditeIncas.Cd_Transazione, (wTmp_Booking.CostoTmp-wTmp_Booking.Costo)"

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Adds the overpayment on top of Incassato; the join is on Cd_Transazione only, so
            ' each ledger line of the transaction receives the Importo, not just the line whose ID
            ' is in Codice.
            strSQL = "UPDATE wTmp_VenditeIncas " &
                     " SET wTmp_VenditeIncas.Incassato=wTmp_VenditeIncas.Incassato+wTmp_Vendite2.Importo " &
                     " FROM wTmp_VenditeIncas, wTmp_Vendite2 " &
                     " WHERE wTmp_VenditeIncas.Cd_Transazione=wTmp_Vendite2.Cd_Transazione " &
                     " AND wTmp_Vendite2.ID_Sessione=" & ID_Sessione & " AND wTmp_VenditeIncas.ID_Sessione=" & ID_Sessione

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Picks transactions that still have a line with at least 1 unit uncollected: Venduto
            ' 45 with Incassato 44.50 leaves 0.50 and is skipped, while Incassato 40 leaves 5 and
            ' is picked.
            strSQL = "INSERT INTO wTmp_Storico_Archivi1_SQL (Cd_Transazione, ID_Sessione) " &
                     " SELECT DISTINCT Cd_Transazione, " & ID_Sessione &
                     " FROM wTmp_VenditeIncas " &
                     " WHERE (Venduto-Incassato)>=1 AND " & WStr

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' For those transactions, sums the paid ledger lines of types 8 and 14 and keeps only
            ' positive totals; each total is then spread over the transaction's lines in the loop
            ' below.
            strSQL = "SELECT wTmp_Storico_Archivi1.Cd_Transazione, IsNull(Sum(PN_Movimenti.Importo),0) AS SommaPagata " &
                     " FROM wTmp_Storico_Archivi1 INNER JOIN PN_Movimenti ON wTmp_Storico_Archivi1.Cd_Transazione = PN_Movimenti.Cd_Transazione " &
                     " WHERE PN_Movimenti.Tipologia In (8,14) AND (PN_Movimenti.Pagato<>0) AND " & WStr &
                     " GROUP BY wTmp_Storico_Archivi1.Cd_Transazione " &
                     " HAVING IsNull(Sum(PN_Movimenti.Importo),0)>0"
            Rec = GetReaderFromSQL(strSQL, Nothing, 30)
            If Rec.HasRows Then
                While Rec.Read()
                    SommaPagata = Rec("SommaPagata")
                    ' Lines are visited largest Venduto first, ties by ID, so the biggest sales
                    ' absorb the payment first.
                    strSQL = "SELECT ID, Venduto, Incassato " &
                             " FROM wTmp_VenditeIncas " &
                             " WHERE Cd_Transazione=" & Num_SqlQ(Rec("Cd_Transazione")) &
                             " AND " & WStr &
                             " ORDER BY Venduto DESC, ID"
                    Rec2 = GetReaderFromSQL(strSQL, Nothing, 30)
                    If Rec2.HasRows Then
                        ' VB And does not short-circuit, so Read still advances on the pass where
                        ' SommaPagata has reached 0 before the loop ends. Each line takes the
                        ' remaining sum if its Venduto covers it, otherwise its whole Venduto: 150
                        ' over lines of 100 and 80 adds 100 to the first (50 left), then 50 to the
                        ' second (0 left).
                        While Rec2.Read() And SommaPagata > 0
                            ID = Rec2("ID")
                            If Rec2("Venduto") >= SommaPagata Then
                                strSQL = "UPDATE wTmp_VenditeIncas " &
                                         " SET Incassato=Incassato+" & Num_SqlQ(SommaPagata) &
                                         " WHERE ID=" & Num_SqlQ(ID) &
                                         " AND " & WStr
                                RunCommandFromSQL(strSQL, Nothing, 30)
                                ' Nothing left to spread, which ends the loop for this
                                ' transaction.
                                SommaPagata = 0
                            Else
                                strSQL = "UPDATE wTmp_VenditeIncas " &
                                         " SET Incassato=Incassato+" & Num_SqlQ(Rec2("Venduto")) &
                                         " WHERE ID=" & Num_SqlQ(ID) &
                                         " AND " & WStr
                                RunCommandFromSQL(strSQL, Nothing, 30)
                                ' Carries the rest over to the next, smaller line.
                                SommaPagata = SommaPagata - Rec2("Venduto")
                            End If
                        End While
                    End If

                    Rec2.Close()
                End While
            End If

            Rec.Close()

            ' Fatturato2, the collected amount reported as INCASSATO, comes from the Tipologia 4
            ' ledger line of the same transaction whose IDRif (taken from CodiceN) matches the
            ' registration's IDRif; registrations without such a line are not updated here.
            strSQL = "UPDATE wTmp_FatturatoIncassato " &
                     " SET wTmp_FatturatoIncassato.Fatturato2=wTmp_VenditeIncas.Incassato " &
                     " FROM wTmp_VenditeIncas, wTmp_FatturatoIncassato " &
                     " WHERE wTmp_VenditeIncas.Cd_Transazione=wTmp_FatturatoIncassato.Cd_Transazione AND wTmp_VenditeIncas.Tipologia=4 AND wTmp_FatturatoIncassato.IDRif=wTmp_VenditeIncas.IDRif " &
                     " AND wTmp_VenditeIncas.ID_Sessione=" & ID_Sessione & " AND wTmp_FatturatoIncassato.ID_Sessione=" & ID_Sessione

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' With renewal areas defined, an earlier subscription must also be in the same renewal
            ' area or one of lower Liv_AreaR than the new one; otherwise the else branch runs the
            ' same query without that test.
            If DCountQ("*", "Anagrafica_Aree_Rinnovi", "(1=1)", 0) > 0 Then 'fare	in questo modo, non è obbligatorio mettere anche valori zuccherati nella tabella aree rinnovi
                ' For each non-pass registration made on Datarif, finds the customer's previous
                ' non-pass subscription: the one named by Cambio_Iscrizione when that is set,
                ' otherwise any other whose end date minus GiorniRinnovo days is on or before the
                ' new start. Both subqueries share filter and ordering (latest effective end
                ' first, Data_Scadenza when Scaduta, ties by highest Cd_Iscrizione), so with a
                ' unique Cd_Iscrizione, Iscrizione_Prec and Scadenza_Prec describe the same row.
                ' With GiorniRinnovo 10, one ending on day 20 qualifies for a new one starting on
                ' day 15, as 20 - 10 = 10 <= 15.
                strSQL = "INSERT INTO wTmp_Analisi_Iscrizioni_SQL (Cd_Iscrizione, Codice_Abbonamento, Codice_Iscrizione, Descrizione, " &
                         "Costo_Iscrizione, Data_Inizio, Data_Fine, Scaduta, Codice_Cliente, Data_Reg, Cambio, " &
                         "Iscrizione_Prec, Scadenza_Prec, ID_Sessione) " &
                         " SELECT a.Cd_Iscrizione, a.Codice_Abbonamento, a.Codice_Iscrizione, a.Descrizione, a.Costo_Iscrizione, a.Data_Inizio, " &
                         " CASE WHEN a.Scaduta = 0 THEN a.Data_Fine ELSE a.Data_Scadenza END AS Data_Fine, a.Scaduta, a.Codice_Cliente, a.Data_Reg, a.Cambio, " &
                         " (SELECT TOP 1 b.Codice_Iscrizione FROM Gestione_Iscrizioni b WITH (INDEX (Codice_Cliente)) INNER JOIN Anagrafica_Abbonamenti d ON b.Codice_Abbonamento = d.Codice_Abbonamento " &
                         " WHERE a.Codice_Cliente = b.Codice_Cliente AND a.Cd_Iscrizione <> b.Cd_Iscrizione AND ((a.Cambio_Iscrizione Is Not Null AND (b.Codice_Iscrizione = a.Cambio_Iscrizione))" &
                         " OR (a.Cambio_Iscrizione Is Null AND (d.Codice_AreaR=c.Codice_AreaR OR d.Liv_AreaR<c.Liv_AreaR) AND DATEADD(day, -" & GiorniRinnovo & ", b.Data_Fine) <= a.Data_Inizio)) AND d.Pass = 0 " &
                         " ORDER BY CASE WHEN b.Scaduta = 0 THEN b.Data_Fine ELSE b.Data_Scadenza END DESC, b.Cd_Iscrizione DESC) AS Iscrizione_Prec, " &
                         " (SELECT TOP 1 CASE WHEN b.Scaduta = 0 THEN b.Data_Fine ELSE b.Data_Scadenza END " &
                         " FROM Gestione_Iscrizioni b WITH (INDEX (Codice_Cliente)) INNER JOIN Anagrafica_Abbonamenti d ON b.Codice_Abbonamento = d.Codice_Abbonamento " &
                         " WHERE a.Codice_Cliente = b.Codice_Cliente AND a.Cd_Iscrizione <> b.Cd_Iscrizione AND ((a.Cambio_Iscrizione Is Not Null AND (b.Codice_Iscrizione = a.Cambio_Iscrizione))" &
                         " OR (a.Cambio_Iscrizione Is Null AND (d.Codice_AreaR=c.Codice_AreaR OR d.Liv_AreaR<c.Liv_AreaR) AND DATEADD(day, -" & GiorniRinnovo & ", b.Data_Fine) <= a.Data_Inizio)) AND d.Pass = 0 " &
                         " ORDER BY CASE WHEN b.Scaduta = 0 THEN b.Data_Fine ELSE b.Data_Scadenza END DESC, b.Cd_Iscrizione DESC) AS Scadenza_Prec, " &
                         ID_Sessione &
                         " FROM Gestione_Iscrizioni a INNER JOIN Anagrafica_Abbonamenti c ON a.Codice_Abbonamento = c.Codice_Abbonamento " &
                         " WHERE (c.Pass = 0) AND (a.Data_Reg = " & Data_SqlQ(Datarif) & ")"

                RunCommandFromSQL(strSQL, Nothing, 30)
            Else
                ' GiorniRinnovo is inserted as a plain number, so when the settings table is empty
                ' the end-date shift is 0 days.
                strSQL = "INSERT INTO wTmp_Analisi_Iscrizioni_SQL (Cd_Iscrizione, Codice_Abbonamento, Codice_Iscrizione, Descrizione, " &
                         "Costo_Iscrizione, Data_Inizio, Data_Fine, Scaduta, Codice_Cliente, Data_Reg, Cambio, " &
                         "Iscrizione_Prec, Scadenza_Prec, ID_Sessione) " &
                         " SELECT a.Cd_Iscrizione, a.Codice_Abbonamento, a.Codice_Iscrizione, a.Descrizione, a.Costo_Iscrizione, a.Data_Inizio, " &
                         " CASE WHEN a.Scaduta = 0 THEN a.Data_Fine ELSE a.Data_Scadenza END AS Data_Fine, a.Scaduta, a.Codice_Cliente, a.Data_Reg, a.Cambio, " &
                         " (SELECT TOP 1 b.Codice_Iscrizione FROM Gestione_Iscrizioni b WITH (INDEX (Codice_Cliente)) INNER JOIN Anagrafica_Abbonamenti d ON b.Codice_Abbonamento = d.Codice_Abbonamento " &
                         " WHERE a.Codice_Cliente = b.Codice_Cliente AND a.Cd_Iscrizione <> b.Cd_Iscrizione AND ((a.Cambio_Iscrizione Is Not Null AND (b.Codice_Iscrizione = a.Cambio_Iscrizione))" &
                         " OR (a.Cambio_Iscrizione Is Null AND DATEADD(day, -" & GiorniRinnovo & ", b.Data_Fine) <= a.Data_Inizio)) AND d.Pass = 0 " &
                         " ORDER BY CASE WHEN b.Scaduta = 0 THEN b.Data_Fine ELSE b.Data_Scadenza END DESC, b.Cd_Iscrizione DESC) AS Iscrizione_Prec, " &
                         " (SELECT TOP 1 CASE WHEN b.Scaduta = 0 THEN b.Data_Fine ELSE b.Data_Scadenza END " &
                         " FROM Gestione_Iscrizioni b WITH (INDEX (Codice_Cliente)) INNER JOIN Anagrafica_Abbonamenti d ON b.Codice_Abbonamento = d.Codice_Abbonamento " &
                         " WHERE a.Codice_Cliente = b.Codice_Cliente AND a.Cd_Iscrizione <> b.Cd_Iscrizione AND ((a.Cambio_Iscrizione Is Not Null AND (b.Codice_Iscrizione = a.Cambio_Iscrizione))" &
                         " OR (a.Cambio_Iscrizione Is Null AND DATEADD(day, -" & GiorniRinnovo & ", b.Data_Fine) <= a.Data_Inizio)) AND d.Pass = 0 " &
                         " ORDER BY CASE WHEN b.Scaduta = 0 THEN b.Data_Fine ELSE b.Data_Scadenza END DESC, b.Cd_Iscrizione DESC) AS Scadenza_Prec, " &
                         ID_Sessione &
                         " FROM Gestione_Iscrizioni a INNER JOIN Anagrafica_Abbonamenti c ON a.Codice_Abbonamento = c.Codice_Abbonamento " &
                         " WHERE (c.Pass = 0) AND (a.Data_Reg = " & Data_SqlQ(Datarif) & ")"

                RunCommandFromSQL(strSQL, Nothing, 30)
            End If

            ' A previous subscription was found (a non-NULL Scadenza_Prec makes the DateDiff
            ' non-NULL) and Cambio is set, so the registration counts as a change.
            strSQL = "INSERT INTO wTmp_Analisi_Iscrizioni_Cambi_SQL (Cd_Iscrizione, Codice_Cliente, Data_Reg, Codice_Iscrizione, " &
                     "Codice_Abbonamento, Descrizione, Costo_Iscrizione, Iscrizione_Prec, ID_Sessione) " &
                     " SELECT a.Cd_Iscrizione, a.Codice_Cliente, a.Data_Reg, a.Codice_Iscrizione, " &
                     " a.Codice_Abbonamento, a.Descrizione, a.Costo_Iscrizione, a.Iscrizione_Prec, a.ID_Sessione " &
                     " FROM wTmp_Analisi_Iscrizioni a " &
                     " WHERE (DateDiff(day, a.Scadenza_Prec, a.Data_Reg) Is Not Null) And (a.Cambio Is Not Null)" &
                     " AND a.ID_Sessione=" & ID_Sessione

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' The same with Cambio NULL are renewals; GRinnovo is the days from the previous
            ' expiry to the registration, negative when registered before the old one ended:
            ' expiry on day 10 and registration on day 45 give 35.
            strSQL = "INSERT INTO wTmp_Analisi_Iscrizioni_Rinnovi_SQL (Codice_Cliente, Data_Reg, Codice_Iscrizione, GRinnovo, " &
                     "Codice_Abbonamento, Descrizione, Costo_Iscrizione, Iscrizione_Prec, ID_Sessione) " &
                     " SELECT a.Codice_Cliente, a.Data_Reg, a.Codice_Iscrizione, DateDiff(day, a.Scadenza_Prec, a.Data_Reg) AS GRinnovo, " &
                     " a.Codice_Abbonamento, a.Descrizione, a.Costo_Iscrizione, a.Iscrizione_Prec, a.ID_Sessione " &
                     " FROM wTmp_Analisi_Iscrizioni a " &
                     " WHERE (DateDiff(day, a.Scadenza_Prec, a.Data_Reg) IS Not Null) AND (a.Cambio Is Null)" &
                     " AND a.ID_Sessione=" & ID_Sessione

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Flags registrations whose subscription type is a pass; the Quota=0 tests below keep
            ' them out of the other classes.
            strSQL = "UPDATE wTmp_FatturatoIncassato " &
                     " SET wTmp_FatturatoIncassato.Quota=1 " &
                     " FROM wTmp_FatturatoIncassato, Anagrafica_Abbonamenti " &
                     " WHERE wTmp_FatturatoIncassato.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento AND Anagrafica_Abbonamenti.Pass<>0 AND " & WStr

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' New customers: non-pass registrations for which no previous subscription was found.
            strSQL = "UPDATE wTmp_FatturatoIncassato " &
                     " SET wTmp_FatturatoIncassato.Versato=1 " &
                     " FROM wTmp_FatturatoIncassato INNER JOIN wTmp_Analisi_Iscrizioni ON wTmp_FatturatoIncassato.Codice_Struttura=wTmp_Analisi_Iscrizioni.Codice_Iscrizione" &
                     " AND wTmp_FatturatoIncassato.ID_Sessione=wTmp_Analisi_Iscrizioni.ID_Sessione " &
                     " WHERE wTmp_FatturatoIncassato.Quota=0 AND wTmp_Analisi_Iscrizioni.Iscrizione_Prec Is Null " &
                     " AND wTmp_FatturatoIncassato.ID_Sessione=" & ID_Sessione

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Changes, only for rows not already marked new; each of these UPDATEs skips rows
            ' flagged by the earlier ones, which keeps Versato, Impegnato and Incassato exclusive.
            strSQL = "UPDATE wTmp_FatturatoIncassato " &
                     " SET wTmp_FatturatoIncassato.Impegnato=1 " &
                     " FROM wTmp_FatturatoIncassato INNER JOIN wTmp_Analisi_Iscrizioni_Cambi ON wTmp_FatturatoIncassato.Codice_Struttura=wTmp_Analisi_Iscrizioni_Cambi.Codice_Iscrizione" &
                     " AND wTmp_FatturatoIncassato.ID_Sessione=wTmp_Analisi_Iscrizioni_Cambi.ID_Sessione " &
                     " WHERE wTmp_FatturatoIncassato.Quota=0 AND wTmp_FatturatoIncassato.Versato=0 " &
                     " AND wTmp_FatturatoIncassato.ID_Sessione=" & ID_Sessione

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Renewals, only for rows not already marked new or changed.
            strSQL = "UPDATE wTmp_FatturatoIncassato " &
                     " SET wTmp_FatturatoIncassato.Incassato=1 " &
                     " FROM wTmp_FatturatoIncassato INNER JOIN wTmp_Analisi_Iscrizioni_Rinnovi ON wTmp_FatturatoIncassato.Codice_Struttura=wTmp_Analisi_Iscrizioni_Rinnovi.Codice_Iscrizione" &
                     " AND wTmp_FatturatoIncassato.ID_Sessione=wTmp_Analisi_Iscrizioni_Rinnovi.ID_Sessione " &
                     " WHERE wTmp_FatturatoIncassato.Quota=0 AND wTmp_FatturatoIncassato.Versato=0 AND wTmp_FatturatoIncassato.Impegnato=0 " &
                     " AND wTmp_FatturatoIncassato.ID_Sessione=" & ID_Sessione

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' With a positive Giorni_Riac, a renewal registered that many days or more after the
            ' previous expiry becomes a reacquisition: with 30, a GRinnovo of 35 moves the row
            ' from Incassato to Pagato, while 29 stays a renewal.
            If GiorniNONRinnovo > 0 Then
                strSQL = "UPDATE wTmp_FatturatoIncassato " &
                         " SET wTmp_FatturatoIncassato.Pagato=1, wTmp_FatturatoIncassato.Incassato=0 " &
                         " FROM wTmp_FatturatoIncassato INNER JOIN wTmp_Analisi_Iscrizioni_Rinnovi ON wTmp_FatturatoIncassato.Codice_Struttura=wTmp_Analisi_Iscrizioni_Rinnovi.Codice_Iscrizione" &
                         " AND wTmp_FatturatoIncassato.ID_Sessione=wTmp_Analisi_Iscrizioni_Rinnovi.ID_Sessione " &
                         " WHERE wTmp_FatturatoIncassato.Incassato=1 AND wTmp_Analisi_Iscrizioni_Rinnovi.GRinnovo>=" & Num_SqlQ(GiorniNONRinnovo) &
                         " AND wTmp_FatturatoIncassato.ID_Sessione=" & ID_Sessione

                RunCommandFromSQL(strSQL, Nothing, 30)
            End If

            ' Transfers override every other class: rows whose copied Cessione equals 1 have all
            ' flags cleared, so they are counted only under TOTCESSIONI.
            strSQL = "UPDATE wTmp_FatturatoIncassato " &
                     " SET wTmp_FatturatoIncassato.Quota=0, wTmp_FatturatoIncassato.Versato=0, wTmp_FatturatoIncassato.Incassato=0, wTmp_FatturatoIncassato.Impegnato=0, wTmp_FatturatoIncassato.Pagato=0 " &
                     " WHERE wTmp_FatturatoIncassato.Ricevuto=1 " &
                     " AND wTmp_FatturatoIncassato.ID_Sessione=" & ID_Sessione

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Overwrites Codice_Iscrizione with the group code returned by
            ' dbo.Implosione_Gruppi_Abbonamenti; the classification above joined on
            ' Codice_Struttura, so it is not affected.
            strSQL = "UPDATE wTmp_FatturatoIncassato " &
                     " SET Codice_Iscrizione=dbo.Implosione_Gruppi_Abbonamenti(0, Codice_Abbonamento) " &
                     " FROM wTmp_FatturatoIncassato " &
                     " WHERE " & WStr

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Takes the group description where that code exists in Tabella_Gruppi.
            strSQL = "UPDATE wTmp_FatturatoIncassato " &
                     " SET wTmp_FatturatoIncassato.Descrizione=Tabella_Gruppi.DesGruppo " &
                     " FROM wTmp_FatturatoIncassato INNER JOIN Tabella_Gruppi ON wTmp_FatturatoIncassato.Codice_Iscrizione=Tabella_Gruppi.Codice " &
                     " WHERE " & WStr

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Where the function returned the subscription code itself, restores the
            ' registration's own description kept in Descrizione2.
            strSQL = "UPDATE wTmp_FatturatoIncassato " &
                     " SET Descrizione=Descrizione2 " &
                     " FROM wTmp_FatturatoIncassato " &
                     " WHERE Codice_Abbonamento=Codice_Iscrizione AND " & WStr

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' One aggregate row for the session: the flag columns are set to 1 above, so their
            ' sums count rows, and IsNull turns the sums of an empty session into 0. TotAbb counts
            ' non-NULL Codice_Abbonamento values and Cessioni sums Ricevuto as copied from
            ' Cessione.
            strSQL = "SELECT Count(Codice_Abbonamento) AS TotAbb, IsNull(Sum(Fatturato),0) AS Venduto, IsNull(Sum(Fatturato2),0) AS Incassato, IsNull(Sum(Versato),0) AS Nuovi, " &
                     " IsNull(Sum(Incassato),0) AS Rinnovi, IsNull(Sum(Impegnato),0) AS Cambi, IsNull(Sum(Pagato),0) AS Riacq, IsNull(Sum(Quota),0) AS Pass, " &
                     "IsNull(Sum(Ricevuto),0) AS Cessioni " &
                     " FROM wTmp_FatturatoIncassato " &
                     " WHERE " & WStr
            Rec = GetReaderFromSQL(strSQL, Nothing, 30)
            If Rec.HasRows Then
                While Rec.Read()
                    ' Counts go through CLng, while Venduto and Incassato stay Double for the
                    ' two-decimal formatting.
                    TotAbb = CLng(Rec("TotAbb"))
                    Venduto = Rec("Venduto")
                    Incassato = Rec("Incassato")
                    Nuovi = CLng(Rec("Nuovi"))
                    Rinnovi = CLng(Rec("Rinnovi"))
                    Cambi = CLng(Rec("Cambi"))
                    Riacq = CLng(Rec("Riacq"))
                    Pass = CLng(Rec("Pass"))
                    Cessioni = CLng(Rec("Cessioni"))
                End While
            End If

            Rec.Close()

            ' Amounts use the #,##0.00 pattern, so their group and decimal separators follow the
            ' current culture; counts are converted with BW_CStr.
            strRitorno = strRitorno & "<TOTABB>" & BW_CStr(TotAbb) & "</TOTABB>"
            strRitorno = strRitorno & "<VENDUTO>" & Strings.Format(Venduto, "#,##0.00") & "</VENDUTO>"
            strRitorno = strRitorno & "<INCASSATO>" & Strings.Format(Incassato, "#,##0.00") & "</INCASSATO>"
            strRitorno = strRitorno & "<TOTNUOVI>" & BW_CStr(Nuovi) & "</TOTNUOVI>"
            strRitorno = strRitorno & "<TOTRINNOVI>" & BW_CStr(Rinnovi) & "</TOTRINNOVI>"
            strRitorno = strRitorno & "<TOTCAMBI>" & BW_CStr(Cambi) & "</TOTCAMBI>"
            strRitorno = strRitorno & "<TOTRIACQ>" & BW_CStr(Riacq) & "</TOTRIACQ>"
            strRitorno = strRitorno & "<TOTPASS>" & BW_CStr(Pass) & "</TOTPASS>"
            strRitorno = strRitorno & "<TOTCESSIONI>" & BW_CStr(Cessioni) & "</TOTCESSIONI>"

            ' Removes this session's rows from each scratch table; these deletes run only when no
            ' earlier step has thrown.
            strSQL = "DELETE FROM wTmp_FatturatoIncassato_SQL WHERE " & WStr

            RunCommandFromSQL(strSQL, Nothing, 30)

            strSQL = "DELETE FROM wTmp_VenditeIncas_SQL WHERE " & WStr

            RunCommandFromSQL(strSQL, Nothing, 30)

            strSQL = "DELETE FROM wTmp_Vendite2_SQL WHERE " & WStr

            RunCommandFromSQL(strSQL, Nothing, 30)

            strSQL = "DELETE FROM wTmp_Storico_Archivi1_SQL WHERE " & WStr

            RunCommandFromSQL(strSQL, Nothing, 30)

            strSQL = "DELETE FROM wTmp_Booking_SQL WHERE " & WStr

            RunCommandFromSQL(strSQL, Nothing, 30)

            strSQL = "DELETE FROM wTmp_Analisi_Iscrizioni_SQL WHERE " & WStr

            RunCommandFromSQL(strSQL, Nothing, 30)

            strSQL = "DELETE FROM wTmp_Analisi_Iscrizioni_Cambi_SQL WHERE " & WStr

            RunCommandFromSQL(strSQL, Nothing, 30)

            strSQL = "DELETE FROM wTmp_Analisi_Iscrizioni_Rinnovi_SQL WHERE " & WStr

            RunCommandFromSQL(strSQL, Nothing, 30)

        Catch ex As Exception
            ' Logs the failure and reports it in the result; any tags already appended stay in
            ' front of ESITO.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' ESITO is 1 on success and 0 after an error; MsgErrore is wrapped in CDATA so markup
            ' characters in it stay as text.
            strRitorno = strRitorno & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            strRitorno = strRitorno & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"

            strRitorno = strRitorno & "</ABBVENDUTI>"

            ' The result is assigned through the function name inside Finally, so it is returned
            ' on both the success and the error path.
            Abbonamenti_Per_Periodo = strRitorno

            Rec = Nothing
            Rec2 = Nothing

            ' Closes the shared connection even after an error, so the next call reopens it at the
            ' top.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try
    End Function
End Class
