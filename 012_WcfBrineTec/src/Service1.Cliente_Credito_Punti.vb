' Checks, reserves and spends a client's point credit, held in subscriptions (Gestione_Iscrizioni)
' and add-on packages (Gestione_Aggiunte), with op choosing the step. Op 1 totals the usable
' credit. Op 2 splits the requested points across packages first and then one subscription,
' inserting one work-table row per share. Op 3 reads wTmp_Punti and adds each row's points to the
' used total of its source, expires sources left without credit and bookings, and logs each share.
' Usable credit means not expired (Scaduta=0), started on or before today and Punti minus
' Punti_Uti above zero, optionally narrowed by Attivita to one structure; every query is built as
' text in the SQL variable declared outside this method.
Imports System.Data.SqlClient
Imports Wcf_BrineTec.Pubb_Ges

Partial Public Class Service1
    Implements IService1

    ''' <summary>
    ''' Returns, for op 1, the total credit or -1; for op 2, 1 when the points were fully placed or
    ''' 0 when they were not; for op 3, 1. An empty client, an op other than 1, 2 or 3, or an
    ''' exception leave the Long at its default of 0. Codice_Servizio is only passed on to Log_Punti
    ''' in op 3.
    ''' </summary>
    Private Function Cliente_Credito_Punti(ByVal op As Object, Cliente As Object, Attivita As Object, Punti As Object, Optional Codice_Servizio As Object = Nothing) As Long
        Dim Reader As SqlDataReader = Nothing
        Try
            ' An empty client stops every op before any query, so a 0 here looks the same to the
            ' caller as an op 2 shortfall.
            If Nullo_Vuoto(Cliente) Then
                Cliente_Credito_Punti = 0
                Exit Function
            End If

            ' These are late-bound Object variables, so the sums and comparisons below convert the
            ' database values at run time.
            Dim Credito, Rimasto, Codice_Iscrizione, ID_Pacchetto, Punti_Uti As Object
            Select Case op
                Case 1
                    Credito = 0

                    ' TOP 1 keeps a single subscription row, so at most one subscription adds to
                    ' the credit; the join to Iscrizioni_Strutture is what lets a structure filter
                    ' be applied.
                    SQL = "SELECT TOP 1 Gestione_Iscrizioni.Codice_Iscrizione, (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti) AS Credito " _
                        & " FROM Gestione_Iscrizioni INNER JOIN Iscrizioni_Strutture ON Gestione_Iscrizioni.Codice_Iscrizione=Iscrizioni_Strutture.Codice_Iscrizione "

                    ' Without Attivita any structure qualifies; with it, only subscriptions linked
                    ' to that Codice_Struttura count.
                    If Nullo_Vuoto(Attivita) Then
                        SQL = SQL _
                            & " WHERE Gestione_Iscrizioni.Codice_Cliente=" & CChrQ(Cliente) _
                            & " AND Gestione_Iscrizioni.Scaduta=0 AND Gestione_Iscrizioni.Data_Inizio<=" & Data_SqlQ(Today) _
                            & " AND (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti)>0"
                    Else
                        SQL = SQL _
                            & " WHERE Gestione_Iscrizioni.Codice_Cliente=" & CChrQ(Cliente) _
                            & " AND Iscrizioni_Strutture.Codice_Struttura=" & CChrQ(Attivita) _
                            & " AND Gestione_Iscrizioni.Scaduta=0 AND Gestione_Iscrizioni.Data_Inizio<=" & Data_SqlQ(Today) _
                            & " AND (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti)>0"
                    End If

                    Reader = GetReaderFromSQL(SQL, 30)
                    If Reader.HasRows Then
                        'può essere solo 1
                        While Reader.Read
                            ' The loop runs at most once because of TOP 1, and it adds the
                            ' subscription's remaining points to the running total.
                            Credito += Reader("Credito")
                        End While
                    End If
                    Reader.Close()

                    ' Unlike the subscription query, there is no TOP here, so every qualifying
                    ' package is added to the total.
                    SQL = "SELECT ID_Pacchetto, (Punti-Punti_Uti) AS Credito " _
                        & " FROM Gestione_Aggiunte "
                    If Nullo_Vuoto(Attivita) Then
                        SQL = SQL _
                            & " WHERE Codice_Cliente=" & CChrQ(Cliente) _
                            & " AND Scaduta=0 AND Data_Inizio<=" & Data_SqlQ(Today) _
                            & " AND (Punti-Punti_Uti)>0"
                    Else
                        SQL = SQL _
                            & " WHERE Codice_Cliente=" & CChrQ(Cliente) _
                            & " AND Codice_Struttura=" & CChrQ(Attivita) _
                            & " AND Scaduta=0 AND Data_Inizio<=" & Data_SqlQ(Today) _
                            & " AND (Punti-Punti_Uti)>0"
                    End If
                    Reader = GetReaderFromSQL(SQL, 30)
                    If Reader.HasRows Then
                        While Reader.Read
                            Credito += Reader("Credito")
                        End While
                    End If
                    Reader.Close()

                    ' Example: a subscription with 5 left plus packages with 3 and 4 left gives
                    ' Credito 12. A request of 10 returns 12, and a request of 15 returns -1. With
                    ' no credit at all, the Credito > 0 test returns -1 even when Punti is 0.
                    If Credito >= Punti And Credito > 0 Then
                        Cliente_Credito_Punti = Credito
                    Else
                        Cliente_Credito_Punti = -1
                    End If

                Case 2
                    ' Empties wTmp_Punti, so the DSumQ lookups below see no shares recorded before
                    ' this run.
                    SQL = "DELETE FROM wTmp_Punti "
                    RunCommandFromSQL(SQL, 30)

                    Credito = 0

                    ' Rimasto holds the points still to be placed and shrinks as each source takes
                    ' its share.
                    Rimasto = Punti
                    ' Packages are drawn before the subscription. Example: Punti 10 with packages
                    ' holding 3 and 4 inserts shares of 3 and 4, leaving 3 for the subscription.
                    SQL = "SELECT ID_Pacchetto, (Punti-Punti_Uti) AS Credito " _
                        & " FROM Gestione_Aggiunte "
                    If Nullo_Vuoto(Attivita) Then
                        SQL = SQL _
                            & " WHERE Codice_Cliente=" & CChrQ(Cliente) _
                            & " AND Scaduta=0 AND Data_Inizio<=" & Data_SqlQ(Today) _
                            & " AND (Punti-Punti_Uti)>0"
                    Else
                        SQL = SQL _
                            & " WHERE Codice_Cliente=" & CChrQ(Cliente) _
                            & " AND Codice_Struttura=" & CChrQ(Attivita) _
                            & " AND Scaduta=0 AND Data_Inizio<=" & Data_SqlQ(Today) _
                            & " AND (Punti-Punti_Uti)>0"
                    End If
                    Reader = GetReaderFromSQL(SQL, 30)
                    If Reader.HasRows Then
                        While Reader.Read
                            ID_Pacchetto = Reader("ID_Pacchetto")

                            ' The package's credit is reduced by any points wTmp_Punti already
                            ' records for it under Tipo 2.
                            Credito = Reader("Credito") - ZeroSeNullo(DSumQ("Punti_Uti", "wTmp_Punti", "Tipo=2 And ID_Aggiunta=" & Num_SqlQ(ID_Pacchetto)))
                            If Credito > 0 Then
                                ' If this source can cover the rest, it takes exactly Rimasto and
                                ' the balance drops to 0; otherwise it takes its whole credit and
                                ' Rimasto falls by that amount.
                                If Credito >= Rimasto Then
                                    'posso finire qua
                                    SQL = "INSERT INTO wTmp_Punti_SQL (Tipo, ID_Aggiunta, Punti_Uti, Codice_Struttura) " _
                                        & " VALUES (2, " & Num_SqlQ(ID_Pacchetto) & ", " & Num_SqlQ(Rimasto) & ", " & CChrQ(Attivita) & ")"
                                    RunCommandFromSQL(SQL, 30)
                                    Rimasto = 0
                                Else
                                    SQL = "INSERT INTO wTmp_Punti_SQL (Tipo, ID_Aggiunta, Punti_Uti, Codice_Struttura) " _
                                        & " VALUES (2, " & Num_SqlQ(ID_Pacchetto) & ", " & Num_SqlQ(Credito) & ", " & CChrQ(Attivita) & ")"
                                    RunCommandFromSQL(SQL, 30)
                                    Rimasto -= Credito
                                End If
                            End If

                        End While
                    End If
                    Reader.Close()

                    ' When the packages covered everything, the function returns 1 without reading
                    ' the subscription.
                    If Rimasto = 0 Then
                        Cliente_Credito_Punti = 1
                        Exit Function
                    End If

                    ' This is the same single-subscription query as op 1, and it is used only for
                    ' the points the packages could not cover.
                    SQL = "SELECT TOP 1 Gestione_Iscrizioni.Codice_Iscrizione, (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti) AS Credito " _
                        & " FROM Gestione_Iscrizioni INNER JOIN Iscrizioni_Strutture ON Gestione_Iscrizioni.Codice_Iscrizione=Iscrizioni_Strutture.Codice_Iscrizione "

                    If Nullo_Vuoto(Attivita) Then
                        SQL = SQL _
                            & " WHERE Gestione_Iscrizioni.Codice_Cliente=" & CChrQ(Cliente) _
                            & " AND Gestione_Iscrizioni.Scaduta=0 AND Gestione_Iscrizioni.Data_Inizio<=" & Data_SqlQ(Today) _
                            & " AND (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti)>0"
                    Else
                        SQL = SQL _
                            & " WHERE Gestione_Iscrizioni.Codice_Cliente=" & CChrQ(Cliente) _
                            & " AND Iscrizioni_Strutture.Codice_Struttura=" & CChrQ(Attivita) _
                            & " AND Gestione_Iscrizioni.Scaduta=0 AND Gestione_Iscrizioni.Data_Inizio<=" & Data_SqlQ(Today) _
                            & " AND (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti)>0"
                    End If

                    Reader = GetReaderFromSQL(SQL, 30)
                    If Reader.HasRows Then
                        'può essere solo 1
                        While Reader.Read
                            Codice_Iscrizione = Reader("Codice_Iscrizione")

                            ' Credit is reduced by points already recorded in wTmp_Punti for this
                            ' Codice_Iscrizione. Example: 5 left against a remainder of 3 inserts
                            ' a Tipo 1 share of 3, and Rimasto becomes 0.
                            Credito = Reader("Credito") - ZeroSeNullo(DSumQ("Punti_Uti", "wTmp_Punti", "Codice_Iscrizione=" & CChrQ(Codice_Iscrizione)))
                            If Credito > 0 Then
                                If Credito >= Rimasto Then
                                    'posso finire qua
                                    SQL = "INSERT INTO wTmp_Punti_SQL (Tipo, Codice_Iscrizione, Punti_Uti, Codice_Struttura) " _
                                        & " VALUES (1, " & CChrQ(Codice_Iscrizione) & ", " & Num_SqlQ(Rimasto) & ", " & CChrQ(Attivita) & ")"
                                    RunCommandFromSQL(SQL, 30)
                                    Rimasto = 0
                                Else
                                    SQL = "INSERT INTO wTmp_Punti_SQL (Tipo, Codice_Iscrizione, Punti_Uti, Codice_Struttura) " _
                                        & " VALUES (1, " & CChrQ(Codice_Iscrizione) & ", " & Num_SqlQ(Credito) & ", " & CChrQ(Attivita) & ")"
                                    RunCommandFromSQL(SQL, 30)
                                    Rimasto -= Credito
                                End If
                            End If

                        End While
                    End If
                    Reader.Close()

                    If Rimasto = 0 Then
                        Cliente_Credito_Punti = 1
                        Exit Function
                    End If

                    If Rimasto = 0 Then
                        Cliente_Credito_Punti = 1
                    Else
                        ' A 0 return tells the caller the credit fell short; the share rows
                        ' already inserted above are left as they are.
                        Cliente_Credito_Punti = 0
                    End If

                Case 3
                    ' With zero points there is nothing to charge, so it returns 1 without reading
                    ' the work table.
                    If Punti = 0 Then
                        Cliente_Credito_Punti = 1
                        Exit Function
                    End If

                    ' Every row of wTmp_Punti is read with no client or structure filter, so the
                    ' rows present at this point decide what gets charged.
                    SQL = "SELECT Tipo, Codice_Iscrizione, ID_Aggiunta, Punti_Uti " _
                        & " FROM wTmp_Punti "
                    Reader = GetReaderFromSQL(SQL, 30)
                    If Reader.HasRows Then
                        Dim Tipo, ID_Aggiunta
                        While Reader.Read
                            Tipo = Reader("Tipo")
                            Codice_Iscrizione = Reader("Codice_Iscrizione")
                            ID_Aggiunta = Reader("ID_Aggiunta")
                            Punti_Uti = Reader("Punti_Uti")

                            ' Tipo 1 rows charge a subscription by Codice_Iscrizione, and Tipo 2
                            ' rows charge a package by ID_Aggiunta; any other Tipo is read but
                            ' skipped.
                            Select Case Tipo
                                Case 1
                                    'diminuisco i crediti punti da Gestione_Iscrizioni
                                    SQL = "UPDATE Gestione_Iscrizioni " _
                                        & " SET Punti_Uti=Punti_Uti+" & Num_SqlQ(Punti_Uti) _
                                        & " WHERE Codice_Iscrizione=" & CChrQ(Codice_Iscrizione)
                                    ' Adds the share to Punti_Uti, so the subscription's remaining
                                    ' credit, Punti minus Punti_Uti, drops by that amount.
                                    RunCommandFromSQL(SQL, 30)

                                    '→RemoveLicense diventa in effetti DisableLicense, visto che non si cancellano gli ospiti che sono iscritti ai corsi
                                    SQL = "UPDATE Gestione_Iscrizioni " _
                                        & " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(Today) _
                                        & " WHERE Codice_Iscrizione=" & CChrQ(Codice_Iscrizione) _
                                        & " AND Punti>0 AND (Punti-Punti_Uti)<=0 " _
                                        & " AND Codice_Iscrizione Not In " _
                                        & " (SELECT Booking_Clienti.Codice_Iscrizione FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione" _
                                        & " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) _
                                        & " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(Today) _
                                        & " UNION ALL SELECT Gestione_Prenotazioni_Corsi.Codice_Iscrizione FROM Gestione_Prenotazioni_Corsi" _
                                        & " WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) _
                                        & " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(Today) _
                                        & " UNION ALL SELECT Gestione_Prenotazioni_Servizi.Codice_Iscrizione FROM Gestione_Prenotazioni_Servizi" _
                                        & " WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) _
                                        & " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(Today) _
                                        & ")"
                                    ' This expires the subscription (Scaduta=-1, Data_Scadenza
                                    ' today) only when it had points, has none left, and is not
                                    ' named in any of this client's bookings dated today or later
                                    ' across the three booking tables; otherwise it stays active.
                                    RunCommandFromSQL(SQL, 30)
                                    SQL = "UPDATE Iscrizioni_Strutture " _
                                        & " SET Iscrizioni_Strutture.Scaduta=-1, Iscrizioni_Strutture.Data_Scadenza=" & Data_SqlQ(Today) _
                                        & " FROM Gestione_Iscrizioni INNER JOIN Iscrizioni_Strutture ON Gestione_Iscrizioni.Codice_Iscrizione=Iscrizioni_Strutture.Codice_Iscrizione " _
                                        & " WHERE Gestione_Iscrizioni.Codice_Iscrizione=" & CChrQ(Codice_Iscrizione) _
                                        & " AND Gestione_Iscrizioni.Punti>0 AND (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti)<=0 " _
                                        & " AND Gestione_Iscrizioni.Codice_Iscrizione Not In " _
                                        & " (SELECT Booking_Clienti.Codice_Iscrizione FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione" _
                                        & " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) _
                                        & " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(Today) _
                                        & " UNION ALL SELECT Gestione_Prenotazioni_Corsi.Codice_Iscrizione FROM Gestione_Prenotazioni_Corsi" _
                                        & " WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) _
                                        & " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(Today) _
                                        & " UNION ALL SELECT Gestione_Prenotazioni_Servizi.Codice_Iscrizione FROM Gestione_Prenotazioni_Servizi" _
                                        & " WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) _
                                        & " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(Today) _
                                        & ")"
                                    ' This applies the same conditions through the join, so the
                                    ' subscription's Iscrizioni_Strutture rows are expired
                                    ' together with it.
                                    RunCommandFromSQL(SQL, 30)

                                    ' Logs the share taken from this subscription, once per
                                    ' work-table row.
                                    Ritorno = Log_Punti(1004, Cliente, Attivita, Punti_Uti, Codice_Iscrizione, 0, Codice_Servizio)

                                Case 2
                                    'diminuisco i crediti punti da Gestione_Aggiunte
                                    SQL = "UPDATE Gestione_Aggiunte " _
                                        & " SET Punti_Uti=Punti_Uti+" & Num_SqlQ(Punti_Uti) _
                                        & " WHERE ID_Pacchetto=" & Num_SqlQ(ID_Aggiunta)
                                    ' Adds the share to the package's Punti_Uti.
                                    RunCommandFromSQL(SQL, 30)

                                    '→anzichè RemoveLicense diventa in effetti DisableLicense, visto che non si cancellano gli ospiti che sono iscritti ai corsi
                                    SQL = "UPDATE Gestione_Aggiunte " _
                                        & " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(Today) _
                                        & " WHERE ID_Pacchetto=" & Num_SqlQ(ID_Aggiunta) _
                                        & " AND Punti>0 AND (Punti-Punti_Uti)<=0 " _
                                        & " AND Gestione_Aggiunte.ID_Pacchetto Not In " _
                                        & " (SELECT Booking_Clienti.ID_Pacchetto FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione" _
                                        & " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) _
                                        & " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(Today) _
                                        & " UNION ALL SELECT Gestione_Prenotazioni_Corsi.ID_Pacchetto FROM Gestione_Prenotazioni_Corsi" _
                                        & " WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) _
                                        & " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(Today) _
                                        & " UNION ALL SELECT Gestione_Prenotazioni_Servizi.ID_Pacchetto FROM Gestione_Prenotazioni_Servizi" _
                                        & " WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) _
                                        & " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(Today) _
                                        & ")"
                                    ' The package is expired under the same rules as a
                                    ' subscription, matched on ID_Pacchetto in the client's
                                    ' bookings dated today or later.
                                    RunCommandFromSQL(SQL, 30)

                                    ' This passes Nothing for the subscription and the package's
                                    ' ID_Aggiunta, which is the reverse of the Tipo 1 call.
                                    Ritorno = Log_Punti(1004, Cliente, Attivita, Punti_Uti, Nothing, ID_Aggiunta, Codice_Servizio)
                            End Select
                        End While
                    End If
                    Reader.Close()

                    ' Returns 1 once every row is applied, and also when the work table was empty.
                    Cliente_Credito_Punti = 1
            End Select
            ' Reader is only set to Nothing here after a normal end. The Exit Function paths
            ' leave after it is closed, and the Catch closes it after an exception.
            Reader = Nothing

        Catch ex As Exception
            ' The error text is added to sError_Glo rather than raised, so the caller only sees a
            ' 0 return.
            sError_Glo += GetErrorLog(ex)
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then Reader.Close()
        End Try
    End Function

End Class
