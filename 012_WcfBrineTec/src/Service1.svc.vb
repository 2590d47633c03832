' Decides whether a client or card code may pass a terminal on a prepaid ticket and records the
' passage, with op 1 checking an entry and op 2 checking an exit. The code is first normalised
' into a client code and an optional ticket ID. It then loads the matching tickets and tests each
' one against terminal, day, session and time-window rules until one passes. Entries get a
' presence number from counter 22 under semaphore 103, then rows in Presenze, Presenze_Strutture
' and, when GestioneUscita is set, Gestione_Entrate. The same flag adds a pending Modalita=2 row
' in Controllo_Fascia_Oraria, which a later op 2 call reads and deletes. Results also drive the
' relay, terminal messages, the display form and Stato_Terminali, using shared state such as SQL,
' Ritorno, nTerm, TipoTerminale and SegnaleVai.
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Net.Mail
Imports Wcf_BrineTec.ModErroriBloccanti
Imports Wcf_BrineTec.ModErrorLog
Imports Wcf_BrineTec.ModTerminale
Imports Wcf_BrineTec.ModAttivazioni
Imports Wcf_BrineTec.ModVeicoli
Imports Wcf_BrineTec.ModAppoggio
Imports Wcf_BrineTec.ModConsumo
Imports System.Web.HttpUtility
Imports Wcf_BrineTec.ModRele
Imports Wcf_BrineTec.ModGlobali
Imports Wcf_BrineTec.ModBluDivision
Imports RestSharp
Imports System.Web.Script.Serialization
Imports Newtonsoft
Imports System.Web.Script.Services

