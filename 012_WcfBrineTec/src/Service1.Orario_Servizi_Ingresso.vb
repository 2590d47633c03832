' Decides, for one client entering at a given time, which rows of the temporary table
' wTmp_Presenze_Strutture stay confirmed and what time window each confirmed row gets. First, rows
' whose service lies outside its start and end dates are unconfirmed. Then the remaining
' confirmed, non-external rows are read one by one and run through a chain of exclusion checks:
' frequency reached, holiday, weekday/time bands, fixed bands and non-bookable periods. Rows that
' survive are matched against the service's standard timetable or the client's bookings, and the
' result is written back with UPDATE statements limited by a per-row WHERE clause, rowS. All SQL
' is built in the shared SQL string and run through GetReaderFromSQL, RunCommandFromSQL, DExistsQ
' and DLookupQ, while the outer reader rd stays open over the same table.
Imports System.Data.SqlClient

Partial Public Class Service1
    Implements IService1

    ''' <summary>
    ''' Works only on rows already present in wTmp_Presenze_Strutture, so they must be loaded before
    ''' the call. Codice is matched as Codice_Cliente, WDay is the weekday used by the band checks,
    ''' and OraEntrata is the entry time tested against every window. The function name is never
    ''' assigned, so callers get Nothing back. The outcome exists only as table updates, and any
    ''' exception is appended to sError_Glo instead of being raised.
    ''' </summary>
    Private Function Orario_Servizi_Ingresso(Codice, WDay, OraAnticipo, OraEntrata)
        Dim cn As SqlConnection = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim rd As SqlDataReader = Nothing
        Dim rdF As SqlDataReader = Nothing
        Dim rdS As SqlDataReader = Nothing
        Dim AdessoD, AdessoA, ID_Servizio, ID_Iscrizione, ID_Prenotazione, Data_Inizio, Singola, Pren_Singola, APrenotazione As Object
        Dim Okay, Scalato, Scala As Boolean
        Dim DaOre, AOre, ID_Fascia_Selezione, ID_RigaOrario, Causale As Object
        Dim Festivo As Object
        Dim eccezione As Boolean
        Dim Errore As Object
        Dim Data_I, Data_F, Tot_Presenze, Frequenza, ID_Pren_Intervallo As Object
        Dim Tolleranza As Object
        Dim rowS As String
        Dim ID_Area As Object
        Dim Eccezione_Schermo, Limite As Object
        Dim Ingr_Scalati As Integer = 0
        Dim Inserimento As Boolean
        Dim Esegui_Scala, Esegui_Gestione As Boolean

        Try
            rowS = ""
            ' Computed once for today, before the loop. When it is true, every row read below
            ' takes an Okay = True branch and ends with Conferma=0.
            Festivo = Giorno_Festivo(0, Today, Nothing, Nothing)
            Okay = False
            ' First pass: a single statement unconfirms every row whose service has a Data_Inizio
            ' after today or a Data_Fine before today. The reader below selects only Conferma<>0,
            ' so it never sees those rows.
            SQL = "UPDATE wTmp_Presenze_Strutture "
            SQL = SQL & "SET wTmp_Presenze_Strutture.Conferma=0 "
            SQL = SQL & " FROM wTmp_Presenze_Strutture, Anagrafica_Servizi "
            SQL = SQL & "WHERE wTmp_Presenze_Strutture.Codice_Struttura=Anagrafica_Servizi.Codice_Servizio AND (Anagrafica_Servizi.Data_Inizio>" & Data_SqlQ(Today) & " OR Anagrafica_Servizi.Data_Fine<" & Data_SqlQ(Today) & ")"

            RunCommandFromSQL(SQL, 30)

            'PER ADESSO POSSO DISABILITARE LE STRUTTURE CHE HANNO DATE FUORI RANGE E FUNZIONA
            SQL = "SELECT wTmp_Presenze_Strutture.Codice_Struttura, wTmp_Presenze_Strutture.Singola, wTmp_Presenze_Strutture.Pren_DaOre, wTmp_Presenze_Strutture.Pren_AOre, Anagrafica_Servizi.APrenotazione, wTmp_Presenze_Strutture.ID_Prenotazione, wTmp_Presenze_Strutture.Origine, wTmp_Presenze_Strutture.Codice_Iscrizione, wTmp_Presenze_Strutture.Codice_Abbonamento, wTmp_Presenze_Strutture.Codice_Pacchetto, wTmp_Presenze_Strutture.Codice_PacchettoM, Anagrafica_Servizi.Tolleranza, wTmp_Presenze_Strutture.ID_Iscrizione "
            SQL = SQL & "FROM wTmp_Presenze_Strutture INNER JOIN Anagrafica_Servizi ON wTmp_Presenze_Strutture.Codice_Struttura=Anagrafica_Servizi.Codice_Servizio "
            SQL = SQL & "WHERE wTmp_Presenze_Strutture.Conferma<>0 AND wTmp_Presenze_Strutture.Esterna=0"

            ' The outer reader stays open for the whole loop while inner readers and UPDATE
            ' statements run. Those updates can change rows of this same table that the reader has
            ' not reached yet.
            rd = GetReaderFromSQL(SQL, 30)

            If rd.HasRows Then
                While rd.Read()
                    ' Cleared for each row so that a window computed for the previous row does not
                    ' carry over.
                    AdessoD = Nothing
                    AdessoA = Nothing

                    ID_Servizio = rd("Codice_Struttura")
                    ID_Iscrizione = rd("ID_Iscrizione")
                    ID_Prenotazione = rd("ID_Prenotazione")
                    APrenotazione = rd("APrenotazione")
                    Pren_Singola = rd("Singola")
                    rowS = ""

                    ' A service tolerance of 0 falls back to the global setting Impostazioni(37).
                    ' The value is a number of minutes that opens each window early in the
                    ' DATEADD(minute, ...) filters. For example, tolerance 10 with a band starting
                    ' at 09:00 accepts entries from 08:50.
                    Tolleranza = rd("Tolleranza")
                    If Tolleranza = 0 Then
                        Tolleranza = Impostazioni(37)
                    End If

                    ' Okay = True means the row is excluded. Every check below can only set it to
                    ' True. Once it is True the remaining checks are skipped, and the row ends
                    ' with Conferma=0 in the final Else branch.
                    Okay = False
                    If rd("Origine") = "Abbonamento" Then
                        Frequenza = 0
                        ID_Pren_Intervallo = 0
                        ' TOP 1 without ORDER BY, so when several rows match, the server chooses
                        ' which one is used. If none match, Frequenza and ID_Pren_Intervallo stay
                        ' 0 and the frequency check below is skipped.
                        SQL = "SELECT TOP 1 FrequenzaDD, ID_Intervallo " & _
                              " FROM Abbonamenti_Strutture " & _
                              " WHERE Codice_Abbonamento=" & CChrQ(rd("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(ID_Servizio)

                        rdS = GetReaderFromSQL(SQL, 30)

                        If rdS.HasRows Then
                            While rdS.Read()
                                Frequenza = rdS("FrequenzaDD")
                                ID_Pren_Intervallo = rdS("ID_Intervallo")
                            End While
                        End If
                        rdS.Close()

                        ' Both values must be positive. Impostazioni(188) chooses which counter is
                        ' used over the interval's dates from Cerca_Data_Inizio and
                        ' Cerca_Data_Fine. Once the count reaches FrequenzaDD the row is excluded:
                        ' FrequenzaDD 3 with 3 presences already counted gives Okay = True, while
                        ' 2 presences keep it False.
                        If Frequenza > 0 And ID_Pren_Intervallo > 0 Then
                            Data_I = Cerca_Data_Inizio(ID_Pren_Intervallo)
                            Data_F = Cerca_Data_Fine(ID_Pren_Intervallo)

                            If Impostazioni(188) Then
                                ' Subscription rows are counted by Codice_Iscrizione with 0 in the
                                ' ID_Prenotazione position. The non-subscription branch below does
                                ' the reverse.
                                Tot_Presenze = Conta_Presenze_Prenotazioni_Periodo(Codice, ID_Pren_Intervallo, Data_I, Data_F, rd("Codice_Iscrizione"), 0, ID_Servizio, 0)
                            Else
                                Tot_Presenze = Conta_Presenze_Periodo(Codice, ID_Pren_Intervallo, Data_I, Data_F, rd("Codice_Iscrizione"), 0, ID_Servizio, 0)
                            End If

                            If Tot_Presenze >= Frequenza Then
                                Okay = True
                            End If
                        End If

                        If Festivo Then
                            Okay = True
                        End If
                        'FINE*********************************************************************

                        'CONTROLLO GIORNI FESTIVI
                        If Not Okay Then
                            ' The day-band rule applies only when the subscription has any
                            ' Giorni_DD rows for this structure. The entry is then accepted if a
                            ' row for WDay covers OraEntrata, with its start moved back by
                            ' Tolleranza minutes. If none covers it, a day flagged by
                            ' Giorno_Festivo(2) still lets a DDSettimana=8 row admit the entry. On
                            ' any other day the row is excluded.
                            If DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(rd("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(ID_Servizio)) > 0 Then
                                'ESTE SEM O DIA DA SEMANA ESPECIFICO
                                If DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(rd("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(ID_Servizio) & " And DDSettimana=" & Num_SqlQ(WDay) & " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                    'SE É UM FESTIVO VERIFICO O DIA = 8
                                    If Giorno_Festivo(2, Today, Nothing, Nothing) Then
                                        ' Holiday fallback: only bands stored with DDSettimana=8
                                        ' are tried. If none of them covers OraEntrata the row is
                                        ' excluded.
                                        If DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(rd("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(ID_Servizio) & " And DDSettimana=8" & " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                            Okay = True
                                        End If
                                    Else
                                        Okay = True
                                    End If
                                End If
                            End If
                        End If
                        'FINE*********************************************************************

                        'COTNROLLO fasce fisse
                        If Not Okay Then
                            ' Fixed bands ignore the weekday. If any exist for this subscription
                            ' and structure, OraEntrata must fall inside one of them. For example,
                            ' band 14:00-16:00 with tolerance 15 accepts 13:45 through 16:00, and
                            ' an entry at 16:05 sets Okay = True.
                            If DExistsQ("*", "FasceOrarie_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(rd("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(ID_Servizio)) > 0 Then
                                If DExistsQ("*", "FasceOrarie_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(rd("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(ID_Servizio) & " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                    Okay = True
                                End If
                            End If
                        End If
                        'FINE*********************************************************************
                        rowS = " WHERE Origine='Abbonamento' AND Codice_Iscrizione=" & CChrQ(rd("Codice_Iscrizione")) & " And Codice_Struttura=" & CChrQ(ID_Servizio) & " AND Esterna=0 AND Conferma<>0"

                    Else ' ALTRAS ORIGINES DIFERENTES DE ABBONAMENTO
                        ' FrequenzaDD and ID_Intervallo for non-subscription rows come from three
                        ' sources in priority order. A multiple package code wins, then a single
                        ' package code. Otherwise the Gestione_Aggiunte row whose ID equals the
                        ' row's ID_Prenotazione is used. This order is repeated by the band checks
                        ' further down.
                        If Not Nullo_Vuoto(rd("Codice_PacchettoM")) Then
                            Frequenza = DLookupQ("FrequenzaDD", "Strutture_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(rd("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(ID_Servizio), Nothing)
                            ID_Pren_Intervallo = DLookupQ("ID_Intervallo", "Strutture_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(rd("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(ID_Servizio), Nothing)
                        ElseIf Not Nullo_Vuoto(rd("Codice_Pacchetto")) Then
                            Frequenza = DLookupQ("FrequenzaDD", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(rd("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(ID_Servizio), Nothing)
                            ID_Pren_Intervallo = DLookupQ("ID_Intervallo", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(rd("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(ID_Servizio), Nothing)
                        Else
                            ' Used only when both package codes are null or empty according to
                            ' Nullo_Vuoto.
                            Frequenza = DLookupQ("FrequenzaDD", "Gestione_Aggiunte", "ID=" & Num_SqlQ(rd("ID_Prenotazione")), Nothing)
                            ID_Pren_Intervallo = DLookupQ("ID_Intervallo", "Gestione_Aggiunte", "ID=" & Num_SqlQ(rd("ID_Prenotazione")), Nothing)
                        End If

                        ' Same frequency exclusion as for subscriptions, except that presences are
                        ' counted by ID_Prenotazione and the enrolment code is passed as Nothing.
                        If Frequenza > 0 And ID_Pren_Intervallo > 0 Then
                            Data_I = Cerca_Data_Inizio(ID_Pren_Intervallo)
                            Data_F = Cerca_Data_Fine(ID_Pren_Intervallo)
                            If Impostazioni(188) Then
                                Tot_Presenze = Conta_Presenze_Prenotazioni_Periodo(Codice, ID_Pren_Intervallo, Data_I, Data_F, Nothing, rd("ID_Prenotazione"), ID_Servizio, 0)
                            Else
                                Tot_Presenze = Conta_Presenze_Periodo(Codice, ID_Pren_Intervallo, Data_I, Data_F, Nothing, rd("ID_Prenotazione"), ID_Servizio, 0)
                            End If
                            If Tot_Presenze >= Frequenza Then
                                Okay = True
                            End If
                        End If

                        If Festivo Then
                            Okay = True
                        End If
                        'FINE*********************************************************************
                        'CONTROLLO GIORNI FESTIVI
                        If Not Okay Then
                            ' Both package kinds look in Giorni_DD_Fasce_Pacchetti_Righe through
                            ' its Codice_Pacchetto column; the multiple package passes
                            ' Codice_PacchettoM as that value. Rows with neither code use
                            ' Giorni_DD_Fasce_Aggiunte_Righe, keyed by ID_Aggiunta. Each branch
                            ' applies the same rule as the subscription day bands: no rows means
                            ' no restriction, otherwise WDay, then DDSettimana=8 on holidays.
                            If Not Nullo_Vuoto(rd("Codice_PacchettoM")) Then
                                If DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rd("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(ID_Servizio)) > 0 Then
                                    'ESTE SEM O DIA DA SEMANA ESPECIFICO
                                    If DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rd("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(ID_Servizio) & " And DDSettimana=" & Num_SqlQ(WDay) & " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                        'SE É UM FESTIVO VERIFICO O DIA = 8
                                        If Giorno_Festivo(2, Today, Nothing, Nothing) Then
                                            If DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rd("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(ID_Servizio) & " And DDSettimana=8" & " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                                Okay = True
                                            End If
                                        Else
                                            Okay = True
                                        End If
                                    End If
                                End If
                            ElseIf Not Nullo_Vuoto(rd("Codice_Pacchetto")) Then
                                If DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rd("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(ID_Servizio)) > 0 Then
                                    'ESTE SEM O DIA DA SEMANA ESPECIFICO
                                    If DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rd("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(ID_Servizio) & " And DDSettimana=" & Num_SqlQ(WDay) & " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                        'SE É UM FESTIVO VERIFICO O DIA = 8
                                        If Giorno_Festivo(2, Today, Nothing, Nothing) Then
                                            If DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rd("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(ID_Servizio) & " And DDSettimana=8" & " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                                Okay = True
                                            End If
                                        Else
                                            Okay = True
                                        End If
                                    End If
                                End If
                            ElseIf DExistsQ("*", "Giorni_DD_Fasce_Aggiunte_Righe", "ID_Aggiunta=" & Num_SqlQ(rd("ID_Prenotazione"))) > 0 Then
                                'ESTE SEM O DIA DA SEMANA ESPECIFICO
                                If DExistsQ("*", "Giorni_DD_Fasce_Aggiunte_Righe", "ID_Aggiunta=" & Num_SqlQ(rd("ID_Prenotazione")) & " And DDSettimana=" & Num_SqlQ(WDay) & " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                    'SE É UM FESTIVO VERIFICO O DIA = 8
                                    If Giorno_Festivo(2, Today, Nothing, Nothing) Then
                                        If DExistsQ("*", "Giorni_DD_Fasce_Aggiunte_Righe", "ID_Aggiunta=" & Num_SqlQ(rd("ID_Prenotazione")) & " And DDSettimana=8" & " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                            Okay = True
                                        End If
                                    Else
                                        Okay = True
                                    End If
                                End If
                            End If
                        End If
                        'FINE*********************************************************************

                        'CONTROLLO FASCE FISSE
                        If Not Okay Then
                            ' Fixed-band check for each source, with the same choice order as the
                            ' day bands and the same start widened by Tolleranza. A source with no
                            ' band rows imposes no restriction.
                            If Not Nullo_Vuoto(rd("Codice_PacchettoM")) Then
                                If DExistsQ("*", "FasceOrarie_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rd("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(ID_Servizio)) > 0 Then
                                    If DExistsQ("*", "FasceOrarie_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rd("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(ID_Servizio) & " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                        Okay = True
                                    End If
                                End If
                            ElseIf Not Nullo_Vuoto(rd("Codice_Pacchetto")) Then
                                If DExistsQ("*", "FasceOrarie_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rd("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(ID_Servizio)) > 0 Then
                                    If DExistsQ("*", "FasceOrarie_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(rd("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(ID_Servizio) & " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                        Okay = True
                                    End If
                                End If
                            Else
                                If DExistsQ("*", "FasceOrarie_Aggiunte_Righe", "ID_Aggiunta=" & Num_SqlQ(rd("ID_Prenotazione"))) > 0 Then
                                    If DExistsQ("*", "FasceOrarie_Aggiunte_Righe", "ID_Aggiunta=" & Num_SqlQ(rd("ID_Prenotazione")) & " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then
                                        Okay = True
                                    End If
                                End If
                            End If
                        End If
                        'FINE********************************************************************


                        rowS = " WHERE Origine='Aggiunta' AND ID_Prenotazione=" & Num_SqlQ(rd("ID_Prenotazione")) & " AND Esterna=0 AND Conferma<>0"

                    End If

                    ' Reached only by rows not yet excluded. WDay is overwritten here with today's
                    ' weekday counted from Monday=1. The band checks of every later row in the
                    ' loop therefore use this value instead of the one passed in.
                    If Not Okay Then
                        WDay = Weekday(Today, FirstDayOfWeek.Monday)

                        ' Reads the service's area so that non-bookable periods defined on the
                        ' area also apply to the service.
                        SQL = "SELECT TOP 1 Codice_Area " & _
                              " FROM Anagrafica_Servizi " & _
                              " WHERE Codice_Servizio=" & CChrQ(ID_Servizio)

                        rdS = GetReaderFromSQL(SQL, 30)

                        If rdS.HasRows Then
                            While rdS.Read()
                                ID_Area = rdS("Codice_Area")
                            End While
                        End If
                        rdS.Close()

                        Dim StrutEffet
                        ' Non-bookable periods can be attached to the service code, to the code
                        ' '00000', or to the service's area when it has one. With an area, the
                        ' filter becomes (Codice=service OR Codice='00000' OR Codice=area).
                        If Nullo_Vuoto(ID_Area) Then
                            StrutEffet = "(Codice=" & CChrQ(ID_Servizio) & " OR Codice='00000')"
                        Else
                            StrutEffet = "(Codice=" & CChrQ(ID_Servizio) & " OR Codice='00000' OR Codice=" & CChrQ(ID_Area) & ")"
                        End If

                        'Per selezione manuale steso orario. Ex: 09:45 è valida per presenze fra le 09:45 e le 09:56 ma non per quella delle 09:25
                        SQL = "SELECT TOP 1 ID, Motivo " & _
                              " FROM Periodi_NonPrenotabili " & _
                              " WHERE " & StrutEffet & _
                              " AND (GiornoSettimana=0 OR GiornoSettimana=" & Num_SqlQ(WDay) & _
                              ") AND Data_Inizio<=" & Data_SqlQ(Today) & _
                              " AND Data_Fine>=" & Data_SqlQ(Today) & _
                              " AND Ora_Inizio<=" & Ora_SqlG(OraEntrata) & _
                              " AND Ora_Fine>" & Ora_SqlG(OraEntrata)

                        ' Any period matching today excludes the row. A period matches when its
                        ' GiornoSettimana is 0 or today's weekday, its dates include today, and
                        ' its times cover OraEntrata. Ora_Fine is compared with >, so an entry
                        ' exactly at Ora_Fine is not blocked by that period.
                        rdS = GetReaderFromSQL(SQL, 30)

                        If rdS.HasRows Then
                            Okay = True  'Non Prenotabile
                        End If
                        rdS.Close()
                    End If

                    ' Rows still allowed are checked against the timetable. N_Record counts the
                    ' service's Orario_Servizi rows for any day. When it is 0, only APrenotazione
                    ' = -1 is handled, using the row's own times or the client's bookings.
                    ' Ingressi_Z carries a booking's Ingresso_Scalato value into the final update
                    ' and starts at 0 for each row.
                    If Not Okay Then
                        Dim N_Record As Integer = DExistsQ("*", "Orario_Servizi", "Codice_Servizio=" & CChrQ(ID_Servizio))
                        Dim Ingressi_Z As Integer = 0

                        If N_Record > 0 Then    'Esistono record orari standard 
                            ' Selects distinct slots valid today. A slot qualifies either by
                            ' weekday or by a specific Data_Selezione date, within DaData..AData,
                            ' with its start minus Tolleranza minutes not after OraEntrata and its
                            ' end not before it. With tolerance 10, slot 09:00-10:00 matches
                            ' entries from 08:50 to 10:00.
                            SQL = "SELECT DISTINCT ID, DaOre, AOre "
                            SQL = SQL & "FROM Orario_Servizi "
                            SQL = SQL & "WHERE Codice_Servizio=" & CChrQ(ID_Servizio) & " AND "
                            SQL = SQL & "(GiornoSettimana=" & Num_SqlQ(WDay) & " OR Data_Selezione=" & Data_SqlQ(Today) & ") AND "
                            SQL = SQL & "(DaData<=" & Data_SqlQ(Today) & " AND AData>=" & Data_SqlQ(Today) & ") AND "
                            SQL = SQL & "(DATEADD(minute, -" & Tolleranza & ", DaOre)<=" & Ora_SqlG(OraEntrata) & " AND AOre>=" & Ora_SqlG(OraEntrata) & ")"

                            rdS = GetReaderFromSQL(SQL, 30)

                            ' Several slots can match, and Esiste stops the scan at the first
                            ' accepted one. VB's And does not short-circuit, so rdS.Read is called
                            ' once more after Esiste turns True. That extra row is not processed
                            ' because the loop then exits.
                            If rdS.HasRows Then
                                Dim Trovato_Slot As Boolean = False
                                Dim Conferma As Boolean = False
                                Dim Esiste As Boolean = False

                                While rdS.Read And Not Esiste
                                    ID_RigaOrario = rdS("ID")

                                    'Posso avere più slot con lo stesso orario e tornarli è utile quando in libera ho x posti e posso accedere in x modi.
                                    'GESTIONE PER PRESENZE IN LIBERA
                                    If APrenotazione >= 0 Then
                                        ' An APrenotazione of 0 or more is treated as free access.
                                        ' If the client has Clienti_Frequenze_Servizi rows for
                                        ' this service, only a slot whose ID appears there is
                                        ' accepted. With no such rows, the first matching slot is
                                        ' accepted.
                                        If DExistsQ("*", "Clienti_Frequenze_Servizi", "Codice_Cliente=" & CChrQ(Codice) & " AND Codice_Servizio=" & CChrQ(ID_Servizio)) > 0 Then
                                            If DExistsQ("*", "Clienti_Frequenze_Servizi", "Codice_Cliente=" & CChrQ(Codice) & " AND Codice_Servizio=" & CChrQ(ID_Servizio) & " AND ID_Servizio=" & Num_SqlQ(ID_RigaOrario)) > 0 Then
                                                'NUMERO CI SONO GLI INGRESSI GIORNALIERI PER SISTEMA NUMERO
                                                Conferma = True
                                                Esiste = True
                                                AdessoD = DateAddBW("n", -Tolleranza, rdS("DaOre"))
                                                AdessoA = DateAddBW("n", Tolleranza, rdS("AOre"))
                                            End If
                                        Else
                                            Conferma = True
                                            Esiste = True
                                            ' The stored window is widened at both ends, while the
                                            ' SQL filter widened only the start. With tolerance
                                            ' 10, slot 09:00-10:00 is written as 08:50-10:10.
                                            AdessoD = DateAddBW("n", -Tolleranza, rdS("DaOre"))
                                            AdessoA = DateAddBW("n", Tolleranza, rdS("AOre"))
                                        End If
                                        'FINE *************************************************************


                                    ElseIf APrenotazione = -1 Then  'PER ORARIO
                                        'STANDARD CON PRENOTAZIONE
                                        'Effettuo la prenotazione con orario preciso
                                        If Pren_Singola > 0 Then
                                            ' For -1 services whose row carries a single booking,
                                            ' the window is the row's own Pren_DaOre..Pren_AOre,
                                            ' with the start widened by Tolleranza and the end
                                            ' left as is. The result does not depend on the
                                            ' current slot. For example, booking 10:00-11:00 with
                                            ' tolerance 5 accepts an entry at 09:57.
                                            AdessoD = DateAddBW("n", -Tolleranza, rd("Pren_DaOre"))
                                            AdessoA = rd("Pren_AOre")

                                            If AdessoD <= OraEntrata And AdessoA >= OraEntrata Then
                                                Trovato_Slot = True
                                                Esiste = True
                                            End If
                                        Else    'NON IN LIBERA,  ORARIO STANDARD MA NON DI PRENOTAZIONE 
                                            'CERCO SE C'è UNA PRENOTAZIONE 

                                            SQL = "SELECT ID, Ingresso_Scalato " & _
                                                  " FROM Gestione_Prenotazioni_Servizi " & _
                                                  " WHERE Enroll<>0 And Codice_Cliente=" & CChrQ(Codice) & " AND Data_Prenotazione=" & Data_SqlQ(Today) & _
                                                  " And ID_Servizio=" & Num_SqlQ(ID_RigaOrario)

                                            ' Without a single booking, a
                                            ' Gestione_Prenotazioni_Servizi booking with Enroll<>0
                                            ' is needed for this client, today and this slot ID.
                                            ' It is narrowed to the enrolment or to the add-on
                                            ' only when that ID is positive, so a zero ID accepts
                                            ' any of the client's bookings for the slot.
                                            If rd("Origine") = "Abbonamento" Then
                                                If ID_Iscrizione > 0 Then
                                                    SQL = SQL & " AND Gestione_Prenotazioni_Servizi.Codice_Iscrizione=" & CChrQ(rd("Codice_Iscrizione")) & " AND Gestione_Prenotazioni_Servizi.ID_Iscrizione=" & ID_Iscrizione
                                                End If
                                            Else
                                                If ID_Prenotazione > 0 Then
                                                    SQL = SQL & " AND Gestione_Prenotazioni_Servizi.ID_Aggiunta=" & ID_Prenotazione
                                                End If
                                            End If

                                            ' If several bookings match, the last row read sets
                                            ' Ingressi_Z. The window itself comes from the
                                            ' timetable slot, widened at both ends by Tolleranza.
                                            rdF = GetReaderFromSQL(SQL, 30)

                                            If rdF.HasRows Then
                                                While rdF.Read
                                                    Trovato_Slot = True
                                                    Esiste = True
                                                    Ingressi_Z = rdF("Ingresso_Scalato")
                                                    AdessoD = DateAddBW("n", -Tolleranza, rdS("DaOre"))
                                                    AdessoA = DateAddBW("n", Tolleranza, rdS("AOre"))
                                                End While
                                            End If
                                            rdF.Close()
                                        End If
                                        'FINE FINE FINE FINE FINE ***************************************
                                    End If

                                End While

                                'AGGIORNO LE DI STANDARD
                                If APrenotazione >= 0 Then
                                    'PRIMA ERA IN LIBERA
                                    If Not Conferma Then
                                        ' Free-access outcome: when no slot was accepted, the row
                                        ' is unconfirmed with Singola=-1. Otherwise only DaOre and
                                        ' AOre are written, and Conferma keeps its value.
                                        SQL = "UPDATE wTmp_Presenze_Strutture "
                                        SQL = SQL & " SET Conferma=0, Singola=-1 "
                                        SQL = SQL & rowS
                                        RunCommandFromSQL(SQL, 30)

                                    Else
                                        'STANDARD CON PRENOTAZIONE
                                        SQL = "UPDATE wTmp_Presenze_Strutture "
                                        SQL = SQL & " SET DaOre=" & Ora_SqlG(AdessoD) & ", AOre=" & Ora_SqlG(AdessoA)
                                        SQL = SQL & rowS
                                        RunCommandFromSQL(SQL, 30)
                                    End If

                                ElseIf APrenotazione = -1 Then 'ERA LO STANDARD SENZA PRENOTAZIONE
                                    ' Booking outcome for -1 services: no match gives Conferma=0
                                    ' and Singola=-2. A match writes the window, Singola=1 and
                                    ' Ingressi_Z, which stays 0 when the match came from the row's
                                    ' own single booking. APrenotazione values below -1 reach
                                    ' neither branch, so the row keeps Conferma and its times.
                                    If Not Trovato_Slot Then
                                        SQL = "UPDATE wTmp_Presenze_Strutture "
                                        SQL = SQL & " SET Conferma=0, Singola=-2 "
                                        SQL = SQL & rowS
                                        RunCommandFromSQL(SQL, 30)
                                    Else
                                        SQL = "UPDATE wTmp_Presenze_Strutture "
                                        SQL = SQL & " SET DaOre=" & Ora_SqlG(AdessoD) & ", AOre=" & Ora_SqlG(AdessoA) & ", Singola=1, Ingresso_Scalato=" & Num_SqlQ(Ingressi_Z)
                                        SQL = SQL & rowS
                                        RunCommandFromSQL(SQL, 30)
                                    End If
                                End If

                            Else
                                ' No timetable slot covers OraEntrata today, so the row is
                                ' unconfirmed whatever its APrenotazione.
                                SQL = "UPDATE wTmp_Presenze_Strutture "
                                SQL = SQL & "SET Conferma=0 "
                                SQL = SQL & rowS
                                RunCommandFromSQL(SQL, 30)
                            End If
                            rdS.Close()

                        ElseIf APrenotazione = -1 Then 'NON CI SONO ORARI STANDARD MA CI DEVE ESSERE UN INGRESSO SINGOLO

                            ' With no timetable rows at all, a row carrying a single booking must
                            ' have its own Pren_DaOre..Pren_AOre cover OraEntrata, with the start
                            ' widened by Tolleranza.
                            If Pren_Singola > 0 Then
                                AdessoD = rd("Pren_DaOre")
                                AdessoA = rd("Pren_AOre")

                                ' Example: Pren_DaOre 18:00, Pren_AOre 19:00, tolerance 10. An
                                ' entry at 17:55 passes and the row is written as 17:50-19:00 with
                                ' Singola=1. An entry at 19:05 unconfirms the row.
                                If Not (DateAddBW("n", -Tolleranza, AdessoD) <= OraEntrata And AdessoA >= OraEntrata) Then
                                    SQL = "UPDATE wTmp_Presenze_Strutture "
                                    SQL = SQL & "SET Conferma=0 "
                                    SQL = SQL & rowS
                                    RunCommandFromSQL(SQL, 30)
                                Else
                                    AdessoD = DateAddBW("n", -Tolleranza, AdessoD)
                                    SQL = "UPDATE wTmp_Presenze_Strutture "
                                    SQL = SQL & "SET DaOre=" & Ora_SqlG(AdessoD) & ", AOre=" & Ora_SqlG(AdessoA) & ", Singola=1, Ingresso_Scalato=" & Num_SqlQ(Ingressi_Z)
                                    SQL = SQL & rowS
                                    RunCommandFromSQL(SQL, 30)
                                End If

                                'SINGOLA IN PRENOTAZIONE
                                'INSIEME: SERVIZIO IN LIBERAE IN PRENOTAZIONE
                            Else
                                'Posso avere più prenotazioni fatte nel caso si continuino a scalare 
                                'Che portino le stesse persone nello stesso servizio
                                Dim Da_Ore, A_Ore As Object
                                Ingressi_Z = 0

                                ' Otherwise the client's bookings for today are read from
                                ' Booking_Clienti joined to Gestione_Prenotazioni through
                                ' ID_PivotPrenotazione. The query matches Codice2 to the service
                                ' and OraEntrata to the booking window, with its start widened by
                                ' Tolleranza.
                                SQL = "SELECT Gestione_Prenotazioni.DaOre, Gestione_Prenotazioni.AOre, Booking_Clienti.Ingresso_Scalato "
                                SQL = SQL & "FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione "
                                SQL = SQL & "WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Codice) & " AND Gestione_Prenotazioni.Codice2=" & CChrQ(ID_Servizio) & " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(Today) & _
                                      " AND DATEADD(minute, -" & Tolleranza & ", Gestione_Prenotazioni.DaOre)<=" & Ora_SqlG(OraEntrata) & " AND Gestione_Prenotazioni.AOre>=" & Ora_SqlG(OraEntrata)

                                ' Same narrowing as for timetable bookings: filtered by enrolment
                                ' or add-on only when that ID is positive.
                                If rd("Origine") = "Abbonamento" Then
                                    If ID_Iscrizione > 0 Then
                                        SQL = SQL & " AND Booking_Clienti.Codice_Iscrizione=" & CChrQ(rd("Codice_Iscrizione")) & " AND Booking_Clienti.ID_Iscrizione=" & ID_Iscrizione
                                    End If
                                Else
                                    If ID_Prenotazione > 0 Then
                                        SQL = SQL & " AND Booking_Clienti.ID_Aggiunta=" & ID_Prenotazione
                                    End If
                                End If


                                ' Every matching booking runs the same UPDATE on the same rows, so
                                ' the last one read decides the written window and
                                ' Ingresso_Scalato; ordering by DaOre makes that the latest start.
                                ' With tolerance 10 and entry 09:25, bookings 09:00-10:00 and
                                ' 09:30-10:30 both match, and the row ends with 09:20-10:40.
                                SQL = SQL & " ORDER BY Gestione_Prenotazioni.DaOre"

                                rdS = GetReaderFromSQL(SQL, 30)

                                If rdS.HasRows Then

                                    While rdS.Read
                                        Ingressi_Z = rdS("Ingresso_Scalato")
                                        AdessoD = DateAddBW("n", -Tolleranza, rdS("DaOre"))
                                        AdessoA = DateAddBW("n", Tolleranza, rdS("AOre"))

                                        SQL = "UPDATE wTmp_Presenze_Strutture "
                                        SQL = SQL & "SET DaOre=" & Ora_SqlG(AdessoD) & ", AOre=" & Ora_SqlG(AdessoA) & ", Singola=1, Ingresso_Scalato=" & Num_SqlQ(Ingressi_Z)
                                        SQL = SQL & rowS
                                        RunCommandFromSQL(SQL, 30)
                                    End While

                                    'Per Sistema3: in libera, singola in alcune prenotazioni ed in abbonamento con ore diverse
                                Else
                                    ' No booking covers the entry, so the row is unconfirmed.
                                    SQL = "UPDATE wTmp_Presenze_Strutture "
                                    SQL = SQL & "SET Conferma=0 "
                                    SQL = SQL & rowS
                                    RunCommandFromSQL(SQL, 30)
                                End If

                                rdS.Close()
                            End If
                        End If  'End If N_Record > 0 

                    Else  'If Not Okay
                        ' Every exclusion set above ends here. rowS includes Conferma<>0 and
                        ' Esterna=0, so rows already unconfirmed are left alone. A single UPDATE
                        ' can reach several rows that share the same enrolment and structure, or
                        ' the same booking ID.
                        SQL = "UPDATE wTmp_Presenze_Strutture "
                        SQL = SQL & " SET Conferma=0 "
                        SQL = SQL & rowS
                        RunCommandFromSQL(SQL, 30)
                    End If

                End While

            End If
            ' Success path. rdS and rdF were already closed inside the loop, so only the outer
            ' reader remains open here.
            rd.Close()
            rd = Nothing
            rdS = Nothing

        Catch ex As Exception
            ' On any error the log text is appended to the shared sError_Glo, and every reader
            ' still referenced is closed before the function returns.
            sError_Glo = sError_Glo & ModErrorLog.GetErrorLog(ex)
            If rdF IsNot Nothing Then rdF.Close()
            If rdS IsNot Nothing Then rdS.Close()
            If rd IsNot Nothing Then rd.Close()
        End Try

    End Function

End Class
