' Checks, for each pending entry row in wTmp_Presenze_Strutture, whether the customer may enter a
' course today at OraEntrata, and writes the outcome back into that temporary table. Each
' confirmed, non-external row is tested in a fixed order against its source, either a subscription
' (Origine 'Abbonamento') or an Aggiunta, Pacchetto or PacchettoM record. The tests are
' visit-frequency limits per interval, holidays, weekday and general time bands, non-bookable
' periods, and finally the instructors' course timetable or the customer's bookings. A failed test
' sets Conferma to 0, sometimes with a Singola code, while a pass writes the widened DaOre/AOre
' window and, for bookings, Singola=1 and Ingresso_Scalato. The class-level SQL string is rebuilt
' for every statement, and the outer reader SQLr stays open while the nested readers and update
' commands run.
Imports System.Data.SqlClient

Partial Public Class Service1
    Implements IService1

    ''' <summary>
    ''' No explicit return value is set, so callers see the result only in the rows of
    ''' wTmp_Presenze_Strutture and in any text appended to sError_Glo. Codice identifies the
    ''' customer in every customer-specific query, WDay is matched against DDSettimana and
    ''' GiornoSettimana, and OraEntrata is the time tested against every band and slot.
    ''' </summary>
    Private Function Orario_Corsi_Ingresso(ByVal Codice As Object, ByVal WDay As Object, ByVal OraAnticipo As Object, ByVal OraEntrata As Object)
        ' SQLr walks the candidate rows for the whole run, while SQLr1 and SQLr2 are reused for
        ' short nested lookups and closed after each one, so the Catch block only has to close
        ' whichever is still open.
        Dim SQLr As SqlDataReader = Nothing
        Dim SQLr1 As SqlDataReader = Nothing
        Dim SQLr2 As SqlDataReader = Nothing
        Try

            Dim DaOre As Object
            Dim AOre As Object

            ' Despite its name, True in Orario_Giusto means the current row has failed a check.
            ' Every branch that sets it leads to the final update that clears Conferma, while
            ' False lets the row go on to the timetable and booking checks.
            Dim Orario_Giusto As Boolean

            Dim ID_Corso As Object
            Dim Attesa As Object
            Dim Singola As Object

            Dim ID_Corso_Orario As Object
            Dim ID_Iscrizione As Object
            Dim ID_Prenotazione As Object
            ' Holds two different SQL fragments in turn: first the Codice filter for
            ' Periodi_NonPrenotabili, later the ID_Iscrizione or ID_Aggiunta filter for the
            ' enrolment lookups.
            Dim Condizione_Tipo_Presenza As String

            ' Computed once, so every row in this run sees the same holiday result; when it is
            ' true, each row is rejected right after its frequency check.
            Dim Festivita As Object = Giorno_Festivo(0, Today, Nothing, Nothing)
            Orario_Giusto = False

            ' Rows whose course is outside its Data_Inizio–Data_Fine range today are disabled
            ' first, so the Conferma<>0 filter below keeps them out of all further checks.
            SQL = "UPDATE wTmp_Presenze_Strutture "
            SQL += "SET wTmp_Presenze_Strutture.Conferma=0 "
            SQL += "FROM wTmp_Presenze_Strutture, Anagrafica_Corsi "
            SQL += "WHERE wTmp_Presenze_Strutture.Codice_Struttura=Anagrafica_Corsi.Codice_Corso AND "
            SQL += "(Anagrafica_Corsi.Data_Inizio>" & Data_SqlQ(Today) & " OR "
            SQL += "Anagrafica_Corsi.Data_Fine<" & Data_SqlQ(Today) & ")"
            RunCommandFromSQL(SQL, 30)

            ' Pren_DaOre and Pren_AOre carry the times of an already booked session, APrenotazione
            ' picks the acceptance rule used later, and Tolleranza is the per-course grace period
            ' in minutes.
            SQL = "SELECT wTmp_Presenze_Strutture.Codice_Struttura, wTmp_Presenze_Strutture.Singola, wTmp_Presenze_Strutture.Pren_DaOre, wTmp_Presenze_Strutture.Pren_AOre, " &
                "Anagrafica_Corsi.APrenotazione, wTmp_Presenze_Strutture.ID_Iscrizione, wTmp_Presenze_Strutture.ID_Prenotazione, wTmp_Presenze_Strutture.Origine, " &
                "wTmp_Presenze_Strutture.Codice_Iscrizione, wTmp_Presenze_Strutture.Codice_Abbonamento, " &
                "wTmp_Presenze_Strutture.Codice_Pacchetto, wTmp_Presenze_Strutture.Codice_PacchettoM, " &
                "Anagrafica_Corsi.Tolleranza "
            SQL += "FROM wTmp_Presenze_Strutture INNER JOIN Anagrafica_Corsi ON wTmp_Presenze_Strutture.Codice_Struttura=Anagrafica_Corsi.Codice_Corso "
            SQL += "WHERE wTmp_Presenze_Strutture.Conferma<>0 AND wTmp_Presenze_Strutture.Esterna=0"
            ' Only rows still confirmed and with Esterna=0 are examined; external rows are never
            ' touched by this function.
            SQLr = GetReaderFromSQL(SQL, 30)
            If SQLr.HasRows = True Then
                While SQLr.Read()
                    ' Reset for each row, so a limit found for one row cannot carry over into the
                    ' next.
                    Dim DDFreq As Object = Nothing
                    Dim ID_Intervallo As Object = Nothing

                    Dim DataInizio As Object
                    Dim DataFine As Object
                    Dim Presenze As Object
                    Dim Condizione_Strutture As String
                    Dim ID_Area As Object

                    ' DaOre and AOre hold the window that is written back; they start as Nothing
                    ' for each row and only an accepting branch sets them.
                    DaOre = Nothing
                    AOre = Nothing
                    ID_Corso = SQLr("Codice_Struttura")
                    ' APrenotazione drives the timetable loop: 1 admits on a matching slot, 0
                    ' needs an enrolment or a make-up permission, and -1 needs a booking.
                    Attesa = SQLr("APrenotazione")
                    Singola = SQLr("Singola")
                    ID_Iscrizione = SQLr("ID_Iscrizione")
                    ID_Prenotazione = SQLr("ID_Prenotazione")
                    Condizione_Tipo_Presenza = ""
                    Dim Tolleranza As Object = SQLr("Tolleranza")
                    ' A course with Tolleranza 0 falls back to the general setting
                    ' Impostazioni(37), so a zero on the course does not mean there is no grace
                    ' period.
                    If Tolleranza = 0 Then Tolleranza = Impostazioni(37)
                    Orario_Giusto = False
                    ' The two origins differ in which tables define limits and bands and in how
                    ' the row is addressed later: subscription rows by Codice_Iscrizione and
                    ' structure, the others by ID_Prenotazione.
                    If SQLr("Origine") = "Abbonamento" Then

                        ' TOP 1 has no ORDER BY, so if several rows match, the loop keeps
                        ' whichever one the server returns; with no row, DDFreq and ID_Intervallo
                        ' stay Nothing.
                        SQL = "SELECT TOP 1 FrequenzaDD, ID_Intervallo " &
                            " FROM Abbonamenti_Strutture " &
                            " WHERE Codice_Abbonamento=" & CChrQ(SQLr("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(ID_Corso)
                        SQLr1 = GetReaderFromSQL(SQL, 30)
                        If SQLr1.HasRows = True Then
                            While SQLr1.Read
                                DDFreq = SQLr1("FrequenzaDD")
                                ID_Intervallo = SQLr1("ID_Intervallo")
                            End While
                        End If
                        SQLr1.Close()

                        ' The limit applies only when both a positive visit count and an interval
                        ' are configured. Presences between the interval's start and end dates
                        ' come from Conta_Presenze_Prenotazioni_Periodo when Impostazioni(188) is
                        ' set, and from Conta_Presenze_Periodo otherwise. For example, DDFreq 2
                        ' with 2 presences rejects the entry, while 1 presence lets it continue.
                        If DDFreq > 0 And ID_Intervallo > 0 Then
                            DataInizio = Cerca_Data_Inizio(ID_Intervallo)
                            DataFine = Cerca_Data_Fine(ID_Intervallo)
                            If Impostazioni(188) Then
                                Presenze = Conta_Presenze_Prenotazioni_Periodo(Codice, ID_Intervallo, DataInizio, DataFine, SQLr("Codice_Iscrizione"), 0, ID_Corso, 0)
                            Else
                                Presenze = Conta_Presenze_Periodo(Codice, ID_Intervallo, DataInizio, DataFine, SQLr("Codice_Iscrizione"), 0, ID_Corso, 0)
                            End If
                            If Presenze >= DDFreq Then
                                Orario_Giusto = True
                            End If
                        End If

                        ' On a holiday the row is rejected whatever its bands say, and the band
                        ' checks below are skipped because each of them first requires
                        ' Orario_Giusto to be False.
                        If Festivita Then
                            Orario_Giusto = True
                        End If

                        'Cerca tra le fasce orari generali
                        If Orario_Giusto = False AndAlso DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(SQLr("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(ID_Corso)) > 0 AndAlso
                        DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(SQLr("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(ID_Corso) & " And DDSettimana=" & Num_SqlQ(WDay) &
                               " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then

                            'Verifica in caso di festività

                            If Giorno_Festivo(2, Today, Nothing, Nothing) Then

                                ' Reached only when the subscription has weekday bands for this
                                ' course and none for WDay contains OraEntrata; a band runs from
                                ' Fascia_Ini minus Tolleranza minutes up to Fascia_Fin. With a
                                ' 09:00–11:00 band and Tolleranza 15, entry 08:50 matches but
                                ' 08:40 does not. On a day Giorno_Festivo mode 2 reports, bands
                                ' with DDSettimana 8 get a second chance; otherwise the mismatch
                                ' rejects directly.
                                If DExistsQ("*", "Giorni_DD_Fasce_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(SQLr("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(ID_Corso) & " And DDSettimana=8" &
                                       " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then

                                    Orario_Giusto = True

                                End If
                            Else
                                Orario_Giusto = True
                            End If
                        End If

                        'Cerca tra le fasce orari generali
                        If Orario_Giusto = False AndAlso DExistsQ("*", "FasceOrarie_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(SQLr("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(ID_Corso)) > 0 AndAlso
                        DExistsQ("*", "FasceOrarie_Abbonamenti_Righe", "Codice_Abbonamento=" & CChrQ(SQLr("Codice_Abbonamento")) & " And Codice_Struttura=" & CChrQ(ID_Corso) &
                               " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then

                            ' General bands work like the weekday ones but ignore the day; a
                            ' subscription with no such rows gets no restriction from this check.
                            Orario_Giusto = True

                        End If

                        ' Appended to every later UPDATE for this row, so the outcome is written
                        ' to all confirmed, non-external subscription rows with the same enrolment
                        ' and structure, not only to the row being read.
                        Condizione_Strutture = " WHERE Origine='Abbonamento' AND Codice_Iscrizione=" & CChrQ(SQLr("Codice_Iscrizione")) & " And Codice_Struttura=" & CChrQ(ID_Corso) &
                                           " AND Esterna=0" &
                                           " AND Conferma<>0"

                    Else

                        ' The limit source is chosen in a fixed order: PacchettoM first, then
                        ' Pacchetto, and only when both are null or empty, the Gestione_Aggiunte
                        ' record.
                        If Not Nullo_Vuoto(SQLr("Codice_PacchettoM")) Then

                            DDFreq = DLookupQ("FrequenzaDD", "Strutture_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(SQLr("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(ID_Corso), Nothing)
                            ID_Intervallo = DLookupQ("ID_Intervallo", "Strutture_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(SQLr("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(ID_Corso), Nothing)

                        ElseIf Not Nullo_Vuoto(SQLr("Codice_Pacchetto")) Then

                            DDFreq = DLookupQ("FrequenzaDD", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(SQLr("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(ID_Corso), Nothing)
                            ID_Intervallo = DLookupQ("ID_Intervallo", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(SQLr("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(ID_Corso), Nothing)

                        Else

                            ' A plain Aggiunta keeps its limit on the Gestione_Aggiunte row whose
                            ' ID equals the row's ID_Prenotazione.
                            DDFreq = DLookupQ("FrequenzaDD", "Gestione_Aggiunte", "ID=" & Num_SqlQ(SQLr("ID_Prenotazione")), Nothing)
                            ID_Intervallo = DLookupQ("ID_Intervallo", "Gestione_Aggiunte", "ID=" & Num_SqlQ(SQLr("ID_Prenotazione")), Nothing)

                        End If

                        If DDFreq > 0 And ID_Intervallo > 0 Then
                            DataInizio = Cerca_Data_Inizio(ID_Intervallo)
                            DataFine = Cerca_Data_Fine(ID_Intervallo)
                            If Impostazioni(188) Then
                                ' Unlike the subscription branch, presences here are counted by
                                ' ID_Prenotazione, and no Codice_Iscrizione is passed.
                                Presenze = Conta_Presenze_Prenotazioni_Periodo(Codice, ID_Intervallo, DataInizio, DataFine, Nothing, SQLr("ID_Prenotazione"), ID_Corso, 0)
                            Else
                                Presenze = Conta_Presenze_Periodo(Codice, ID_Intervallo, DataInizio, DataFine, Nothing, SQLr("ID_Prenotazione"), ID_Corso, 0)
                            End If
                            If Presenze >= DDFreq Then
                                Orario_Giusto = True
                            End If
                        End If

                        ' The same holiday rule as for subscriptions, applied after the frequency
                        ' check.
                        If Festivita Then
                            Orario_Giusto = True
                        End If

                        'Cerca tra le fasce orari generali
                        If Orario_Giusto = False Then

                            ' The same package order picks the band rows. Multiple packages share
                            ' the Giorni_DD_Fasce_Pacchetti_Righe table, with the
                            ' Codice_PacchettoM value compared against its Codice_Pacchetto
                            ' column.
                            If Not Nullo_Vuoto(SQLr("Codice_PacchettoM")) Then

                                If DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(SQLr("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(ID_Corso)) > 0 AndAlso
                            DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(SQLr("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(ID_Corso) & " And DDSettimana=" & Num_SqlQ(WDay) &
                            " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then

                                    'Verifica in caso di festività
                                    If Giorno_Festivo(2, Today, Nothing, Nothing) Then

                                        If DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(SQLr("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(ID_Corso) & " And DDSettimana=8" &
                                               " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then

                                            Orario_Giusto = True

                                        End If
                                    Else
                                        ' Weekday bands exist and none matches, and the day is not
                                        ' reported by Giorno_Festivo mode 2, so the row is
                                        ' rejected straight away.
                                        Orario_Giusto = True
                                    End If
                                End If

                            ElseIf Not Nullo_Vuoto(SQLr("Codice_Pacchetto")) Then

                                If DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(SQLr("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(ID_Corso)) > 0 AndAlso
                            DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(SQLr("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(ID_Corso) & " And DDSettimana=" & Num_SqlQ(WDay) &
                            " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then

                                    'Verifica in caso di festività
                                    If Giorno_Festivo(2, Today, Nothing, Nothing) Then

                                        If DExistsQ("*", "Giorni_DD_Fasce_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(SQLr("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(ID_Corso) & " And DDSettimana=8" &
                                               " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then

                                            Orario_Giusto = True

                                        End If
                                    Else
                                        Orario_Giusto = True
                                    End If
                                End If

                            Else

                                ' Rows without a package use the bands attached to the Aggiunta
                                ' itself, keyed by ID_Aggiunta, with the same day-8 holiday rule.
                                If DExistsQ("*", "Giorni_DD_Fasce_Aggiunte_Righe", "ID_Aggiunta=" & Num_SqlQ(SQLr("ID_Prenotazione"))) > 0 AndAlso
                            DExistsQ("*", "Giorni_DD_Fasce_Aggiunte_Righe", "ID_Aggiunta=" & Num_SqlQ(SQLr("ID_Prenotazione")) & " And DDSettimana=" & Num_SqlQ(WDay) &
                            " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then

                                    'Verifica in caso di festività
                                    If Giorno_Festivo(2, Today, Nothing, Nothing) Then

                                        If DExistsQ("*", "Giorni_DD_Fasce_Aggiunte_Righe", "ID_Aggiunta=" & Num_SqlQ(SQLr("ID_Prenotazione")) &
                                               " And DDSettimana=8" &
                                               " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then

                                            Orario_Giusto = True

                                        End If
                                    Else
                                        Orario_Giusto = True
                                    End If
                                End If
                            End If
                        End If

                        ' General, day-independent bands for the same three sources; a source with
                        ' no band rows places no limit here.
                        If Orario_Giusto = False Then

                            If Not Nullo_Vuoto(SQLr("Codice_PacchettoM")) Then

                                If DExistsQ("*", "FasceOrarie_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(SQLr("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(ID_Corso)) > 0 AndAlso
                               DExistsQ("*", "FasceOrarie_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(SQLr("Codice_PacchettoM")) & " And Codice_Struttura=" & CChrQ(ID_Corso) &
                               " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then

                                    Orario_Giusto = True

                                End If

                            ElseIf Not Nullo_Vuoto(SQLr("Codice_Pacchetto")) Then

                                If DExistsQ("*", "FasceOrarie_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(SQLr("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(ID_Corso)) > 0 AndAlso
                               DExistsQ("*", "FasceOrarie_Pacchetti_Righe", "Codice_Pacchetto=" & CChrQ(SQLr("Codice_Pacchetto")) & " And Codice_Struttura=" & CChrQ(ID_Corso) &
                               " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then

                                    Orario_Giusto = True

                                End If

                            Else

                                If DExistsQ("*", "FasceOrarie_Aggiunte_Righe", "ID_Aggiunta=" & Num_SqlQ(SQLr("ID_Prenotazione"))) > 0 AndAlso
                               DExistsQ("*", "FasceOrarie_Aggiunte_Righe", "ID_Aggiunta=" & Num_SqlQ(SQLr("ID_Prenotazione")) &
                               " And DATEADD(minute, -" & Tolleranza & ", Fascia_Ini)<=" & Ora_SqlG(OraEntrata) & " And Fascia_Fin>=" & Ora_SqlG(OraEntrata)) = 0 Then

                                    Orario_Giusto = True

                                End If
                            End If

                        End If

                        ' Rows of this branch are addressed by Origine 'Aggiunta' and
                        ' ID_Prenotazione in all later updates.
                        Condizione_Strutture = " WHERE Origine='Aggiunta' AND ID_Prenotazione=" & Num_SqlQ(SQLr("ID_Prenotazione")) &
                                           " AND Esterna=0" &
                                           " AND Conferma<>0"

                    End If

                    'Verifica periodi non prenotabili
                    If Orario_Giusto = False Then

                        ' WDay is recomputed from today with Monday as day 1. Because it is a
                        ' parameter, it stays overwritten for the rest of the run, so later rows'
                        ' band checks and the timetable query use this value instead of the
                        ' caller's.
                        WDay = Weekday(Today, FirstDayOfWeek.Monday)

                        'Cerca Area
                        SQL = "SELECT TOP 1 Codice_Area " &
                            " FROM Anagrafica_Corsi " &
                            " WHERE Codice_Corso=" & CChrQ(ID_Corso)
                        ' Only the course's Codice_Area is read here; it widens the non-bookable
                        ' period search.
                        SQLr1 = GetReaderFromSQL(SQL, 30)
                        If SQLr1.HasRows = True Then
                            While SQLr1.Read
                                ID_Area = SQLr1("Codice_Area")
                            End While
                        End If
                        SQLr1.Close()

                        ' A period can target the course, its area or Codice '00000'; when the
                        ' course has no area, only the course code and '00000' are matched.
                        If Nullo_Vuoto(ID_Area) Then
                            Condizione_Tipo_Presenza = "(Codice=" & CChrQ(ID_Corso) & " OR Codice='00000')"
                        Else
                            Condizione_Tipo_Presenza = "(Codice=" & CChrQ(ID_Corso) & " OR Codice='00000' OR Codice=" & CChrQ(ID_Area) & ")"
                        End If

                        ' A match needs GiornoSettimana 0 or today's weekday, today within
                        ' Data_Inizio–Data_Fine, and OraEntrata from Ora_Inizio up to but not
                        ' including Ora_Fine.
                        SQL = "SELECT TOP 1 ID, Motivo " &
                            " FROM Periodi_NonPrenotabili " &
                            " WHERE " & Condizione_Tipo_Presenza & " AND (GiornoSettimana=0 OR GiornoSettimana=" & Num_SqlQ(WDay) & ")" &
                            " AND Data_Inizio<=" & Data_SqlQ(Today) &
                            " AND Data_Fine>=" & Data_SqlQ(Today) &
                            " AND Ora_Inizio<=" & Ora_SqlG(OraEntrata) &
                            " AND Ora_Fine>" & Ora_SqlG(OraEntrata)
                        SQLr1 = GetReaderFromSQL(SQL, 30)
                        ' Only whether a row exists matters; ID and Motivo are never read, and any
                        ' hit rejects the row.
                        If SQLr1.HasRows Then Orario_Giusto = True
                        SQLr1.Close()

                    End If

                    ' Last gate: a row still passing must match the instructors' timetable or,
                    ' when the course has none, an existing booking.
                    If Orario_Giusto = False Then

                        'Verifica la presenza dell'ID Corso e del giorno settimanale nell'orario degli Istruttori
                        'altrimenti Esce e lascia il flag Conferma a 0 (quindi non valido) ma senza indicare assenza
                        Dim Num_Istruttori_Programmati As Integer
                        ' The DExistsQ result is used as a count of the course's timetable rows;
                        ' zero sends the row to the booking path below.
                        Num_Istruttori_Programmati = DExistsQ("*", "Orario_Istruttori_Corsi", "Codice_Corso=" & CChrQ(ID_Corso))

                        ' Declared with an initializer, so it is reset to 0 for each row and is
                        ' only set from a matching booking.
                        Dim Ingresso_Scalato_2 As Integer = 0

                        If Num_Istruttori_Programmati > 0 Then

                            'Verifica orari
                            SQL = "SELECT DISTINCT ID, DaOre, AOre "
                            SQL += "FROM Orario_Istruttori_Corsi "
                            SQL += "WHERE Codice_Corso=" & CChrQ(ID_Corso) & " AND "
                            ' A slot applies either on its weekday or on a specific
                            ' Data_Selezione, and today must fall within its DaData–AData
                            ' validity.
                            SQL += "(GiornoSettimana=" & Num_SqlQ(WDay) & " OR Data_Selezione=" & Data_SqlQ(Today) & ") AND "
                            SQL += "(DaData<=" & Data_SqlQ(Today) & " AND AData>=" & Data_SqlQ(Today) & ") AND "
                            ' Only the start is moved back by Tolleranza: with slot 18:00–19:00
                            ' and Tolleranza 10, entry 17:52 matches and 19:05 does not.
                            SQL += "(DATEADD(minute, -" & Tolleranza & ", DaOre)<=" & Ora_SqlG(OraEntrata) & " AND AOre>=" & Ora_SqlG(OraEntrata) & ")"


                            SQLr1 = GetReaderFromSQL(SQL, 30)
                            If SQLr1.HasRows Then

                                ' Star_Ok records success when APrenotazione is 1 or 0, Attesa_Ok
                                ' when it is -1, and Trovato2 stops the slot loop once a decision
                                ' is reached.
                                Dim Star_Ok As Boolean = False
                                Dim Attesa_Ok As Boolean = False
                                Dim Trovato2 As Boolean = False

                                ' And evaluates both operands, so Read runs once more before the
                                ' loop exits after a decision; nothing after the loop reads
                                ' SQLr1's row, so the saved DaOre and AOre are unaffected.
                                While SQLr1.Read And Trovato2 = False
                                    ID_Corso_Orario = SQLr1("ID")

                                    ' APrenotazione 1 accepts the first matching slot and stores
                                    ' it widened by Tolleranza on both sides; slot 18:00–19:00
                                    ' with Tolleranza 10 becomes 17:50–19:10.
                                    If Attesa = 1 Then

                                        Star_Ok = True
                                        Trovato2 = True

                                        DaOre = DateAddBW("n", -Tolleranza, SQLr1("DaOre"))
                                        AOre = DateAddBW("n", Tolleranza, SQLr1("AOre"))

                                    ElseIf Attesa = 0 Then

                                        ' These values reach the table only if a later step sets
                                        ' Star_Ok; a rejected row gets no time update.
                                        DaOre = DateAddBW("n", -Tolleranza, SQLr1("DaOre"))
                                        AOre = DateAddBW("n", Tolleranza, SQLr1("AOre"))

                                        ' Enrolment lookups are narrowed to the row's enrolment
                                        ' when ID_Iscrizione is non-zero, else to its Aggiunta,
                                        ' and else not narrowed at all.
                                        Condizione_Tipo_Presenza = ""
                                        If ID_Iscrizione <> 0 Then
                                            Condizione_Tipo_Presenza = " AND ID_Iscrizione=" & Num_SqlQ(ID_Iscrizione)
                                        ElseIf ID_Prenotazione <> 0 Then
                                            Condizione_Tipo_Presenza = " AND ID_Aggiunta=" & Num_SqlQ(ID_Prenotazione)
                                        End If

                                        'Verifica se il cliente ha un permesso speciale settimanale (recupero di un'assenza di un abbonamento forfait)
                                        If DExistsQ("*", "Clienti_Recuperi_Corsi", "Codice_Cliente=" & CChrQ(Codice) & " AND Codice_Corso=" & CChrQ(ID_Corso) & " AND ID_Corso=" & Num_SqlQ(ID_Corso_Orario) &
                                                    " And Data_Inizio<=" & Data_SqlQ(Today) & " And Data_Fine>=" & Data_SqlQ(Today)) > 0 Then

                                            ' A Clienti_Recuperi_Corsi entry valid today for this
                                            ' exact slot admits the customer without any enrolment
                                            ' check.
                                            Star_Ok = True
                                            Trovato2 = True

                                        End If

                                        If Trovato2 = False Then
                                            ' With no enrolled frequency row for the course under
                                            ' that filter, Trovato2 ends the loop with Star_Ok
                                            ' False, which leads to Singola=-1. With an enrolment,
                                            ' a slot is accepted only if it is enrolled with InUso
                                            ' set and Giorno_Festivo mode 1 does not flag today
                                            ' for this course at the slot's start; otherwise the
                                            ' next slot is tried.
                                            If DExistsQ("*", "Clienti_Frequenze_Corsi", "Codice_Cliente=" & CChrQ(Codice) & " AND Codice_Corso=" & CChrQ(ID_Corso) & " AND Enroll<>0 " & Condizione_Tipo_Presenza) > 0 Then

                                                'Verifica che non vi siano corsi esclusi dalla prenotazione corsi in base alla prenotazione effettuata 
                                                If DExistsQ("*", "Clienti_Frequenze_Corsi", "Codice_Cliente=" & CChrQ(Codice) & " AND Codice_Corso=" & CChrQ(ID_Corso) & " AND ID_Corso=" & Num_SqlQ(ID_Corso_Orario) &
                                                        " AND Enroll<>0 AND InUso<>0 " & Condizione_Tipo_Presenza) > 0 Then

                                                    'Verifica se è festa ma l'orario del Corso è anche nei festivi
                                                    If Not Giorno_Festivo(1, Today, ID_Corso, SQLr1("DaOre")) Then

                                                        'Vuol dire che il cliente è regolarmente iscritto al corso, può entrare
                                                        Star_Ok = True
                                                        Trovato2 = True

                                                        DaOre = DateAddBW("n", -Tolleranza, SQLr1("DaOre"))
                                                        AOre = DateAddBW("n", Tolleranza, SQLr1("AOre"))

                                                    End If
                                                End If

                                            Else

                                                Trovato2 = True

                                            End If
                                        End If
                                    ElseIf Attesa = -1 Then
                                        ' With Singola positive, the row already carries its
                                        ' booked times, so the slot only has to exist; acceptance
                                        ' depends on the booked window, compared here in code
                                        ' rather than in SQL.
                                        If Singola > 0 Then

                                            ' The stored DaOre is Pren_DaOre less Tolleranza, and
                                            ' the check uses it as it is. With
                                            ' Pren_DaOre 10:00 and Tolleranza 15, 09:45 is stored
                                            ' and entry is accepted from 09:45. AOre is not
                                            ' extended.
                                            DaOre = DateAddBW("n", -Tolleranza, SQLr("Pren_DaOre"))
                                            AOre = SQLr("Pren_AOre")
                                            If (DaOre <= OraEntrata And AOre >= OraEntrata) Then
                                                Attesa_Ok = True
                                                Trovato2 = True
                                            End If

                                        Else

                                            ' Otherwise a booking with Enroll set must exist today
                                            ' in Gestione_Prenotazioni_Corsi for this very slot.
                                            SQL = "SELECT ID, Ingresso_Scalato " &
                                              " FROM Gestione_Prenotazioni_Corsi " &
                                              " WHERE Enroll<>0 And " &
                                              "Codice_Cliente=" & CChrQ(Codice) & " AND Data_Prenotazione=" & Data_SqlQ(Today) &
                                              " And ID_Corso=" & Num_SqlQ(ID_Corso_Orario)

                                            If SQLr("Origine") = "Abbonamento" Then
                                                ' The filter uses the enrolment code and id only
                                                ' when ID_Iscrizione is positive, or the Aggiunta
                                                ' only when ID_Prenotazione is positive; otherwise
                                                ' the customer's bookings for the slot are not
                                                ' narrowed further.
                                                If ID_Iscrizione > 0 Then
                                                    SQL += " AND Gestione_Prenotazioni_Corsi.Codice_Iscrizione=" & CChrQ(SQLr("Codice_Iscrizione")) & " AND Gestione_Prenotazioni_Corsi.ID_Iscrizione=" & ID_Iscrizione
                                                End If
                                            Else
                                                If ID_Prenotazione > 0 Then
                                                    SQL += " AND Gestione_Prenotazioni_Corsi.ID_Aggiunta=" & ID_Prenotazione
                                                End If
                                            End If
                                            SQLr2 = GetReaderFromSQL(SQL, 30)
                                            If SQLr2.HasRows Then
                                                ' If several bookings match, the Ingresso_Scalato of
                                                ' the last one read remains; the times come from the
                                                ' timetable slot, widened by Tolleranza on both
                                                ' sides.
                                                While SQLr2.Read
                                                    Attesa_Ok = True
                                                    Trovato2 = True

                                                    Ingresso_Scalato_2 = SQLr2("Ingresso_Scalato")
                                                    DaOre = DateAddBW("n", -Tolleranza, SQLr1("DaOre"))
                                                    AOre = DateAddBW("n", Tolleranza, SQLr1("AOre"))
                                                End While
                                            End If
                                            SQLr2.Close()
                                        End If
                                    End If

                                End While

                                ' After the loop the outcome is written once. Failures get a
                                ' Singola code showing which rule failed (-1 for APrenotazione 0
                                ' or 1, -2 for -1), and successes get the window that later credit
                                ' handling relies on.
                                If Attesa >= 0 Then
                                    If Star_Ok = False Then
                                        'Non trovato un orario nei Periodi delle Prenotazioni Corsi del Client oppure non è scaricato il relativo credito
                                        SQL = "UPDATE wTmp_Presenze_Strutture "
                                        SQL += " SET Conferma=0, Singola=-1 "
                                        SQL += Condizione_Strutture
                                        RunCommandFromSQL(SQL, 30)
                                    Else
                                        'Aggiorna l'orario per consentire il regolamento del Credito ed eventuale ricevicola
                                        SQL = "UPDATE wTmp_Presenze_Strutture "
                                        SQL += " SET DaOre=" & Ora_SqlG(DaOre) & ", AOre=" & Ora_SqlG(AOre)
                                        SQL += Condizione_Strutture

                                        RunCommandFromSQL(SQL, 30)
                                    End If
                                ElseIf Attesa = -1 Then
                                    If Attesa_Ok = False Then
                                        'Non trovato un orario nei Periodi delle Prenotazioni Corsi del Client oppure non è scaricato il relativo credito
                                        SQL = "UPDATE wTmp_Presenze_Strutture "
                                        SQL += "SET Conferma=0, Singola=-2 "
                                        SQL += Condizione_Strutture
                                        RunCommandFromSQL(SQL, 30)
                                    Else
                                        'Aggiorna l'orario per consentire il regolamento del Credito ed eventuale ricevicola
                                        SQL = "UPDATE wTmp_Presenze_Strutture "
                                        ' Singola=1 together with Ingresso_Scalato marks the row
                                        ' as backed by a booking.
                                        SQL += " SET DaOre=" & Ora_SqlG(DaOre) & ", AOre=" & Ora_SqlG(AOre) & ", Singola=1, Ingresso_Scalato=" & Num_SqlQ(Ingresso_Scalato_2)
                                        SQL += Condizione_Strutture

                                        RunCommandFromSQL(SQL, 30)
                                    End If
                                End If

                            Else
                                'Non trovato un orario giusto... Esce
                                SQL = "UPDATE wTmp_Presenze_Strutture "
                                ' No timetable slot covers OraEntrata today, so the row is
                                ' rejected with no Singola code.
                                SQL += " SET Conferma=0 "
                                SQL += Condizione_Strutture

                                RunCommandFromSQL(SQL, 30)
                            End If
                            SQLr1.Close()

                        ElseIf Attesa Then

                            'Vuol dire che l'ID dell'allenamento non è presente nell'orario degl'Istruttori
                            'ma si sta eseguendo una verifica di attesa be in campo la prenotazione, non lo può 
                            'fare se esce subito perchè mancante nell'orario Istruttori

                            If Singola > 0 Then

                                ' This path runs when the course has no timetable rows and
                                ' APrenotazione is non-zero, since Attesa is tested as a Boolean.
                                ' With APrenotazione 0 and no timetable, neither branch runs and
                                ' the row keeps its current Conferma.
                                DaOre = SQLr("Pren_DaOre")
                                AOre = SQLr("Pren_AOre")
                                ' Only the start is widened, both for the test and for the stored
                                ' value: booking 10:00–11:00 with Tolleranza 15 admits entry 09:50
                                ' and writes 09:45–11:00.
                                If Not (DateAddBW("n", -Tolleranza, DaOre) <= OraEntrata And AOre >= OraEntrata) Then
                                    'Non trovato un orario giusto... Esce
                                    SQL = "UPDATE wTmp_Presenze_Strutture "
                                    SQL += " SET Conferma=0 "
                                    SQL += Condizione_Strutture

                                    RunCommandFromSQL(SQL, 30)
                                Else

                                    DaOre = DateAddBW("n", -Tolleranza, DaOre)

                                    'Aggiorna l'orario per consentire il regolamento del Credito ed eventuale ricevicola
                                    SQL = "UPDATE wTmp_Presenze_Strutture "
                                    ' Ingresso_Scalato_2 is still 0 on this path, so the row is
                                    ' written with Ingresso_Scalato 0.
                                    SQL += " SET DaOre=" & Ora_SqlG(DaOre) & ", AOre=" & Ora_SqlG(AOre) & ", Singola=1, Ingresso_Scalato=" & Num_SqlQ(Ingresso_Scalato_2)
                                    SQL += Condizione_Strutture

                                    RunCommandFromSQL(SQL, 30)
                                End If

                            Else

                                Ingresso_Scalato_2 = 0
                                ' Without booked times on the row, the customer's bookings for
                                ' today are searched through Booking_Clienti joined to
                                ' Gestione_Prenotazioni on ID_PivotPrenotazione. The course is
                                ' matched through Codice2, and OraEntrata must fall inside the
                                ' booking with its start moved back by Tolleranza.
                                SQL = "SELECT Gestione_Prenotazioni.DaOre, Gestione_Prenotazioni.AOre, Booking_Clienti.Ingresso_Scalato "
                                SQL += " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione "
                                SQL += " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Codice) & " AND Gestione_Prenotazioni.Codice2=" & CChrQ(ID_Corso) &
                                         " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(Today) &
                                         " AND DATEADD(minute, -" & Tolleranza & ", Gestione_Prenotazioni.DaOre)<=" & Ora_SqlG(OraEntrata) &
                                         " AND Gestione_Prenotazioni.AOre>=" & Ora_SqlG(OraEntrata)
                                If SQLr("Origine") = "Abbonamento" Then
                                    If ID_Iscrizione > 0 Then
                                        SQL += " AND Booking_Clienti.Codice_Iscrizione=" & CChrQ(SQLr("Codice_Iscrizione")) & " AND Booking_Clienti.ID_Iscrizione=" & ID_Iscrizione
                                    End If
                                Else
                                    If ID_Prenotazione > 0 Then
                                        SQL += " AND Booking_Clienti.ID_Aggiunta=" & ID_Prenotazione
                                    End If
                                End If
                                ' Ordering by start time means the update loop writes the
                                ' latest-starting match last, so its values remain. With
                                ' Tolleranza 15, bookings 10:00–11:00 and 10:30–11:30 both match
                                ' entry 10:35, leaving 10:15–11:45.
                                SQL += " ORDER BY Gestione_Prenotazioni.DaOre"
                                SQLr1 = GetReaderFromSQL(SQL, 30)
                                If SQLr1.HasRows Then

                                    While SQLr1.Read


                                        Ingresso_Scalato_2 = SQLr1("Ingresso_Scalato")

                                        DaOre = DateAddBW("n", -Tolleranza, SQLr1("DaOre"))
                                        AOre = DateAddBW("n", Tolleranza, SQLr1("AOre"))

                                        'Aggiorna l'orario per consentire il regolamento del Credito ed eventuale ricevicola
                                        SQL = "UPDATE wTmp_Presenze_Strutture "
                                        SQL += " SET DaOre=" & Ora_SqlG(DaOre) & ", AOre=" & Ora_SqlG(AOre) &
                                            ", Singola=1, Ingresso_Scalato=" & Num_SqlQ(Ingresso_Scalato_2)
                                        SQL += Condizione_Strutture

                                        RunCommandFromSQL(SQL, 30)

                                    End While
                                Else
                                    'Non trovato un orario giusto... Esce
                                    SQL = "UPDATE wTmp_Presenze_Strutture "
                                    ' No booking covers the entry time, so the row is rejected.
                                    SQL += " SET Conferma=0 "
                                    SQL += Condizione_Strutture

                                    RunCommandFromSQL(SQL, 30)
                                End If
                                SQLr1.Close()

                            End If
                        End If
                    Else
                        ' Any earlier check that set Orario_Giusto ends here, clearing Conferma on
                        ' every row matched by Condizione_Strutture.
                        SQL = "UPDATE wTmp_Presenze_Strutture "
                        SQL += " SET Conferma=0 "
                        SQL += Condizione_Strutture

                        RunCommandFromSQL(SQL, 30)
                    End If
                End While
            End If
            ' On the normal path the outer reader is closed here, after all nested readers have
            ' already been closed inside the loop.
            SQLr.Close()

            SQLr = Nothing
            SQLr1 = Nothing
            SQLr2 = Nothing

        Catch ex As Exception
            ' Nested readers are closed before the outer one. The exception is only appended to
            ' sError_Glo and not rethrown, so rows updated before the failure keep their new
            ' values, and the rows not yet reached stay unchecked.
            If SQLr2 IsNot Nothing AndAlso Not SQLr2.IsClosed Then SQLr2.Close()
            If SQLr1 IsNot Nothing AndAlso Not SQLr1.IsClosed Then SQLr1.Close()
            If SQLr IsNot Nothing AndAlso Not SQLr.IsClosed Then SQLr.Close()
            sError_Glo += GetErrorLog(ex)
        End Try

    End Function

End Class
