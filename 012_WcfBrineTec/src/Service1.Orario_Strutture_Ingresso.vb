' Checks each confirmed, non-external row staged in wTmp_Presenze_Strutture against its
' structure's entry rules, then either cancels the row or stamps it with the allowed time range.
' Rows whose Origine is 'Abbonamento' are checked through the subscription tables. All other rows
' are checked through the multi-package, package or add-on tables. The checks run as a cascade on
' one flag: visit cap in the interval, the day-wide Giorno_Festivo result, weekday time windows,
' generic time windows, non-bookable periods and, where the structure asks for it, a matching
' booking. Once the flag is set, the remaining checks are skipped and Conferma is set to 0;
' otherwise DaOre, AOre and Ingresso_Scalato are written.
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.Web.Script.Serialization

Partial Public Class Service1

    Implements IService1


    ''' <summary>
    ''' Codice is the client code used for visit counts and the booking lookup, WDay is the weekday
    ''' matched against DDSettimana, and OraEntrata is the entry time compared with every window.
    ''' Results are written to the database rather than returned, and failures are appended to
    ''' sError_Glo.
    ''' </summary>
    Private Function Orario_Strutture_Ingresso(ByVal Codice, ByVal WDay, ByVal OraAnticipo, ByVal OraEntrata)

        ' Both readers are declared before the Try so the Catch block can close whichever one is
        ' still open when a query fails.
        Dim rec_tmp As SqlClient.SqlDataReader = Nothing
        Dim rec_tmp2 As SqlClient.SqlDataReader = Nothing
        Try

            SQLW = ""
            ' Evaluated once per call with selector 0 for today; when it is true, every row of
            ' either origin ends with the flag set and is cancelled.
            Dim WGM_Fes = Giorno_Festivo(0, Today, Nothing, Nothing)

            ' trovato is the block flag: True means a rule rejects the entry, and the row is
            ' unconfirmed at the end of its iteration.
            Dim trovato = False

            ' Only confirmed, non-external rows are read; the join puts each structure's
            ' APrenotazione and Tolleranza values next to the staged row.
            SQL = "SELECT wTmp_Presenze_Strutture.Codice_Struttura, wTmp_Presenze_Strutture.Codice_Abbonamento, wTmp_Presenze_Strutture.Codice_Iscrizione, wTmp_Presenze_Strutture.ID_Prenotazione, wTmp_Presenze_Strutture.Origine, wTmp_Presenze_Strutture.Singola, wTmp_Presenze_Strutture.Pren_DaOre, wTmp_Presenze_Strutture.Pren_AOre, Anagrafica_Strutture.APrenotazione, wTmp_Presenze_Strutture.Codice_Pacchetto, wTmp_Presenze_Strutture.Codice_PacchettoM, Anagrafica_Strutture.Tolleranza, wTmp_Presenze_Strutture.ID_Iscrizione "
            SQL += "FROM wTmp_Presenze_Strutture INNER JOIN Anagrafica_Strutture ON wTmp_Presenze_Strutture.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura "
            SQL += "WHERE wTmp_Presenze_Strutture.Conferma<>0 AND wTmp_Presenze_Strutture.Esterna=0"
            rec_tmp = GetReaderFromSQL(SQL, 30)
            If rec_tmp.HasRows Then
                While rec_tmp.Read()
                    ' Da_Ore, A_Ore, FrequenzaDD and ID_Intervallo are reset to Nothing on each
                    ' iteration, so values from the previous row do not carry into this row's
                    ' checks.
                    Dim Da_Ore = Nothing
                    Dim A_Ore = Nothing
                    Dim FrequenzaDD = Nothing
                    Dim ID_Intervallo = Nothing
                    Dim Up_Scalato As Integer
                    Dim Codice_Struttura = rec_tmp("Codice_Struttura")
                    Dim ID_Iscrizione = rec_tmp("ID_Iscrizione")
                    Dim ID_Prenotazione = rec_tmp("ID_Prenotazione")
                    Dim APrenotazione = rec_tmp("APrenotazione")
                    Dim Tolleranza_DaImp = rec_tmp("Tolleranza")
                    Dim Singola = rec_tmp("Singola")
                    ' A structure tolerance of 0 falls back to Impostazioni(37). The tolerance, in
                    ' minutes, moves the start of each fascia and booking window earlier, while
                    ' ends are compared as stored.
                    If Tolleranza_DaImp = 0 Then Tolleranza_DaImp = Impostazioni(37)
                    ' SQLW is filled in by the origin branch and decides which staged rows the
                    ' final UPDATE touches, so it and the flag start empty for each row.
                    SQLW = ""
                    trovato = False
                    If rec_tmp("Origine") = "Abbonamento" Then
                        ' TOP 1 plus the read loop keeps at most one FrequenzaDD/ID_Intervallo
                        ' pair for this subscription and structure.
                        SQL = "SELECT TOP 1 FrequenzaDD, ID_Intervallo "
                        SQL += " FROM Abbonamenti_Strutture "
                        SQL += " WHERE Codice_Abbonamento=" & CChrQ(rec_tmp("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura)
                        rec_tmp2 = GetReaderFromSQL(SQL, 30)
                        If rec_tmp2.HasRows Then
                            While rec_tmp2.Read()
                                FrequenzaDD = rec_tmp2("FrequenzaDD")
                                ID_Intervallo = rec_tmp2("ID_Intervallo")
                            End While
                        End If
                        rec_tmp2.Close()
                        ' The visit cap applies only when both values are positive; Data_Ini and
                        ' Data_Fin bound the interval whose visits are counted.
                        If FrequenzaDD > 0 And ID_Intervallo > 0 Then
                            Dim Data_Ini = Cerca_Data_Inizio(ID_Intervallo)
                            Dim Data_Fin = Cerca_Data_Fine(ID_Intervallo)
                            Dim Accessi_Eseguiti
                            ' Impostazioni(188) selects which counter is used; both receive the
                            ' enrollment code, plus 0 in the slot that the add-on branch fills
                            ' with ID_Prenotazione.
                            If Impostazioni(188) Then
                                Accessi_Eseguiti = Conta_Presenze_Prenotazioni_Periodo(Codice, ID_Intervallo, Data_Ini, Data_Fin, rec_tmp("Codice_Iscrizione"), 0, Codice_Struttura, 0)
                            Else
                                Accessi_Eseguiti = Conta_Presenze_Periodo(Codice, ID_Intervallo, Data_Ini, Data_Fin, rec_tmp("Codice_Iscrizione"), 0, Codice_Struttura, 0)
                            End If
                            ' Example: FrequenzaDD 3 with 3 visits already counted gives 3 >= 3,
                            ' so the entry is blocked; with 2 visits the row passes on to the
                            ' window checks.
                            If Accessi_Eseguiti >= FrequenzaDD Then
                                trovato = True
                            End If
                        End If
                        If WGM_Fes Then
                            trovato = True
                        End If
                        If trovato = False Then
                            ' Weekday windows are enforced only when the subscription has at least
                            ' one row for this structure; with no rows, no weekday restriction
                            ' applies.
                            If DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(rec_tmp("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura)) > 0 Then
                                ' A window matches when Fascia_Ini minus the tolerance is at or
                                ' before the entry and Fascia_Fin is at or after it. Example: for
                                ' window 09:00-10:00 with tolerance 15, an entry at 08:50 gives
                                ' 08:45 <= 08:50 and 10:00 >= 08:50, a match. An entry at 08:40
                                ' fails.
                                If DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(rec_tmp("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura) & " And DDSettimana=" & Num_SqlQ(WDay) & " And DATEADD(minute, -" & Tolleranza_DaImp & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                    ' When no window matches the weekday and Giorno_Festivo with
                                    ' selector 2 is true, rows with DDSettimana=8 are tried as
                                    ' well; otherwise the entry is blocked right away.
                                    If Giorno_Festivo(2, Today, Nothing, Nothing) Then
                                        If DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(rec_tmp("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura) & " And DDSettimana=8 And DATEADD(minute, -" & Tolleranza_DaImp & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                            trovato = True
                                        End If
                                    Else
                                        trovato = True
                                    End If
                                End If
                            End If
                        End If
                        If trovato = False Then
                            ' Generic time windows follow the same pattern without a weekday: they
                            ' are skipped when the subscription has none for this structure, and
                            ' they block when none covers the entry time.
                            If DExistsQ("*", "FasceOrarie_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(rec_tmp("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura)) > 0 Then
                                If DExistsQ("*", "FasceOrarie_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(rec_tmp("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura) & " And DATEADD(minute, -" & Tolleranza_DaImp & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                    trovato = True
                                End If
                            End If
                        End If
                        ' The filter covers every confirmed, non-external subscription row with
                        ' the same enrollment code and structure, not only the row being read.
                        SQLW = " WHERE Origine='Abbonamento' AND Codice_Iscrizione=" & CChrQ(rec_tmp("Codice_Iscrizione")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura) & " AND Esterna=0 AND Conferma<>0"
                    Else
                        ' The cap settings are taken by priority: multi-package code first, then
                        ' package code, then the Gestione_Aggiunte record whose ID equals
                        ' ID_Prenotazione.
                        If Nullo_Vuoto(rec_tmp("Codice_PacchettoM")) = False Then
                            FrequenzaDD = DLookupQ("FrequenzaDD", "Strutture_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(rec_tmp("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura), Nothing)
                            ID_Intervallo = DLookupQ("ID_Intervallo", "Strutture_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(rec_tmp("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura), Nothing)
                        ElseIf Nullo_Vuoto(rec_tmp("Codice_Pacchetto")) = False Then
                            FrequenzaDD = DLookupQ("FrequenzaDD", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(rec_tmp("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura), Nothing)
                            ID_Intervallo = DLookupQ("ID_Intervallo", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(rec_tmp("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura), Nothing)
                        Else
                            FrequenzaDD = DLookupQ("FrequenzaDD", "Gestione_Aggiunte", "ID=" & Num_SqlQ(rec_tmp("ID_Prenotazione")), Nothing)
                            ID_Intervallo = DLookupQ("ID_Intervallo", "Gestione_Aggiunte", "ID=" & Num_SqlQ(rec_tmp("ID_Prenotazione")), Nothing)
                        End If
                        If FrequenzaDD > 0 And ID_Intervallo > 0 Then
                            Dim Data_Ini = Cerca_Data_Inizio(ID_Intervallo)
                            Dim Data_Fin = Cerca_Data_Fine(ID_Intervallo)
                            Dim Accessi_Eseguiti
                            If Impostazioni(188) Then
                                ' Non-subscription rows pass Nothing for the enrollment and pass
                                ' ID_Prenotazione instead, so visits are counted against the
                                ' booking record.
                                Accessi_Eseguiti = Conta_Presenze_Prenotazioni_Periodo(Codice, ID_Intervallo, Data_Ini, Data_Fin, Nothing, rec_tmp("ID_Prenotazione"), Codice_Struttura, 0)
                            Else
                                Accessi_Eseguiti = Conta_Presenze_Periodo(Codice, ID_Intervallo, Data_Ini, Data_Fin, Nothing, rec_tmp("ID_Prenotazione"), Codice_Struttura, 0)
                            End If
                            If Accessi_Eseguiti >= FrequenzaDD Then
                                trovato = True
                            End If
                        End If
                        If WGM_Fes Then
                            trovato = True
                        End If
                        If trovato = False Then
                            ' The same priority picks the window table. A multi-package code is
                            ' looked up in the package tables' Codice_Pacchetto column, and
                            ' add-ons use their own tables keyed by ID_Aggiunta, with no structure
                            ' filter.
                            If Nullo_Vuoto(rec_tmp("Codice_PacchettoM")) = False Then
                                If DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rec_tmp("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura)) > 0 Then
                                    If DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rec_tmp("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura) & " And DDSettimana=" & Num_SqlQ(WDay) & " And DATEADD(minute, -" & Tolleranza_DaImp & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                        If Giorno_Festivo(2, Today, Nothing, Nothing) Then
                                            If DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rec_tmp("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura) & " And DDSettimana=8 And DATEADD(minute, -" & Tolleranza_DaImp & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                                trovato = True
                                            End If
                                        Else
                                            trovato = True
                                        End If
                                    End If
                                End If
                            Else
                                If Nullo_Vuoto(rec_tmp("Codice_Pacchetto")) = False Then
                                    If DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rec_tmp("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura)) > 0 Then
                                        If DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rec_tmp("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura) & " And DDSettimana=" & Num_SqlQ(WDay) & " And DATEADD(minute, -" & Tolleranza_DaImp & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                            If Giorno_Festivo(2, Today, Nothing, Nothing) Then
                                                If DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rec_tmp("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura) & " And DDSettimana=8 And DATEADD(minute, -" & Tolleranza_DaImp & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                                    trovato = True
                                                End If
                                            Else
                                                trovato = True
                                            End If
                                        End If
                                    End If
                                Else
                                    If DExistsQ("*", "Giorni_DD_Fasce_Aggiunte_Righe", "ID_Aggiunta=" & Num_SqlQ(rec_tmp("ID_Prenotazione"))) > 0 Then
                                        If DExistsQ("*", "Giorni_DD_Fasce_Aggiunte_Righe", "ID_Aggiunta=" & Num_SqlQ(rec_tmp("ID_Prenotazione")) & " And DDSettimana=" & Num_SqlQ(WDay) & " And DATEADD(minute, -" & Tolleranza_DaImp & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                            If Giorno_Festivo(2, Today, Nothing, Nothing) Then
                                                If DExistsQ("*", "Giorni_DD_Fasce_Aggiunte_Righe", "ID_Aggiunta=" & Num_SqlQ(rec_tmp("ID_Prenotazione")) & " And DDSettimana=8 And DATEADD(minute, -" & Tolleranza_DaImp & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                                    trovato = True
                                                End If
                                            Else
                                                trovato = True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' Generic windows for non-subscription rows use the same multi-package,
                        ' package, add-on priority as the weekday check above.
                        If trovato = False Then
                            If Nullo_Vuoto(rec_tmp("Codice_PacchettoM")) = False Then
                                If DExistsQ("*", "FasceOrarie_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rec_tmp("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura)) > 0 Then
                                    If DExistsQ("*", "FasceOrarie_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rec_tmp("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura) & " And DATEADD(minute, -" & Tolleranza_DaImp & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                        trovato = True
                                    End If
                                End If
                            Else
                                If Nullo_Vuoto(rec_tmp("Codice_Pacchetto")) = False Then
                                    If DExistsQ("*", "FasceOrarie_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rec_tmp("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura)) > 0 Then
                                        If DExistsQ("*", "FasceOrarie_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rec_tmp("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(Codice_Struttura) & " And DATEADD(minute, -" & Tolleranza_DaImp & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                            trovato = True
                                        End If
                                    End If
                                Else
                                    If DExistsQ("*", "FasceOrarie_Aggiunte_Righe", "ID_Aggiunta=" & Num_SqlQ(rec_tmp("ID_Prenotazione"))) > 0 Then
                                        If DExistsQ("*", "FasceOrarie_Aggiunte_Righe", "ID_Aggiunta=" & Num_SqlQ(rec_tmp("ID_Prenotazione")) & " And DATEADD(minute, -" & Tolleranza_DaImp & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                            trovato = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' The filter covers every confirmed, non-external 'Aggiunta' row with this
                        ' ID_Prenotazione.
                        SQLW = " WHERE Origine='Aggiunta' AND ID_Prenotazione=" & Num_SqlQ(rec_tmp("ID_Prenotazione")) & " AND Esterna=0 AND Conferma<>0"
                    End If
                    If trovato = False Then
                        ' WDay is recomputed from today's date with Monday as 1 through Sunday as
                        ' 7. Because the parameter itself is overwritten, later rows in the loop
                        ' use this value in their weekday checks.
                        WDay = Weekday(Today, FirstDayOfWeek.Monday)
                        SQL = "SELECT TOP 1 Codice_Area "
                        SQL += " FROM Anagrafica_Strutture "
                        SQL += " WHERE Codice_Struttura=" & CChrQ(Codice_Struttura)
                        rec_tmp2 = GetReaderFromSQL(SQL, 30)
                        Dim Codice_Area
                        If rec_tmp2.HasRows Then
                            While rec_tmp2.Read()
                                Codice_Area = rec_tmp2("Codice_Area")
                            End While
                        End If
                        ' With TOP 1 at most one Codice_Area is read; if none is read, the area is
                        ' treated as absent below.
                        rec_tmp2.Close()
                        Dim Codici
                        ' Closures are matched for the structure itself, the '00000' code and,
                        ' when the structure has one, its area.
                        If Nullo_Vuoto(Codice_Area) Then
                            Codici = "(Codice=" & CChrQ(Codice_Struttura) & " OR Codice='00000')"
                        Else
                            Codici = "(Codice=" & CChrQ(Codice_Struttura) & " OR Codice='00000' OR Codice=" & CChrQ(Codice_Area) & ")"
                        End If
                        SQL = "SELECT TOP 1 ID, Motivo "
                        SQL += " FROM Periodi_NonPrenotabili "
                        ' A period matches when GiornoSettimana is 0 or the current weekday, today
                        ' lies within its dates, and the entry time is at or after Ora_Inizio and
                        ' strictly before Ora_Fine. Any match blocks the entry, and no tolerance
                        ' is applied here.
                        SQL += " WHERE " & Codici & " AND (GiornoSettimana=0 OR GiornoSettimana=" & Num_SqlQ(WDay) & ") AND Data_Inizio<=" & Data_SqlQ(Today) & " AND Data_Fine>=" & Data_SqlQ(Today) & " AND Ora_Inizio<=" & Ora_SqlG(OraEntrata) & " AND Ora_Fine>" & Ora_SqlG(OraEntrata)
                        rec_tmp2 = GetReaderFromSQL(SQL, 30)
                        If rec_tmp2.HasRows Then
                            trovato = True
                        End If
                        rec_tmp2.Close()
                    End If
                    If trovato = False Then
                        Up_Scalato = 0
                        ' The booking check runs only when the structure's APrenotazione is -1;
                        ' other values leave Da_Ore, A_Ore and Up_Scalato unset for the final
                        ' update.
                        If APrenotazione = -1 Then
                            ' With Singola above 0, the staged row's own Pren_DaOre and Pren_AOre
                            ' are used. Example: for a booking of 18:00-19:00 with tolerance 10,
                            ' an entry at 17:52 is admitted since 17:50 <= 17:52, but an entry at
                            ' 17:45 is blocked.
                            If Singola > 0 Then
                                Da_Ore = rec_tmp("Pren_DaOre")
                                A_Ore = rec_tmp("Pren_AOre")
                                If Not (DateAddBW("n", -Tolleranza_DaImp, Da_Ore) <= OraEntrata And A_Ore >= OraEntrata) Then
                                    trovato = True
                                End If
                            Else
                                ' Otherwise the query searches today's bookings of this client at
                                ' this structure whose tolerance-widened range covers the entry
                                ' time.
                                SQL = "SELECT Gestione_Prenotazioni.DaOre, Gestione_Prenotazioni.AOre, Booking_Clienti.Ingresso_Scalato "
                                SQL += "FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione "
                                SQL += "WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Codice) & " AND Gestione_Prenotazioni.Codice2=" & CChrQ(Codice_Struttura) & " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(Today) & " AND DATEADD(minute, -" & Tolleranza_DaImp & ", Gestione_Prenotazioni.DaOre)<=" & Ora_SqlG(OraEntrata) & " AND Gestione_Prenotazioni.AOre>=" & Ora_SqlG(OraEntrata)
                                ' When Singola is 0, the search narrows to the booking tied to
                                ' this enrollment or add-on, each only when its ID is positive.
                                If Singola = 0 Then
                                    If rec_tmp("Origine") = "Abbonamento" Then
                                        If ID_Iscrizione > 0 Then
                                            SQL += " AND Booking_Clienti.Codice_Iscrizione=" & CChrQ(rec_tmp("Codice_Iscrizione")) & " AND Booking_Clienti.ID_Iscrizione=" & ID_Iscrizione
                                        End If
                                    Else
                                        If ID_Prenotazione > 0 Then
                                            SQL += " AND Booking_Clienti.ID_Aggiunta=" & ID_Prenotazione
                                        End If
                                    End If
                                End If
                                rec_tmp2 = GetReaderFromSQL(SQL, 30)
                                If rec_tmp2.HasRows Then
                                    ' If several bookings match, the last row read supplies the
                                    ' hours and Ingresso_Scalato; no match at all blocks the
                                    ' entry.
                                    While rec_tmp2.Read()
                                        Da_Ore = rec_tmp2("DaOre")
                                        A_Ore = rec_tmp2("AOre")
                                        Up_Scalato = rec_tmp2("Ingresso_Scalato")
                                    End While
                                Else
                                    trovato = True
                                End If
                                rec_tmp2.Close()
                            End If
                        End If
                    End If
                    ' A blocked row is unconfirmed through SQLW, so every staged row sharing its
                    ' key is cancelled together.
                    If trovato = True Then
                        SQL = "UPDATE wTmp_Presenze_Strutture "
                        SQL += " SET Conferma=0 "
                        SQL += SQLW
                        RunCommandFromSQL(SQL, 30)
                    Else
                        ' An admitted row stores its start moved earlier by the tolerance, so
                        ' DaOre holds the widened start while AOre keeps the booked end.
                        Da_Ore = DateAddBW("n", -Tolleranza_DaImp, Da_Ore)
                        SQL = "UPDATE wTmp_Presenze_Strutture "
                        SQL += " SET DaOre=" & Ora_SqlG(Da_Ore) & ", AOre=" & Ora_SqlG(A_Ore) & ", Ingresso_Scalato=" & Num_SqlQ(Up_Scalato)
                        SQL += SQLW
                        RunCommandFromSQL(SQL, 30)
                    End If
                End While
            End If
            ' Both references are cleared after the outer reader is closed; inner readers were
            ' already closed after each query.
            rec_tmp.Close()
            rec_tmp = Nothing
            rec_tmp2 = Nothing
        Catch ex As Exception
            ' Any error stops the whole loop: the log is appended to sError_Glo, and any open
            ' reader is closed. Rows updated before the failure keep their new values.
            sError_Glo += GetErrorLog(ex)
            If rec_tmp2 IsNot Nothing AndAlso Not rec_tmp2.IsClosed Then rec_tmp2.Close()
            If rec_tmp IsNot Nothing AndAlso Not rec_tmp.IsClosed Then rec_tmp.Close()
        End Try

    End Function

End Class