Partial Public Class Service1
    Implements IService1

    ''' <summary>
    ''' Returns -1 when AccessoConsentito ends True and 0 when it ends False (CInt of a Boolean).
    ''' Codes with the CO, IS, ME, FI, OP or ET prefixes also return 0, as does any op other than 1
    ''' or 2, because AccessoConsentito keeps its False default. A caught exception returns 0 too,
    ''' since the function value is then never assigned.
    ''' </summary>
    Private Function Verifica_Biglietti(op As Integer, Codice_Tessera As String) As Integer
        Dim DesBiglietto As String
        Dim Codice_Biglietto As Object
        Dim ID_Presenza As Integer
        Dim ID_Biglietto As Integer
        Dim Nome As Object
        Dim Cognome As Object
        Dim Indirizzo As Object
        Dim AccessoConsentito As Boolean
        Dim wCodice_Cliente As Object
        Dim wCodice_Tessera As String
        Dim Codice_Cliente As String
        Dim rs As SqlDataReader
        Dim rst As SqlDataReader
        Dim wBySeduteGiorn As Integer
        Dim wCodice_Struttura As Object
        Dim CUntoDesc As String
        Dim UltimaDescrizione As String
        Dim TipoDoc As String
        Dim SottoDescrizione As String
        Dim Tipo_Gestione As Integer
        Dim Accessi_Multipli As Integer
        Dim AltriGiorni As Integer
        Dim Ingresso_Da, Ingresso_A As Object
        Dim Data_Acquisto As Object
        Dim TotIng As Integer
        Dim TotIngBiglietto As Integer
        Dim Ora_Tmp As String
        Dim MaxIng As Object
        Dim Giorno As Object
        Dim Esterna As Integer
        Dim Tempo_Permanenza As Object
        Dim ID_Entrata As Long
        ' Retry is 1 normally and 2 only while semaphore 103 is held for the counter update, so
        ' the Catch block knows whether it must release it.
        Dim Retry As Integer

        Try
            Retry = 1

            ' A code that starts with ";" and ends with "?", ">" or "<" is a framed card read;
            ' only the text between the frame characters is kept.
            If (Left(Codice_Tessera, 1) = ";" And
                (Right(Codice_Tessera, 1) = "?" Or
                Right(Codice_Tessera, 1) = ">" Or
                Right(Codice_Tessera, 1) = "<")) Then
                Dim Punto_Int As Integer
                Punto_Int = InStr(1, Codice_Tessera, "?")
                ' Without a "?" the last character is dropped as the terminator. For ";CL00012?"
                ' the "?" is at 9, so Mid takes 7 characters from position 2 and gives "CL00012".
                ' ";CL00012>" has no "?", so Punto_Int is the length 9 and gives the same result.
                If Punto_Int = 0 Then Punto_Int = Len(Codice_Tessera)
                wCodice_Cliente = Mid(Codice_Tessera, 2, Punto_Int - 2)
            Else
                wCodice_Cliente = Codice_Tessera
            End If

            ' Only the first two characters choose the path. Codes with any prefix not listed here
            ' fall through with Codice_Cliente still unset; it is filled later from the ticket
            ' row.
            Select Case Left(wCodice_Cliente, 2)
                Case "CL"
                    ' For "CL" codes the first 7 characters are the client code and are used to
                    ' fetch the name and address shown on the display form.
                    Codice_Cliente = Left(wCodice_Cliente, 7)
                    SQL = "SELECT Cognome, Nome, Indirizzo " _
                        & " FROM Anagrafica_Clienti " _
                        & " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente)

                    rs = GetReaderFromSQL(SQL, 30)

                    If rs.HasRows() Then
                        ' If several rows match, the values of the last row read are the ones
                        ' kept.
                        Do While rs.Read()
                            Cognome = rs("Cognome")
                            Nome = rs("Nome")
                            Indirizzo = rs("Indirizzo")
                        Loop
                    End If
                    rs.Close()

                    ' Anything after the 7-character client code is a ticket ID. For "CL0001245"
                    ' the client is "CL00012" and wCodice_Tessera is "45", which later narrows the
                    ' ticket query to Gestione_Biglietti.ID 45.
                    If Len(wCodice_Cliente) > 7 Then
                        wCodice_Tessera = Mid(wCodice_Cliente, 8, Len(wCodice_Cliente))
                        wCodice_Cliente = Left(wCodice_Cliente, 7)
                    Else
                        wCodice_Tessera = Nothing
                    End If
                ' These prefixes are not handled by ticket checking: the function returns 0 at
                ' once, with no lookup, record or relay signal.
                Case "CO",
                "IS",
                "ME",
                "FI",
                "OP",
                "ET"
                    Codice_Cliente = Nothing
                    wCodice_Tessera = Nothing
                    Verifica_Biglietti = 0
                    Exit Function
            End Select

            Ora_Tmp = Format(Today, "ddd dd mmm") _
                      & " " _
                      & Format(TimeOfDay, "h:mm")
            ' Falls back to 2 when setting 17 is empty. The value is later added with interval "s"
            ' to the current time to set Ora_Invio in Stato_Terminali.
            MaxIng = Impostazioni(17)
            If Nullo_Vuoto(MaxIng) Then
                MaxIng = 2
            End If
            ' With Monday as the first day, Monday is 1 and Sunday is 7; this is compared with
            ' DDSettimana in the weekly time bands.
            Giorno = Weekday(Today, FirstDayOfWeek.Monday)

            ' Date and time are captured once, so every row written for this passage carries the
            ' same values even if the writes cross a second boundary.
            Dim wData_Presenza As Object = Today

            Dim wOra_Presenza As Object = TimeBW()

            Select Case op

                Case 1 ' Controllo ingresso
                    AccessoConsentito = True    ' Reset variabile appoggio
                    ' Loads every non-expired ticket (Scaduta=0) that has already started and
                    ' whose Codice_Cliente or Codice_Tessera equals the code read. Data_Fine is
                    ' selected but not used in the filter.
                    SQL = "SELECT Gestione_Biglietti.ID, Gestione_Biglietti.Codice_Cliente, Gestione_Biglietti.Codice_Biglietto, Gestione_Biglietti.Data_Acquisto, Gestione_Biglietti.Data_Inizio, Gestione_Biglietti.Data_Fine, Gestione_Biglietti.Sedute, Gestione_Biglietti.SeduteFatte, Anagrafica_Biglietti.Codice_Struttura, Anagrafica_Biglietti.Descrizione AS DesBiglietto, Anagrafica_Biglietti.Accessi_Multipli, Anagrafica_Biglietti.Utilizzo_AltriGiorni, Anagrafica_Biglietti.Tipo_Gestione, Anagrafica_Biglietti.Ingresso_Da, Anagrafica_Biglietti.Ingresso_A, Anagrafica_Biglietti.Tempo_Permanenza " _
                        & " FROM Gestione_Biglietti INNER JOIN Anagrafica_Biglietti ON Gestione_Biglietti.Codice_Biglietto = Anagrafica_Biglietti.Codice_Biglietto " _
                        & " WHERE ((Gestione_Biglietti.Scaduta=0) AND (Gestione_Biglietti.Data_Inizio<=" & Data_SqlQ(Today) _
                        & ") AND (Gestione_Biglietti.Codice_Cliente=" & CChrQ(wCodice_Cliente) _
                        & " OR Gestione_Biglietti.Codice_Tessera=" & CChrQ(wCodice_Cliente) _
                        & "))"
                    ' When a ticket ID came after the client code, only that ticket is considered.
                    If Not Nullo_Vuoto(wCodice_Tessera) Then
                        SQL = SQL _
                            & " AND Gestione_Biglietti.ID=" _
                            & Num_SqlQ(wCodice_Tessera)
                    End If

                    rs = GetReaderFromSQL(SQL, 30)
                    ' Tickets are tried in reader order, and the first one that passes every rule
                    ' ends the loop. Its fields stay in the local variables that the writes below
                    ' use. If none passes, the variables hold the last ticket's values and
                    ' AccessoConsentito is False.
                    If rs.HasRows() Then
                        Do While rs.Read()
                            ' Resets the flag for each ticket, so a refusal on one ticket does not
                            ' carry over to the next.
                            AccessoConsentito = True

                            ID_Biglietto = rs("ID")
                            ' A card that is no client code stands for the client the ticket was
                            ' sold to.
                            If Left(wCodice_Cliente, 2) <> "CL" Then Codice_Cliente = rs("Codice_Cliente").ToString
                            wCodice_Struttura = rs("Codice_Struttura")
                            ' A ticket type with no structure code is booked on the structure
                            ' given by setting 131.
                            If Nullo_Vuoto(wCodice_Struttura) Then
                                wCodice_Struttura = Impostazioni(131)
                            End If

                            Codice_Biglietto = rs("Codice_Biglietto")
                            DesBiglietto = rs("DesBiglietto")
                            Tipo_Gestione = rs("Tipo_Gestione")
                            Accessi_Multipli = rs("Accessi_Multipli")
                            AltriGiorni = rs("Utilizzo_AltriGiorni")
                            Ingresso_Da = rs("Ingresso_Da")
                            ' A missing window start becomes 00:00:01 on a fixed base date, chosen
                            ' by Versione_Aldelix, so that together with the 23:59:59 end below
                            ' the ticket is open all day in the time comparisons.
                            If Nullo_Vuoto(Ingresso_Da) Then
                                If Versione_Aldelix = "7" Then
                                    Ingresso_Da = CDate("1900-1-1 00:00:01")
                                Else
                                    Ingresso_Da = CDate("1899-12-30 00:00:01")
                                End If
                            End If
                            Ingresso_A = rs("Ingresso_A")
                            If Nullo_Vuoto(Ingresso_A) Then
                                If Versione_Aldelix = "7" Then
                                    Ingresso_A = CDate("1900-1-1 23:59:59")
                                Else
                                    Ingresso_A = CDate("1899-12-30 23:59:59")
                                End If
                            End If
                            Data_Acquisto = rs("Data_Acquisto")
                            Tempo_Permanenza = rs("Tempo_Permanenza")
                            ' Remaining sessions. For example, Sedute 10 and SeduteFatte 10 give
                            ' 0, which blocks repeat entries under Accessi_Multipli 2 and 3.
                            TotIng = CInt(rs("Sedute") - rs("SeduteFatte"))

                            ' Controllo se IL BIGLIETTO E' PREVISTO ANCHE SUL TERMINALE CORRENTE
                            ' SE NON ESISTE NESSUNA RIGHA SU Biglietti_Terminali significa ABILITATO
                            ' ALTRIMENTI LO DEVE TROVARE SUL TERMINALE CORRENTE
                            If DExistsQ("*", _
                                        "Biglietti_Terminali", _
                                        "Codice_Biglietto=" & CChrQ(Codice_Biglietto)) > 0 Then
                                ' Looks for the current terminal, matched by its address nTerm,
                                ' among the terminals allowed for this ticket type; finding none
                                ' refuses this ticket.
                                SQL = "SELECT TOP 1 ID_Terminale " _
                                & " FROM Biglietti_Terminali INNER JOIN Dettaglio_Terminali ON Biglietti_Terminali.ID_Terminale=Dettaglio_Terminali.ID " _
                                & " WHERE Codice_Biglietto=" & CChrQ(Codice_Biglietto) _
                                & " AND Dettaglio_Terminali.Indirizzo=" & Num_SqlQ(nTerm)
                                rst = GetReaderFromSQL(SQL, 30)
                                If Not rst.HasRows Then
                                    AccessoConsentito = False
                                End If
                                rst.Close()
                            End If

                            ' Utilizzo_AltriGiorni values 0 and 1 make the ticket valid only on
                            ' its purchase date.
                            If (AltriGiorni = 0 Or
                                AltriGiorni = 1) AndAlso
                                Data_Acquisto <> Today() Then
                                AccessoConsentito = False
                            End If

                            ' Starts at -1, so a terminal with no matching structure row is
                            ' treated as nonzero and goes through the Esterna <> 0 branch.
                            Esterna = -1
                            SQL = "SELECT Anagrafica_Strutture.Esterna " _
                            & " FROM Anagrafica_Strutture INNER JOIN Dettaglio_Terminali ON Anagrafica_Strutture.Codice_Struttura=Dettaglio_Terminali.Codice_Struttura " _
                            & " WHERE Dettaglio_Terminali.Indirizzo=" & Num_SqlQ(nTerm)
                            rst = GetReaderFromSQL(SQL, 30)
                            If rst.HasRows Then
                                Do While rst.Read()
                                    Esterna = rst("Esterna")
                                Loop
                            End If
                            rst.Close()

                            ' Only a value of 1 consumes a session after the writes below; every
                            ' other case lets the passage through without touching SeduteFatte.
                            wBySeduteGiorn = 0

                            ' A nonzero Esterna applies the session rules and the time windows.
                            ' The Else branch applies only the per-terminal balance rule and never
                            ' consumes a session.
                            If Esterna <> 0 Then

                                If AccessoConsentito Then
                                    Select Case Accessi_Multipli

                                        ' Every passage consumes a session.
                                        Case 0, 1
                                            wBySeduteGiorn = 1

                                        ' The first entry of the day on this ticket consumes a
                                        ' session. A repeat at the same terminal needs TotIng
                                        ' above 0 and consumes another, while a repeat seen only
                                        ' at other terminals passes free. For example, with TotIng
                                        ' 0, a second entry today at this terminal is refused.
                                        Case 2
                                            SQL = "SELECT TOP 1 Presenze_Strutture.IndTerminale " _
                                            & " FROM Presenze_Strutture INNER JOIN Presenze ON Presenze_Strutture.ID_Presenza = Presenze.ID_Presenza " _
                                            & " WHERE Presenze_Strutture.ID_Biglietto=" & Num_SqlQ(ID_Biglietto) _
                                            & " AND Presenze.Data_Presenza=" & Data_SqlQ(Today)

                                            rst = GetReaderFromSQL(SQL, 30)
                                            If Not rst.HasRows() Then
                                                wBySeduteGiorn = 1
                                            End If
                                            rst.Close()
                                            If wBySeduteGiorn = 0 Then
                                                SQL = "SELECT TOP 1 Presenze_Strutture.IndTerminale " _
                                                & " FROM Presenze_Strutture INNER JOIN Presenze ON Presenze_Strutture.ID_Presenza = Presenze.ID_Presenza " _
                                                & " WHERE Presenze_Strutture.ID_Biglietto=" & Num_SqlQ(ID_Biglietto) _
                                                & " AND Presenze.Data_Presenza=" & Data_SqlQ(Today) _
                                                & " AND Presenze_Strutture.IndTerminale=" & Num_SqlQ(nTerm)
                                                rst = GetReaderFromSQL(SQL, 30)
                                                If rst.HasRows Then
                                                    If TotIng <= 0 Then
                                                        AccessoConsentito = False
                                                    Else
                                                        wBySeduteGiorn = 1
                                                    End If
                                                End If
                                                rst.Close()
                                            End If

                                        ' Same as case 2, but the paid repeat is the one made
                                        ' after an entry today at a different terminal; repeats at
                                        ' only this terminal pass free.
                                        Case 3
                                            SQL = "SELECT TOP 1 Presenze_Strutture.IndTerminale " _
                                            & " FROM Presenze_Strutture INNER JOIN Presenze ON Presenze_Strutture.ID_Presenza = Presenze.ID_Presenza " _
                                            & " WHERE Presenze_Strutture.ID_Biglietto=" & Num_SqlQ(ID_Biglietto) _
                                            & " AND Presenze.Data_Presenza=" & Data_SqlQ(Today)

                                            rst = GetReaderFromSQL(SQL, 30)
                                            If Not rst.HasRows() Then
                                                wBySeduteGiorn = 1
                                            End If
                                            rst.Close()
                                            If wBySeduteGiorn = 0 Then
                                                SQL = "SELECT TOP 1 Presenze_Strutture.IndTerminale " _
                                                & " FROM Presenze_Strutture INNER JOIN Presenze ON Presenze_Strutture.ID_Presenza = Presenze.ID_Presenza " _
                                                & " WHERE Presenze_Strutture.ID_Biglietto=" & Num_SqlQ(ID_Biglietto) _
                                                & " AND Presenze.Data_Presenza=" & Data_SqlQ(Today) _
                                                & " AND Presenze_Strutture.IndTerminale<>" & Num_SqlQ(nTerm)
                                                rst = GetReaderFromSQL(SQL, 30)
                                                If rst.HasRows Then
                                                    If TotIng <= 0 Then
                                                        AccessoConsentito = False
                                                    Else
                                                        wBySeduteGiorn = 1
                                                    End If
                                                End If
                                                rst.Close()
                                            End If

                                        ' Only the first entry of the day consumes a session;
                                        ' later entries that day pass free, whatever TotIng is.
                                        Case 4
                                            SQL = "SELECT TOP 1 Presenze_Strutture.IndTerminale " _
                                            & " FROM Presenze_Strutture INNER JOIN Presenze ON Presenze_Strutture.ID_Presenza = Presenze.ID_Presenza " _
                                            & " WHERE Presenze_Strutture.ID_Biglietto=" & Num_SqlQ(ID_Biglietto) _
                                            & " AND Presenze.Data_Presenza=" & Data_SqlQ(Today)
                                            rst = GetReaderFromSQL(SQL, 30)
                                            If Not rst.HasRows() Then
                                                wBySeduteGiorn = 1
                                            End If
                                            rst.Close()

                                    End Select
                                End If

                                ' Time-window checks run only when the ticket is still allowed.
                                ' Tipo_Gestione values other than 1 and 2 apply no time limit.
                                If AccessoConsentito Then
                                    Select Case Tipo_Gestione
                                        Case 1
                                            AccessoConsentito = False
                                            ' The window start is moved earlier by setting 37
                                            ' using interval "n", so early arrivals are accepted.
                                            ' For a window of 08:00 to 12:00, an entry at 12:01 is
                                            ' refused.
                                            If ((DateAddBW("n", -Impostazioni(37), Ingresso_Da) _
                                                <= wOra_Presenza And
                                                Ingresso_A >= wOra_Presenza)) Then
                                                AccessoConsentito = True
                                            End If

                                        Case 2
                                            SQL = "SELECT DDSettimana, Ingresso_Da, Ingresso_A " _
                                            & " FROM Biglietti_FasceOrarie " _
                                            & " WHERE Codice_Biglietto=" & CChrQ(Codice_Biglietto) _
                                            & " AND Tipo=2 " _
                                            & " ORDER BY DDSettimana, Ingresso_Da"
                                            rst = GetReaderFromSQL(SQL, 30)
                                            ' Weekly bands replace the single window only if the
                                            ' ticket has Tipo=2 band rows. Without rows the
                                            ' earlier decision stands, and with rows the passage
                                            ' is refused unless a band matches.
                                            If rst.HasRows Then
                                                Dim wDDS As Integer
                                                AccessoConsentito = False

                                                Do While rst.Read()
                                                    wDDS = rst("DDSettimana")
                                                    Ingresso_Da = rst("Ingresso_Da")
                                                    Ingresso_A = rst("Ingresso_A")

                                                    ' Only bands for today's weekday count, and any one
                                                    ' matching band is enough. Ingresso_Da and
                                                    ' Ingresso_A are overwritten with each band's values
                                                    ' while scanning.
                                                    If wDDS = Giorno Then
                                                        If (DateAddBW("n", -Impostazioni(37), Ingresso_Da) _
                                                            <= wOra_Presenza And
                                                            Ingresso_A >= wOra_Presenza) Then
                                                            AccessoConsentito = True
                                                        End If
                                                    End If
                                                Loop

                                            End If
                                            rst.Close()

                                    End Select
                                End If

                            Else  ' Terminale interno 

                                ' Keeps entries balanced across internal terminals: this terminal
                                ' is refused once its count today reaches the lowest count found
                                ' at any other terminal for this ticket.
                                If AccessoConsentito Then
                                    SQL = "SELECT Presenze_Strutture.IndTerminale, COUNT(Presenze_Strutture.ID) AS TotIngB " _
                                        & " FROM Presenze_Strutture INNER JOIN Presenze ON Presenze_Strutture.ID_Presenza = Presenze.ID_Presenza " _
                                        & " WHERE Presenze_Strutture.ID_Biglietto=" & Num_SqlQ(ID_Biglietto) _
                                        & " AND Presenze.Data_Presenza=" & Data_SqlQ(Today) _
                                        & " AND Presenze_Strutture.IndTerminale<>" & Num_SqlQ(nTerm) _
                                        & " GROUP BY Presenze_Strutture.IndTerminale " _
                                        & " ORDER BY COUNT(Presenze_Strutture.ID) DESC"

                                    rst = GetReaderFromSQL(SQL, 30)
                                    If rst.HasRows Then
                                        ' Rows come ordered by count descending, so after the loop
                                        ' TotIngBiglietto holds the smallest count among the other
                                        ' terminals that have entries today.
                                        Do While rst.Read()
                                            TotIngBiglietto = rst("TotIngB")
                                        Loop
                                    Else
                                        TotIngBiglietto = 0
                                    End If
                                    rst.Close()

                                    SQL = "SELECT COUNT(Presenze_Strutture.ID) AS TotIngB " _
                                        & " FROM Presenze_Strutture INNER JOIN Presenze ON Presenze_Strutture.ID_Presenza = Presenze.ID_Presenza " _
                                        & " WHERE Presenze_Strutture.ID_Biglietto=" & Num_SqlQ(ID_Biglietto) _
                                        & " AND Presenze.Data_Presenza=" & Data_SqlQ(Today) _
                                        & " AND Presenze_Strutture.IndTerminale=" & Num_SqlQ(nTerm) _
                                        & " GROUP BY Presenze_Strutture.IndTerminale"

                                    rst = GetReaderFromSQL(SQL, 30)
                                    If rst.HasRows Then
                                        Do While rst.Read()
                                            ' If other terminals have counts 3 and 2,
                                            ' TotIngBiglietto is 2: a third entry here (count 2)
                                            ' is refused, while a second one (count 1) passes.
                                            ' With no entries elsewhere the value is 0 and nothing
                                            ' is refused.
                                            If (TotIngBiglietto > 0 And
                                                rst("TotIngB") >= TotIngBiglietto) Then
                                                AccessoConsentito = False
                                            End If
                                        Loop
                                    End If
                                    rst.Close()
                                End If

                            End If

                            ' Stops at the first acceptable ticket, so the variables describe that
                            ' ticket for the writes below.
                            If AccessoConsentito Then
                                Exit Do
                            End If
                        Loop
                    Else
                        ' No active ticket matches the code.
                        AccessoConsentito = False
                    End If
                    rs.Close()

                    ' Writes happen only for an accepted passage. Steps run in this order:
                    ' counter, entry row, presence rows, session count, expiry, then the pending
                    ' exit row.
                    If AccessoConsentito Then

                        'Controllo e aggiorno il contatore se necessario
                        Ritorno = Semaphore(103, True)

                        ' From here until the release, the Catch block frees semaphore 103 if
                        ' anything fails.
                        Retry = 2
                        ' The next presence number is one above counter 22. Reading and writing it
                        ' under semaphore 103 stops two passages from getting the same
                        ' ID_Presenza.
                        ID_Presenza = Num_Contatore(2, 22) + 1
                        Dim GestitoZero As Boolean = False
                        ' When the counter row for type 22 is missing, numbering starts at 1
                        ' and the row is created instead of updated.
                        If DExistsQ("*", "Contatori", "Cd_Tipo=22") = 0 Then
                            GestitoZero = True
                            ID_Presenza = 1
                        End If
                        ' The counter row is created when missing, otherwise updated to the number
                        ' just taken.
                        If GestitoZero Then
                            SQL = "INSERT INTO Contatori (Cd_Tipo,ContatoreN) " _
                                  & " VALUES (22," _
                                  & Num_SqlQ(ID_Presenza) & ")"
                            RunCommandFromSQL(SQL, 30)
                        Else
                            SQL = "UPDATE Contatori SET ContatoreN = " _
                                  & Num_SqlQ(ID_Presenza) _
                                  & " WHERE Cd_Tipo = 22"
                            RunCommandFromSQL(SQL, 30)
                        End If

                        ' Released before the remaining writes, so the semaphore is held only for
                        ' the counter.
                        Ritorno = Semaphore(103, False)
                        Retry = 1


                        ' Entry/exit tracking records an entry row first, so its ID can be linked
                        ' to the presence and to the later exit.
                        If GestioneUscita Then
                            SQL = "INSERT INTO Gestione_Entrate (Codice_Cliente, Data_Entrata, Ora_Entrata, IndTerminale, Codice_Centro) " _
                                  & " VALUES (" & CChrQ(Codice_Cliente) _
                                  & ", " & Data_SqlQ(wData_Presenza) _
                                  & ", " & Ora_SqlG(wOra_Presenza) _
                                  & ", " & nTerm _
                                  & ", " & CChrQ(Codice_Centro_DB) _
                                  & ")"

                            RunCommandFromSQL(SQL, 30)

                            ' Takes the highest ID_Entrata for this client and date, which is the
                            ' row just inserted when IDs grow. Without GestioneUscita, ID_Entrata
                            ' keeps its default 0.
                            ID_Entrata = ZeroSeNullo(DMaxQ("ID_Entrata", "Gestione_Entrate", "Codice_Cliente=" & CChrQ(Codice_Cliente) & " And Data_Entrata=" & Data_SqlQ(wData_Presenza)))
                        End If

                        ' The presence header uses the ID taken from the counter plus the card
                        ' code and note held in shared state.
                        SQL = "INSERT INTO Presenze (ID_Presenza, Codice_Cliente, Data_Presenza, Ora_Presenza, Codice_Centro, IndTerminale, Codice_Tessera, Note_Tessera) " _
                                & " VALUES (" & Num_SqlQ(ID_Presenza) _
                                & ", " & CChrQ(Codice_Cliente) _
                                & ", " & Data_SqlQ(wData_Presenza) _
                                & ", " & Ora_SqlG(wOra_Presenza) _
                                & ", " & CChrQ(Codice_Centro_DB) _
                                & ", " & nTerm _
                                & ", " & CChrQ(Codice_Tessera_Glo) _
                                & ", " & CChrQ(Note_Tessera_Glo) _
                                & ")"

                        RunCommandFromSQL(SQL, 30)

                        ' The structure presence is written with fixed values: Tipologia 4, Pagato
                        ' -1 and cost 0, since the ticket has already been paid. It also links the
                        ' ticket, the terminal and the entry row.
                        SQL = "INSERT INTO Presenze_Strutture (ID_Presenza, Codice_Cliente, Codice_Struttura, Tipologia, Pagato, Costo_Presenza, Ora_Presenza, ID_Biglietto, IndTerminale, Codice_Centro, ID_Entrata, Codice_Tessera) " _
                                & " VALUES (" & Num_SqlQ(ID_Presenza) _
                                & ", " & CChrQ(Codice_Cliente) _
                                & ", " & CChrQ(wCodice_Struttura) _
                                & ", 4, -1, 0, " _
                                & Ora_SqlG(wOra_Presenza) _
                                & ", " & ID_Biglietto _
                                & ", " & nTerm _
                                & ", " & CChrQ(Codice_Centro_DB) _
                                & ", " & Num_SqlQ(ID_Entrata) _
                                & ", " & CChrQ(Codice_Tessera_Glo) _
                                & ")"
                        RunCommandFromSQL(SQL, 30)

                        ' Consumes one session only when the access rules above asked for it.
                        If wBySeduteGiorn = 1 Then
                            SQL = "UPDATE Gestione_Biglietti " _
                                & " SET SeduteFatte = SeduteFatte + 1 " _
                                & " WHERE ID = " & ID_Biglietto _
                                & " AND Scaduta=0 "
                            RunCommandFromSQL(SQL, 30)
                        End If

                        ' Runs after the session update, so the passage that uses the last session
                        ' expires the ticket immediately. For example, Sedute 5 and SeduteFatte
                        ' now 5 give Scaduta -1 and today as Data_Scadenza. Sedute 0 never expires
                        ' by this rule.
                        If Accessi_Multipli = 1 Then
                            SQL = "UPDATE Gestione_Biglietti " _
                                  & " SET Scaduta = -1, Data_Scadenza = " _
                                  & Data_SqlQ(Today) _
                                  & " " _
                                  & " WHERE " _
                                  & "ID = " & ID_Biglietto _
                                  & " AND " _
                                  & "((Sedute > 0) AND (Sedute - SeduteFatte <= 0)) AND Scaduta=0"
                            RunCommandFromSQL(SQL, 30)
                        End If

                        ' Stores a pending exit with its expected exit time AOre; op 2 reads this
                        ' row to decide whether the exit is allowed.
                        If GestioneUscita Then
                            Dim wOraUsc As Object
                            wOraUsc = Calcola_Ora_Uscita(Codice_Cliente, Nothing, Nothing, Nothing, Nothing, Giorno, _
                                                         wOra_Presenza, Tempo_Permanenza, Codice_Biglietto, Nothing)

                            ' Removing older pending rows first keeps at most one Modalita=2 row
                            ' per ticket, so op 2 always sees the latest entry.
                            SQL = "DELETE FROM Controllo_Fascia_Oraria " _
                                & " WHERE ID_Biglietto=" & ID_Biglietto _
                                & " AND Modalita=2 "
                            RunCommandFromSQL(SQL, 30)

                            SQL = "INSERT INTO Controllo_Fascia_Oraria (Modalita, ID_Biglietto, Data_Presenza, IndTerminale, ID_Presenza, Ora_Presenza, AOre, ID_Entrata) " _
                                  & " VALUES (2, " & ID_Biglietto _
                                  & ", " & Data_SqlQ(wData_Presenza) _
                                  & ", " & nTerm _
                                  & ", " & ID_Presenza _
                                  & ", " & Ora_SqlG(wOra_Presenza) _
                                  & ", " & Ora_SqlG(wOraUsc) _
                                  & ", " & Num_SqlQ(ID_Entrata) _
                                  & ")"
                            RunCommandFromSQL(SQL, 30)
                        End If

                    End If

                    ' The relay fires only for an accepted passage on a real terminal (nTerm not
                    ' 0) when SegnaleVai is set.
                    If AccessoConsentito AndAlso
                        nTerm <> 0 AndAlso
                        SegnaleVai = True Then
                        Ritorno = Attiva_Rele(1, TipoTerminale)
                    End If

                    ' Terminals of type 6 get a text message; Chr(12) heads the message, and "|"
                    ' separates the two parts shown.
                    If TipoTerminale = 6 Then
                        If AccessoConsentito Then
                            BWSendMsg(nTerm, Chr(12) & "OK" _
                                          & "|" & "ABILITATO", 0)
                        End If
                    End If

                    ' The display form shows the terminal's description, the ticket and the
                    ' outcome. This block runs only on success, which is why SottoDescrizione
                    ' needs no refusal text here.
                    UltimaDescrizione = DLookupQ("Descrizione", _
                                       "Dettaglio_Terminali", _
                                       "Indirizzo=" & nTerm, Nothing)
                    TipoDoc = "ENTRATA BIGLIETTO"
                    If AccessoConsentito Then
                        SottoDescrizione = "INGRESSO CONSENTITO"
                    End If

                    If AccessoConsentito Then
                        Dim VecchiaPresenza As Integer
                        VecchiaPresenza = 1

                        Ritorno = VisualizzaDatiForm(1, Nothing,
                                                     wCodice_Cliente,
                                                     Cognome,
                                                     Nome,
                                                     Indirizzo,
                                                     wData_Presenza,
                                                     wOra_Presenza, Nothing,
                                                     Nothing,
                                                     Nothing,
                                                     DesBiglietto,
                                                     0, Nothing, Nothing, Nothing, Nothing, _
                                                     SottoDescrizione, Nothing, 0, 0, _
                                                     CUntoDesc, 0, 0, 0, _
                                                     UltimaDescrizione, TipoDoc, nTerm, 0, 0, "")

                        ' VecchiaPresenza is always 1 here, so the Stato_Terminali row for address
                        ' 0 is always replaced after an accepted entry.
                        If VecchiaPresenza Then
                            SQL = "DELETE FROM Stato_Terminali WHERE Indirizzo=0"
                            RunCommandFromSQL(SQL, 30)

                            Dim wo As Date
                            ' Ora_Invio is the current time plus MaxIng seconds. For example,
                            ' 10:00:00 with the default of 2 gives 10:00:02.
                            wo = DateAddBW("s", MaxIng, TimeOfDay)
                            SQL = "INSERT INTO Stato_Terminali (Indirizzo,Ora_Invio) " _
                                  & " VALUES (0," & Ora_SqlG(wo) & ")"
                            RunCommandFromSQL(SQL, 30)
                        End If
                    End If

                ' An exit is allowed only against a pending entry recorded today by op 1 with
                ' GestioneUscita set.
                Case 2 ' Registro Uscita

                    AccessoConsentito = True    ' Reset variabile appoggio
                    ' Outcome codes: 0 means the exit is allowed, 1 means the expected exit time
                    ' AOre has passed, and 3 means no ticket or no pending entry was found today.
                    Dim Consentita As Integer
                    Consentita = 0
                    ' Unlike op 1, expired tickets are included, so a ticket that ran out of
                    ' sessions on entry can still be used to leave.
                    SQL = "SELECT Gestione_Biglietti.ID, Gestione_Biglietti.Codice_Cliente, Gestione_Biglietti.Codice_Biglietto, Gestione_Biglietti.Data_Acquisto, Gestione_Biglietti.Data_Inizio, Gestione_Biglietti.Data_Fine, Gestione_Biglietti.Sedute, Gestione_Biglietti.SeduteFatte, Anagrafica_Biglietti.Codice_Struttura, Anagrafica_Biglietti.Descrizione AS DesBiglietto, Anagrafica_Biglietti.Accessi_Multipli, Anagrafica_Biglietti.Utilizzo_AltriGiorni, Anagrafica_Biglietti.Tipo_Gestione, Anagrafica_Biglietti.Ingresso_Da, Anagrafica_Biglietti.Ingresso_A, Anagrafica_Biglietti.Tempo_Permanenza " _
                        & " FROM Gestione_Biglietti INNER JOIN Anagrafica_Biglietti ON Gestione_Biglietti.Codice_Biglietto = Anagrafica_Biglietti.Codice_Biglietto " _
                        & " WHERE ((Gestione_Biglietti.Data_Inizio<=" & Data_SqlQ(Today) _
                        & ") AND (Gestione_Biglietti.Codice_Cliente=" & CChrQ(wCodice_Cliente) _
                        & " OR Gestione_Biglietti.Codice_Tessera=" & CChrQ(wCodice_Cliente) _
                        & "))"
                    If Not Nullo_Vuoto(wCodice_Tessera) Then
                        SQL = SQL _
                            & " AND Gestione_Biglietti.ID=" _
                            & Num_SqlQ(wCodice_Tessera)
                    End If

                    rs = GetReaderFromSQL(SQL, 30)
                    If rs.HasRows() Then
                        Do While rs.Read()
                            ' Each ticket is judged on its own; only the last ticket tried decides
                            ' the outcome when none gives 0.
                            Consentita = 0

                            ID_Biglietto = rs("ID")
                            If Left(wCodice_Cliente, 2) <> "CL" Then Codice_Cliente = rs("Codice_Cliente").ToString

                            ' Only pending rows dated today count, so an entry recorded on another
                            ' day cannot be matched here.
                            SQL = "SELECT TOP 1 ID_Presenza, AOre, ID_Entrata " _
                                    & " FROM Controllo_Fascia_Oraria " _
                                    & " WHERE ID_Biglietto=" & ID_Biglietto _
                                    & " AND Data_Presenza=" & Data_SqlQ(wData_Presenza) _
                                    & " AND Modalita=2"
                            rst = GetReaderFromSQL(SQL, 30)
                            If rst.HasRows Then
                                Do While rst.Read()

                                    ID_Entrata = rst("ID_Entrata")
                                    ' An exit after AOre is refused. For example, with AOre 11:30
                                    ' an exit at 11:45 gives 1, while one at 11:15 is accepted and
                                    ' takes the entry's ID_Presenza.
                                    If Not Nullo_Vuoto(rst("AOre")) Then
                                        If rst("AOre") < wOra_Presenza Then
                                            Consentita = 1
                                        Else
                                            ID_Presenza = rst("ID_Presenza")
                                        End If
                                    Else
                                        ' A pending row without AOre has no deadline.
                                        ID_Presenza = rst("ID_Presenza")
                                    End If

                                Loop
                            Else
                                ' A ticket without a pending entry today gives 3.
                                Consentita = 3
                            End If
                            rst.Close()

                            ' The first ticket with an acceptable pending row is used, and its
                            ' ID_Biglietto, ID_Presenza and ID_Entrata feed the exit row.
                            If Consentita = 0 Then
                                Exit Do
                            End If
                        Loop
                    Else
                        Consentita = 3
                    End If
                    rs.Close()

                    ' Records the exit and links it to both the presence and the entry row.
                    If Consentita = 0 Then


                        SQL = "INSERT INTO Gestione_Uscite (Codice_Cliente,    Data_Uscita,                     Ora_Uscita,            ID_Presenza,               Codice_Centro,                      ID_Entrata,          IndTerminale, Codice_Tessera) " _
                                & " VALUES (" & CChrQ(Codice_Cliente) _
                                & ", " & Data_SqlQ(wData_Presenza) _
                                & ", " & Ora_SqlG(wOra_Presenza) _
                                & ", " & ID_Presenza _
                                & ", " & CChrQ(Codice_Centro_DB) _
                                & ", " & Num_SqlQ(ID_Entrata) _
                                & ", " & nTerm _
                                & ", " & CChrQ(Codice_Tessera_Glo) _
                                & ") "
                        RunCommandFromSQL(SQL, 30)

                        ' Deleting the pending row means a second exit on the same entry finds
                        ' nothing and gets code 3.
                        SQL = "DELETE FROM Controllo_Fascia_Oraria " _
                                & " WHERE ID_Biglietto=" & ID_Biglietto _
                                & " AND Modalita=2 "
                        RunCommandFromSQL(SQL, 30)

                    End If

                    ' As for entry, the relay fires only when the exit is allowed on a real
                    ' terminal with SegnaleVai set.
                    If Consentita = 0 AndAlso
                        nTerm <> 0 AndAlso
                        SegnaleVai = True Then
                        Ritorno = Attiva_Rele(1, TipoTerminale)
                    End If

                    ' Codes 0 and 1 are shown on the terminal and the form; code 3 shows nothing
                    ' and only clears AccessoConsentito.
                    Select Case Consentita

                        Case 0, 1
                            If TipoTerminale = 6 Then
                                If Consentita = 0 Then
                                    BWSendMsg(nTerm, Chr(12) & "USCITA" _
                                                  & "|" & "CONSENTITA", 0)
                                Else
                                    BWSendMsg(nTerm, Chr(12) & "USCITA" _
                                                  & "|" & "NON CONSENTITA", 0)
                                End If
                            End If

                            UltimaDescrizione = DLookupQ("Descrizione", _
                                                       "Dettaglio_Terminali", _
                                                       "Indirizzo=" & nTerm, Nothing)
                            TipoDoc = "USCITA BIGLIETTO"

                            If Consentita = 0 Then
                                SottoDescrizione = "USCITA CONSENTITA"
                            Else
                                SottoDescrizione = "USCITA NON CONSENTITA"
                            End If

                            Dim VecchiaPresenza As Integer
                            VecchiaPresenza = 1

                            Ritorno = VisualizzaDatiForm(1, Nothing,
                                                     wCodice_Cliente,
                                                     Cognome,
                                                     Nome,
                                                     Indirizzo,
                                                     wData_Presenza,
                                                     wOra_Presenza, Nothing,
                                                     Nothing,
                                                     Nothing,
                                                     DesBiglietto,
                                                     0, Nothing, Nothing, Nothing, Nothing, _
                                                     SottoDescrizione, Nothing, 0, 0, _
                                                     CUntoDesc, 0, 0, 0, _
                                                     UltimaDescrizione, TipoDoc, nTerm, 0, 0, "")

                            ' VecchiaPresenza is always 1, so as on entry the address-0
                            ' Stato_Terminali row is replaced with the current time plus MaxIng
                            ' seconds.
                            If VecchiaPresenza Then
                                SQL = "DELETE FROM Stato_Terminali WHERE Indirizzo=0"
                                RunCommandFromSQL(SQL, 30)

                                Dim wo As Date
                                wo = DateAddBW("s", MaxIng, TimeOfDay)
                                SQL = "INSERT INTO Stato_Terminali (Indirizzo,Ora_Invio) " _
                                      & " VALUES (0," & Ora_SqlG(wo) & ")"
                                RunCommandFromSQL(SQL, 30)
                            End If

                        Case 3
                            AccessoConsentito = False

                    End Select

            End Select

            ' A True flag converts to -1 and False to 0.
            Verifica_Biglietti = CInt(AccessoConsentito)

        Catch ex As Exception
            ' Only a failure during the counter update leaves semaphore 103 held, so it is
            ' released only in that phase.
            If Retry = 2 Then
                Ritorno = Semaphore(103, False)
            End If
            ' The error text is added to sError_Glo rather than thrown, and the function then
            ' returns its default 0.
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try
    End Function

End Class
