' Works out a customer's prepaid card credit and terminal point values, choosing the job by the op
' code. Op 0 and op 3 read the newest time-slot rule for a terminal and return its amount or -1.
' Op 1 checks whether the customer's cards can cover a price. When Tabella_MoneyCard has rows, op
' 1 also spreads that price across the cards in wTmp_ModPrezzi. Op 2 then charges the cards and
' writes PN_Movimenti rows; in that mode it reads what op 1 left in wTmp_ModPrezzi, so op 1 must
' run first for the same customer and activity.
Imports System.Data.SqlClient

Partial Public Class Service1
    Implements IService1

#Region "Conti Cliente"

    ''' <summary>
    ''' Untyped parameters and result: op picks the branch, and Importo is the price to cover in ops
    ''' 1 and 2. Op values other than 0 to 3 match no Case and return Nothing. On an exception the
    ''' error text is appended to sError_Glo and Nothing is returned, because no Return has run.
    ''' </summary>
    Private Function Credito_MoneyCard(op, Cliente, Attivita, Importo, Indirizzo, OraEntrata)
        Try
            Dim iType, Credito, Credito_Utilizzabile, Credito_da_Usare, Filtro
            Dim Cursore As SqlDataReader
            Dim Max_Punti, Find_Max_Punti

            'controllo se oggi è festivo
            Dim iDay_Week As Object = Weekday(Today, FirstDayOfWeek.Monday)
            ' Computed once for every op but read only by ops 0 and 3. There any nonzero value
            ' counts as a holiday for rules with DDSettimana 8.
            Dim Giorno_Fest As Object = Giorno_Festivo(0, Today, Nothing, Nothing)

            Select Case op
                Case 0 'verifica se è possibile utilizzare l'importo di credito richiesto con MC non associabili
                    Max_Punti = 0
                    Find_Max_Punti = 0
                    ' TOP 1 ordered by Data_Validita DESC keeps only the rule with the latest
                    ' start date among those valid today whose time slot contains OraEntrata. The
                    ' loop below therefore sees at most one row, and an older rule is never tried
                    ' as a fallback.
                    SQL = "SELECT TOP 1 Dettaglio_Terminali_Punti.DDSettimana, Dettaglio_Terminali_Punti.Importo " &
                          " FROM Dettaglio_Terminali_Punti INNER JOIN Dettaglio_Terminali ON Dettaglio_Terminali_Punti.ID_Terminale=Dettaglio_Terminali.ID " &
                          " WHERE Dettaglio_Terminali_Punti.Tipo=2 AND Dettaglio_Terminali.Indirizzo=" & Num_SqlQ(Indirizzo) &
                          " AND Dettaglio_Terminali_Punti.Fascia_Ini<=" & Ora_SqlG(OraEntrata) & " AND Dettaglio_Terminali_Punti.Fascia_Fin>=" & Ora_SqlG(OraEntrata) &
                          " AND Dettaglio_Terminali_Punti.Data_Validita<=" & Data_SqlQ(Today) &
                          " AND (Dettaglio_Terminali_Punti.Fine_Validita Is Null OR Dettaglio_Terminali_Punti.Fine_Validita>=" & Data_SqlQ(Today) & ") " &
                          " ORDER BY Dettaglio_Terminali_Punti.Data_Validita DESC"
                    Cursore = GetReaderFromSQL(SQL, 30)
                    If Cursore.HasRows = True Then
                        While Cursore.Read
                            iType = Cursore("DDSettimana")
                            ' DDSettimana 0 matches any day. Values 1 to 7 are compared with
                            ' Weekday using Monday as day 1, so 3 matches Wednesday and 7 matches
                            ' Sunday. Value 8 matches only when Giorno_Fest is nonzero; any other
                            ' value leaves the flag at 0.
                            If iType = 0 Then
                                Find_Max_Punti = 1
                                Max_Punti = Cursore("Importo")
                            Else
                                If iType = 1 Or iType = 2 Or iType = 3 Or iType = 4 Or iType = 5 Or iType = 6 Or iType = 7 Then
                                    If Cursore("DDSettimana") = iDay_Week Then
                                        Find_Max_Punti = 1
                                        Max_Punti = Cursore("Importo")
                                    End If
                                Else
                                    If iType = 8 Then      'festivi   
                                        If Giorno_Fest <> 0 Then
                                            Find_Max_Punti = 1
                                            Max_Punti = Cursore("Importo")
                                        End If
                                    End If
                                End If
                            End If
                        End While
                    End If
                    Cursore.Close()

                    ' Assigning to the function name rather than using Return still ends with that
                    ' value, since nothing runs after this Select. Example: a row with DDSettimana
                    ' 0 and Importo 5 yields 5. A row with DDSettimana 2 read on a Thursday yields
                    ' -1.
                    If Find_Max_Punti = 1 Then
                        Credito_MoneyCard = Max_Punti
                    Else
                        Return -1
                    End If
                Case 1 'verifica se è possibile utilizzare l'importo di credito richiesto
                    Dim iSwNoModPrezzi, Credito_Disponibile
                    Dim Cd_MoneyCard, Descrizi
                    ' Whether Tabella_MoneyCard has any row decides the mode for ops 1 and 2
                    ' alike. With no rows, a single card is used directly; otherwise the price is
                    ' spread across several cards through wTmp_ModPrezzi.
                    If DExistsQ("*", "Tabella_MoneyCard", "1=1") = 0 Then
                        iSwNoModPrezzi = 0
                    Else
                        iSwNoModPrezzi = 1
                    End If

                    Credito_Disponibile = 0
                    If iSwNoModPrezzi = 0 Then
                        Credito = 0
                        ' Cards count only if active today and with a positive balance, where
                        ' balance is Importo plus Importo_Omaggio minus Importo_Usato. When
                        ' Impostazioni(100) is not empty, they must also belong to that centre.
                        Filtro = "Codice_Cliente=" & CChrQ(Cliente) & " AND Data_Inizio<=" & Data_SqlQ(Today) &
                              " AND (Data_Fine Is Null Or Data_Fine>=" & Data_SqlQ(Today) & ")" &
                               " AND (Importo+Importo_Omaggio-Importo_Usato>0)"
                        If Nullo_Vuoto(Impostazioni(100)) = False Then      'codice centro
                            Filtro = Filtro & " AND Gestione_MoneyCard.Codice_Centro=" & CChrQ(Impostazioni(100))
                        End If
                        SQL = "SELECT Cd_MoneyCard, (Importo-Importo_Usato+Importo_Omaggio) AS Residuo  " &
                              "FROM Gestione_MoneyCard " &
                              " WHERE " & Filtro
                        Cursore = GetReaderFromSQL(SQL, 30)
                        If Cursore.HasRows = True Then
                            ' When several cards match, only the last row read survives in
                            ' Cd_MoneyCard and Credito. Which card that is depends on the order
                            ' the database returns rows, since the query has no ORDER BY.
                            While Cursore.Read
                                Cd_MoneyCard = Cursore("Cd_MoneyCard")
                                Credito = Cursore("Residuo")
                            End While
                        End If
                        Cursore.Close()

                        ' All-or-nothing check on that one card. Example: balance 50 with Importo
                        ' 30 returns 50; with Importo 60 it returns 0.
                        If Credito >= Importo Then
                            Credito_Disponibile = Credito
                        End If
                    Else        'ModPrezzi: tabella temporanea con le prestazioni e il credito scalato per ogni money card
                        Filtro = "Gestione_MoneyCard.Codice_Cliente=" & CChrQ(Cliente) & " AND Data_Inizio<=" & Data_SqlQ(Today) &
                              " AND (Gestione_MoneyCard.Data_Fine Is Null Or Gestione_MoneyCard.Data_Fine>=" & Data_SqlQ(Today) & ")" &
                               " AND (Gestione_MoneyCard.Importo+Gestione_MoneyCard.Importo_Omaggio-Gestione_MoneyCard.Importo_Usato>0) "
                        If Nullo_Vuoto(Impostazioni(100)) = False Then      'codice centro
                            Filtro = Filtro & " AND Gestione_MoneyCard.Codice_Centro=" & CChrQ(Impostazioni(100))
                        End If

                        'cancellazione tabella temporanea tmp modifica prezzi
                        SQL = "DELETE FROM wTmp_ModPrezzi"
                        ' Clearing the table wipes every earlier reservation, so a new op 1 call
                        ' starts from scratch. Any op 2 call must come before the next op 1, or
                        ' its reservations are lost.
                        RunCommandFromSQL(SQL, 30)

                        '******* PRESTAZIONI ******************
                        Credito = 0
                        Credito_Utilizzabile = 0            'totale accumulato di tutte le mc di tutti i tipi
                        Credito_da_Usare = Importo          'prezzo della prestazione
                        ' With an empty Attivita, cards linked to activities are skipped entirely
                        ' and only unlinked cards are tried below.
                        If Nullo_Vuoto(Attivita) = False Then
                            ' Inner joins keep only cards whose type has an association row for
                            ' this activity. Those cards are used first, before any unlinked card.
                            SQL = "SELECT Gestione_MoneyCard.Cd_MoneyCard, (Gestione_MoneyCard.Importo-Gestione_MoneyCard.Importo_Usato+Gestione_MoneyCard.Importo_Omaggio) AS Residuo, Tabella_MoneyCard.Descrizi " &
                                  " FROM Gestione_MoneyCard INNER JOIN Gestione_MoneyCard_Associa ON Gestione_MoneyCard.ID_TipoMC=Gestione_MoneyCard_Associa.ID_TipoMC" &
                                  " INNER JOIN Tabella_MoneyCard ON Gestione_MoneyCard.ID_TipoMC=Tabella_MoneyCard.ID_TipoMC " &
                                  " WHERE " & Filtro & " AND Gestione_MoneyCard_Associa.Codice=" & CChrQ(Attivita)
                            If Nullo_Vuoto(Impostazioni(100)) = False Then
                                SQL = SQL & " AND Gestione_MoneyCard.Codice_Centro=" & CChrQ(Impostazioni(100))
                            End If
                            Cursore = GetReaderFromSQL(SQL, 30)
                            If Cursore.HasRows = True Then
                                While Cursore.Read
                                    Cd_MoneyCard = Cursore("Cd_MoneyCard")
                                    Descrizi = Cursore("Descrizi")
                                    'Credito tiene in conto ModPrezzi e viene sottratto del totale già utilizzato/sottratto al prezzo
                                    Credito = Cursore("Residuo") - ZeroSeNullo(DSumQ("Prezzo_Orig", "wTmp_ModPrezzi", "ID=" & Num_SqlQ(Cd_MoneyCard)))

                                    'Credito Utilizzabile: accumulo di ogni mc di ogni tipo
                                    Credito_Utilizzabile = Credito_Utilizzabile + Credito

                                    ' Greedy allocation in row order: each card gives the smaller
                                    ' of its free credit and what is still owed, and one temp row
                                    ' records that share. Example: a price of 100 with cards of 60
                                    ' and 70 inserts 60, then 40, leaving 0 owed.
                                    If Credito > 0 And Credito_da_Usare > 0 Then
                                        If Credito >= Credito_da_Usare Then  'Se il Saldo (del mc) è >= al Prezzo della Prestazione allora...
                                            'Inserisco nella tabella temporanea l'importo da scalare
                                            SQL = "INSERT INTO wTmp_ModPrezzi (ID, Prezzo_Orig, Codice, Descrizione) " &
                                                  " VALUES (" & Num_SqlQ(Cd_MoneyCard) & ", " & Num_SqlQ(Credito_da_Usare) & ", " & CChrQ(Attivita) & ", " & CChrQ(Descrizi) & ")"
                                            RunCommandFromSQL(SQL, 30)

                                            ' Once the price is covered, later cards add to
                                            ' Credito_Utilizzabile but get no temp rows, because
                                            ' the check above needs Credito_da_Usare > 0.
                                            Credito_da_Usare = 0                'Credito prezzo della prestazione da utilizzare viene azzerato
                                        Else                                    'Se il Prezzo è > del credito della mc allora...
                                            'Inserisco nella tabella temporanea l'importo da scalare
                                            SQL = "INSERT INTO wTmp_ModPrezzi (ID, Prezzo_Orig, Codice, Descrizione) " &
                                                  " VALUES (" & Num_SqlQ(Cd_MoneyCard) & ", " & Num_SqlQ(Credito) & ", " & CChrQ(Attivita) & ", " & CChrQ(Descrizi) & ")"
                                            RunCommandFromSQL(SQL, 30)

                                            Credito_da_Usare = Credito_da_Usare - Credito       'Quanto mi resta ancora da utilizzare del prezzo (Sottraggo il credito utilizzabile dalla mc dal prezzo della prestazione)
                                        End If
                                    End If
                                End While
                            End If
                            Cursore.Close()

                        End If

                        '******** ALTRO MONEY CARD (non associate)
                        'continua a scalare il prezzo della prestazione (il costo rimasto da utilizzare gestito sopra)
                        'prende o il credito nella mc o il prezzo della prestazione rimasto dopo aver speso tutti gli importi delle tante mc
                        If Credito_da_Usare > 0 Then
                            Credito = 0
                            ' The LEFT JOIN with ID_TipoMC Is Null keeps only cards whose type has
                            ' no association row for any activity. Since Tabella_MoneyCard is also
                            ' left-joined, Descrizi may come back null.
                            SQL = "SELECT Gestione_MoneyCard.Cd_MoneyCard, (Gestione_MoneyCard.Importo-Gestione_MoneyCard.Importo_Usato+Gestione_MoneyCard.Importo_Omaggio) AS Residuo, Tabella_MoneyCard.Descrizi " &
                              " FROM Gestione_MoneyCard LEFT JOIN Gestione_MoneyCard_Associa ON Gestione_MoneyCard.ID_TipoMC=Gestione_MoneyCard_Associa.ID_TipoMC" &
                              " LEFT JOIN Tabella_MoneyCard ON Gestione_MoneyCard.ID_TipoMC=Tabella_MoneyCard.ID_TipoMC " &
                              " WHERE " & Filtro & " AND Gestione_MoneyCard_Associa.ID_TipoMC Is Null "
                            If Nullo_Vuoto(Impostazioni(100)) = False Then
                                SQL = SQL & " AND Gestione_MoneyCard.Codice_Centro=" & CChrQ(Impostazioni(100))
                            End If
                            Cursore = GetReaderFromSQL(SQL, 30)
                            If Cursore.HasRows = True Then
                                While Cursore.Read
                                    Cd_MoneyCard = Cursore("Cd_MoneyCard")
                                    Descrizi = Cursore("Descrizi")
                                    ' Same reserve-aware balance as above, so amounts already
                                    ' taken from a card in the linked pass are not offered again
                                    ' here.
                                    Credito = Cursore("Residuo") - ZeroSeNullo(DSumQ("Prezzo_Orig", "wTmp_ModPrezzi", "ID=" & Num_SqlQ(Cd_MoneyCard)))

                                    'Accumulo di ogni mc di ogni tipo
                                    Credito_Utilizzabile = Credito_Utilizzabile + Credito

                                    If Credito > 0 And Credito_da_Usare > 0 Then
                                        If Credito >= Credito_da_Usare Then  'Se il Saldo (del mc) è >= al Prezzo della Prestazione allora...
                                            'Inserisco nella tabella temporanea l'importo da scalare
                                            SQL = "INSERT INTO wTmp_ModPrezzi (ID, Prezzo_Orig, Codice, Descrizione) " &
                                                  " VALUES (" & Num_SqlQ(Cd_MoneyCard) & ", " & Num_SqlQ(Credito_da_Usare) & ", " & CChrQ(Attivita) & ", " & CChrQ(Descrizi) & ")"
                                            RunCommandFromSQL(SQL, 30)
                                            Credito_da_Usare = 0                'Credito prezzo della prestazione da utilizzare viene azzerato
                                        Else                                    'Se il Prezzo è > del credito della mc allora...
                                            'Inserisco nella tabella temporanea l'importo da scalare
                                            SQL = "INSERT INTO wTmp_ModPrezzi (ID, Prezzo_Orig, Codice, Descrizione) " &
                                                  " VALUES (" & Num_SqlQ(Cd_MoneyCard) & ", " & Num_SqlQ(Credito) & ", " & CChrQ(Attivita) & ", " & CChrQ(Descrizi) & ")"
                                            RunCommandFromSQL(SQL, 30)
                                            Credito_da_Usare = Credito_da_Usare - Credito       'Quanto mi resta ancora da utilizzare del prezzo (Sottraggo il credito utilizzabile dalla mc dal prezzo della prestazione)
                                        End If
                                    End If
                                End While
                            End If
                            Cursore.Close()
                        End If

                        ' The price is fully covered only when the amount owed reaches zero. Then
                        ' the result is the total free credit across all cards read, not just the
                        ' part used: in the 60 and 70 example it returns 130. Otherwise the result
                        ' stays 0, and the partial reservations remain in wTmp_ModPrezzi.
                        If Credito_da_Usare <= 0 Then           'se il credito da usare è 0 è che ho speso tutte le disponibilità e posso usare la residua
                            Credito_Disponibile = Credito_Utilizzabile

                        End If
                    End If
                    Return Credito_Disponibile
                Case 2 'scala importo fattura da movimenti di credito tipo 13 (BIS)
                    Dim iSwNoModPrezzi, Esito
                    Dim Cd_MoneyCard
                    If DExistsQ("*", "Tabella_MoneyCard", "1=1") = 0 Then
                        iSwNoModPrezzi = 0
                    Else
                        iSwNoModPrezzi = 1
                    End If

                    ' Esito is never changed after this point, so a call that ends normally
                    ' returns 1. Op 2 has no check that the cards actually covered the amount.
                    Esito = 1
                    If iSwNoModPrezzi = 0 Then
                        Filtro = "Codice_Cliente=" & CChrQ(Cliente) & " AND Data_Inizio<=" & Data_SqlQ(Today) &
                              " AND (Data_Fine Is Null Or Data_Fine>=" & Data_SqlQ(Today) & ")" &
                               " AND (Importo+Importo_Omaggio-Importo_Usato>0)"
                        If Nullo_Vuoto(Impostazioni(100)) = False Then      'codice centro
                            Filtro = Filtro & " AND Gestione_MoneyCard.Codice_Centro=" & CChrQ(Impostazioni(100))
                        End If
                        SQL = "SELECT Cd_MoneyCard  " &
                              "FROM Gestione_MoneyCard " &
                              " WHERE " & Filtro
                        ' Same filter as op 1 in this mode; the last card read is the one charged,
                        ' and it receives the whole Importo.
                        Cursore = GetReaderFromSQL(SQL, 30)
                        If Cursore.HasRows = True Then
                            While Cursore.Read
                                Cd_MoneyCard = Cursore("Cd_MoneyCard")

                            End While
                        End If
                        Cursore.Close()

                        SQL = "UPDATE Gestione_MoneyCard " &
                              " SET Ultimo_Utilizzo=" & Data_SqlQ(Today) & ", Importo_Usato = Importo_Usato + " & Num_SqlQ(Importo) &
                              " WHERE Cd_MoneyCard=" & Num_SqlQ(Cd_MoneyCard)
                        RunCommandFromSQL(SQL, 30)
                    Else
                        ' Sums every reservation in wTmp_ModPrezzi per card and adds each total to
                        ' that card's Importo_Usato, whatever activity the row was reserved for.
                        ' The Nullo_Vuoto check skips groups whose sum came back empty.
                        SQL = "SELECT ID, SUM(Prezzo_Orig) AS Totale, Descrizione " &
                              " FROM wTmp_ModPrezzi " &
                              " GROUP BY ID, Descrizione"
                        Cursore = GetReaderFromSQL(SQL, 30)
                        If Cursore.HasRows = True Then

                            While Cursore.Read
                                If Nullo_Vuoto(Cursore("Totale")) = False Then
                                    SQL = "UPDATE Gestione_MoneyCard " & _
                                        " SET Ultimo_Utilizzo=" & Data_SqlQ(Today) & ", Importo_Usato = Importo_Usato + " & Num_SqlQ(Cursore("Totale")) & _
                                        " WHERE Cd_MoneyCard=" & Num_SqlQ(Cursore("ID"))
                                    RunCommandFromSQL(SQL, 30)
                                End If
                            End While
                        End If
                        Cursore.Close()
                    End If


                    If iSwNoModPrezzi = 0 Then
                        ' Writes one movement of Tipologia 13 for the full Importo, linked to the
                        ' single card charged above through CodiceN. The Automatico and Pagato
                        ' columns are set to -1, the VB value of True.
                        SQL = "INSERT INTO PN_Movimenti (Tipologia, Codice_Cliente, Codice_Struttura, CodiceN, Codice2N, Data_Mov, Ora_Mov, Qta, Prezzo_Unitario, Importo, DareAvere, Automatico, Data_Pagamento, Ora_Pagamento, Pagato) " & _
                            " VALUES (13, " & CChrQ(Cliente) & ", " & CChrQ(Attivita) & ", " & Num_SqlQ(Cd_MoneyCard) & ", 0, " & Data_SqlQ(Today) & ", " & Ora_SqlG(Now) & ", 1, " & Num_SqlQ(Importo) & ", " & Num_SqlQ(Importo) & ",1 ,-1 ," & Data_SqlQ(Today) & ", " & Ora_SqlG(Now) & ", -1)"
                        RunCommandFromSQL(SQL, 30)
                    Else
                        ' Unlike the charge above, the movements are limited to reservations for
                        ' this activity. One PN_Movimenti row is written per card, carrying its
                        ' summed amount and its card type in ID_TipoMC.
                        SQL = "SELECT wTmp_ModPrezzi.ID, SUM(wTmp_ModPrezzi.Prezzo_Orig) AS Totale, Gestione_MoneyCard.ID_TipoMC " & _
                            " FROM wTmp_ModPrezzi INNER JOIN Gestione_MoneyCard ON wTmp_ModPrezzi.ID=Gestione_MoneyCard.Cd_MoneyCard " & _
                            " WHERE wTmp_ModPrezzi.Codice=" & CChrQ(Attivita) & " GROUP BY wTmp_ModPrezzi.ID, Gestione_MoneyCard.ID_TipoMC"
                        Cursore = GetReaderFromSQL(SQL, 30)
                        If Cursore.HasRows = True Then

                            While Cursore.Read
                                If Nullo_Vuoto(Cursore("Totale")) = False Then
                                    SQL = "INSERT INTO PN_Movimenti (Tipologia, Codice_Cliente, Codice_Struttura, CodiceN, Codice2N, Data_Mov, Ora_Mov, Qta, Prezzo_Unitario, Importo, DareAvere, Automatico, Data_Pagamento, Ora_Pagamento, ID_TipoMC, Pagato) " & _
                                    " VALUES (13, " & CChrQ(Cliente) & ", " & CChrQ(Attivita) & ", " & Num_SqlQ(Cursore("ID")) & ", 0, " & Data_SqlQ(Today) & ", " & Ora_SqlG(Now) & ", 1, " & Num_SqlQ(Cursore("Totale")) & ", " & Num_SqlQ(Cursore("Totale")) & ",1 ,-1 ," & Data_SqlQ(Today) & ", " & Ora_SqlG(Now) & ", " & Num_SqlQ(Cursore("ID_TipoMC")) & ", -1)"
                                    RunCommandFromSQL(SQL, 30)
                                End If
                            End While
                        End If
                        Cursore.Close()
                    End If
                    Return Esito
                Case 3 'Punti prodotto
                    ' Same value as the one computed at the top; recomputing it here does not
                    ' change the result.
                    iDay_Week = Weekday(Today, FirstDayOfWeek.Monday)
                    Max_Punti = 0
                    Find_Max_Punti = 0

                    Dim IdTerminaleEntrata As Object
                    Dim IdTerminaleUscita As Object

                    'DEFINIZIONE TERMINALE USCITA
                    IdTerminaleUscita = Nothing
                    ' The entry terminal is found by its address. From it, the exit terminal
                    ' linked through Dettaglio_Terminali_Uscita is looked up, and that exit
                    ' terminal's points rule is the one applied.
                    IdTerminaleEntrata = DLookupQ("ID", "Dettaglio_Terminali", "Indirizzo=" & Num_SqlQ(Indirizzo), Nothing)

                    SQL = "SELECT TOP 1 Dettaglio_Terminali_Uscita.ID_Terminale " &
            " FROM Dettaglio_Terminali_Uscita INNER JOIN Dettaglio_Terminali ON Dettaglio_Terminali_Uscita.ID_Terminale=Dettaglio_Terminali.ID " &
            " WHERE Dettaglio_Terminali_Uscita.ID_Terminale_Entrata=" & Num_SqlQ(IdTerminaleEntrata)

                    Cursore = GetReaderFromSQL(SQL, 30)
                    ' TOP 1 without ORDER BY means that, if several exit terminals are linked to
                    ' one entry terminal, which one is used depends on database order.
                    If Cursore.HasRows = True Then
                        While Cursore.Read
                            IdTerminaleUscita = Cursore("ID_Terminale")
                        End While
                    End If
                    Cursore.Close()

                    If Nullo_Vuoto(IdTerminaleUscita) = False Then
                        'terminale marcato in uscita: controllo se c'è un punteggio da applicare
                        SQL = "SELECT TOP 1 Dettaglio_Terminali_Punti.DDSettimana, Dettaglio_Terminali_Punti.Importo " &
                                " FROM Dettaglio_Terminali_Punti INNER JOIN Dettaglio_Terminali ON Dettaglio_Terminali_Punti.ID_Terminale=Dettaglio_Terminali.ID " &
                                " WHERE Dettaglio_Terminali_Punti.Tipo=3 AND Dettaglio_Terminali.ID=" & Num_SqlQ(IdTerminaleUscita) &
                                " AND Dettaglio_Terminali_Punti.Fascia_Ini<=" & Ora_SqlG(OraEntrata) & " AND Dettaglio_Terminali_Punti.Fascia_Fin>=" & Ora_SqlG(OraEntrata) &
                                " AND Dettaglio_Terminali_Punti.Data_Validita<=" & Data_SqlQ(Today) &
                                " AND (Dettaglio_Terminali_Punti.Fine_Validita Is Null OR Dettaglio_Terminali_Punti.Fine_Validita>=" & Data_SqlQ(Today) & ") " &
                                " ORDER BY Dettaglio_Terminali_Punti.Data_Validita DESC"
                        Cursore = GetReaderFromSQL(SQL, 30)
                        If Cursore.HasRows = True Then
                            While Cursore.Read
                                iType = Cursore("DDSettimana")
                                ' Day matching is identical to op 0: 0 matches any day, 1 to 7
                                ' match the Monday-based weekday, and 8 matches holidays.
                                If iType = 0 Then
                                    Find_Max_Punti = 1
                                    Max_Punti = Cursore("Importo")
                                Else
                                    If iType = 1 Or iType = 2 Or iType = 3 Or iType = 4 Or iType = 5 Or iType = 6 Or iType = 7 Then
                                        If Cursore("DDSettimana") = iDay_Week Then
                                            Find_Max_Punti = 1
                                            Max_Punti = Cursore("Importo")
                                        End If
                                    Else
                                        If iType = 8 Then      'festivi   
                                            If Giorno_Fest <> 0 Then
                                                Find_Max_Punti = 1
                                                Max_Punti = Cursore("Importo")
                                            End If
                                        End If
                                    End If
                                End If
                            End While
                        End If
                        Cursore.Close()

                        ' Returns the matched rule's Importo, or -1 when the newest valid rule
                        ' does not fit today or no rule was found.
                        If Find_Max_Punti = 1 Then
                            Return Max_Punti
                        Else
                            Return -1
                        End If
                    Else
                        'terminale non marcato in uscita
                        Return -1
                    End If
            End Select

        Catch ex As Exception
            ' The exception is swallowed here; callers can only see the failure through sError_Glo
            ' and the Nothing result. Database writes already made by ops 1 or 2 before the error
            ' are not undone.
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try
    End Function

#End Region

End Class
