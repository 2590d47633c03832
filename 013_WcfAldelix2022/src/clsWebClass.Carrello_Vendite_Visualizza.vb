' Builds the shopping-cart reply for one customer as a markup string rooted at CARRELLO, from open
' web purchases that are not yet settled (Web_Pren<>0, Fatto=0) in several tables. Each of six
' queries maps its rows onto one shared column layout, and each row becomes an OGGETTO element
' with a type code from 1 to 9, the discounted price and a cancel flag. Flags are then added for
' an online payment method (EASYP) and for a usable money card (MONEYC). The shared connection
' cnGlob and the class-level TuttoOK and MsgErrore are set up first, and the Finally block always
' closes the reply and the connection.
Imports System.Data.SqlClient
Imports System.Web.Services.Protocols
Imports System.ServiceModel.Web
Imports System.Web

Partial Public Class clsWebClass

    ''' <summary>
    ''' Cliente is only placed, through CChrQ, into the customer filter of each query and is never
    ''' assigned. The returned string always ends with ESITO, ERRMSG and the closing CARRELLO tag,
    ''' whether the work succeeded or failed.
    ''' </summary>
    Function Carrello_Vendite_Visualizza(ByRef Cliente As String) As String

        Dim NomeFunzione As String = "Carrello_Vendite_Visualizza"

        ' xRis collects the whole reply. It is opened here, before the Try, so that the Finally
        ' block can close it on every path.
        Dim xRis As String
        Dim recSet As SqlDataReader

        Dim y As Object
        Dim varCanc_Web As Object

        Dim passo As Double
        Dim xFlagCanc As Object
        Dim xMsg As String
        Dim objTmp As Object
        Dim kTmp As String
        Dim cTmp As String

        Dim xShowNet As Object


        Dim ora As String
        Dim xData1 As String
        Dim xData2 As String

        ' xData1 holds today's date as dd/MM/yyyy and is used only in the money-card validity test
        ' near the end, through Data_SqlQ.
        xData1 = Format(Today, "dd/MM/yyyy")
        ora = Format(Now, "HH:mm")

        xRis = "<CARRELLO>"

        Try

            ' The connection is shared at class level and is opened only when not already open.
            ' The Finally block closes it, so every call starts by reopening it.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            ' Clears the error state left by an earlier call. TuttoOK stays 1 unless the Catch
            ' sets it to False, and it is written out as ESITO.
            MsgErrore = Nothing
            TuttoOK = 1

            ' Canc_Web is compared with a minute count from DateDiff("n"), so it works as a
            ' cancellation window in minutes. Example: with 30, an item whose Last_Date is 45
            ' minutes old gets FLAGCANC 0 because 45 > 30, while one 10 minutes old keeps 1. A
            ' value of 0 or less applies no time limit.
            varCanc_Web = DLookUpQ("Canc_Web", "Impostazioni_Funzionamento", "(1=1)")

            ' Type 1 is subscriptions. Every query in this method aliases its columns to the same
            ' names (Tipo, ID, Codice, Descrizione, Importo, Sconto, Data_Inizio, Data_Fine,
            ' Last_Date, DaOre, Web_Pren), so the loop bodies can read the same fields. The
            ' purchase date is the exception: it is Data_Reg here and Data_Acquisto in some later
            ' queries.
            cTmp = "SELECT 1 AS Tipo, Gestione_Iscrizioni.Cd_Iscrizione AS ID, Gestione_Iscrizioni.Codice_Iscrizione AS Codice, Gestione_Iscrizioni.Descrizione, Gestione_Iscrizioni.Data_Reg, Gestione_Iscrizioni.Costo_Iscrizione AS Importo, Gestione_Iscrizioni.Sconto, Gestione_Iscrizioni.Data_Inizio, Gestione_Iscrizioni.Data_Fine, Gestione_Iscrizioni.Last_Date, Null AS DaOre, Gestione_Iscrizioni.Web_Pren " &
            " FROM Gestione_Iscrizioni " &
            " WHERE Gestione_Iscrizioni.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Iscrizioni.Web_Pren<>0 AND Gestione_Iscrizioni.Fatto=0 " &
            " ORDER BY Descrizione"

            recSet = GetReaderFromSQL(cTmp, , 30)
            ' An empty result adds no OGGETTO and moves on to the next category.
            If recSet.HasRows() Then
                While recSet.Read()

                    xFlagCanc = 1
                    ' The description lists the purchase date and the start date. The end date is
                    ' added on the next line only when Nullo_Vuoto reports that Data_Fine has a
                    ' value, for open-ended subscriptions.
                    xMsg = recSet("Descrizione") & " acquistato il " & Format(recSet("Data_Reg"), "dd/MM/yyyy") & " e valevole dal " & Format(recSet("Data_Inizio"), "dd/MM/yyyy")
                    If Not Nullo_Vuoto(recSet("Data_Fine")) Then xMsg = xMsg & " al " & Format(recSet("Data_Fine"), "dd/MM/yyyy")

                    ' The cancel rule shared with types 2, 3, 4, 8 and 9: the item is cancellable
                    ' (1) unless Web_Pren is 0 or the Canc_Web window has passed since Last_Date.
                    If recSet("Web_Pren") = 0 Then
                        xFlagCanc = 0
                    ElseIf varCanc_Web > 0 Then
                        If DateDiff("n", recSet("Last_Date"), Now()) > varCanc_Web Then xFlagCanc = 0
                    End If

                    ' Sconto is a percentage taken off Importo. Example: Importo 50 and Sconto 10
                    ' give 50 - (50/100)*10 = 45. The result goes through Conversione_Euro_Dett,
                    ' and Format "#,##0.00" turns it into two decimals with the current culture's
                    ' separators.
                    objTmp = recSet("Importo") - ((recSet("Importo") / 100) * recSet("Sconto"))

                    passo = Conversione_Euro_Dett(objTmp)

                    xRis = xRis & "<OGGETTO>"
                    xRis = xRis & "<TIPO>" & BW_CStr(recSet("Tipo")) & "</TIPO>"
                    xRis = xRis & "<ID>" & BW_CStr(recSet("ID")) & "</ID>"
                    xRis = xRis + "<CODICE>" + recSet("Codice") + "</CODICE>"
                    ' The description is wrapped in CDATA so that characters such as & or < in
                    ' item names do not break the markup.
                    xRis = xRis & "<DESC><![CDATA[" & StringaZeroSeNullo(xMsg) & "]]></DESC>"
                    xRis = xRis & "<IMPORTO>" & Format(passo, "#,##0.00") & "</IMPORTO>"
                    xRis = xRis & "<FLAGCANC>" & BW_CStr(xFlagCanc) & "</FLAGCANC>"

                    xRis = xRis & "</OGGETTO>"

                End While
            End If
            ' Each reader is closed before the next query opens a new one into the same recSet
            ' variable.
            recSet.Close()

            ' Type 2 is bar items, with the description taken from the article registry. These
            ' items have no validity period, so the text shows only the purchase date.
            cTmp = "SELECT 2 AS Tipo, Gestione_Bar.ID, Gestione_Bar.Codice_Articolo AS Codice, Anagrafica_Articoli.Descrizione, Gestione_Bar.Data_Acquisto, Gestione_Bar.Totale AS Importo, Gestione_Bar.Sconto, Null AS Data_Inizio, Null AS Data_Fine, Gestione_Bar.Last_Date, Null AS DaOre, Gestione_Bar.Web_Pren " &
            " FROM Gestione_Bar INNER JOIN Anagrafica_Articoli ON Gestione_Bar.Codice_Articolo=Anagrafica_Articoli.Codice_Articolo " &
            " WHERE Gestione_Bar.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Bar.Web_Pren<>0 AND Gestione_Bar.Fatto=0 " &
            " ORDER BY Descrizione"

            recSet = GetReaderFromSQL(cTmp, , 30)
            If recSet.HasRows() Then
                While recSet.Read()

                    xFlagCanc = 1
                    xMsg = recSet("Descrizione") & " acquistato il " & Format(recSet("Data_Acquisto"), "dd/MM/yyyy")

                    If recSet("Web_Pren") = 0 Then
                        xFlagCanc = 0
                    ElseIf varCanc_Web > 0 Then
                        If DateDiff("n", recSet("Last_Date"), Now()) > varCanc_Web Then xFlagCanc = 0
                    End If

                    objTmp = recSet("Importo") - ((recSet("Importo") / 100) * recSet("Sconto"))

                    passo = Conversione_Euro_Dett(objTmp)

                    xRis = xRis & "<OGGETTO>"
                    xRis = xRis & "<TIPO>" & BW_CStr(recSet("Tipo")) & "</TIPO>"
                    xRis = xRis & "<ID>" & BW_CStr(recSet("ID")) & "</ID>"
                    xRis = xRis + "<CODICE>" + recSet("Codice") + "</CODICE>"
                    xRis = xRis & "<DESC><![CDATA[" & StringaZeroSeNullo(xMsg) & "]]></DESC>"
                    xRis = xRis & "<IMPORTO>" & Format(passo, "#,##0.00") & "</IMPORTO>"
                    xRis = xRis & "<FLAGCANC>" & BW_CStr(xFlagCanc) & "</FLAGCANC>"

                    xRis = xRis & "</OGGETTO>"

                End While
            End If
            recSet.Close()


            ' Types 3 and 4 are single and multiple packages, joined by UNION ALL. The
            ' multiple-package branch groups rows into one line per package purchase: Importo is
            ' the sum of the costs, with the earliest start, the latest end and the latest
            ' Last_Date. Example: two rows costing 20 and 30 with Sconto 10 show as one item of 50
            ' - 5 = 45. ORDER BY sorts the whole union.
            cTmp = "SELECT 3 AS Tipo, Gestione_Aggiunte.ID_Pacchetto AS ID, Gestione_Aggiunte.Codice_Pacchetto AS Codice, Anagrafica_Pacchetti.Descrizione, Gestione_Aggiunte.Data_Acquisto, Gestione_Aggiunte.Costo_Aggiunta AS Importo, Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Fine, Gestione_Aggiunte.Last_Date, Null AS DaOre, Gestione_Aggiunte.Web_Pren " &
            " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti ON Gestione_Aggiunte.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto " &
            " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Web_Pren<>0 AND Gestione_Aggiunte.Fatto=0 " &
            " UNION ALL" &
            " SELECT 4 AS Tipo, Gestione_Aggiunte.ID_Pacchetto AS ID, Gestione_Aggiunte.Codice_PacchettoM AS Codice, Anagrafica_Pacchetti_Multipli.Descrizione, Gestione_Aggiunte.Data_Acquisto, SUM(Gestione_Aggiunte.Costo_Aggiunta) AS Importo, Gestione_Aggiunte.Sconto, MIN(Gestione_Aggiunte.Data_Inizio) AS Data_Inizio, MAX(Gestione_Aggiunte.Data_Fine) AS Data_Fine, MAX(Gestione_Aggiunte.Last_Date) AS Last_Date, Null AS DaOre, Gestione_Aggiunte.Web_Pren " &
            " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Pacchetti_Multipli ON Gestione_Aggiunte.Codice_PacchettoM=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " &
            " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Web_Pren<>0 AND Gestione_Aggiunte.Fatto=0 " &
            " GROUP BY Gestione_Aggiunte.ID_Pacchetto, Gestione_Aggiunte.Codice_PacchettoM, Anagrafica_Pacchetti_Multipli.Descrizione, Gestione_Aggiunte.Data_Acquisto, Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Web_Pren " &
            " ORDER BY Descrizione"

            recSet = GetReaderFromSQL(cTmp, , 30)
            If recSet.HasRows() Then
                While recSet.Read()

                    xFlagCanc = 1
                    xMsg = recSet("Descrizione") & " acquistato il " & Format(recSet("Data_Acquisto"), "dd/MM/yyyy") & " e valevole dal " & Format(recSet("Data_Inizio"), "dd/MM/yyyy")
                    If Not Nullo_Vuoto(recSet("Data_Fine")) Then xMsg = xMsg & " al " & Format(recSet("Data_Fine"), "dd/MM/yyyy")

                    If recSet("Web_Pren") = 0 Then
                        xFlagCanc = 0
                    ElseIf varCanc_Web > 0 Then
                        If DateDiff("n", recSet("Last_Date"), Now()) > varCanc_Web Then xFlagCanc = 0
                    End If

                    ' For a grouped type-4 line, the one Sconto is applied to the summed cost.
                    ' Sconto is part of the GROUP BY, so rows with different discounts stay
                    ' separate lines.
                    objTmp = recSet("Importo") - ((recSet("Importo") / 100) * recSet("Sconto"))

                    passo = Conversione_Euro_Dett(objTmp)

                    xRis = xRis & "<OGGETTO>"
                    xRis = xRis & "<TIPO>" & BW_CStr(recSet("Tipo")) & "</TIPO>"
                    xRis = xRis & "<ID>" & BW_CStr(recSet("ID")) & "</ID>"
                    xRis = xRis + "<CODICE>" + recSet("Codice") + "</CODICE>"
                    xRis = xRis & "<DESC><![CDATA[" & StringaZeroSeNullo(xMsg) & "]]></DESC>"
                    xRis = xRis & "<IMPORTO>" & Format(passo, "#,##0.00") & "</IMPORTO>"
                    xRis = xRis & "<FLAGCANC>" & BW_CStr(xFlagCanc) & "</FLAGCANC>"

                    xRis = xRis & "</OGGETTO>"

                End While
            End If
            recSet.Close()



            ' Types 5, 6 and 7 are bookings of structures, courses and services. All three match
            ' Codice_Struttura against their own registry's code column. Only paid rows
            ' (Costo_Aggiunta>0) with at least one of the Singola flags set are included, and
            ' DaOre carries the booked start time.
            cTmp = "SELECT 5 AS Tipo, Gestione_Aggiunte.ID, Gestione_Aggiunte.Codice_Struttura AS Codice, Anagrafica_Strutture.Descrizione, Gestione_Aggiunte.Data_Acquisto, Gestione_Aggiunte.Costo_Aggiunta AS Importo, Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Fine, Gestione_Aggiunte.Last_Date, Gestione_Aggiunte.Pren_DaOre AS DaOre, Gestione_Aggiunte.Web_Pren " &
            " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Strutture ON Gestione_Aggiunte.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " &
            " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Costo_Aggiunta>0 AND Gestione_Aggiunte.Web_Pren<>0 AND Gestione_Aggiunte.Fatto=0 AND (Gestione_Aggiunte.Singola+Gestione_Aggiunte.Singola_Corsi+Gestione_Aggiunte.Singola_Servizi>0) " &
            " UNION ALL" &
            " SELECT 6 AS Tipo, Gestione_Aggiunte.ID, Gestione_Aggiunte.Codice_Struttura AS Codice, Anagrafica_Corsi.Descrizione, Gestione_Aggiunte.Data_Acquisto, Gestione_Aggiunte.Costo_Aggiunta AS Importo, Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Fine, Gestione_Aggiunte.Last_Date, Gestione_Aggiunte.Pren_DaOre AS DaOre, Gestione_Aggiunte.Web_Pren " &
            " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Corsi ON Gestione_Aggiunte.Codice_Struttura=Anagrafica_Corsi.Codice_Corso " &
            " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Costo_Aggiunta>0 AND Gestione_Aggiunte.Web_Pren<>0 AND Gestione_Aggiunte.Fatto=0 AND (Gestione_Aggiunte.Singola+Gestione_Aggiunte.Singola_Corsi+Gestione_Aggiunte.Singola_Servizi>0) " &
            " UNION ALL" &
            " SELECT 7 AS Tipo, Gestione_Aggiunte.ID, Gestione_Aggiunte.Codice_Struttura AS Codice, Anagrafica_Servizi.Descrizione, Gestione_Aggiunte.Data_Acquisto, Gestione_Aggiunte.Costo_Aggiunta AS Importo, Gestione_Aggiunte.Sconto, Gestione_Aggiunte.Data_Inizio, Gestione_Aggiunte.Data_Fine, Gestione_Aggiunte.Last_Date, Gestione_Aggiunte.Pren_DaOre AS DaOre, Gestione_Aggiunte.Web_Pren " &
            " FROM Gestione_Aggiunte INNER JOIN Anagrafica_Servizi ON Gestione_Aggiunte.Codice_Struttura=Anagrafica_Servizi.Codice_Servizio " &
            " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.Costo_Aggiunta>0 AND Gestione_Aggiunte.Web_Pren<>0 AND Gestione_Aggiunte.Fatto=0 AND (Gestione_Aggiunte.Singola+Gestione_Aggiunte.Singola_Corsi+Gestione_Aggiunte.Singola_Servizi>0) " &
            " ORDER BY Descrizione"

            recSet = GetReaderFromSQL(cTmp, , 30)
            If recSet.HasRows() Then
                While recSet.Read()

                    ' Bookings are always sent as not cancellable. Neither Web_Pren nor the
                    ' Canc_Web window is checked for them.
                    xFlagCanc = 0
                    ' The booking text uses Data_Inizio for the day and DaOre, formatted HH:mm,
                    ' for the time.
                    xMsg = "Prenotazione: " & recSet("Descrizione") & " del " & Format(recSet("Data_Inizio"), "dd/MM/yyyy") & " alle " & Format(recSet("DaOre"), "HH:mm")

                    objTmp = recSet("Importo") - ((recSet("Importo") / 100) * recSet("Sconto"))

                    passo = Conversione_Euro_Dett(objTmp)

                    xRis = xRis & "<OGGETTO>"
                    xRis = xRis & "<TIPO>" & BW_CStr(recSet("Tipo")) & "</TIPO>"
                    xRis = xRis & "<ID>" & BW_CStr(recSet("ID")) & "</ID>"
                    xRis = xRis + "<CODICE>" + recSet("Codice") + "</CODICE>"
                    xRis = xRis & "<DESC><![CDATA[" & StringaZeroSeNullo(xMsg) & "]]></DESC>"
                    xRis = xRis & "<IMPORTO>" & Format(passo, "#,##0.00") & "</IMPORTO>"
                    xRis = xRis & "<FLAGCANC>" & BW_CStr(xFlagCanc) & "</FLAGCANC>"

                    xRis = xRis & "</OGGETTO>"

                End While
            End If
            recSet.Close()


            ' Type 8 is certificate renewals tied to a fixed deadline (ID_Scadenza>0) with a
            ' positive cost. Renewal and expiry dates act as the validity period, and the end date
            ' is always added to the text.
            cTmp = "SELECT 8 AS Tipo, AnagraficaC_Clienti.ID, AnagraficaC_Clienti.ID_Scadenza AS Codice, ScadenzeFisse_Dettaglio.Scadenza AS Descrizione, AnagraficaC_Clienti.Data_Reg, AnagraficaC_Clienti.Costo_Certificato AS Importo, AnagraficaC_Clienti.Sconto, AnagraficaC_Clienti.Data_Rinnovo AS Data_Inizio, AnagraficaC_Clienti.Data_Scadenza AS Data_Fine, AnagraficaC_Clienti.Last_Date, Null AS DaOre, AnagraficaC_Clienti.Web_Pren " &
            " FROM AnagraficaC_Clienti INNER JOIN ScadenzeFisse_Dettaglio ON AnagraficaC_Clienti.ID_Scadenza=ScadenzeFisse_Dettaglio.ID_Scadenza " &
            " WHERE AnagraficaC_Clienti.Codice_Cliente=" & CChrQ(Cliente) & " AND AnagraficaC_Clienti.ID_Scadenza>0 AND AnagraficaC_Clienti.Web_Pren<>0 AND AnagraficaC_Clienti.Fatto=0 AND AnagraficaC_Clienti.Costo_Certificato>0 " &
            " ORDER BY Descrizione"
            recSet = GetReaderFromSQL(cTmp, , 30)
            If recSet.HasRows() Then
                While recSet.Read()

                    xFlagCanc = 1
                    xMsg = recSet("Descrizione") & " acquistata il " & Format(recSet("Data_Reg"), "dd/MM/yyyy") & " e valevole dal " & Format(recSet("Data_Inizio"), "dd/MM/yyyy") & " al " & Format(recSet("Data_Fine"), "dd/MM/yyyy")

                    If recSet("Web_Pren") = 0 Then
                        xFlagCanc = 0
                    ElseIf varCanc_Web > 0 Then
                        If DateDiff("n", recSet("Last_Date"), Now()) > varCanc_Web Then xFlagCanc = 0
                    End If

                    objTmp = recSet("Importo") - ((recSet("Importo") / 100) * recSet("Sconto"))

                    passo = Conversione_Euro_Dett(objTmp)

                    xRis = xRis & "<OGGETTO>"
                    xRis = xRis & "<TIPO>" & BW_CStr(recSet("Tipo")) & "</TIPO>"
                    xRis = xRis & "<ID>" & BW_CStr(recSet("ID")) & "</ID>"
                    ' Here, and for type 9, Codice comes from a numeric ID column and is passed
                    ' through BW_CStr before concatenation.
                    xRis = xRis & "<CODICE>" & BW_CStr(recSet("Codice")) & "</CODICE>"
                    xRis = xRis & "<DESC><![CDATA[" & StringaZeroSeNullo(xMsg) & "]]></DESC>"
                    xRis = xRis & "<IMPORTO>" & Format(passo, "#,##0.00") & "</IMPORTO>"
                    xRis = xRis & "<FLAGCANC>" & BW_CStr(xFlagCanc) & "</FLAGCANC>"

                    xRis = xRis & "</OGGETTO>"

                End While
            End If
            recSet.Close()


            ' Type 9 is money-card top-ups. The customer filter is applied to the parent card,
            ' Codice is the card type ID, and the description comes from the card type table.
            cTmp = "SELECT 9 AS Tipo, Gestione_MoneyCard_Ricarica.ID, Gestione_MoneyCard.ID_TipoMC AS Codice, Tabella_MoneyCard.Descrizi AS Descrizione, Gestione_MoneyCard_Ricarica.Data_Ricarica AS Data_Reg, Gestione_MoneyCard_Ricarica.Importo, Gestione_MoneyCard_Ricarica.Sconto, Null AS Data_Inizio, Null AS Data_Fine, Gestione_MoneyCard_Ricarica.Last_Date, Null AS DaOre, Gestione_MoneyCard_Ricarica.Web_Pren " &
            " FROM Gestione_MoneyCard_Ricarica INNER JOIN Gestione_MoneyCard ON Gestione_MoneyCard_Ricarica.Cd_MoneyCard=Gestione_MoneyCard.Cd_MoneyCard INNER JOIN Tabella_MoneyCard ON Gestione_MoneyCard.ID_TipoMC=Tabella_MoneyCard.ID_TipoMC " &
            " WHERE Gestione_MoneyCard.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_MoneyCard.ID_TipoMC>0 AND Gestione_MoneyCard_Ricarica.Fatto=0 AND Gestione_MoneyCard_Ricarica.Importo>0 AND Gestione_MoneyCard_Ricarica.Web_Pren<>0 " &
            " ORDER BY Descrizione"
            recSet = GetReaderFromSQL(cTmp, , 30)
            If recSet.HasRows() Then
                While recSet.Read()

                    xFlagCanc = 1
                    xMsg = recSet("Descrizione") & " acquistata il " & Format(recSet("Data_Reg"), "dd/MM/yyyy")

                    If recSet("Web_Pren") = 0 Then
                        xFlagCanc = 0
                    ElseIf varCanc_Web > 0 Then
                        If DateDiff("n", recSet("Last_Date"), Now()) > varCanc_Web Then xFlagCanc = 0
                    End If

                    objTmp = recSet("Importo") - ((recSet("Importo") / 100) * recSet("Sconto"))

                    passo = Conversione_Euro_Dett(objTmp)

                    xRis = xRis & "<OGGETTO>"
                    xRis = xRis & "<TIPO>" & BW_CStr(recSet("Tipo")) & "</TIPO>"
                    xRis = xRis & "<ID>" & BW_CStr(recSet("ID")) & "</ID>"
                    xRis = xRis & "<CODICE>" & BW_CStr(recSet("Codice")) & "</CODICE>"
                    xRis = xRis & "<DESC><![CDATA[" & StringaZeroSeNullo(xMsg) & "]]></DESC>"
                    xRis = xRis & "<IMPORTO>" & Format(passo, "#,##0.00") & "</IMPORTO>"
                    xRis = xRis & "<FLAGCANC>" & BW_CStr(xFlagCanc) & "</FLAGCANC>"

                    xRis = xRis & "</OGGETTO>"

                End While
            End If
            recSet.Close()

            ' xActive starts at 1 and is switched to 0 by either of the two checks that follow.
            ' The reply carries it as EASYP.
            Dim xActive As Object = 1
            Dim query As String
            Dim paypalkey As Object
            Dim apikey As Object
            Dim merchantkey As Object
            Dim secretkey As Object

            ' Reads the payment gateway settings from Impostazioni_Funzionamento.
            query = "SELECT Cd_Pagamento_PayPal, APIKey_ServicePay, Merchant_ServicePay, SecretKey_ServicePay " &
                " FROM Impostazioni_Funzionamento"
            recSet = GetReaderFromSQL(query, , 30)
            If recSet.HasRows Then
                While recSet.Read()

                    paypalkey = recSet("Cd_Pagamento_PayPal")
                    apikey = recSet("APIKey_ServicePay")
                    merchantkey = recSet("Merchant_ServicePay")
                    secretkey = recSet("SecretKey_ServicePay")

                    ' Only the first settings row is read; any further rows are ignored.
                    Exit While
                End While
            End If
            recSet.Close()

            ' If no active payment method has Tipo_Integrazione 2, EASYP is 0.
            query = "SELECT Cd_Pagamento " &
                " FROM Tabella_Pagamento " &
                " WHERE Attivo<>0 AND Tipo_Integrazione=2"
            recSet = GetReaderFromSQL(query, , 30)
            If Not recSet.HasRows Then
                xActive = 0
            End If
            recSet.Close()

            ' A missing API key or secret key also gives EASYP 0, so EASYP is 1 only when an
            ' active method exists and both keys have a value.
            If Nullo_Vuoto(apikey) Or Nullo_Vuoto(secretkey) Then xActive = 0

            If xActive = 0 Then
                xRis = xRis & "<EASYP>0</EASYP>"
            Else
                xRis = xRis & "<EASYP>1</EASYP>"
            End If

            Dim moneyC As Object = 1

            'check if has moneycard active
            query = "Select TOP 1 Gestione_MoneyCard.Cd_MoneyCard " &
                " FROM Gestione_MoneyCard " &
                " WHERE Gestione_MoneyCard.Codice_Cliente=" & CChrQ(Cliente) &
                " And Gestione_MoneyCard.Data_Inizio<=" & Data_SqlQ(xData1) &
                " And (Gestione_MoneyCard.Data_Fine Is Null Or Gestione_MoneyCard.Data_Fine>=" & Data_SqlQ(xData1) & ")" &
                " And (Gestione_MoneyCard.Importo+Gestione_MoneyCard.Importo_Omaggio-Gestione_MoneyCard.Importo_Usato)>0"
            ' A card counts only when today falls within its validity period (no end date means
            ' open-ended) and its remaining balance, Importo + Importo_Omaggio - Importo_Usato, is
            ' positive. Example: 50 loaded + 10 bonus - 55 used = 5, so MONEYC is 1; with 60 used
            ' it is 0.
            recSet = GetReaderFromSQL(query, , 30)
            If Not recSet.HasRows Then
                moneyC = 0
            End If
            recSet.Close()

            If moneyC = 0 Then
                xRis = xRis & "<MONEYC>0</MONEYC>"
            Else
                xRis = xRis & "<MONEYC>1</MONEYC>"
            End If
        Catch ex As Exception
            ' An exception in any step skips all later steps. OGGETTO elements already appended
            ' stay in the reply, and EASYP or MONEYC may be missing. The error is logged and
            ' reported through ESITO and ERRMSG.
            TuttoOK = False
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' Runs on every path. On success MsgErrore is still Nothing, which concatenates as an
            ' empty string, giving an empty ERRMSG.
            xRis = xRis & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            xRis = xRis & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            xRis = xRis & "</CARRELLO>"
            Carrello_Vendite_Visualizza = xRis
            recSet = Nothing
            ' Closes the shared connection so the next call reopens it with strConnection.
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try

    End Function
End Class
