' Recomputes the end dates and expired flags of enrollment or add-on records, starting each time
' from the stored original end date. Op 4 works on the structure rows of one enrollment and then
' rolls their earliest start, latest end and expiry state up into the enrollment header. Op 5
' works on one add-on, or on every add-on of its package. For each row the end is pushed out by
' bonus months or days, then by the days that excluded periods and recoverable suspensions overlap
' the validity window, and finally capped at a yearly fixed deadline when one exists. Periods are
' staged in a work table tagged with a random session number, read back in start order and deleted
' again after each row.
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports MailKit.Net.Smtp
Imports MimeKitSmtpClient = MailKit.Net.Smtp.SmtpClient

Partial Public Class clsWebClass
#Region "Header Functions"
    ''' <summary>
    ''' Returns 1 when the chosen branch completes, and also for any op other than 4 or 5, which
    ''' does nothing. Returns 0 after an error, which is logged and recorded in TuttoOK and
    ''' MsgErrore. All arguments are ByRef: Data1 and Data2 are overwritten as loop state while
    ''' periods are merged, and Iscrizione, Aggiunta and ID_Pacchetto are reassigned from the rows
    ''' read, so the caller sees the last row's values. ID is not read.
    ''' </summary>
    Private Function Aggiorna_DateFine(ByRef op As Object, ByRef Data1 As Object, ByRef Data2 As Object,
                                       ByRef Iscrizione As Object, ByRef Aggiunta As Object,
                                       ByRef ID As Object, ByRef ID_Pacchetto As Object) As Short
        Dim NomeFunzione As String = "Aggiorna_DateFine"

        ' Most locals are Object, so the comparisons and date arithmetic below rely on late-bound
        ' conversion of the database values.
        Dim strSQL As String
        Dim rsTmp As SqlDataReader
        Dim Scadenza_Fissa As Object
        Dim Anni As Object
        Dim rsTmp_Filtro As SqlDataReader
        Dim Conta_Sospesi As Object
        Dim Codice_Cliente As Object
        Dim Scadenza_Annuale As Object
        Dim Data_Fine_Orig As Object
        Dim Data_Fine As Object
        Dim Data_Inizio As Object
        Dim Codice_Pacchetto As Object
        Dim Codice_PacchettoM As Object
        Dim Condizione As String
        Dim UMTemporale_Omaggio As Object
        Dim Durata_Omaggio As Object
        Dim Data_Fine_Corente As Date
        Dim Sospeso_Oggi As Object
        Dim NumeroCorsi As Object

        ' Today's date, which has no time part.
        Data_Fine_Corente = Today

        Try
            ' Reuses the shared connection cnGlob, setting its connection string and opening it
            ' only when it is not already open.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' ID_Sessione is class-level state; a fresh number per call tags this call's rows in
            ' the work table, and Condizione is the matching filter used when those rows are read
            ' and deleted.
            ID_Sessione = Genera_Random()

            Condizione = " ID_Sessione=" & ID_Sessione

            NumeroCorsi = 1

            Select Case op
                ' Op 4 selects the structure rows of one enrollment that have Sedute=0 or sessions
                ' left, are not closed, have an end date, and have Punti=0 or points left. GROUP
                ' BY collapses duplicate combinations, and ordering by Data_Fine_Orig handles the
                ' earliest-ending rows first.
                Case 4
                    strSQL = "SELECT Iscrizioni_Strutture.Codice_Iscrizione, " &
                             "Iscrizioni_Strutture.Codice_Cliente, " &
                             "Iscrizioni_Strutture.Data_Inizio, Iscrizioni_Strutture.Data_Fine, " &
                             "Iscrizioni_Strutture.Data_Fine_Orig, " &
                             "Gestione_Iscrizioni.UMTemporale_Omaggio, " &
                             "Gestione_Iscrizioni.Durata_Omaggio, " &
                             "Anagrafica_Abbonamenti.Scadenza_Fissa " &
                             " FROM Iscrizioni_Strutture INNER JOIN " &
                             "Gestione_Iscrizioni ON Iscrizioni_Strutture.Codice_Iscrizione=Gestione_Iscrizioni.Codice_Iscrizione INNER JOIN " &
                             "Anagrafica_Abbonamenti ON Gestione_Iscrizioni.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " &
                             " WHERE ((Iscrizioni_Strutture.Sedute=0) OR " &
                             "(Iscrizioni_Strutture.Sedute-Iscrizioni_Strutture.SeduteFatte>0)) AND " &
                             "Iscrizioni_Strutture.Codice_Iscrizione=" & Testo_SqlQ(Iscrizione) & " AND " &
                             "Iscrizioni_Strutture.Chiusa=0 AND " &
                             "Iscrizioni_Strutture.Data_Fine Is Not Null AND " &
                             "(Gestione_Iscrizioni.Punti=0 OR (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti>0)) " &
                             " GROUP BY Iscrizioni_Strutture.Codice_Iscrizione, " &
                             "Iscrizioni_Strutture.Codice_Cliente, " &
                             "Iscrizioni_Strutture.Data_Inizio, " &
                             "Iscrizioni_Strutture.Data_Fine, " &
                             "Iscrizioni_Strutture.Data_Fine_Orig, " &
                             "Gestione_Iscrizioni.UMTemporale_Omaggio, " &
                             "Gestione_Iscrizioni.Durata_Omaggio, " &
                             "Anagrafica_Abbonamenti.Scadenza_Fissa " &
                             " ORDER BY Iscrizioni_Strutture.Data_Fine_Orig"

                    rsTmp = GetReaderFromSQL(strSQL, Nothing, 30)
                    If rsTmp.HasRows Then
                        While rsTmp.Read()
                            Scadenza_Fissa = rsTmp("Scadenza_Fissa")
                            Codice_Cliente = rsTmp("Codice_Cliente")
                            Data_Inizio = rsTmp("Data_Inizio")
                            ' With a fixed day and month of expiry, the yearly cap is that day in
                            ' the start year, or in the next year if the start falls after it.
                            ' Example: fixed 31/08 and start 15/09/2023 give 31/08/2023 < start,
                            ' so Anni = 2024 and the cap is 31/08/2024; start 10/03/2023 gives a
                            ' cap of 31/08/2023.
                            If Not Nullo_Vuoto(Scadenza_Fissa) Then
                                If CDate(Data_Inizio) <= CDate(Format(Scadenza_Fissa, "dd/MM") & "/" & Year(CDate(Data_Inizio))) Then
                                    Anni = Year(CDate(Data_Inizio))
                                Else
                                    Anni = Year(CDate(Data_Inizio)) + 1
                                End If

                                Scadenza_Annuale = CDate(Format(Scadenza_Fissa, "dd/MM") & "/" & Anni)
                            End If
                            ' The end is rebuilt from Data_Fine_Orig rather than from the current
                            ' Data_Fine, so running the function again applies bonuses and
                            ' suspensions once instead of stacking them.
                            Data_Fine_Orig = rsTmp("Data_Fine_Orig")
                            Data_Fine = rsTmp("Data_Fine_Orig")
                            Iscrizione = rsTmp("Codice_Iscrizione")
                            UMTemporale_Omaggio = rsTmp("UMTemporale_Omaggio")
                            Durata_Omaggio = rsTmp("Durata_Omaggio")
                            ' Bonus rows of type 2 add Qta_Omaggio months to the end, and type 3
                            ' adds days. Example: end 31/12/2023 plus 2 months gives 29/02/2024,
                            ' because DateAdd clamps to the last day of a shorter month.
                            strSQL = "SELECT Clienti_Omaggi_Premi.Tipologia, Clienti_Omaggi_Premi.Qta_Omaggio " &
                                     " FROM Clienti_Omaggi_Premi " &
                                     " WHERE Clienti_Omaggi_Premi.Tipologia In (2,3) AND " &
                                     "Clienti_Omaggi_Premi.Codice_Iscrizione=" & Testo_SqlQ(Iscrizione)
                            rsTmp_Filtro = GetReaderFromSQL(strSQL, Nothing, 30)
                            If rsTmp_Filtro.HasRows Then
                                While rsTmp_Filtro.Read()
                                    If rsTmp_Filtro("Tipologia") = 2 Then
                                        Data_Fine = DateAdd(DateInterval.Month, rsTmp_Filtro("Qta_Omaggio"), Data_Fine)
                                    ElseIf rsTmp_Filtro("Tipologia") = 3 Then
                                        Data_Fine = DateAdd(DateInterval.Day, rsTmp_Filtro("Qta_Omaggio"), Data_Fine)
                                    End If
                                End While
                            End If
                            rsTmp_Filtro.Close()
                            ' Excluded periods ending after the row's start, and this enrollment's
                            ' suspensions that have an end and NoRecupero=0, are staged under this
                            ' call's session number. Both kinds then go through the same overlap
                            ' loop below.
                            strSQL = "INSERT INTO wTmp_Sospesi_Oggi_SQL (Utilita5, Utilita6, ID_Sessione) " &
                                     " SELECT Inizio_Periodo, Fine_Periodo, " & ID_Sessione & " " &
                                     "FROM Periodi_Esclusi " &
                                     " WHERE Fine_Periodo>" & Data_SqlQ(Data_Inizio)
                            RunCommandFromSQL(strSQL, Nothing, 30)

                            strSQL = "INSERT INTO wTmp_Sospesi_Oggi_SQL (Utilita5, Utilita6, ID_Sessione) " &
                                     " SELECT Gestione_Sospensioni.Data_Inizio_Sospensione, " &
                                     "Gestione_Sospensioni.Data_Fine_Sospensione, " & ID_Sessione & " " &
                                     "FROM Gestione_Sospensioni " &
                                     " WHERE Gestione_Sospensioni.Data_Fine_Sospensione Is Not Null AND " &
                                     "Gestione_Sospensioni.NoRecupero=0 AND " &
                                     "Gestione_Sospensioni.Codice_Iscrizione=" & Testo_SqlQ(Iscrizione)
                            RunCommandFromSQL(strSQL, Nothing, 30)

                            ' Ordering by start matters: each period is measured against the end
                            ' as already extended by the earlier ones, so a period that overlaps
                            ' only after an earlier extension is still counted.
                            strSQL = "SELECT Utilita5 AS Data_Inizio, Utilita6 AS Data_Fine " &
                                     " FROM wTmp_Sospesi_Oggi " &
                                     " WHERE " & Condizione &
                                     " ORDER BY Utilita5"
                            rsTmp_Filtro = GetReaderFromSQL(strSQL, Nothing, 30)
                            ' Sospeso_Oggi marks the first period, whose start is taken as it is.
                            ' When a later period starts on or before the previous period's end,
                            ' Data1 becomes the day after that end, so days shared by two periods
                            ' are counted once.
                            If rsTmp_Filtro.HasRows Then
                                Sospeso_Oggi = True
                                While rsTmp_Filtro.Read()
                                    If Not Sospeso_Oggi Then
                                        If rsTmp_Filtro("Data_Inizio") <= Data2 Then
                                            Data1 = DateAdd(DateInterval.Day, 1, CDate(Data2))
                                        End If
                                    Else
                                        Data1 = rsTmp_Filtro("Data_Inizio")
                                    End If
                                    Data2 = rsTmp_Filtro("Data_Fine")

                                    ' A period counts only if it is not empty and overlaps the
                                    ' window from Data_Inizio to the current Data_Fine. Its days
                                    ' are counted inclusively and clipped so they start no earlier
                                    ' than Data_Inizio.
                                    If Data1 <= Data2 AndAlso (Data1 <= Data_Fine And Data2 >= Data_Inizio) Then
                                        ' When the period runs past the current end, the days from
                                        ' its clipped start to that end are added after the
                                        ' period's own end. Example: start 01/01, end 30/06 and
                                        ' period 25/06-05/07 give 6 days (25 to 30/06), so the new
                                        ' end is 11/07.
                                        If Data2 >= Data_Fine Then
                                            If Data1 >= Data_Inizio Then
                                                Conta_Sospesi = DateDiff(DateInterval.Day, CDate(Data1), CDate(Data_Fine), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1) + 1
                                                Data_Fine = DateAdd(DateInterval.Day, Conta_Sospesi, CDate(Data2))
                                            Else
                                                Conta_Sospesi = DateDiff(DateInterval.Day, CDate(Data_Inizio), CDate(Data_Fine), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1) + 1
                                                Data_Fine = DateAdd(DateInterval.Day, Conta_Sospesi, CDate(Data2))
                                            End If
                                        Else
                                            ' When the period ends inside the window, its clipped
                                            ' inclusive length is added to the end. Example: end
                                            ' 30/06 and period 10/06-20/06 give 11 days, so the
                                            ' new end is 11/07.
                                            If Data1 >= Data_Inizio Then
                                                Conta_Sospesi = DateDiff(DateInterval.Day, CDate(Data1), CDate(Data2), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1) + 1
                                                Data_Fine = DateAdd(DateInterval.Day, Conta_Sospesi, CDate(Data_Fine))
                                            Else
                                                Conta_Sospesi = DateDiff(DateInterval.Day, CDate(Data_Inizio), CDate(Data2), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1) + 1
                                                Data_Fine = DateAdd(DateInterval.Day, Conta_Sospesi, CDate(Data_Fine))
                                            End If
                                        End If
                                    End If
                                    Sospeso_Oggi = False
                                End While
                            End If
                            rsTmp_Filtro.Close()

                            ' This session's staged rows are cleared before the next row is
                            ' handled. The next row stages its own periods under the same session
                            ' number and would otherwise read these as well.
                            strSQL = "DELETE FROM wTmp_Sospesi_Oggi_SQL" &
                                     " WHERE " & Condizione
                            RunCommandFromSQL(strSQL, Nothing, 30)

                            ' The cap is applied after all extensions, so bonuses and suspensions
                            ' can never push the end past the yearly fixed deadline.
                            If Not Nullo_Vuoto(Scadenza_Fissa) Then
                                If Data_Fine > Scadenza_Annuale Then
                                    Data_Fine = Scadenza_Annuale
                                End If
                            End If

                            ' An end on or after today clears Scaduta and Data_Scadenza; an
                            ' earlier end sets Scaduta=-1 and stores the end as Data_Scadenza. The
                            ' select returns no row key, so the WHERE matches the row by
                            ' enrollment, start and original end, plus the same sessions filter
                            ' used to read it.
                            If CDate(Data_Fine) >= Data_Fine_Corente Then
                                strSQL = "UPDATE Iscrizioni_Strutture " &
                                         " SET Scaduta=0, Data_Scadenza=Null, Data_Fine=" & Data_SqlQ(Data_Fine) &
                                         " WHERE Codice_Iscrizione=" & Testo_SqlQ(Iscrizione) & " AND " &
                                         "((Sedute=0) OR (Sedute-SeduteFatte>0)) AND " &
                                         "Data_Inizio=" & Data_SqlQ(Data_Inizio) & " AND Data_Fine_Orig=" & Data_SqlQ(Data_Fine_Orig)
                                RunCommandFromSQL(strSQL, Nothing, 30)
                            Else
                                strSQL = "UPDATE Iscrizioni_Strutture " &
                                         " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(Data_Fine) & ", " &
                                         "Data_Fine=" & Data_SqlQ(Data_Fine) &
                                         " WHERE Codice_Iscrizione=" & Testo_SqlQ(Iscrizione) & " AND " &
                                         "((Sedute=0) OR (Sedute-SeduteFatte>0)) AND " &
                                         "Data_Inizio=" & Data_SqlQ(Data_Inizio) & " AND Data_Fine_Orig=" & Data_SqlQ(Data_Fine_Orig)
                                RunCommandFromSQL(strSQL, Nothing, 30)
                            End If
                        End While
                    End If
                    rsTmp.Close()
                    ' After all rows are handled, the header takes the earliest start and the
                    ' latest end across every structure row of the enrollment, not only the rows
                    ' just updated.
                    Dim Data_Inizio_G = DMinQ("Data_Inizio", "Iscrizioni_Strutture", "Codice_Iscrizione=" & Testo_SqlQ(Iscrizione))
                    Dim Data_Fine_G = DMaxQ("Data_Fine", "Iscrizioni_Strutture", "Codice_Iscrizione=" & Testo_SqlQ(Iscrizione))
                    ' The header stays active when DExistsQ returns 1 for a row with Scaduta=0.
                    ' Otherwise it is marked expired, with the latest Data_Scadenza among its
                    ' structure rows.
                    If DExistsQ("*", "Iscrizioni_Strutture", "Codice_Iscrizione=" & Testo_SqlQ(Iscrizione) & " And Scaduta=0") = 1 Then
                        strSQL = "UPDATE Gestione_Iscrizioni " &
                                 " SET Data_Inizio=" & Data_SqlQ(Data_Inizio_G) & ", Data_Fine=" & Data_SqlQ(Data_Fine_G) & ", " &
                                 "Scaduta=0, Data_Scadenza=Null " &
                                 " WHERE Codice_Iscrizione=" & Testo_SqlQ(Iscrizione)
                        RunCommandFromSQL(strSQL, Nothing, 30)
                    Else
                        Dim Data_Scadenza As Object = DMaxQ("Data_Scadenza", "Iscrizioni_Strutture", "Codice_Iscrizione=" & Testo_SqlQ(Iscrizione))
                        strSQL = "UPDATE Gestione_Iscrizioni " &
                                 " SET Data_Inizio=" & Data_SqlQ(Data_Inizio_G) & ", Data_Fine=" & Data_SqlQ(Data_Fine_G) & ", " &
                                 "Scaduta=-1, Data_Scadenza=" & Data_SqlQ(Data_Scadenza) &
                                 " WHERE Codice_Iscrizione=" & Testo_SqlQ(Iscrizione)
                        RunCommandFromSQL(strSQL, Nothing, 30)
                    End If

                    'CONTROLLO SU GESTIONE_PACCHETTI
                Case 5
                    ' Op 5 looks up the package number from the add-on Aggiunta when none is
                    ' given. A package number above zero recomputes every add-on of that package;
                    ' otherwise only that one add-on is recomputed. In both cases, rows whose
                    ' three Singola fields do not sum to zero are skipped, as are rows with no
                    ' sessions or points left.
                    If ID_Pacchetto = 0 Then
                        ID_Pacchetto = DLookUpQ("ID_Pacchetto", "Gestione_Aggiunte", "ID=" & CLng(Aggiunta))
                    End If
                    If ID_Pacchetto > 0 Then
                        strSQL = "SELECT ID, Tipologia, Codice_Struttura, Data_Inizio, Data_Fine, Data_Fine_Orig, Codice_Pacchetto, Codice_PacchettoM, ID_Pacchetto " &
                                 " FROM Gestione_Aggiunte " &
                                 " WHERE (Singola+Singola_Corsi+Singola_Servizi=0) AND " &
                                 "((Sedute=0) OR (Sedute-SeduteFatte>0)) AND " &
                                 "ID_Pacchetto=" & ID_Pacchetto &
                                 " AND Data_Fine Is Not Null AND " &
                                 "(Punti=0 OR (Punti-Punti_Uti>0)) " &
                                 " ORDER BY ID, Data_Fine_Orig"
                    Else
                        strSQL = "SELECT ID, Tipologia, Codice_Struttura, Data_Inizio, Data_Fine, Data_Fine_Orig, Codice_Pacchetto, Codice_PacchettoM, ID_Pacchetto " &
                                 " FROM Gestione_Aggiunte " &
                                 " WHERE (Singola+Singola_Corsi+Singola_Servizi=0) AND " &
                                 "((Sedute=0) OR (Sedute-SeduteFatte>0)) AND " &
                                 "ID=" & CLng(Aggiunta) &
                                 " AND Data_Fine Is Not Null AND " &
                                 "(Punti=0 OR (Punti-Punti_Uti>0)) " &
                                 " ORDER BY ID, Data_Fine_Orig"

                    End If
                    rsTmp = GetReaderFromSQL(strSQL, Nothing, 30)
                    If rsTmp.HasRows Then
                        While rsTmp.Read()
                            ' Aggiunta is reassigned to each row's ID, which drives that row's
                            ' suspension filter and final update.
                            Aggiunta = rsTmp("ID")
                            Codice_Pacchetto = rsTmp("Codice_Pacchetto")
                            Codice_PacchettoM = rsTmp("Codice_PacchettoM")
                            ID_Pacchetto = rsTmp("ID_Pacchetto")
                            ' The fixed deadline is read through a parameterised query: from the
                            ' single-package table when Codice_Pacchetto is set, otherwise from
                            ' the multi-package table. When neither code is set, DBNull.Value is
                            ' stored instead.
                            If Not Nullo_Vuoto(Codice_Pacchetto) Then
                                Scadenza_Fissa = ParamSQL(1, "SELECT Scadenza_Fissa FROM Anagrafica_Pacchetti WHERE Codice_Pacchetto=@p0", Codice_Pacchetto)
                            ElseIf Not Nullo_Vuoto(Codice_PacchettoM) Then
                                Scadenza_Fissa = ParamSQL(1, "SELECT Scadenza_Fissa FROM Anagrafica_Pacchetti_Multipli WHERE Codice_PacchettoM=@p0", Codice_PacchettoM)
                            Else
                                Scadenza_Fissa = DBNull.Value
                            End If
                            Data_Inizio = rsTmp("Data_Inizio")
                            ' This uses the same yearly cap rule as op 4: the fixed day in the
                            ' start year, or in the following year when the start falls after it.
                            If Not Nullo_Vuoto(Scadenza_Fissa) Then
                                If CDate(Data_Inizio) <= CDate(Format(Scadenza_Fissa, "dd/MM") & "/" & Year(CDate(Data_Inizio))) Then
                                    Anni = Year(CDate(Data_Inizio))
                                Else
                                    Anni = Year(CDate(Data_Inizio)) + 1
                                End If
                                Scadenza_Annuale = CDate(Format(Scadenza_Fissa, "dd/MM") & "/" & Anni)
                            End If
                            Data_Fine_Orig = rsTmp("Data_Fine_Orig")
                            Data_Fine = rsTmp("Data_Fine_Orig")

                            ' Bonuses are keyed by package here, so an add-on without a package
                            ' gets none, and each add-on of a package receives the package's full
                            ' bonus.
                            If ID_Pacchetto > 0 Then

                                strSQL = "SELECT Clienti_Omaggi_Premi.Tipologia, Clienti_Omaggi_Premi.Qta_Omaggio " &
                                         " FROM Clienti_Omaggi_Premi " &
                                         " WHERE Clienti_Omaggi_Premi.Tipologia In (2,3) AND " &
                                         "Clienti_Omaggi_Premi.ID_Pacchetto=" & ID_Pacchetto
                                rsTmp_Filtro = GetReaderFromSQL(strSQL, Nothing, 30)
                                If rsTmp_Filtro.HasRows Then
                                    While rsTmp_Filtro.Read()
                                        If rsTmp_Filtro("Tipologia") = 2 Then
                                            Data_Fine = DateAdd(DateInterval.Month, rsTmp_Filtro("Qta_Omaggio"), Data_Fine)
                                        ElseIf rsTmp_Filtro("Tipologia") = 3 Then
                                            Data_Fine = DateAdd(DateInterval.Day, rsTmp_Filtro("Qta_Omaggio"), Data_Fine)
                                        End If
                                    End While
                                End If
                                rsTmp_Filtro.Close()
                            End If

                            strSQL = "INSERT INTO wTmp_Sospesi_Oggi_SQL (Utilita5, Utilita6, ID_Sessione) " &
                                     " SELECT Inizio_Periodo, Fine_Periodo, " & ID_Sessione & " " &
                                     "FROM Periodi_Esclusi " &
                                     " WHERE Fine_Periodo>" & Data_SqlQ(Data_Inizio)
                            RunCommandFromSQL(strSQL, Nothing, 30)

                            strSQL = "INSERT INTO wTmp_Sospesi_Oggi_SQL (Utilita5, Utilita6, ID_Sessione) " &
                                     " SELECT Gestione_Sospensioni.Data_Inizio_Sospensione, " &
                                     "Gestione_Sospensioni.Data_Fine_Sospensione, " & ID_Sessione & " " &
                                     "FROM Gestione_Sospensioni"
                            ' Suspensions are matched by add-on ID when there is no package and by
                            ' package otherwise, so all add-ons of a package share the same
                            ' suspensions.
                            If ID_Pacchetto = 0 Then
                                strSQL = strSQL &
                                         " WHERE Gestione_Sospensioni.Data_Fine_Sospensione Is Not Null AND " &
                                         "Gestione_Sospensioni.NoRecupero=0 AND " &
                                         "Gestione_Sospensioni.ID_Aggiunta=" & Aggiunta
                            Else
                                strSQL = strSQL &
                                         " WHERE Gestione_Sospensioni.Data_Fine_Sospensione Is Not Null AND " &
                                         "Gestione_Sospensioni.NoRecupero=0 AND " &
                                         "Gestione_Sospensioni.ID_Pacchetto=" & ID_Pacchetto
                            End If

                            RunCommandFromSQL(strSQL, Nothing, 30)

                            ' The same merge and overlap rules as in op 4 apply: the first period
                            ' keeps its start, later overlapping ones start the day after the
                            ' previous end, and each counted period extends the end as traced
                            ' there.
                            strSQL = "SELECT Utilita5 AS Data_Inizio, Utilita6 AS Data_Fine " &
                                     " FROM wTmp_Sospesi_Oggi " &
                                     " WHERE " & Condizione &
                                     " ORDER BY Utilita5"

                            rsTmp_Filtro = GetReaderFromSQL(strSQL, Nothing, 30)

                            If rsTmp_Filtro.HasRows Then
                                Sospeso_Oggi = True

                                While rsTmp_Filtro.Read()
                                    If Not Sospeso_Oggi Then
                                        If rsTmp_Filtro("Data_Inizio") <= Data2 Then
                                            Data1 = DateAdd(DateInterval.Day, 1, CDate(Data2))
                                        End If
                                    Else
                                        Data1 = rsTmp_Filtro("Data_Inizio")
                                    End If

                                    Data2 = rsTmp_Filtro("Data_Fine")

                                    If Data1 <= Data2 AndAlso (Data1 <= Data_Fine And Data2 >= Data_Inizio) Then
                                        If Data2 >= Data_Fine Then
                                            If Data1 >= Data_Inizio Then
                                                Conta_Sospesi = DateDiff(DateInterval.Day, CDate(Data1), CDate(Data_Fine), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1) + 1
                                                Data_Fine = DateAdd(DateInterval.Day, Conta_Sospesi, CDate(Data2))
                                            Else
                                                Conta_Sospesi = DateDiff(DateInterval.Day, CDate(Data_Inizio), CDate(Data_Fine), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1) + 1
                                                Data_Fine = DateAdd(DateInterval.Day, Conta_Sospesi, CDate(Data2))
                                            End If
                                        Else
                                            If Data1 >= Data_Inizio Then
                                                Conta_Sospesi = DateDiff(DateInterval.Day, CDate(Data1), CDate(Data2), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1) + 1
                                                Data_Fine = DateAdd(DateInterval.Day, Conta_Sospesi, CDate(Data_Fine))
                                            Else
                                                Conta_Sospesi = DateDiff(DateInterval.Day, CDate(Data_Inizio), CDate(Data2), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1) + 1
                                                Data_Fine = DateAdd(DateInterval.Day, Conta_Sospesi, CDate(Data_Fine))
                                            End If
                                        End If
                                    End If
                                    Sospeso_Oggi = False
                                End While
                            End If
                            rsTmp_Filtro.Close()

                            ' Removing this session's rows keeps the next add-on of the package
                            ' from also reading these periods.
                            strSQL = "DELETE FROM wTmp_Sospesi_Oggi_SQL" &
                                     " WHERE " & Condizione
                            RunCommandFromSQL(strSQL, Nothing, 30)

                            ' The end is capped at the yearly deadline only after every extension
                            ' has been applied.
                            If Not Nullo_Vuoto(Scadenza_Fissa) Then
                                If Data_Fine > Scadenza_Annuale Then
                                    Data_Fine = Scadenza_Annuale
                                End If
                            End If

                            ' Each add-on is updated by its own ID, using the same expiry rule as
                            ' in op 4. Unlike op 4, no header roll-up follows.
                            If CDate(Data_Fine) >= Data_Fine_Corente Then
                                strSQL = "UPDATE Gestione_Aggiunte " &
                                         " SET Scaduta=0, Data_Scadenza=Null, Data_Fine=" & Data_SqlQ(Data_Fine) &
                                         " WHERE ID=" & Aggiunta
                                RunCommandFromSQL(strSQL, Nothing, 30)
                            Else
                                strSQL = "UPDATE Gestione_Aggiunte " &
                                         " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(Data_Fine) & ", " &
                                         "Data_Fine=" & Data_SqlQ(Data_Fine) &
                                         " WHERE ID=" & Aggiunta
                                RunCommandFromSQL(strSQL, Nothing, 30)
                            End If
                        End While
                    End If
                    rsTmp.Close()
            End Select
            ' This is reached only when no step in the chosen branch threw.
            Aggiorna_DateFine = 1
        Catch ex As Exception
            ' Any failure from the connection, a query or a date conversion ends here. It is
            ' recorded in the shared TuttoOK and MsgErrore fields and written to the log, and the
            ' function returns 0.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            Dim DescrizioneErrore As String
            DescrizioneErrore = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            Call WriteLog(DescrizioneErrore)
            Aggiorna_DateFine = 0
        Finally
            ' Only the references are dropped here; on the normal path the readers are closed
            ' right after their loops.
            rsTmp = Nothing
            rsTmp_Filtro = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps a value in single quotes for use in SQL text and doubles each embedded quote, so A'B
    ''' becomes 'A''B'.
    ''' </summary>
    Private Function Testo_SqlQ(ByVal Valore As Object) As String
        Return "'" & Replace(Convert.ToString(Valore), "'", "''") & "'"
    End Function
#End Region
End Class
