Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports MimeKit
Imports MimeKit.Text
Imports MailKit
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports System.Net.Mail


Partial Public Class clsWebClass

    ''' <summary>
    ''' Dispatches on op. Case 1 totals the client's remaining credit (Punti minus Punti_Uti) for
    ''' the activity. Case 2 returns the points cost of a booking from the dated bands. Case 3 draws
    ''' Punti_Pren from the client's packages and subscriptions, writing each draw to the database,
    ''' and returns 1 when the whole amount was covered or 0 otherwise. For any other op,
    ''' Punti_Accumulati is never assigned, so the Nothing result converts to 0. Any exception also
    ''' returns 0 and sets TuttoOK to False.
    ''' </summary>
    Private Function Conteggio_Punti_Prenotazione(ByRef op, ByRef Cliente, ByRef Attivita, ByRef Punti_Pren, ByRef Data_Pren, ByRef Ora_Pren) As Integer
        Dim strQ As String
        ' One reader variable is reused by every query in this function. Each reader is closed
        ' before the next GetReaderFromSQL call, so only one is open at a time.
        Dim rstPunti As SqlClient.SqlDataReader
        ' These untyped locals are Object, so the additions, subtractions and comparisons on them
        ' below are resolved late from whatever types the reader columns return.
        Dim Punti_Accumulati, Punti_Traslati, Nome_Cliente, Nome_Dest
        Dim DaPren, APren, Punti
        Dim Tipologia, Codice_Asse, Corso_Pren, DaCrediti, ID_CorsoServ, CreditoApp, Codice_IscrAbb, ID_Pack
        Dim MsgPunti
        Dim RimPunti, OraPren
        Dim Servizio_Corso As String
        Dim myAttivita
        Dim strInteg As String
        Dim datAttuale, oraAttuale As String
        Dim Punti_Totali, EsistePacchetto
        Dim Codice_Iscrizione
        Dim Codice_Pacchetto
        Dim Credito_Pacchetto
        Dim strCliente, strAttivita As String
        ' Used only to label the error log entry written in the Catch block.
        Dim NomeFunzione As String = "Conteggio_Punti_Prenotazione"

        ' The date and time are captured once per call, so every validity test, expiry date and
        ' log row written by one call carries the same stamp. For example, a call running across
        ' midnight still uses the starting day.
        datAttuale = Format(Today, "dd/MM/yyyy")
        oraAttuale = Format(Now, "HH:mm")

        Try
            ' The shared connection is reopened with strConnection whenever it is found in any
            ' state other than Open. A connection left Closed or Broken by an earlier call
            ' therefore does not stop this one.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Single quotes are doubled so the client and activity codes can sit inside the quoted
            ' SQL literals below. For example, O'Neil becomes O''Neil. Appending "" turns a
            ' Nothing argument into an empty string before Replace runs.
            strCliente = Replace(Cliente & "", "'", "''")
            strAttivita = Replace(Attivita & "", "'", "''")

            Select Case op

                ' Read-only mode. It sums residual credit from five sources and changes no rows.
                Case 1
                    ' Starting at zero makes a client with no matching rows in any source return 0
                    ' rather than Nothing.
                    Punti_Accumulati = 0

                    '*** Cerca punti iscrizione/prenotazione ***
                    strQ = "SELECT (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti) AS Credito " &
                            " FROM Gestione_Iscrizioni INNER JOIN Iscrizioni_Strutture ON Gestione_Iscrizioni.Codice_Iscrizione=Iscrizioni_Strutture.Codice_Iscrizione " &
                            " WHERE Gestione_Iscrizioni.Codice_Cliente='" & strCliente & "' AND Iscrizioni_Strutture.Codice_Struttura='" & strAttivita & "' AND Iscrizioni_Strutture.Scaduta=0 AND (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti)>0"
                    ' Source 1 is subscriptions tied to the structure through
                    ' Iscrizioni_Strutture. Only the first row is read, and it is assigned rather
                    ' than added because this is the first source.
                    rstPunti = GetReaderFromSQL(strQ)
                    If rstPunti.HasRows = True Then
                        Do While rstPunti.Read = True
                            Punti_Accumulati = rstPunti.Item("Credito")
                            Exit Do
                        Loop
                    End If
                    ' The reader must be closed before the next query opens another one on the
                    ' connection.
                    rstPunti.Close()

                    'Cerca punti iscrizione/prenotazione --- Pacchetti a numero
                    strQ = "SELECT (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti) AS Credito " &
                            " FROM Gestione_Iscrizioni INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Iscrizioni.Codice_Abbonamento=Abbonamenti_Strutture_Attivita.Codice_Abbonamento  " &
                            " WHERE Gestione_Iscrizioni.Codice_Cliente='" & strCliente & "' AND Abbonamenti_Strutture_Attivita.Codice='" & strAttivita & "' AND Gestione_Iscrizioni.Scaduta=0 AND (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti)>0"
                    ' Source 2 is subscriptions reached through the package-to-activity table. As
                    ' in source 1, only the first matching row's credit is added.
                    rstPunti = GetReaderFromSQL(strQ)
                    If rstPunti.HasRows = True Then
                        Do While rstPunti.Read = True
                            Punti_Accumulati = Punti_Accumulati + rstPunti.Item("Credito")
                            Exit Do
                        Loop
                    End If
                    rstPunti.Close()

                    '*** Cerca punti aggiunte ***
                    strQ = "SELECT (Punti-Punti_Uti) AS Credito " &
                            " FROM Gestione_Aggiunte " &
                            " WHERE Codice_Cliente='" & strCliente & "' AND Codice_Struttura='" & strAttivita & "' AND Scaduta=0 AND (Punti-Punti_Uti)>0"
                    ' Source 3 is add-on packages registered directly on the structure. This loop
                    ' has no Exit Do, so every matching row is added. For example, two add-ons
                    ' with 4 and 6 points left contribute 10.
                    rstPunti = GetReaderFromSQL(strQ)
                    If rstPunti.HasRows = True Then
                        Do While rstPunti.Read = True
                            Punti_Accumulati = Punti_Accumulati + rstPunti.Item("Credito")
                        Loop
                    End If
                    rstPunti.Close()

                    'Cerca punti aggiunte --- Pacchetti a numero
                    strQ = "SELECT (Gestione_Aggiunte.Punti-Gestione_Aggiunte.Punti_Uti) AS Credito " &
                            " FROM Gestione_Aggiunte INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Aggiunte.Codice_Pacchetto=Abbonamenti_Strutture_Attivita.Codice_Abbonamento " &
                            " WHERE Gestione_Aggiunte.Codice_Cliente='" & strCliente & "' AND Abbonamenti_Strutture_Attivita.Codice='" & strAttivita & "' AND Gestione_Aggiunte.Scaduta=0 AND (Gestione_Aggiunte.Punti-Gestione_Aggiunte.Punti_Uti)>0"
                    ' Source 4 is add-on packages linked through Codice_Pacchetto. Only the first
                    ' row counts.
                    rstPunti = GetReaderFromSQL(strQ)
                    If rstPunti.HasRows = True Then
                        Do While rstPunti.Read = True
                            Punti_Accumulati = Punti_Accumulati + rstPunti.Item("Credito")
                            Exit Do
                        Loop
                    End If
                    rstPunti.Close()

                    'Cerca punti aggiunte --- Modifiche
                    strQ = "SELECT (Gestione_Aggiunte.Punti-Gestione_Aggiunte.Punti_Uti) AS Credito " &
                            " FROM Gestione_Aggiunte INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Aggiunte.Codice_PacchettoM=Abbonamenti_Strutture_Attivita.Codice_Abbonamento " &
                            " WHERE Gestione_Aggiunte.Codice_Cliente='" & strCliente & "' AND Abbonamenti_Strutture_Attivita.Codice='" & strAttivita & "' AND Gestione_Aggiunte.Scaduta=0 AND (Gestione_Aggiunte.Punti-Gestione_Aggiunte.Punti_Uti)>0"
                    ' Source 5 is add-on packages linked through Codice_PacchettoM. Only the first
                    ' row counts. Worked total: 10 from source 1, 5 from source 2, 4+6 from source
                    ' 3, 2 from source 4 and no rows in source 5 make the function return 27.
                    rstPunti = GetReaderFromSQL(strQ)
                    If rstPunti.HasRows = True Then
                        Do While rstPunti.Read = True
                            Punti_Accumulati = Punti_Accumulati + rstPunti.Item("Credito")
                            Exit Do
                        Loop
                    End If
                    rstPunti.Close()

                ' Returns how many points one booking of the activity costs, read from
                ' Fasce_Punti_Prenotazioni. The activity's own band is tried first, and the band
                ' of its area is used as a fallback.
                Case 2
                    ' The area code is needed only for the fallback query at the end of this case.
                    Codice_Asse = DLookUpQ("Codice_Area", "Q_Attivita_Aree", "Attivita='" & strAttivita & "'")
                    DaCrediti = 0
                    ' DaCrediti set to -1 marks that the area fallback may run. That happens only
                    ' when Nullo_Vuoto is false for the area code, so an activity without an area
                    ' never reaches the fallback.
                    If Not Nullo_Vuoto(Codice_Asse) Then
                        DaCrediti = -1
                    End If
                    ' Both bounds are fixed at 1, so the band chosen is the one whose
                    ' Da_Pren..A_Pren range contains the first booking. An A_Pren of 0 counts as
                    ' an open upper bound.
                    DaPren = 1
                    APren = 1
                    Punti_Accumulati = 0

                    '*** Cerca punti iscrizione/prenotazione ***
                    strQ = "SELECT Da_Pren, A_Pren, Punti " &
                            " FROM Fasce_Punti_Prenotazioni " &
                            " WHERE Tipologia In (1,2,3) AND Codice='" & strAttivita & "' AND Da_Pren<=" & DaPren & " AND (A_Pren>=" & DaPren & " OR A_Pren=0) AND Data_Validita<=" & Data_SqlQ(datAttuale) &
                            " AND (Data_Validita_Fine Is Null OR Data_Validita_Fine>=" & Data_SqlQ(datAttuale) & ") " & " ORDER BY Data_Validita DESC"
                    ' The activity band for Tipologia 1, 2 or 3 must be valid today. Ordering by
                    ' Data_Validita descending and reading only the first row picks the most
                    ' recently started band when several overlap.
                    rstPunti = GetReaderFromSQL(strQ)
                    If rstPunti.HasRows = True Then
                        Do While rstPunti.Read = True
                            Punti_Accumulati = rstPunti.Item("Punti")
                            ' Clearing DaCrediti once an activity band is found ensures the area
                            ' query below cannot override it.
                            DaCrediti = 0
                            Exit Do
                        Loop
                    End If
                    rstPunti.Close()

                    '*** Cerca punti asse ***
                    If DaCrediti <> 0 Then
                        ' Area bands use Tipologia 50 and are keyed by the area code, with the
                        ' same validity window and most-recent-first rule. For example, an
                        ' activity with no band of its own, in an area whose band says 2, returns
                        ' 2. With neither band the result stays 0.
                        strQ = "SELECT TOP 1 Da_Pren, A_Pren, Punti " &
                                " FROM Fasce_Punti_Prenotazioni " &
                                " WHERE Tipologia=50 AND Codice='" & Codice_Asse & "' AND Da_Pren<=" & APren & " AND (A_Pren>=" & APren & " OR A_Pren=0) AND Data_Validita<=" & Data_SqlQ(datAttuale) &
                                " AND (Data_Validita_Fine Is Null OR Data_Validita_Fine>=" & Data_SqlQ(datAttuale) & ") " & " ORDER BY Data_Validita DESC"
                        ' Codice_Asse goes into the literal as returned by DLookUpQ, without the
                        ' quote doubling applied to the client and activity codes.
                        rstPunti = GetReaderFromSQL(strQ)
                        If rstPunti.HasRows = True Then
                            Do While rstPunti.Read = True
                                Punti_Accumulati = rstPunti.Item("Punti")
                                Exit Do
                            Loop
                        End If
                        rstPunti.Close()
                    End If

                ' Consumes Punti_Pren points for a booking dated Data_Pren. Five sources are tried
                ' in fixed order: add-ons on the structure, add-ons through Codice_Pacchetto,
                ' add-ons through Codice_PacchettoM, subscriptions through Iscrizioni_Strutture,
                ' then subscriptions through Codice_Abbonamento. Each later step runs only while
                ' points remain.
                Case 3
                    ' Codice_IscrAbb serves here as a stop flag. It becomes 1 once a package has
                    ' covered everything, ending the package loops. Credito_Pacchetto holds the
                    ' credit of the row being processed.
                    Codice_IscrAbb = 0
                    Credito_Pacchetto = 0
                    ' Punti_Traslati is the number of points still to be covered. Each draw lowers
                    ' it, and its final value decides the result.
                    Punti_Traslati = Punti_Pren

                    ' The client's surname and name are read only to fill Dati_Cliente in the log
                    ' rows written below.
                    strQ = "SELECT TOP 1 Cognome, Nome "
                    strQ = strQ & " FROM Anagrafica_Clienti "
                    strQ = strQ & " WHERE Codice_Cliente='" & strCliente & "'"
                    rstPunti = GetReaderFromSQL(strQ)
                    If rstPunti.HasRows = True Then
                        Do While rstPunti.Read = True
                            Nome_Cliente = rstPunti.Item("Cognome") + " " + rstPunti.Item("Nome")
                            Exit Do
                        Loop
                    End If
                    rstPunti.Close()

                    ' The first two characters of the activity code select which registry supplies
                    ' its description for the log's Dati_Struttura. ST is a structure, CS a course
                    ' and SE a service. Any other prefix leaves Nome_Dest unset.
                    Servizio_Corso = Left(Attivita, 2)
                    Select Case Servizio_Corso
                        Case "ST"
                            Nome_Dest = DLookUpQ("Descrizione", "Anagrafica_Strutture", "Codice_Struttura='" & strAttivita & "'")
                        Case "CS"
                            Nome_Dest = DLookUpQ("Descrizione", "Anagrafica_Corsi", "Codice_Corso='" & strAttivita & "'")
                        Case "SE"
                            Nome_Dest = DLookUpQ("Descrizione", "Anagrafica_Servizi", "Codice_Servizio='" & strAttivita & "'")
                    End Select

                    'Cerca punti aggiunte
                    strQ = "SELECT ID_Pacchetto, (Punti-Punti_Uti) AS Credito " _
                     & " FROM Gestione_Aggiunte " _
                     & " WHERE Codice_Cliente='" & strCliente & "' AND Codice_Struttura='" & strAttivita & "' AND Data_Inizio<=" & Data_SqlQ(Data_Pren) _
                     & " AND Scaduta=0 AND (Punti-Punti_Uti)>0"
                    ' Step 1 takes add-ons on the structure that have credit left, are not expired
                    ' and started on or before the booking date. A package starting after the
                    ' booking date cannot pay for it.
                    rstPunti = GetReaderFromSQL(strQ)
                    If rstPunti.HasRows = True Then
                        ' The loop walks packages in reader order. It stops at the end of the rows
                        ' or once the flag shows the booking is fully paid.
                        Do While rstPunti.Read = True And (Codice_IscrAbb = 0)
                            ID_Pack = rstPunti.Item("ID_Pacchetto")
                            Credito_Pacchetto = rstPunti.Item("Credito")
                            If Credito_Pacchetto > 0 Then
                                ' A package holding at least the remaining points pays all of
                                ' them; otherwise it is emptied and the rest carries on. Example
                                ' with 5 points needed: a package with 3 left gets
                                ' Punti_Uti=Punti, leaving 2. The next package with 4 left gets
                                ' Punti_Uti+2, leaving 0 and setting the flag.
                                If Credito_Pacchetto >= Punti_Traslati Then

                                    '*** Trasforma  punti da aggiunte a iscrizioni/prenotazioni
                                    strInteg = "UPDATE Gestione_Aggiunte " _
                                            & " SET Punti_Uti=Punti_Uti+" & Punti_Traslati _
                                            & " WHERE ID_Pacchetto=" & ID_Pack
                                    RunCommandFromSQL(strInteg)
                                    ' Punti_Accumulati holds only the points taken from this
                                    ' package, because it becomes the Punti value of this
                                    ' package's log row. The function's return value is set
                                    ' separately at the end.
                                    Punti_Accumulati = Punti_Traslati
                                    Punti_Traslati = 0
                                    ' Setting the flag stops this loop and the two package loops
                                    ' below, which also test it.
                                    Codice_IscrAbb = 1
                                Else

                                    '*** Trasforma  punti da aggiunte a iscrizioni/prenotazioni
                                    strInteg = "UPDATE Gestione_Aggiunte " _
                                            & " SET Punti_Uti=Punti " _
                                            & " WHERE ID_Pacchetto=" & ID_Pack
                                    ' Setting Punti_Uti equal to Punti empties the package
                                    ' whatever its earlier usage was. The amount logged is the
                                    ' credit read just before.
                                    RunCommandFromSQL(strInteg)
                                    Punti_Accumulati = Credito_Pacchetto
                                    ' The shortfall is carried into the next package or the next
                                    ' step. For example, 5 needed minus 3 available leaves 2.
                                    Punti_Traslati = Punti_Traslati - Credito_Pacchetto
                                End If
                                ' A package is marked expired with today's date only when it had
                                ' points (Punti>0) and has none left. Its ID must also not appear
                                ' on any booking of this client dated today or later in the three
                                ' booking tables. A package still referenced by a future booking
                                ' therefore stays active even when it is empty.
                                strInteg = "UPDATE Gestione_Aggiunte " _
                                         & " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(datAttuale) _
                                         & " WHERE ID_Pacchetto=" & ID_Pack & " AND (Punti>0) AND (Punti-Punti_Uti)<=0 " _
                                         & " AND ID_Pacchetto Not In " _
                                         & " (SELECT Booking_Clienti.ID_Pacchetto FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione WHERE Booking_Clienti.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(datAttuale) _
                                         & " UNION ALL SELECT Gestione_Prenotazioni_Corsi.ID_Pacchetto FROM Gestione_Prenotazioni_Corsi WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(datAttuale) _
                                         & " UNION ALL SELECT Gestione_Prenotazioni_Servizi.ID_Pacchetto FROM Gestione_Prenotazioni_Servizi WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(datAttuale) & ")"
                                ' This runs after every draw, but the WHERE clause makes it a
                                ' no-op when the package still has credit.
                                RunCommandFromSQL(strInteg)

                                '** Log_Punti_Clienti *** 
                                MsgPunti = "Prenotazione del " & Format(CDate(Data_Pren), "dd/MM/yyyy") & " alle " & Format(CDate(Ora_Pren), "HH:mm")
                                ' Each draw writes one Log_Punti_Clienti row with Op 1004, the web
                                ' operator labels, the points taken and the package ID.
                                ' Codice_Iscrizione is left empty because the draw came from a
                                ' package.
                                strInteg = "INSERT INTO Log_Punti_Clienti (Op, Codice_Cliente, Dati_Cliente, Data_Log, Ora_Log, Punti, Descrizi, Codice_Struttura, Codice_Operatore, Dati_Operatore, Codice_Iscrizione, ID_Pacchetto, Dati_Struttura) " _
                                        & " VALUES (1004, '" & strCliente & "', " & CChrQ(Nome_Cliente) & ", " _
                                        & Data_SqlQ(datAttuale) & ", " & Ora_SqlQ(oraAttuale) & ", " _
                                        & Punti_Accumulati & ", " & CChrQ(MsgPunti) & ", '" & strAttivita & "', 'WEB', 'SERVER WEB', '', " _
                                        & ID_Pack & ", " & CChrQ(Nome_Dest) & ")"
                                RunCommandFromSQL(strInteg)
                            End If
                        Loop
                    End If
                    rstPunti.Close()

                    '*** Utilizza pacchetti a numero
                    If Punti_Traslati > 0 Then
                        ' DISTINCT collapses duplicate package rows that the join could produce.
                        ' Without it, one package listed twice could be charged twice in this
                        ' loop.
                        strQ = "SELECT DISTINCT Gestione_Aggiunte.ID_Pacchetto, (Gestione_Aggiunte.Punti-Gestione_Aggiunte.Punti_Uti) AS Credito " _
                                & " FROM Gestione_Aggiunte INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Aggiunte.Codice_Pacchetto=Abbonamenti_Strutture_Attivita.Codice_Abbonamento " _
                                & " WHERE Gestione_Aggiunte.Codice_Cliente='" & strCliente & "' AND Abbonamenti_Strutture_Attivita.Codice='" & strAttivita & "' AND Gestione_Aggiunte.Data_Inizio<=" & Data_SqlQ(Data_Pren) _
                                & " AND Gestione_Aggiunte.Scaduta=0 AND (Gestione_Aggiunte.Punti-Gestione_Aggiunte.Punti_Uti)>0"
                        rstPunti = GetReaderFromSQL(strQ)
                        If rstPunti.HasRows = True Then
                            ' Codice_IscrAbb is still 0 here whenever points remain, because it is
                            ' only set when the remainder reaches 0.
                            Do While rstPunti.Read = True And (Codice_IscrAbb = 0)
                                ID_Pack = rstPunti.Item("ID_Pacchetto")
                                Credito_Pacchetto = rstPunti.Item("Credito")
                                If Credito_Pacchetto > 0 Then
                                    If Credito_Pacchetto >= Punti_Traslati Then

                                        '*** Trasforma  punti da aggiunte a iscrizioni/prenotazioni
                                        strInteg = "UPDATE Gestione_Aggiunte " _
                                                & " SET Punti_Uti=Punti_Uti+" & Punti_Traslati _
                                                & " WHERE ID_Pacchetto=" & ID_Pack
                                        ' The package pays the whole remainder, so nothing is left
                                        ' for the later steps.
                                        RunCommandFromSQL(strInteg)
                                        Punti_Accumulati = Punti_Traslati
                                        Punti_Traslati = 0
                                        Codice_IscrAbb = 1
                                    Else

                                        '*** Trasforma  punti da aggiunte a iscrizioni/prenotazioni
                                        strInteg = "UPDATE Gestione_Aggiunte " _
                                                & " SET Punti_Uti=Punti " _
                                                & " WHERE ID_Pacchetto=" & ID_Pack
                                        ' The package is emptied, and the shortfall moves to the
                                        ' next row or the next step.
                                        RunCommandFromSQL(strInteg)
                                        Punti_Accumulati = Credito_Pacchetto
                                        Punti_Traslati = Punti_Traslati - Credito_Pacchetto
                                    End If
                                    ' Same expiry rule as step 1: an empty package not referenced
                                    ' by any of this client's bookings from today onward.
                                    strInteg = "UPDATE Gestione_Aggiunte " _
                                             & " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(datAttuale) _
                                             & " WHERE ID_Pacchetto=" & ID_Pack & " AND (Punti>0) AND (Punti-Punti_Uti)<=0 " _
                                             & " AND ID_Pacchetto Not In " _
                                             & " (SELECT Booking_Clienti.ID_Pacchetto FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione WHERE Booking_Clienti.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(datAttuale) _
                                             & " UNION ALL SELECT Gestione_Prenotazioni_Corsi.ID_Pacchetto FROM Gestione_Prenotazioni_Corsi WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(datAttuale) _
                                             & " UNION ALL SELECT Gestione_Prenotazioni_Servizi.ID_Pacchetto FROM Gestione_Prenotazioni_Servizi WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(datAttuale) & ")"
                                    RunCommandFromSQL(strInteg)

                                    '** Log_Punti_Clienti *** 
                                    MsgPunti = "Prenotazione del " & Format(CDate(Data_Pren), "dd/MM/yyyy") & " alle " & Format(CDate(Ora_Pren), "HH:mm")
                                    ' Log row for this package draw, with the same layout as in
                                    ' step 1.
                                    strInteg = "INSERT INTO Log_Punti_Clienti (Op, Codice_Cliente, Dati_Cliente, Data_Log, Ora_Log, Punti, Descrizi, Codice_Struttura, Codice_Operatore, Dati_Operatore, Codice_Iscrizione, ID_Pacchetto, Dati_Struttura) " _
                                            & " VALUES (1004, '" & strCliente & "', " & CChrQ(Nome_Cliente) & ", " _
                                            & Data_SqlQ(datAttuale) & ", " & Ora_SqlQ(oraAttuale) & ", " _
                                            & Punti_Accumulati & ", " & CChrQ(MsgPunti) & ", '" & strAttivita & "', 'WEB', 'SERVER WEB', '', " _
                                            & ID_Pack & ", " & CChrQ(Nome_Dest) & ")"
                                    RunCommandFromSQL(strInteg)
                                End If
                            Loop
                        End If
                        rstPunti.Close()
                    End If
                    '****************************************

                    '*** Punti abbonamento padre ***
                    '*** Utilizza pacchetti a numero
                    If Punti_Traslati > 0 Then
                        ' DISTINCT again prevents a package repeated by the join from being
                        ' charged twice.
                        strQ = "SELECT DISTINCT Gestione_Aggiunte.ID_Pacchetto, (Gestione_Aggiunte.Punti-Gestione_Aggiunte.Punti_Uti) AS Credito " _
                                & " FROM Gestione_Aggiunte INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Aggiunte.Codice_PacchettoM=Abbonamenti_Strutture_Attivita.Codice_Abbonamento " _
                                & " WHERE Gestione_Aggiunte.Codice_Cliente='" & strCliente & "' AND Abbonamenti_Strutture_Attivita.Codice='" & strAttivita & "' AND Gestione_Aggiunte.Data_Inizio<=" & Data_SqlQ(Data_Pren) _
                                & " AND Gestione_Aggiunte.Scaduta=0 AND (Gestione_Aggiunte.Punti-Gestione_Aggiunte.Punti_Uti)>0"
                        rstPunti = GetReaderFromSQL(strQ)
                        If rstPunti.HasRows = True Then
                            ' The stop flag ends the loop as soon as a package covers the
                            ' remainder.
                            Do While rstPunti.Read = True And (Codice_IscrAbb = 0)
                                ID_Pack = rstPunti.Item("ID_Pacchetto")
                                Credito_Pacchetto = rstPunti.Item("Credito")
                                If Credito_Pacchetto > 0 Then
                                    If Credito_Pacchetto >= Punti_Traslati Then

                                        '*** Trasforma  punti da aggiunte a iscrizioni/prenotazioni
                                        strInteg = "UPDATE Gestione_Aggiunte " _
                                                & " SET Punti_Uti=Punti_Uti+" & Punti_Traslati _
                                                & " WHERE ID_Pacchetto=" & ID_Pack
                                        ' Full cover: the remaining points are added to Punti_Uti
                                        ' and the remainder drops to zero.
                                        RunCommandFromSQL(strInteg)
                                        Punti_Accumulati = Punti_Traslati
                                        Punti_Traslati = 0
                                        Codice_IscrAbb = 1
                                    Else

                                        '*** Trasforma  punti da aggiunte a iscrizioni/prenotazioni
                                        strInteg = "UPDATE Gestione_Aggiunte " _
                                                & " SET Punti_Uti=Punti " _
                                                & " WHERE ID_Pacchetto=" & ID_Pack
                                        ' Partial cover: the package is emptied and the difference
                                        ' is carried on.
                                        RunCommandFromSQL(strInteg)
                                        Punti_Accumulati = Credito_Pacchetto
                                        Punti_Traslati = Punti_Traslati - Credito_Pacchetto
                                    End If
                                    ' The package is expired only when empty and not referenced by
                                    ' a current or future booking of this client.
                                    strInteg = "UPDATE Gestione_Aggiunte " _
                                             & " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(datAttuale) _
                                             & " WHERE ID_Pacchetto=" & ID_Pack & " AND (Punti>0) AND (Punti-Punti_Uti)<=0 " _
                                             & " AND ID_Pacchetto Not In " _
                                             & " (SELECT Booking_Clienti.ID_Pacchetto FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione WHERE Booking_Clienti.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(datAttuale) _
                                             & " UNION ALL SELECT Gestione_Prenotazioni_Corsi.ID_Pacchetto FROM Gestione_Prenotazioni_Corsi WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(datAttuale) _
                                             & " UNION ALL SELECT Gestione_Prenotazioni_Servizi.ID_Pacchetto FROM Gestione_Prenotazioni_Servizi WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(datAttuale) & ")"
                                    RunCommandFromSQL(strInteg)

                                    '** Log_Punti_Clienti *** 
                                    MsgPunti = "Prenotazione del " & Format(CDate(Data_Pren), "dd/MM/yyyy") & " alle " & Format(CDate(Ora_Pren), "HH:mm")
                                    ' Log row for this draw, keyed by package ID with an empty
                                    ' subscription code.
                                    strInteg = "INSERT INTO Log_Punti_Clienti (Op, Codice_Cliente, Dati_Cliente, Data_Log, Ora_Log, Punti, Descrizi, Codice_Struttura, Codice_Operatore, Dati_Operatore, Codice_Iscrizione, ID_Pacchetto, Dati_Struttura) " _
                                            & " VALUES (1004, '" & strCliente & "', " & CChrQ(Nome_Cliente) & ", " _
                                            & Data_SqlQ(datAttuale) & ", " & Ora_SqlQ(oraAttuale) & ", " _
                                            & Punti_Accumulati & ", " & CChrQ(MsgPunti) & ", '" & strAttivita & "', 'WEB', 'SERVER WEB', '', " _
                                            & ID_Pack & ", " & CChrQ(Nome_Dest) & ")"
                                    RunCommandFromSQL(strInteg)
                                End If
                            Loop
                        End If
                        rstPunti.Close()
                    End If

                    '****************************************
                    'Cerca punti iscrizione
                    '****************************************
                    If Punti_Traslati > 0 Then
                        ' Subscriptions are identified by the text Codice_Iscrizione rather than
                        ' by a numeric package ID, so the updates below quote it.
                        strQ = "SELECT Gestione_Iscrizioni.Codice_Iscrizione, (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti) AS Credito " _
                         & " FROM Gestione_Iscrizioni INNER JOIN Iscrizioni_Strutture ON Gestione_Iscrizioni.Codice_Iscrizione=Iscrizioni_Strutture.Codice_Iscrizione " _
                         & " WHERE Gestione_Iscrizioni.Codice_Cliente='" & strCliente & "' AND Iscrizioni_Strutture.Codice_Struttura='" & strAttivita & "' AND Gestione_Iscrizioni.Data_Inizio<=" & Data_SqlQ(Data_Pren) _
                         & " AND Gestione_Iscrizioni.Scaduta=0 AND (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti)>0"
                        rstPunti = GetReaderFromSQL(strQ)
                        If rstPunti.HasRows = True Then
                            ' The Exit Do at the end of the body means only the first returned
                            ' subscription is charged in this step. Whatever it cannot cover is
                            ' left for step 5.
                            Do While rstPunti.Read = True
                                Codice_Iscrizione = rstPunti.Item("Codice_Iscrizione")
                                Credito_Pacchetto = rstPunti.Item("Credito")
                                If Credito_Pacchetto <= 0 Then
                                    Exit Do
                                Else
                                    ' Same full or partial rule as for packages. For example, 2
                                    ' needed and 7 available adds 2 to Punti_Uti. 9 needed and 7
                                    ' available empties it and leaves 2.
                                    If Credito_Pacchetto >= Punti_Traslati Then

                                        '*** Trasforma  punti da aggiunte a iscrizioni/prenotazioni
                                        strInteg = "UPDATE Gestione_Iscrizioni " _
                                                & " SET Punti_Uti=Punti_Uti+" & Punti_Traslati _
                                                & " WHERE Codice_Iscrizione='" & Codice_Iscrizione & "'"
                                        RunCommandFromSQL(strInteg)
                                        Punti_Accumulati = Punti_Traslati
                                        Punti_Traslati = 0
                                    Else

                                        '*** Trasforma  punti da aggiunte a iscrizioni/prenotazioni
                                        strInteg = "UPDATE Gestione_Iscrizioni " _
                                                & " SET Punti_Uti=Punti " _
                                                & " WHERE Codice_Iscrizione='" & Codice_Iscrizione & "'"
                                        RunCommandFromSQL(strInteg)
                                        Punti_Accumulati = Credito_Pacchetto
                                        Punti_Traslati = Punti_Traslati - Credito_Pacchetto
                                    End If
                                    ' The subscription is expired only if it had points and is now
                                    ' empty. A second condition uses the client, not the
                                    ' subscription: the client must have no booking from today
                                    ' onward with Punti_Uti above zero in any of the three booking
                                    ' tables.
                                    strInteg = "UPDATE Gestione_Iscrizioni " _
                                             & " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(datAttuale) _
                                             & " WHERE Codice_Iscrizione='" & Codice_Iscrizione & "' AND (Punti>0) AND (Punti-Punti_Uti)<=0 " _
                                             & " AND Gestione_Iscrizioni.Codice_Cliente Not In " _
                                             & " (SELECT Booking_Clienti.Codice_Cliente FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione WHERE Booking_Clienti.Codice_Cliente='" & strCliente & "' AND Booking_Clienti.Punti_Uti>0 AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(datAttuale) _
                                             & " UNION ALL SELECT Gestione_Prenotazioni_Corsi.Codice_Cliente FROM Gestione_Prenotazioni_Corsi WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni_Corsi.Punti_Uti>0 AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(datAttuale) _
                                             & " UNION ALL SELECT Gestione_Prenotazioni_Servizi.Codice_Cliente FROM Gestione_Prenotazioni_Servizi WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni_Servizi.Punti_Uti>0 AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(datAttuale) & ")"
                                    RunCommandFromSQL(strInteg)

                                    '** Iscrizioni_Strutture *** 
                                    strInteg = "UPDATE Iscrizioni_Strutture " _
                                             & " SET Iscrizioni_Strutture.Scaduta=-1, Iscrizioni_Strutture.Data_Scadenza=" & Data_SqlQ(datAttuale) _
                                             & " FROM Gestione_Iscrizioni INNER JOIN Iscrizioni_Strutture ON Gestione_Iscrizioni.Codice_Iscrizione=Iscrizioni_Strutture.Codice_Iscrizione " _
                                             & " WHERE Gestione_Iscrizioni.Codice_Iscrizione='" & Codice_Iscrizione & "' AND (Gestione_Iscrizioni.Punti>0) AND (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti)<=0 " _
                                             & " AND Gestione_Iscrizioni.Codice_Cliente Not In " _
                                             & " (SELECT Booking_Clienti.Codice_Cliente FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione WHERE Booking_Clienti.Codice_Cliente='" & strCliente & "' AND Booking_Clienti.Punti_Uti>0 AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(datAttuale) _
                                             & " UNION ALL SELECT Gestione_Prenotazioni_Corsi.Codice_Cliente FROM Gestione_Prenotazioni_Corsi WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni_Corsi.Punti_Uti>0 AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(datAttuale) _
                                             & " UNION ALL SELECT Gestione_Prenotazioni_Servizi.Codice_Cliente FROM Gestione_Prenotazioni_Servizi WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni_Servizi.Punti_Uti>0 AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(datAttuale) & ")"
                                    RunCommandFromSQL(strInteg)

                                    '** Log_Punti_Clienti *** 
                                    MsgPunti = "Prenotazione del " & Format(CDate(Data_Pren), "dd/MM/yyyy") & " alle " & Format(CDate(Ora_Pren), "HH:mm")
                                    ' For subscription draws, the log row carries
                                    ' Codice_Iscrizione and writes 0 as ID_Pacchetto.
                                    strInteg = "INSERT INTO Log_Punti_Clienti (Op, Codice_Cliente, Dati_Cliente, Data_Log, Ora_Log, Punti, Descrizi, Codice_Struttura, Codice_Operatore, Dati_Operatore, Codice_Iscrizione, ID_Pacchetto, Dati_Struttura) " _
                                            & " VALUES (1004, '" & strCliente & "', " & CChrQ(Nome_Cliente) & ", " _
                                            & Data_SqlQ(datAttuale) & ", " & Ora_SqlQ(oraAttuale) & ", " _
                                            & Punti_Accumulati & ", " & CChrQ(MsgPunti) & ", '" & strAttivita & "', 'WEB', 'SERVER WEB', '" & Codice_Iscrizione & "', 0, " & CChrQ(Nome_Dest) & ")"
                                    RunCommandFromSQL(strInteg)
                                End If
                                ' The loop ends after the first row whether or not points remain.
                                Exit Do
                            Loop
                        End If
                        rstPunti.Close()
                    End If
                    '****************************************

                    '****************************************
                    'Cerca punti iscrizione --- Modifiche
                    '****************************************
                    If Punti_Traslati > 0 Then
                        strQ = "SELECT Gestione_Iscrizioni.Codice_Iscrizione, (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti) AS Credito " _
                         & " FROM Gestione_Iscrizioni INNER JOIN Abbonamenti_Strutture_Attivita ON Gestione_Iscrizioni.Codice_Abbonamento=Abbonamenti_Strutture_Attivita.Codice_Abbonamento " _
                         & " WHERE Gestione_Iscrizioni.Codice_Cliente='" & strCliente & "' AND Abbonamenti_Strutture_Attivita.Codice='" & strAttivita & "' AND Gestione_Iscrizioni.Data_Inizio<=" & Data_SqlQ(Data_Pren) _
                         & " AND Gestione_Iscrizioni.Scaduta=0 AND (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti)>0"
                        rstPunti = GetReaderFromSQL(strQ)
                        If rstPunti.HasRows = True Then
                            ' As in step 4, only the first returned subscription is processed
                            ' because of the Exit Do below.
                            Do While rstPunti.Read = True
                                Codice_Iscrizione = rstPunti.Item("Codice_Iscrizione")
                                Credito_Pacchetto = rstPunti.Item("Credito")
                                If Credito_Pacchetto <= 0 Then
                                    Exit Do
                                Else
                                    If Credito_Pacchetto >= Punti_Traslati Then

                                        '*** Trasforma  punti da aggiunte a iscrizioni/prenotazioni
                                        strInteg = "UPDATE Gestione_Iscrizioni " _
                                                & " SET Punti_Uti=Punti_Uti+" & Punti_Traslati _
                                                & " WHERE Codice_Iscrizione='" & Codice_Iscrizione & "'"
                                        ' Full cover from this subscription leaves no points
                                        ' outstanding.
                                        RunCommandFromSQL(strInteg)
                                        Punti_Accumulati = Punti_Traslati
                                        Punti_Traslati = 0
                                    Else

                                        '*** Trasforma  punti da aggiunte a iscrizioni/prenotazioni
                                        strInteg = "UPDATE Gestione_Iscrizioni " _
                                                & " SET Punti_Uti=Punti " _
                                                & " WHERE Codice_Iscrizione='" & Codice_Iscrizione & "'"
                                        ' Partial cover empties the subscription. Any points still
                                        ' uncovered after this step make the function return 0.
                                        RunCommandFromSQL(strInteg)
                                        Punti_Accumulati = Credito_Pacchetto
                                        Punti_Traslati = Punti_Traslati - Credito_Pacchetto
                                    End If
                                    ' Expiry follows the same rule as step 4: empty, and the
                                    ' client has no future booking that used points.
                                    strInteg = "UPDATE Gestione_Iscrizioni " _
                                             & " SET Scaduta=-1, Data_Scadenza=" & Data_SqlQ(datAttuale) _
                                             & " WHERE Codice_Iscrizione='" & Codice_Iscrizione & "' AND (Punti>0) AND (Punti-Punti_Uti)<=0 " _
                                             & " AND Gestione_Iscrizioni.Codice_Cliente Not In " _
                                             & " (SELECT Booking_Clienti.Codice_Cliente FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione WHERE Booking_Clienti.Codice_Cliente='" & strCliente & "' AND Booking_Clienti.Punti_Uti>0 AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(datAttuale) _
                                             & " UNION ALL SELECT Gestione_Prenotazioni_Corsi.Codice_Cliente FROM Gestione_Prenotazioni_Corsi WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni_Corsi.Punti_Uti>0 AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(datAttuale) _
                                             & " UNION ALL SELECT Gestione_Prenotazioni_Servizi.Codice_Cliente FROM Gestione_Prenotazioni_Servizi WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni_Servizi.Punti_Uti>0 AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(datAttuale) & ")"
                                    RunCommandFromSQL(strInteg)

                                    '** Iscrizioni_Strutture *** 
                                    strInteg = "UPDATE Iscrizioni_Strutture " _
                                             & " SET Iscrizioni_Strutture.Scaduta=-1, Iscrizioni_Strutture.Data_Scadenza=" & Data_SqlQ(datAttuale) _
                                             & " FROM Gestione_Iscrizioni INNER JOIN Iscrizioni_Strutture ON Gestione_Iscrizioni.Codice_Iscrizione=Iscrizioni_Strutture.Codice_Iscrizione " _
                                             & " WHERE Gestione_Iscrizioni.Codice_Iscrizione='" & Codice_Iscrizione & "' AND (Gestione_Iscrizioni.Punti>0) AND (Gestione_Iscrizioni.Punti-Gestione_Iscrizioni.Punti_Uti)<=0 " _
                                             & " AND Gestione_Iscrizioni.Codice_Cliente Not In " _
                                             & " (SELECT Booking_Clienti.Codice_Cliente FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione WHERE Booking_Clienti.Codice_Cliente='" & strCliente & "' AND Booking_Clienti.Punti_Uti>0 AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(datAttuale) _
                                             & " UNION ALL SELECT Gestione_Prenotazioni_Corsi.Codice_Cliente FROM Gestione_Prenotazioni_Corsi WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni_Corsi.Punti_Uti>0 AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(datAttuale) _
                                             & " UNION ALL SELECT Gestione_Prenotazioni_Servizi.Codice_Cliente FROM Gestione_Prenotazioni_Servizi WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente='" & strCliente & "' AND Gestione_Prenotazioni_Servizi.Punti_Uti>0 AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(datAttuale) & ")"
                                    RunCommandFromSQL(strInteg)

                                    '** Log_Punti_Clienti *** 
                                    MsgPunti = "Prenotazione del " & Format(CDate(Data_Pren), "dd/MM/yyyy") & " alle " & Format(CDate(Ora_Pren), "HH:mm")
                                    ' Log row for the draw from this subscription.
                                    strInteg = "INSERT INTO Log_Punti_Clienti (Op, Codice_Cliente, Dati_Cliente, Data_Log, Ora_Log, Punti, Descrizi, Codice_Struttura, Codice_Operatore, Dati_Operatore, Codice_Iscrizione, ID_Pacchetto, Dati_Struttura) " _
                                            & " VALUES (1004, '" & strCliente & "', " & CChrQ(Nome_Cliente) & ", " _
                                            & Data_SqlQ(datAttuale) & ", " & Ora_SqlQ(oraAttuale) & ", " _
                                            & Punti_Accumulati & ", " & CChrQ(MsgPunti) & ", '" & strAttivita & "', 'WEB', 'SERVER WEB', '" & Codice_Iscrizione & "', 0, " & CChrQ(Nome_Dest) & ")"
                                    RunCommandFromSQL(strInteg)
                                End If
                                Exit Do
                            Loop
                        End If
                        rstPunti.Close()
                    End If
                    '****************************************

                    If Punti_Traslati = 0 Then
                        Punti_Accumulati = 1
                    Else
                        Punti_Accumulati = 0
                    End If
            End Select

            '****************************************
            Conteggio_Punti_Prenotazione = Punti_Accumulati
            ' Leaving here skips the Catch block. The Finally block still runs.
            Exit Function
        Catch ex As Exception
            ' Errors are reported through the shared TuttoOK and MsgErrore values and the log. The
            ' return value of 0 looks the same as "no points" or "not covered", so callers must
            ' check TuttoOK to tell the two apart.
            TuttoOK = False
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
            ' No transaction is opened in this function. Any updates or log inserts executed
            ' before the exception stay applied when 0 is returned.
            Conteggio_Punti_Prenotazione = 0
            Exit Function
        Finally
            ' The reader reference is dropped on every exit path, including after the Exit
            ' Function statements in Try and Catch.
            rstPunti = Nothing
        End Try
    End Function

End Class
