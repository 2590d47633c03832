' Recomputes one client's membership state in AnagraficaM_Consulenti and its overall status in
' Anagrafica_Clienti, picks the next package ID, and checks whether a client's pending web cart
' has reached a limit. Aggiorna_Stato_Cliente first runs Aggiorna_Membership, which pushes the
' membership row through a fixed sequence of SQL statements using a scratch table tagged with a
' random session number. It then asks the Stato_Cliente procedure for the new status. Three of the
' methods open the shared connection cnGlob when it is closed. All four read settings and counts
' through the DLookUpQ-family helpers, and on an exception they set MsgErrore and TuttoOK, write a
' log line and return 0.
Imports System.Web
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports MailKit.Net.Smtp
Imports MailKit.Security

Imports MimeKit

Partial Public Class clsWebClass

    ''' <summary>
    ''' Rebuilds the AnagraficaM_Consulenti state of one client from its registration date and its
    ''' purchases, and returns 1 once every statement has run. Each step reads the Stato values left
    ''' by the previous ones, so the statements must keep this order.
    ''' </summary>
    Private Function Aggiorna_Membership(ByRef Cliente As Object) As Short
        Dim StrSql As String
        Dim Errore As String

        Dim Data_Missed As Object
        Dim ExpMissed As Object
        Dim Data_Cert As Object
        Dim NoCert As Object

        Dim DataOdierna As Date
        Dim Test_Where As String
        Dim CodCliente As String

        Const NomeFunzione = "Aggiorna_Membership"

        Try

            ' Opens the shared cnGlob only when it is not already open, so repeated calls reuse
            ' one connection.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' ID_Sessione is a class-level field. The random value tags the scratch rows of this
            ' run so that the later updates and the final delete touch only rows inserted here,
            ' and Test_Where carries that filter.
            ID_Sessione = Genera_Random()
            Test_Where = " ID_Sessione=" & ID_Sessione

            ' Formatting Today and assigning the string back to a Date keeps only the day part, so
            ' every cutoff below is a midnight date.
            DataOdierna = Format(Today, "dd/MM/yyyy")

            ' Doubling single quotes lets the code sit inside the '...' literals of the statements
            ' below. A Nothing client becomes an empty string through the concatenation.
            CodCliente = Replace(Cliente & "", "'", "''")

            NoCert = DLookUpQ("Giorni_Missed", "Impostazioni_Funzionamento", "(1=1)")

            ' A zero or negative Giorni_Missed setting is raised to 1, so the cutoff is at least
            ' one day back and the DATEADD in the ageing step never adds zero days.
            If NoCert <= 0 Then
                NoCert = 1
            End If

            ' Example: with today 31/01 and NoCert 10, Data_Cert is 21/01, and a row whose
            ' Data_Cambio is on or before that date qualifies for the ageing step further down.
            Data_Cert = DateAdd(DateInterval.Day, -NoCert, DataOdierna)

            ExpMissed = DLookUpQ("Giorni_Prospect", "Impostazioni_Funzionamento", "(1=1)")

            ' Data_Missed is set only when Giorni_Prospect is positive, and it is read only inside
            ' the matching If near the end.
            If ExpMissed > 0 Then
                Data_Missed = DateAdd(DateInterval.Day, -ExpMissed, DataOdierna)
            End If


            ' Copies the consultant code from Anagrafica_Clienti onto the membership row when the
            ' client record has one and it differs. A null client-side code leaves the row
            ' untouched.
            StrSql = "UPDATE AnagraficaM_Consulenti " _
                    & " SET AnagraficaM_Consulenti.Codice_Consulente = Anagrafica_Clienti.Codice_Consulente " _
                    & " FROM AnagraficaM_Consulenti INNER JOIN Anagrafica_Clienti ON AnagraficaM_Consulenti.Codice_Cliente = Anagrafica_Clienti.Codice_Cliente " _
                    & " WHERE Anagrafica_Clienti.Codice_Consulente Is Not Null AND (AnagraficaM_Consulenti.Codice_Consulente <> Anagrafica_Clienti.Codice_Consulente) AND AnagraficaM_Consulenti.Codice_Cliente='" & CodCliente & "'"

            Call RunCommandFromSQL(StrSql, Nothing, 30)

            ' Rows in states 3, 5 or 9 go back to 1, and rows in 4, 6 or 10 go to 8, with
            ' Data_Cambio reset to Data_Registrazione. The steps below therefore recompute those
            ' states from the registration date, not from what a previous run left.
            StrSql = "UPDATE AnagraficaM_Consulenti " _
                    & " SET AnagraficaM_Consulenti.Stato = 1, AnagraficaM_Consulenti.Data_Cambio = AnagraficaM_Consulenti.Data_Registrazione " _
                    & " WHERE AnagraficaM_Consulenti.Stato In (3,5,9) AND AnagraficaM_Consulenti.Codice_Cliente='" & CodCliente & "'"

            Call RunCommandFromSQL(StrSql, Nothing, 30)

            StrSql = "UPDATE AnagraficaM_Consulenti " _
                    & " SET AnagraficaM_Consulenti.Stato = 8, AnagraficaM_Consulenti.Data_Cambio = AnagraficaM_Consulenti.Data_Registrazione " _
                    & " WHERE AnagraficaM_Consulenti.Stato In (4,6,10) AND AnagraficaM_Consulenti.Codice_Cliente='" & CodCliente & "'"

            Call RunCommandFromSQL(StrSql, Nothing, 30)

            ' Four inserts collect, for this session, the earliest date of each kind of purchase
            ' made on or after Data_Cambio. These are enrolments whose subscription has Pass = 0,
            ' add-ons on packages or multi-packages with Pass = 0, and add-ons with no package at
            ' all. Add-ons must also have Singola + Singola_Corsi + Singola_Servizi equal to 0. A
            ' client can end up with up to four rows.
            StrSql = "INSERT INTO wTmp_Abbonati_Oggi_SQL (Codice_Cliente, DataRif, ID_Sessione) " _
                     & " SELECT a.Codice_Cliente, MIN(a.Data_Reg), " & ID_Sessione & " FROM Gestione_Iscrizioni a INNER JOIN Anagrafica_Abbonamenti c ON a.Codice_Abbonamento = c.Codice_Abbonamento INNER JOIN AnagraficaM_Consulenti d ON a.Codice_Cliente=d.Codice_Cliente " _
                     & " WHERE a.Codice_Cliente='" & CodCliente & "' AND (c.Pass = 0) AND a.Data_Reg>=d.Data_Cambio " _
                     & " GROUP BY a.Codice_Cliente"

            Call RunCommandFromSQL(StrSql, Nothing, 30)

            StrSql = "INSERT INTO wTmp_Abbonati_Oggi_SQL (Codice_Cliente, DataRif, ID_Sessione) " _
                     & " SELECT a.Codice_Cliente, MIN(a.Data_Acquisto), " & ID_Sessione & " FROM Gestione_Aggiunte a INNER JOIN AnagraficaM_Consulenti c ON a.Codice_Cliente=c.Codice_Cliente INNER JOIN Anagrafica_Pacchetti d ON a.Codice_Pacchetto=d.Codice_Pacchetto " _
                     & " WHERE a.Codice_Cliente='" & CodCliente & "' AND (a.Singola + a.Singola_Corsi + a.Singola_Servizi=0) AND a.Data_Acquisto>=c.Data_Cambio AND d.Pass=0 " _
                     & " GROUP BY a.Codice_Cliente"

            Call RunCommandFromSQL(StrSql, Nothing, 30)

            StrSql = "INSERT INTO wTmp_Abbonati_Oggi_SQL (Codice_Cliente, DataRif, ID_Sessione) " _
                     & " SELECT a.Codice_Cliente, MIN(a.Data_Acquisto), " & ID_Sessione & " FROM Gestione_Aggiunte a INNER JOIN AnagraficaM_Consulenti c ON a.Codice_Cliente=c.Codice_Cliente INNER JOIN Anagrafica_Pacchetti_Multipli d ON a.Codice_PacchettoM=d.Codice_PacchettoM " _
                     & " WHERE a.Codice_Cliente='" & CodCliente & "' AND (a.Singola + a.Singola_Corsi + a.Singola_Servizi=0) AND a.Data_Acquisto>=c.Data_Cambio AND d.Pass=0 " _
                     & " GROUP BY a.Codice_Cliente"

            Call RunCommandFromSQL(StrSql, Nothing, 30)

            ' Add-ons without either package code are picked up here because the inner joins of
            ' the two previous inserts drop them.
            StrSql = "INSERT INTO wTmp_Abbonati_Oggi_SQL (Codice_Cliente, DataRif, ID_Sessione) " _
                     & " SELECT a.Codice_Cliente, MIN(a.Data_Acquisto), " & ID_Sessione & " FROM Gestione_Aggiunte a INNER JOIN AnagraficaM_Consulenti c ON a.Codice_Cliente=c.Codice_Cliente " _
                     & " WHERE a.Codice_Cliente='" & CodCliente & "' AND (a.Singola + a.Singola_Corsi + a.Singola_Servizi=0) AND a.Data_Acquisto>=c.Data_Cambio AND (a.Codice_Pacchetto Is Null AND a.Codice_PacchettoM Is Null) " _
                     & " GROUP BY a.Codice_Cliente"

            Call RunCommandFromSQL(StrSql, Nothing, 30)


            ' Rows in 1 or 3 become 9 when a scratch date equals Data_Cambio and 5 when it is
            ' later. Rows in 2, 4 or 8 become 10 or 6 the same way, and Data_Cambio takes the
            ' scratch date. The equality pair runs first, and a row moved to 9 or 10 is outside
            ' the state lists of the later pair, so it is not moved again. Example: registration
            ' 01/03 with a purchase on 01/03 gives 9. A purchase on 05/03 gives 5 with Data_Cambio
            ' 05/03.
            StrSql = "UPDATE a " _
                     & " SET a.Stato = 9, a.Data_Cambio=b.DataRif " _
                     & " FROM AnagraficaM_Consulenti a INNER JOIN wTmp_Abbonati_Oggi b ON a.Codice_Cliente = b.Codice_Cliente " _
                     & " WHERE a.Stato In (1,3) AND a.Data_Cambio = b.DataRif " _
                     & " AND " & Test_Where


            Call RunCommandFromSQL(StrSql, Nothing, 30)

            StrSql = "UPDATE a " _
                     & " SET a.Stato = 10, a.Data_Cambio=b.DataRif " _
                     & " FROM AnagraficaM_Consulenti a INNER JOIN wTmp_Abbonati_Oggi b ON a.Codice_Cliente = b.Codice_Cliente " _
                     & " WHERE a.Stato In (2,4,8) AND a.Data_Cambio = b.DataRif " _
                     & " AND " & Test_Where

            Call RunCommandFromSQL(StrSql, Nothing, 30)

            StrSql = "UPDATE a " _
                     & " SET a.Stato = 5, a.Data_Cambio=b.DataRif " _
                     & " FROM AnagraficaM_Consulenti a INNER JOIN wTmp_Abbonati_Oggi b ON a.Codice_Cliente = b.Codice_Cliente " _
                     & " WHERE a.Stato In (1,3) AND a.Data_Cambio < b.DataRif " _
                     & " AND " & Test_Where

            Call RunCommandFromSQL(StrSql, Nothing, 30)

            StrSql = "UPDATE a " _
                     & " SET a.Stato = 6, a.Data_Cambio=b.DataRif " _
                     & " FROM AnagraficaM_Consulenti a INNER JOIN wTmp_Abbonati_Oggi b ON a.Codice_Cliente = b.Codice_Cliente " _
                     & " WHERE a.Stato In (2,4,8) AND a.Data_Cambio < b.DataRif " _
                     & " AND " & Test_Where

            Call RunCommandFromSQL(StrSql, Nothing, 30)

            ' Ageing step: a row still in 1 whose Data_Cambio is on or before Data_Cert becomes 3,
            ' and one in 2 or 8 becomes 4. Data_Cambio is pushed forward by NoCert days, not set
            ' to today. Example: Data_Cambio 05/01, NoCert 10 and today 31/01 give Data_Cert
            ' 21/01, so the row qualifies and Data_Cambio becomes 15/01.
            StrSql = "UPDATE AnagraficaM_Consulenti " _
                    & " SET AnagraficaM_Consulenti.Stato = 3, AnagraficaM_Consulenti.Data_Cambio=DATEADD(day, " & NoCert & ", AnagraficaM_Consulenti.Data_Cambio) " _
                    & " WHERE AnagraficaM_Consulenti.Stato = 1 AND AnagraficaM_Consulenti.Data_Cambio <= " & Data_SqlQ(Data_Cert) & " AND AnagraficaM_Consulenti.Codice_Cliente='" & CodCliente & "'"

            Call RunCommandFromSQL(StrSql, Nothing, 30)

            StrSql = "UPDATE AnagraficaM_Consulenti " _
                    & " SET AnagraficaM_Consulenti.Stato = 4, AnagraficaM_Consulenti.Data_Cambio=DATEADD(day, " & NoCert & ", AnagraficaM_Consulenti.Data_Cambio) " _
                    & " WHERE AnagraficaM_Consulenti.Stato In (2,8) AND AnagraficaM_Consulenti.Data_Cambio <= " & Data_SqlQ(Data_Cert) & " AND AnagraficaM_Consulenti.Codice_Cliente='" & CodCliente & "'"

            Call RunCommandFromSQL(StrSql, Nothing, 30)

            'passivi-non missed- prospect
            StrSql = "UPDATE AnagraficaM_Consulenti " _
                     & " SET AnagraficaM_Consulenti.Stato = 1, AnagraficaM_Consulenti.Data_Cambio=Gestione_Iscrizioni.Data_Reg " _
                     & " FROM AnagraficaM_Consulenti INNER JOIN Gestione_Iscrizioni ON AnagraficaM_Consulenti.Codice_Cliente = Gestione_Iscrizioni.Codice_Cliente INNER JOIN Anagrafica_Abbonamenti ON Gestione_Iscrizioni.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " _
                     & " WHERE Anagrafica_Abbonamenti.Pass<>0 AND AnagraficaM_Consulenti.Stato = 3 AND Gestione_Iscrizioni.Scaduta=0 AND Gestione_Iscrizioni.Data_Reg>=AnagraficaM_Consulenti.Data_Cambio AND AnagraficaM_Consulenti.Codice_Cliente='" & CodCliente & "'"

            ' The statement just built and the next two return a row from 3 to 1 when the client
            ' has an item whose Pass is not 0, that is not expired, and that is dated on or after
            ' Data_Cambio. Data_Cambio takes that item's date. Rows in 4 are not covered by these
            ' three.
            Call RunCommandFromSQL(StrSql, Nothing, 30)

            StrSql = "UPDATE AnagraficaM_Consulenti " _
                     & " SET AnagraficaM_Consulenti.Stato = 1, AnagraficaM_Consulenti.Data_Cambio=Gestione_Aggiunte.Data_Acquisto " _
                     & " FROM AnagraficaM_Consulenti INNER JOIN Gestione_Aggiunte ON AnagraficaM_Consulenti.Codice_Cliente = Gestione_Aggiunte.Codice_Cliente INNER JOIN Anagrafica_Pacchetti ON Gestione_Aggiunte.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto " _
                     & " WHERE Anagrafica_Pacchetti.Pass<>0 AND AnagraficaM_Consulenti.Stato = 3 AND Gestione_Aggiunte.Scaduta=0 AND Gestione_Aggiunte.Data_Acquisto>=AnagraficaM_Consulenti.Data_Cambio AND AnagraficaM_Consulenti.Codice_Cliente='" & CodCliente & "'"

            Call RunCommandFromSQL(StrSql, Nothing, 30)

            StrSql = "UPDATE AnagraficaM_Consulenti " _
                     & " SET AnagraficaM_Consulenti.Stato = 1, AnagraficaM_Consulenti.Data_Cambio=Gestione_Aggiunte.Data_Acquisto " _
                     & " FROM AnagraficaM_Consulenti INNER JOIN Gestione_Aggiunte ON AnagraficaM_Consulenti.Codice_Cliente = Gestione_Aggiunte.Codice_Cliente INNER JOIN Anagrafica_Pacchetti_Multipli ON Gestione_Aggiunte.Codice_PacchettoM=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " _
                     & " WHERE Anagrafica_Pacchetti_Multipli.Pass<>0 AND AnagraficaM_Consulenti.Stato = 3 AND Gestione_Aggiunte.Scaduta=0 AND Gestione_Aggiunte.Data_Acquisto>=AnagraficaM_Consulenti.Data_Cambio AND AnagraficaM_Consulenti.Codice_Cliente='" & CodCliente & "'"

            Call RunCommandFromSQL(StrSql, Nothing, 30)

            ' Only when Giorni_Prospect is positive: rows in 3 or 4 whose Data_Cambio is on or
            ' before Data_Missed drop to 0. Data_Cambio moves forward by ExpMissed days and the
            ' ExMissed counter grows by one on each such drop.
            If ExpMissed > 0 Then

                StrSql = "UPDATE AnagraficaM_Consulenti " _
                         & " SET AnagraficaM_Consulenti.Stato = 0, AnagraficaM_Consulenti.Data_Cambio=DATEADD(day, " & ExpMissed & ", AnagraficaM_Consulenti.Data_Cambio), AnagraficaM_Consulenti.ExMissed = AnagraficaM_Consulenti.ExMissed + 1 " _
                         & " WHERE AnagraficaM_Consulenti.Stato In (3,4) AND AnagraficaM_Consulenti.Data_Cambio <= " & Data_SqlQ(Data_Missed) & " AND AnagraficaM_Consulenti.Codice_Cliente='" & CodCliente & "'"

                Call RunCommandFromSQL(StrSql, Nothing, 30)

            End If


            ' Removes this session's scratch rows. It is reached only when every earlier statement
            ' ran without an exception.
            StrSql = "DELETE FROM wTmp_Abbonati_Oggi_SQL WHERE " & Test_Where
            Call RunCommandFromSQL(StrSql, Nothing, 30)

            Aggiorna_Membership = 1

            Exit Function

        Catch ex As Exception
            MsgErrore = ex.Message.ToString

            TuttoOK = 0

            Errore = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore

            Call WriteLog(Errore)

            Aggiorna_Membership = 0

        End Try

    End Function

    ''' <summary>
    ''' Brings Anagrafica_Clienti.Stato in line with the Stato_Cliente procedure after rebuilding
    ''' the membership row, and returns 1 when its own statements ran.
    ''' </summary>
    Private Function Aggiorna_Stato_Cliente(ByRef Cliente As Object) As Short
        Dim StrSql As String
        Dim Errore As String

        Dim NoCert As Object
        Dim tmpStato As Object

        Dim ExpMissed As Object

        Dim rC As SqlDataReader

        Dim StatoCliente As Short
        Dim NuovoStato As Short
        Dim CodCliente As String

        Const NomeFunzione = "Aggiorna_Stato_Cliente"

        Try

            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            Dim DataOdierna As Date
            DataOdierna = Format(Today, "dd/MM/yyyy")

            ' Runs the membership rebuild before reading any status. Its 1 or 0 lands in the class
            ' field Ritorno, and this method carries on either way.
            Ritorno = Aggiorna_Membership(Cliente)

            CodCliente = Replace(Cliente & "", "'", "''")

            tmpStato = DataOdierna

            ' Here NoCert holds the Giorni_Sospensione setting and ExpMissed is today minus that
            ' many days. Example: today 31/01 with 10 days gives 21/01, passed as the last
            ' argument of Stato_Cliente.
            NoCert = DLookUpQ("Giorni_Sospensione", "Impostazioni_Funzionamento", "(1=1)")
            ExpMissed = DateAdd(DateInterval.Day, -NoCert, DataOdierna)

            ' The current status is read before the procedure call so that the update below runs
            ' only when the status changes.
            StatoCliente = DLookUpQ("Stato", "Anagrafica_Clienti", "Codice_Cliente='" & CodCliente & "'")

            StrSql = "EXEC Stato_Cliente 1, '" & CodCliente & "', " & Data_SqlQ(tmpStato) & ", " & Data_SqlQ(ExpMissed)

            rC = GetReaderFromSQL(StrSql, Nothing, 30)

            ' Only the first column of the first row is used. When the procedure returns no rows,
            ' NuovoStato keeps its default of 0, which differs from any non-zero current status
            ' and triggers the update.
            If rC.HasRows Then
                Do While rC.Read
                    NuovoStato = rC(0)
                    Exit Do
                Loop
            End If

            rC.Close()

            ' Data_Certificato is stamped with today only when the status changes, so an unchanged
            ' client keeps its earlier date.
            If StatoCliente <> NuovoStato Then
                StrSql = "UPDATE Anagrafica_Clienti " _
                         & " SET Stato=" & NuovoStato & ", Data_Certificato=" & Data_SqlQ(DataOdierna) _
                         & " WHERE Codice_Cliente='" & CodCliente & "'"

                Call RunCommandFromSQL(StrSql, Nothing, 30)

            End If

            Aggiorna_Stato_Cliente = 1

            Exit Function

        Catch ex As Exception
            MsgErrore = ex.Message.ToString

            TuttoOK = 0

            Errore = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore

            Call WriteLog(Errore)

            Aggiorna_Stato_Cliente = 0

        Finally
            rC = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the next ID_Pacchetto for Gestione_Aggiunte, or 0 after an exception. Nothing is
    ''' inserted or locked here, so the value is a computed candidate.
    ''' </summary>
    Private Function MaxID_Pacchetto() As Integer
        Dim myMax As Object
        Dim MyCont As Object

        Dim MyCentro As Object

        Const NomeFunzione = "MaxID_Pacchetto"

        Try
            MyCont = DLookUpQ("ContatoreN", "Contatori", "Cd_Tipo=0")

            ' When counter type 0 holds a positive value, numbering is per centre and starts at
            ' that counter. Example: counter 5000 with no rows for the centre gives 5000, and a
            ' centre maximum of 5012 gives 5013. An existing maximum below the counter is still
            ' followed by +1, not raised to the counter.
            If Not Nullo_Vuoto(MyCont) And MyCont > 0 Then
                MyCentro = DLookUpQ("Codice_Centro", "Impostazioni_Funzionamento", "1=1")
                myMax = DMaxQ("ID_Pacchetto", "Gestione_Aggiunte", "Codice_Centro='" & MyCentro & "'")
                If Nullo_Vuoto(myMax) Then
                    myMax = MyCont
                Else
                    myMax = myMax + 1
                End If
            Else
                ' Without a positive counter, the maximum over the whole table is used, and an
                ' empty table starts at 1.
                myMax = DMaxQ("ID_Pacchetto", "Gestione_Aggiunte", "1=1")
                If Nullo_Vuoto(myMax) Then
                    myMax = 1
                Else
                    myMax = myMax + 1
                End If
            End If

            MaxID_Pacchetto = myMax

            Exit Function

        Catch ex As Exception
            MsgErrore = ex.Message.ToString

            TuttoOK = 0

            Dim Errore As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore

            Call WriteLog(Errore)

            MaxID_Pacchetto = 0

            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Returns 1 when the client's pending web cart holds fewer than Limite items, and 0 when it
    ''' has reached Limite or an exception occurred. Example: Limite 5 with three enrolments and two
    ''' recharges totals 5, so the result is 0. A Limite of 0 or less always gives 0.
    ''' </summary>
    Private Function Verifica_Carrello_Vendite(ByVal Cliente As String, ByVal Limite As Integer) As Integer
        Dim StrSql As String

        Dim MyNum As Integer
        Dim rC As SqlDataReader

        Const NomeFunzione = "Verifica_Carrello_Vendite"

        Try

            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            MyNum = 0

            ' Each count takes rows booked from the web (Web_Pren not 0) and not yet completed
            ' (Fatto = 0). The client value goes through CChrQ before it is placed in the
            ' condition.
            MyNum = DCountQ("*", "Gestione_Iscrizioni", "Codice_Cliente=" & CChrQ(Cliente) & " And Web_Pren<>0 And Fatto=0", 0)
            MyNum = MyNum + DCountQ("*", "Gestione_Bar", "Codice_Cliente=" & CChrQ(Cliente) & " And Web_Pren<>0 And Fatto=0", 0)
            ' Gestione_Aggiunte is counted twice: once on ID_Pacchetto with a last argument of 1
            ' instead of 0, and once on ID, limited to rows whose Singola flag sum is positive.
            MyNum = MyNum + DCountQ("ID_Pacchetto", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente) & " And Web_Pren<>0 And Fatto=0", 1)
            MyNum = MyNum + DCountQ("ID", "AnagraficaC_Clienti", "Codice_Cliente=" & CChrQ(Cliente) & " And Web_Pren<>0 And Fatto=0", 0)
            MyNum = MyNum + DCountQ("ID", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente) & " And Web_Pren<>0 And Fatto=0 And (Singola+Singola_Corsi+Singola_Servizi)>0", 0)
            ' Money-card top-ups are counted through a join, because the client code sits on
            ' Gestione_MoneyCard while the pending flags sit on Gestione_MoneyCard_Ricarica.
            StrSql = "SELECT Count(Gestione_MoneyCard_Ricarica.ID) AS Tot " _
                     & " FROM Gestione_MoneyCard INNER JOIN Gestione_MoneyCard_Ricarica ON Gestione_MoneyCard.Cd_MoneyCard=Gestione_MoneyCard_Ricarica.Cd_MoneyCard " _
                     & " WHERE Gestione_MoneyCard.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_MoneyCard_Ricarica.Web_Pren<>0 AND Gestione_MoneyCard_Ricarica.Fatto=0"

            rC = GetReaderFromSQL(StrSql, Nothing, 30)

            If rC.HasRows Then
                ' An aggregate COUNT with no GROUP BY yields one row, so the loop reads it once
                ' and leaves.
                Do While rC.Read
                    MyNum = MyNum + ZeroSeNullo(rC("Tot"))
                    Exit Do
                Loop
            End If

            rC.Close()

            If MyNum >= Limite Then
                Verifica_Carrello_Vendite = 0
            Else
                Verifica_Carrello_Vendite = 1
            End If


            Exit Function

        Catch ex As Exception
            MsgErrore = ex.Message.ToString

            TuttoOK = 0

            Dim Errore As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore

            Call WriteLog(Errore)

            Verifica_Carrello_Vendite = 0

            Exit Function

        Finally
            rC = Nothing
        End Try


    End Function

End Class
