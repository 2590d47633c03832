' Runs a one-shot synchronisation, driven by command-line arguments, between a local SQL Server
' database and a remote facility web API, and reports through this form, a log file and the
' process exit code. Form1_Load reads the server, database, command number and account code from
' the arguments. It then loads the API settings and the optional list of facility URLs (chain
' mode), signs in and runs the chosen command. Gestione_Clienti and Gestione_Staff push one client
' or staff member per call and write the returned remote IDs back to the database;
' Gestione_Membership follows each client push with a membership call. All of them read the shared
' token, facilityIdNew, FacilityUrl and URL-prefix fields, so a sign-in must set these first. In
' chain mode the fields are rebuilt and the sign-in repeated for each facility before every push.
Imports System.Data.SqlClient
Imports System.IO
Public Class Form1
    ''' <summary>
    ''' Session token passed to AccessIntegration and then to every ServiceCaller call;
    ''' Gestione_Clienti refuses all work and returns -1 while it equals the empty string, so a
    ''' sign-in must run before any push.
    ''' </summary>
    Private token As String
    ''' <summary>
    ''' Root of every API URL. Each prefix is built as BaseUrl + "/" + FacilityUrl + a fixed path,
    ''' e.g. BaseUrl "B" and FacilityUrl "F" give "B/F/core/staff/" for staff calls and
    ''' "B/F/core/user/" for visits.
    ''' </summary>
    Private BaseUrl As String
    ''' <summary>
    ''' Facility endpoint with facilityIdNew appended, rebuilt for every attendance row in command 6
    ''' and used to resolve a client's permanent token into a facility user.
    ''' </summary>
    Private BaseUrl1 As String
    ''' <summary>
    ''' API key read from Impostazioni_Funzionamento and sent with every remote call; startup stops
    ''' with exit code -1 when it is missing, in both modes.
    ''' </summary>
    Private APIKey As String
    ''' <summary>
    ''' Application ID placed in the application URL path
    ''' (BaseUrl/FacilityUrl/application/&lt;id&gt;/) that AccessIntegration signs in to.
    ''' </summary>
    Private sProfessionalAppID = "YOUR-PROFESSIONAL-APP-ID"
    Private facilityId As Guid
    ''' <summary>
    ''' Facility URLs read from Tabella_Centri_MyWellness, one per chain member. Outside chain mode
    ''' command 6 puts the single settings FacilityUrl in slot 0, so one facility loop serves both
    ''' modes.
    ''' </summary>
    Private FacilityUrlChain() As String
    ''' <summary>
    ''' True when Tabella_Centri_MyWellness has at least one row. It turns every command into a
    ''' per-facility loop with its own sign-in, and makes the queries in Gestione_Clienti and
    ''' Gestione_Staff read remote staff IDs per facility from Gestione_MyWellness instead of the
    ''' master tables.
    ''' </summary>
    Private Chain As Boolean

    ''' <summary>
    ''' Runs the whole job inside the Load event: check the arguments, open the log, connect, read
    ''' the settings, sign in, run one command, then close the form. Every exit path sets
    ''' Environment.ExitCode: -1 for bad arguments, bad settings, a failed sign-in or any exception;
    ''' -2 when the log cannot be written; 0 for commands 4 and 6. Any other command exits with the
    ''' OpType of the last Gestione_Clienti or Gestione_Staff call, 0 for success or -1 for failure.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim args() As String = System.Environment.GetCommandLineArgs()
        Dim sDbPath As String
        Dim sDbFile As String
        Dim lComando As Long
        Dim sCodice_Conto As String
        Dim lTimeOut As Integer
        Dim sDbString As String
        ' One adapter and one command serve every query below; each query only swaps CommandText,
        ' and each reader is closed before dbc receives its next statement.
        Dim dba As New SqlDataAdapter
        Dim drr As SqlDataReader
        Dim dbc As New SqlCommand
        Dim dbc1 As New SqlCommand
        Dim Cd_ConnectionString As String
        Dim sSql_Pers As String
        Dim OpType As Integer

        '0 file da elaborare
        '1 path database
        '2 nome database
        '3 comando
        '4 codice conto

        args = System.Environment.GetCommandLineArgs()
        ' nI is reused for several jobs: argument index, chain array index, facility index and, in
        ' commands 4 and 7, the progress counter; nI1 takes over the facility index wherever nI is
        ' busy counting.
        Dim vElaz As Integer
        Dim nI As Integer
        Dim nI0 As Integer
        Dim nI1 As Integer

        ' args(0) is the executable path, so the loop starts at 1. With no arguments UBound is 0
        ' and the loop is skipped, and arguments past index 4 are ignored. lComando receives
        ' args(3) through an implicit numeric conversion.
        vElaz = UBound(args)
        For nI = 1 To vElaz
            Select Case nI
                Case 1
                    sDbPath = args(nI)
                Case 2
                    sDbFile = args(nI)
                Case 3
                    lComando = args(nI)
                Case 4
                    sCodice_Conto = args(nI)
            End Select
        Next
        'prima di tutto controllo che ci siano le variabili di accesso al database
        If (Nullo_Vuoto(sDbPath) Or Nullo_Vuoto(sDbFile) Or Nullo_Vuoto(lComando)) Then
            WriteToFile(Now.ToString + " - Impossibile avviare ALDELIX MyWellness." + vbCrLf, LogFile)
            System.Environment.ExitCode = -1
            Me.Close()
            Exit Sub
        End If
        ' Windows integrated authentication is used. MultipleActiveResultSets lets a connection
        ' run a second statement while it still has an open reader: command 4 keeps a reader open
        ' on dbConnection while Gestione_Staff queries and writes through that same connection.
        Cd_ConnectionString = "Server=" + sDbPath + ";DataBase=" + sDbFile + ";Integrated Security=SSPI;MultipleActiveResultSets=True"

        ' The log sits next to the executable and is written by WriteToFile for the rest of the
        ' run, including by every Gestione_* function.
        LogFile = Application.StartupPath + "\SoldeRel.log"

        ' Writing an empty string first proves the log path is usable. An IOException here ends
        ' the run with exit code -2 and reports only to the console, since the log itself is
        ' unavailable.
        Try

            Call WriteToFile("", LogFile)

        Catch ex As System.IO.IOException
            Console.WriteLine("Errore durante l'inizializzazione del file di log")
            Console.WriteLine(ex.Message)
            If Not ex.InnerException Is Nothing Then
                Console.WriteLine(ex.InnerException.Message)
            End If
            System.Environment.ExitCode = -2
            Me.Close()
            Exit Sub
        End Try

        ' Load runs before the form first appears, so the form is made visible and DoEvents lets
        ' it paint before the long synchronous work below blocks the UI thread.
        Me.Visible = True

        Application.DoEvents()

        ' Three connections to the same database: dbConnection for the main queries and
        ' Gestione_Staff, dbConnection1 for Gestione_Clienti and the command-6 reader, and
        ' dbConnection2 for updates issued while commands 6 and 7 still have a reader open.
        dbConnection.ConnectionString = Cd_ConnectionString
        dbConnection.Open()
        dbConnection1.ConnectionString = Cd_ConnectionString
        dbConnection1.Open()
        dbConnection2.ConnectionString = Cd_ConnectionString
        dbConnection2.Open()

        dbc.Connection = dbConnection
        dbc.CommandType = CommandType.Text

        nI = 0
        ' Any row in Tabella_Centri_MyWellness switches on chain mode, and each non-NULL
        ' FacilityURL is stored at the array index of its row.
        sSql_Pers = "SELECT FacilityURL " & _
                    " FROM Tabella_Centri_MyWellness "

        dbc.CommandText = sSql_Pers

        dba.SelectCommand = dbc
        drr = dba.SelectCommand.ExecuteReader()
        If drr.HasRows Then
            Chain = True
            While drr.Read
                If Not IsDBNull(drr(0)) Then
                    ReDim Preserve FacilityUrlChain(nI)
                    FacilityUrlChain(nI) = drr(0)
                End If
                nI = nI + 1
            End While
        End If
        drr.Close()
        drr = Nothing

        'sql recupero le info del s.t.m
        sSql_Pers = "SELECT TOP 1 BaseURL_MyWellness, UserName_MyWellness, Pwd_MyWellness, FacilityURL_MyWellness, APIKey_MyWellness " & _
                    " FROM Impostazioni_Funzionamento "

        ' Only the first settings row is read (TOP 1). A NULL column leaves its field unset, which
        ' the checks below then reject.
        dbc.CommandText = sSql_Pers

        dba.SelectCommand = dbc
        drr = dba.SelectCommand.ExecuteReader()

        While drr.Read
            If Not IsDBNull(drr(0)) Then
                BaseUrl = drr(0)
            End If
            If Not IsDBNull(drr(1)) Then
                Username = drr(1)
            End If
            If Not IsDBNull(drr(2)) Then
                Password = drr(2)
            End If
            If Not IsDBNull(drr(3)) Then
                FacilityUrl = drr(3)
            End If
            If Not IsDBNull(drr(4)) Then
                APIKey = drr(4)
            End If
        End While

        drr.Close()
        drr = Nothing

        ' Outside chain mode FacilityUrl comes from the settings and is required. In chain mode
        ' each facility's URL comes from FacilityUrlChain, so only BaseUrl, Username, Password and
        ' APIKey are checked.
        If Not Chain Then
            If Nullo_Vuoto(BaseUrl) Or Nullo_Vuoto(Username) Or Nullo_Vuoto(Password) Or
             Nullo_Vuoto(FacilityUrl) Or Nullo_Vuoto(APIKey) Then
                WriteToFile(Now.ToString + " - Impossibile avviare ALDELIX MyWellness." + vbCrLf + "Verificare le impostazioni.", LogFile)
                System.Environment.ExitCode = -1
                Me.Close()
                Exit Sub
            End If
        Else
            If Nullo_Vuoto(BaseUrl) Or Nullo_Vuoto(Username) Or Nullo_Vuoto(Password) Or
             Nullo_Vuoto(APIKey) Then
                WriteToFile(Now.ToString + " - Impossibile avviare ALDELIX MyWellness." + vbCrLf + "Verificare le impostazioni.", LogFile)
                System.Environment.ExitCode = -1
                Me.Close()
                Exit Sub
            End If
        End If

        ' From here on every failure is logged and caught by the Try below, which turns any
        ' exception into exit code -1.
        WriteToFile(Now.ToString + " - Avviato ALDELIX MyWellness " + vbCrLf, LogFile)

        Try
            ' Builds five URL prefixes for the current facility; BaseUrl "B" with FacilityUrl "F"
            ' gives "B/F/core/facility/", "B/F/core/facilityuser/", "B/F/core/staff/",
            ' "B/F/core/user/" and "B/F/application/<app id>/". The same block is repeated before
            ' each sign-in in chain mode because every Gestione_* function reads these shared
            ' fields.
            BaseUrlApplication = BaseUrl + "/" + FacilityUrl + "/application/" & sProfessionalAppID & "/"
            BaseUrlCoreFacility = BaseUrl + "/" + FacilityUrl + "/core/facility/"
            BaseUrlCoreFacilityUser = BaseUrl + "/" + FacilityUrl + "/core/facilityuser/"
            BaseUrlCoreStaff = BaseUrl + "/" + FacilityUrl + "/core/staff/"
            BaseUrlCoreUser = BaseUrl + "/" + FacilityUrl + "/core/user/"
            ' The caller and ErroreDescrizione persist through the whole command. Each remote call
            ' reports failure by setting ErroreDescrizione, so a stale value would fail the checks
            ' that follow.
            Dim caller As New ServiceCaller
            Dim ErroreDescrizione As String
            ' Outside chain mode the only sign-in happens here, and any error text ends the run
            ' with exit code -1. In chain mode ErroreDescrizione is still unset at this point, so
            ' the check below passes and each command signs in per facility.
            If Not Chain Then
                caller.AccessIntegration(BaseUrlApplication, Username, Password, APIKey, token, facilityIdNew, ErroreDescrizione, False)
                If Not Nullo_Vuoto(ErroreDescrizione) Then
                    LblMessaggi.Text = "Sincronizzazione non riuscita."
                    WriteToFile(Now.ToString + " - Sincronizzazione non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                    Application.DoEvents()
                    ' Leaves the failure message on screen for three seconds before the form
                    ' closes; the same pause is used on every exit path below.
                    System.Threading.Thread.Sleep(3000)
                    Me.Close()
                    System.Environment.ExitCode = -1
                    Exit Sub
                End If
            End If
            If Nullo_Vuoto(ErroreDescrizione) Then

                ' lComando selects the job. 1 and 2 are passed as the op for one client or staff
                ' member, 3 deletes one remote client, 4 runs a full sync, 6 sends attendances,
                ' and 7 deletes the remote clients listed in the MyWellness table. Command 5 is
                ' passed on as op 5, which Gestione_Clienti handles by returning 0 without doing
                ' anything.
                Select Case lComando
                    Case 1, 2, 5
                        If Not Chain Then
                            ' The first two characters of the account code choose the target: CL
                            ' for a client, IS or CO for staff. Any other prefix runs nothing and
                            ' leaves OpType at 0, which reports success.
                            Select Case Strings.Left(sCodice_Conto, 2)
                                Case "CL"
                                    OpType = Gestione_Clienti(lComando, sCodice_Conto)
                                Case "IS", "CO"
                                    OpType = Gestione_Staff(lComando, sCodice_Conto)
                            End Select
                        Else
                            ' In chain mode only commands 1 and 2 are repeated per facility;
                            ' command 5 runs nothing.
                            If lComando = 1 Or lComando = 2 Then
                                ' For every facility the loop rebuilds the URL prefixes, signs in
                                ' again, stops the whole run on a sign-in error, and then pushes
                                ' the record. OpType keeps only the last facility's result, and
                                ' that value decides the exit code.
                                For nI = 0 To UBound(FacilityUrlChain)
                                    FacilityUrl = FacilityUrlChain(nI)
                                    BaseUrlApplication = BaseUrl + "/" + FacilityUrl + "/application/" & sProfessionalAppID & "/"
                                    BaseUrlCoreFacility = BaseUrl + "/" + FacilityUrl + "/core/facility/"
                                    BaseUrlCoreFacilityUser = BaseUrl + "/" + FacilityUrl + "/core/facilityuser/"
                                    BaseUrlCoreStaff = BaseUrl + "/" + FacilityUrl + "/core/staff/"
                                    BaseUrlCoreUser = BaseUrl + "/" + FacilityUrl + "/core/user/"
                                    caller.AccessIntegration(BaseUrlApplication, Username, Password, APIKey, token, facilityIdNew, ErroreDescrizione, False)
                                    If Not Nullo_Vuoto(ErroreDescrizione) Then
                                        LblMessaggi.Text = "Sincronizzazione non riuscita."
                                        Application.DoEvents()
                                        System.Threading.Thread.Sleep(3000)
                                        Me.Close()
                                        System.Environment.ExitCode = -1
                                        Exit Sub
                                    End If
                                    Select Case Strings.Left(sCodice_Conto, 2)
                                        Case "CL"
                                            OpType = Gestione_Clienti(lComando, sCodice_Conto)
                                        Case "IS", "CO"
                                            OpType = Gestione_Staff(lComando, sCodice_Conto)
                                    End Select
                                Next
                            End If
                        End If

                    Case 3
                        If Not Chain Then
                            ' The account code argument is passed as op 3's second parameter,
                            ' which Gestione_Clienti uses as the remote permanent token rather
                            ' than as a client code.
                            OpType = Gestione_Clienti(lComando, sCodice_Conto)
                        Else
                            ' In chain mode the delete is repeated in every facility after a fresh
                            ' sign-in, and the last facility's OpType is the one reported.
                            For nI = 0 To UBound(FacilityUrlChain)
                                FacilityUrl = FacilityUrlChain(nI)
                                BaseUrlApplication = BaseUrl + "/" + FacilityUrl + "/application/" & sProfessionalAppID & "/"
                                BaseUrlCoreFacility = BaseUrl + "/" + FacilityUrl + "/core/facility/"
                                BaseUrlCoreFacilityUser = BaseUrl + "/" + FacilityUrl + "/core/facilityuser/"
                                BaseUrlCoreStaff = BaseUrl + "/" + FacilityUrl + "/core/staff/"
                                BaseUrlCoreUser = BaseUrl + "/" + FacilityUrl + "/core/user/"
                                caller.AccessIntegration(BaseUrlApplication, Username, Password, APIKey, token, facilityIdNew, ErroreDescrizione, False)
                                If Not Nullo_Vuoto(ErroreDescrizione) Then
                                    LblMessaggi.Text = "Sincronizzazione non riuscita."
                                    Application.DoEvents()
                                    System.Threading.Thread.Sleep(3000)
                                    Me.Close()
                                    System.Environment.ExitCode = -1
                                    Exit Sub
                                End If
                                OpType = Gestione_Clienti(lComando, sCodice_Conto)
                            Next
                        End If

                    ' Full sync in two passes, staff first and clients second. Staff go first
                    ' because Gestione_Clienti returns -1 for a client whose instructor or
                    ' consultant has a code but no remote ID yet.
                    Case 4
                        'caso particolare
                        sSql_Pers = "DELETE FROM wTmp_Abbonati_Ieri"

                        ' Empties the work table before it is filled with the staff to push.
                        dbc.CommandText = sSql_Pers
                        dbc.ExecuteNonQuery()

                        ' These locals carry one row at a time. The client pass below reuses them,
                        ' and sCodice_Conto also receives each row's code.
                        Dim Codice_Cliente As String
                        Dim ID_MyWellness As String
                        Dim Data_MyWellness As String

                        ' Istruttori e consulenti
                        sSql_Pers = "INSERT INTO wTmp_Abbonati_Ieri_SQL" & _
                                    " (Codice_Cliente, Descrizi, DataRif) " & _
                                    " Select Codice_Istruttore As Codice_Personale, ID_MyWellness, Data_MyWellness " & _
                                    " FROM Anagrafica_Istruttori " & _
                                    " WHERE ((ID_MyWellness Is Null) Or (Not ID_MyWellness Is Null And Not Data_MyWellness Is Null)) And Anagrafica_Istruttori.Attivo<>0 " & _
                                    " And Codice_Istruttore In (Select DISTINCT Codice_Istruttore FROM Anagrafica_Clienti WHERE Not ID_MyWellness Is Null) " & _
                                    " UNION Select Codice_Consulente As Codice_Personale, ID_MyWellness, Data_MyWellness " & _
                                    " FROM Anagrafica_Consulenti " & _
                                    " WHERE ((ID_MyWellness Is Null) Or (Not ID_MyWellness Is Null And Not Data_MyWellness Is Null)) And Anagrafica_Consulenti.Attivo<>0 " & _
                                    " And Codice_Consulente In (Select DISTINCT Codice_Consulente FROM Anagrafica_Clienti WHERE Not ID_MyWellness Is Null) "

                        ' Selects active instructors and consultants assigned to at least one
                        ' client that already has an ID_MyWellness, and that are either never
                        ' linked (ID_MyWellness NULL) or linked with a pending change
                        ' (Data_MyWellness set). Their code goes in Codice_Cliente, the remote ID
                        ' in Descrizi and the change marker in DataRif.
                        dbc.CommandText = sSql_Pers
                        dbc.ExecuteNonQuery()

                        sSql_Pers = "Select Codice_Cliente, Descrizi As ID_MyWellness, DataRif As Data_MyWellness " & _
                                    " FROM wTmp_Abbonati_Ieri "

                        dbc.CommandText = sSql_Pers

                        dba.SelectCommand = dbc
                        drr = dba.SelectCommand.ExecuteReader()

                        ' ID_MyWellness and Data_MyWellness are cleared on every row, so a NULL
                        ' column reads as empty rather than as the previous row's value.
                        While drr.Read
                            ID_MyWellness = ""
                            Data_MyWellness = ""

                            If Not IsDBNull(drr(0)) Then
                                sCodice_Conto = drr(0)
                            End If

                            If Not IsDBNull(drr(1)) Then
                                ID_MyWellness = drr(1)
                            End If

                            If Not IsDBNull(drr(2)) Then
                                Data_MyWellness = drr(2)
                            End If

                            ' A row without a remote ID means creation (op 1), and a row with an
                            ' ID and a pending change means update (op 2). A linked row without a
                            ' change marker is skipped.
                            If Not Chain Then
                                If Nullo_Vuoto(ID_MyWellness) Then
                                    'sync creazione
                                    OpType = Gestione_Staff(1, sCodice_Conto)
                                Else
                                    If Not Nullo_Vuoto(Data_MyWellness) Then
                                        'sync modifica
                                        OpType = Gestione_Staff(2, sCodice_Conto)
                                    End If
                                End If
                            Else
                                ' Chain mode repeats the sign-in and the same create-or-update
                                ' decision for every facility, and a failed sign-in ends the whole
                                ' run.
                                For nI = 0 To UBound(FacilityUrlChain)
                                    FacilityUrl = FacilityUrlChain(nI)
                                    BaseUrlApplication = BaseUrl + "/" + FacilityUrl + "/application/" & sProfessionalAppID & "/"
                                    BaseUrlCoreFacility = BaseUrl + "/" + FacilityUrl + "/core/facility/"
                                    BaseUrlCoreFacilityUser = BaseUrl + "/" + FacilityUrl + "/core/facilityuser/"
                                    BaseUrlCoreStaff = BaseUrl + "/" + FacilityUrl + "/core/staff/"
                                    BaseUrlCoreUser = BaseUrl + "/" + FacilityUrl + "/core/user/"
                                    caller.AccessIntegration(BaseUrlApplication, Username, Password, APIKey, token, facilityIdNew, ErroreDescrizione, False)
                                    If Not Nullo_Vuoto(ErroreDescrizione) Then
                                        LblMessaggi.Text = "Sincronizzazione non riuscita."
                                        Application.DoEvents()
                                        System.Threading.Thread.Sleep(3000)
                                        Me.Close()
                                        System.Environment.ExitCode = -1
                                        Exit Sub
                                    End If
                                    If Nullo_Vuoto(ID_MyWellness) Then
                                        'sync creazione
                                        OpType = Gestione_Staff(1, sCodice_Conto)
                                    Else
                                        If Not Nullo_Vuoto(Data_MyWellness) Then
                                            'sync modifica
                                            OpType = Gestione_Staff(2, sCodice_Conto)
                                        End If
                                    End If
                                Next
                            End If

                        End While

                        ' The staff reader must be closed before dbc runs the DELETE and INSERTs
                        ' of the client pass.
                        drr.Close()
                        drr = Nothing

                        ' Starts the second pass: the work table is emptied and refilled with the
                        ' clients to push.
                        sSql_Pers = "DELETE FROM wTmp_Abbonati_Ieri"

                        dbc.CommandText = sSql_Pers
                        dbc.ExecuteNonQuery()

                        ' Selects clients without a remote ID that hold a non-expired enrollment
                        ' (Scaduta=0) in a subscription whose MyWellness flag is set. The next two
                        ' queries add the same kind of client through add-ons.
                        sSql_Pers = "INSERT INTO wTmp_Abbonati_Ieri_SQL" & _
                                    " (Codice_Cliente, Descrizi, DataRif) " & _
                                    " Select DISTINCT Anagrafica_Clienti.Codice_Cliente, ID_MyWellness, Data_MyWellness " & _
                                    " FROM Anagrafica_Clienti INNER JOIN Gestione_Iscrizioni On Anagrafica_Clienti.Codice_Cliente= Gestione_Iscrizioni.Codice_Cliente" & _
                                    " INNER JOIN Anagrafica_Abbonamenti On Gestione_Iscrizioni.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " & _
                                    " WHERE Anagrafica_Clienti.ID_MyWellness Is Null And Gestione_Iscrizioni.Scaduta=0 And Anagrafica_Abbonamenti.MyWellness<>0 "

                        dbc.CommandText = sSql_Pers
                        dbc.ExecuteNonQuery()

                        ' Adds unlinked clients with a non-expired add-on whose single package
                        ' (Codice_Pacchetto) has the MyWellness flag set.
                        sSql_Pers = "INSERT INTO wTmp_Abbonati_Ieri_SQL" & _
                                    " (Codice_Cliente, Descrizi, DataRif) " & _
                                    " Select DISTINCT Anagrafica_Clienti.Codice_Cliente, ID_MyWellness, Data_MyWellness " & _
                                    " FROM Anagrafica_Clienti INNER JOIN Gestione_Aggiunte On Anagrafica_Clienti.Codice_Cliente=Gestione_Aggiunte.Codice_Cliente" & _
                                    " INNER JOIN Anagrafica_Pacchetti On Gestione_Aggiunte.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto " & _
                                    " WHERE Anagrafica_Clienti.ID_MyWellness Is Null And Gestione_Aggiunte.Scaduta=0 And Not Gestione_Aggiunte.Codice_Pacchetto Is Null And Anagrafica_Pacchetti.MyWellness<>0 "

                        dbc.CommandText = sSql_Pers
                        dbc.ExecuteNonQuery()

                        ' Adds unlinked clients with a non-expired add-on whose multi-package
                        ' (Codice_PacchettoM) has the MyWellness flag set.
                        sSql_Pers = "INSERT INTO wTmp_Abbonati_Ieri_SQL" & _
                                    " (Codice_Cliente, Descrizi, DataRif) " & _
                                    " Select DISTINCT Anagrafica_Clienti.Codice_Cliente, ID_MyWellness, Data_MyWellness " & _
                                    " FROM Anagrafica_Clienti INNER JOIN Gestione_Aggiunte On Anagrafica_Clienti.Codice_Cliente=Gestione_Aggiunte.Codice_Cliente" & _
                                    " INNER JOIN Anagrafica_Pacchetti_Multipli On Gestione_Aggiunte.Codice_PacchettoM=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " & _
                                    " WHERE Anagrafica_Clienti.ID_MyWellness Is Null And Gestione_Aggiunte.Scaduta=0 And Not Gestione_Aggiunte.Codice_PacchettoM Is Null And Anagrafica_Pacchetti_Multipli.MyWellness<>0 "

                        dbc.CommandText = sSql_Pers
                        dbc.ExecuteNonQuery()


                        ' Clienti
                        sSql_Pers = "INSERT INTO wTmp_Abbonati_Ieri_SQL" & _
                                    " (Codice_Cliente, Descrizi, DataRif) " & _
                                    " Select DISTINCT Anagrafica_Clienti.Codice_Cliente, ID_MyWellness, Data_MyWellness " & _
                                    " FROM Anagrafica_Clienti " & _
                                    " WHERE Not ID_MyWellness Is Null And Not Data_MyWellness Is Null "

                        ' Adds clients that are already linked and whose Data_MyWellness marks a
                        ' pending change; these become updates below. A client found by several
                        ' queries gives identical rows, because every query reads the same three
                        ' Anagrafica_Clienti columns, and the DISTINCT below collapses them.
                        dbc.CommandText = sSql_Pers
                        dbc.ExecuteNonQuery()

                        ' The distinct client count sizes the progress bar. A COUNT query always
                        ' returns one row, so nI0 is set even when no client qualifies, in which
                        ' case it is 0.
                        sSql_Pers = "SELECT Count(DISTINCT Codice_Cliente) " & _
                                    " FROM wTmp_Abbonati_Ieri "

                        dbc.CommandText = sSql_Pers

                        dba.SelectCommand = dbc
                        drr = dba.SelectCommand.ExecuteReader()

                        While drr.Read
                            nI0 = drr(0)
                        End While

                        drr.Close()
                        drr = Nothing

                        ' Progress runs from 0 to the client count. Each processed row moves it
                        ' one step and updates the message, e.g. the third of 40 rows shows
                        ' "Sincronizzati 3 di 40".
                        ProgressBar1.Maximum = nI0
                        ProgressBar1.Minimum = 0
                        ProgressBar1.Value = 0

                        LblMessaggi.Text = ""

                        sSql_Pers = "SELECT DISTINCT Codice_Cliente, Descrizi AS ID_MyWellness, DataRif AS Data_MyWellness " & _
                                    " FROM wTmp_Abbonati_Ieri "

                        dbc.CommandText = sSql_Pers

                        dba.SelectCommand = dbc
                        ' nI starts at 1 because it counts the row being finished when the
                        ' progress bar is updated.
                        nI = 1
                        drr = dba.SelectCommand.ExecuteReader()
                        While drr.Read
                            ID_MyWellness = ""
                            Data_MyWellness = ""

                            If Not IsDBNull(drr(0)) Then
                                sCodice_Conto = drr(0)
                            End If

                            If Not IsDBNull(drr(1)) Then
                                ID_MyWellness = drr(1)
                            End If

                            If Not IsDBNull(drr(2)) Then
                                Data_MyWellness = drr(2)
                            End If

                            ' Uses the same create-or-update rule as the staff pass, now through
                            ' Gestione_Clienti: an empty remote ID means op 1, and an ID with a
                            ' change marker means op 2.
                            If Not Chain Then
                                If Nullo_Vuoto(ID_MyWellness) Then
                                    'sync creazione
                                    OpType = Gestione_Clienti(1, sCodice_Conto)
                                Else
                                    If Not Nullo_Vuoto(Data_MyWellness) Then
                                        'sync modifica
                                        OpType = Gestione_Clienti(2, sCodice_Conto)
                                    End If
                                End If
                            Else
                                ' In chain mode nI1 walks the facilities so that nI stays the
                                ' progress counter. The prefixes are rebuilt and the sign-in
                                ' repeated for each facility before the client is pushed there.
                                For nI1 = 0 To UBound(FacilityUrlChain)
                                    FacilityUrl = FacilityUrlChain(nI1)
                                    BaseUrlApplication = BaseUrl + "/" + FacilityUrl + "/application/" & sProfessionalAppID & "/"
                                    BaseUrlCoreFacility = BaseUrl + "/" + FacilityUrl + "/core/facility/"
                                    BaseUrlCoreFacilityUser = BaseUrl + "/" + FacilityUrl + "/core/facilityuser/"
                                    BaseUrlCoreStaff = BaseUrl + "/" + FacilityUrl + "/core/staff/"
                                    BaseUrlCoreUser = BaseUrl + "/" + FacilityUrl + "/core/user/"
                                    caller.AccessIntegration(BaseUrlApplication, Username, Password, APIKey, token, facilityIdNew, ErroreDescrizione, False)
                                    If Nullo_Vuoto(ID_MyWellness) Then
                                        'sync creazione
                                        OpType = Gestione_Clienti(1, sCodice_Conto)
                                    Else
                                        If Not Nullo_Vuoto(Data_MyWellness) Then
                                            'sync modifica
                                            OpType = Gestione_Clienti(2, sCodice_Conto)
                                        End If
                                    End If
                                Next
                            End If


                            ProgressBar1.Value = nI
                            LblMessaggi.Text = "Sincronizzati " + CStr(nI) + " di " + CStr(nI0)
                            Application.DoEvents()
                            nI = nI + 1
                        End While
                        ' Commands 4 and 6 ignore OpType at the end and always report completion,
                        ' so per-client failures appear only in the log.
                        drr.Close()
                        drr = Nothing

                    ' Sends the attendances queued in wTmp_MyWellness to the remote service as
                    ' visits. Each row sent successfully is deleted, so failed rows stay queued.
                    Case 6
                        WriteToFile(Now.ToString + " - Allineamento presenze " + vbCrLf, LogFile)

                        Dim ID_MyWellness As String
                        Dim Data_Presenza As Date
                        Dim Codice_Istruttore As String
                        Dim IDK As Integer
                        Dim FacilityUserId As String
                        Dim permanentToken As String
                        Dim VisitDate As String
                        Dim facilityUser As TypeFacilityUser
                        Dim Url As String

                        ' Outside chain mode a one-element chain holding the settings FacilityUrl
                        ' lets the same facility loop serve both modes.
                        If Not Chain Then
                            ReDim Preserve FacilityUrlChain(0)
                            FacilityUrlChain(0) = FacilityUrl
                        End If

                        ' The reader below stays open on dbConnection1 while rows are deleted
                        ' through dbc1 on dbConnection2.
                        dbc.Connection = dbConnection1
                        dbc.CommandType = CommandType.Text
                        dbc1.Connection = dbConnection2
                        dbc1.CommandType = CommandType.Text

                        ' Flags every queued row; the queries below take only rows with
                        ' Selezionato=1.
                        sSql_Pers = "UPDATE wTmp_MyWellness " & _
                                    " SET Selezionato=1"

                        dbc.CommandText = sSql_Pers
                        dbc.ExecuteNonQuery()

                        ' Per facility: rebuild the prefixes this command uses, sign in, and stop
                        ' the whole run if the sign-in fails.
                        For nI = 0 To UBound(FacilityUrlChain)
                            FacilityUrl = FacilityUrlChain(nI)
                            BaseUrlApplication = BaseUrl + "/" + FacilityUrl + "/application/" & sProfessionalAppID & "/"
                            BaseUrlCoreFacility = BaseUrl + "/" + FacilityUrl + "/core/facility/"
                            BaseUrlCoreFacilityUser = BaseUrl + "/" + FacilityUrl + "/core/facilityuser/"
                            BaseUrlCoreUser = BaseUrl + "/" + FacilityUrl + "/core/user/"
                            caller.AccessIntegration(BaseUrlApplication, Username, Password, APIKey, token, facilityIdNew, ErroreDescrizione, False)
                            If Not Nullo_Vuoto(ErroreDescrizione) Then
                                LblMessaggi.Text = "Sincronizzazione non riuscita."
                                Application.DoEvents()
                                System.Threading.Thread.Sleep(3000)
                                Me.Close()
                                System.Environment.ExitCode = -1
                                Exit Sub
                            End If
                            ' Outside chain mode the query reads every flagged row of a linked
                            ' client. In chain mode it reads only rows whose Cd_Centro belongs to
                            ' the current facility, so each attendance goes to the facility it was
                            ' recorded in.
                            If Not Chain Then
                                sSql_Pers = "SELECT wTmp_MyWellness.IDK, wTmp_MyWellness.Codice_Cliente, wTmp_MyWellness.Ora_Presenza, Anagrafica_Clienti.ID_MyWellness " & _
                                            " FROM wTmp_MyWellness INNER JOIN Anagrafica_Clienti ON wTmp_MyWellness.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " & _
                                            " WHERE Selezionato=1 AND Not Anagrafica_Clienti.ID_MyWellness Is Null"
                            Else
                                sSql_Pers = "SELECT wTmp_MyWellness.IDK, wTmp_MyWellness.Codice_Cliente, wTmp_MyWellness.Ora_Presenza, Anagrafica_Clienti.ID_MyWellness " & _
                                            " FROM wTmp_MyWellness INNER JOIN Anagrafica_Clienti ON wTmp_MyWellness.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente" & _
                                            " INNER JOIN Tabella_Centri_MyWellness ON wTmp_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro " & _
                                            " WHERE Selezionato=1 AND Not Anagrafica_Clienti.ID_MyWellness Is Null AND Tabella_Centri_MyWellness.FacilityURL=@FacilityUrl"
                            End If

                            ' Parameters are cleared first because dbc keeps them between
                            ' statements; the chain query binds @FacilityUrl to the current
                            ' facility.
                            dbc.CommandText = sSql_Pers
                            dbc.Parameters.Clear()
                            dbc.Parameters.AddWithValue("@FacilityUrl", If(FacilityUrl, ""))

                            dba.SelectCommand = dbc
                            drr = dba.SelectCommand.ExecuteReader()
                            While drr.Read
                                ' IDK identifies the queued row to delete once its visit is sent.
                                IDK = drr(0)
                                If Not Nullo_Vuoto(drr(1)) Then
                                    sCodice_Conto = drr(1)
                                End If

                                If Not Nullo_Vuoto(drr(2)) Then
                                    Data_Presenza = drr(2)
                                End If

                                If Not Nullo_Vuoto(drr(3)) Then
                                    ID_MyWellness = drr(3)
                                End If

                                ' Joins today's date, the time of day of Ora_Presenza and the
                                ' local UTC offset. Format with "K" ends in an offset such as
                                ' "+02:00", whose last 6 characters are kept, giving "yyyy-MM-dd
                                ' HH:mm:ss +02:00". The day is always the run day, not the day
                                ' stored in Ora_Presenza.
                                VisitDate = Format(Date.Now(), "yyyy-MM-dd") + " " + Format(Data_Presenza, "HH:mm:ss") + " " + Strings.Right(Format(Date.Now(), "yyyy-MM-dd K"), 6)

                                ' Rebuilt for every row from the current facility prefix and the
                                ' facilityIdNew obtained at sign-in.
                                BaseUrl1 = BaseUrlCoreFacility + facilityIdNew + "/"

                                ' Resolves the client's permanent token into a facility user. Only
                                ' when no error is reported and UserID is non-empty is a visit
                                ' sent.
                                facilityUser = caller.GetFacilityUserFromPermanentToken(BaseUrl1, APIKey, token, ID_MyWellness, ErroreDescrizione)
                                If Nullo_Vuoto(ErroreDescrizione) Then
                                    FacilityUserId = facilityUser.UserID
                                    If Not Nullo_Vuoto(FacilityUserId) Then
                                        Url = BaseUrlCoreUser + FacilityUserId + "/visit"
                                        ' The visit is posted to core/user/{UserID}/visit. On
                                        ' success the queued row is removed through dbc1, because
                                        ' dbc's reader is still open.
                                        If caller.Visit(Url, FacilityUrl, APIKey, token, VisitDate, ErroreDescrizione) Then
                                            sSql_Pers = "DELETE FROM wTmp_MyWellness " & _
                                                        " WHERE IDK=" + CStr(IDK)

                                            dbc1.CommandText = sSql_Pers
                                            dbc1.ExecuteNonQuery()

                                            ' The success line ends with ErroreDescrizione, which
                                            ' is normally empty here.
                                            WriteToFile(Now.ToString + " - Inserimento presenza delle ore " + CStr(Data_Presenza) + " del cliente " + sCodice_Conto + ". - " + ErroreDescrizione + vbCrLf, LogFile)
                                        Else
                                            WriteToFile(Now.ToString + " - Inserimento presenza delle ore " + CStr(Data_Presenza) + " del cliente " + sCodice_Conto + " non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                                            ' ErroreDescrizione is cleared after logging so this
                                            ' row's error does not fail the check on the next row.
                                            ErroreDescrizione = ""
                                        End If
                                    End If
                                Else
                                    ' A failed lookup is logged and cleared in the same way, and
                                    ' the row stays queued for a later run.
                                    WriteToFile(Now.ToString + " - Inserimento presenza delle ore " + CStr(Data_Presenza) + " del cliente " + sCodice_Conto + " non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                                    ErroreDescrizione = ""
                                End If
                            End While

                            drr.Close()
                            drr = Nothing

                        Next

                    ' Deletes remotely every client listed in the MyWellness table that has an
                    ' ID_MyWellness and Eliminato=0, and marks each row Eliminato=1 once the
                    ' delete succeeds, so a rerun retries only the rows that failed.
                    Case 7
                        'devo eliminare i clienti presenti nella tabella MyWellness e non in Anagrafica_Clienti
                        Dim ID_MyWellness As String

                        ' dbc1 writes on dbConnection2 while dbc's reader stays open on
                        ' dbConnection.
                        dbc1.Connection = dbConnection2
                        dbc1.CommandType = CommandType.Text

                        'seleziono il numero di clienti da eliminare per impostare la progress bar
                        sSql_Pers = "SELECT Count(*) " & _
                                    " FROM MyWellness " & _
                                    " WHERE Not ID_MyWellness Is Null AND Eliminato=0"

                        dbc.CommandText = sSql_Pers

                        dba.SelectCommand = dbc
                        drr = dba.SelectCommand.ExecuteReader()
                        While drr.Read
                            nI0 = drr(0)
                        End While

                        drr.Close()
                        drr = Nothing

                        'parte con la procedura di eliminazione cliente
                        ProgressBar1.Maximum = nI0
                        ProgressBar1.Minimum = 0
                        ProgressBar1.Value = 0

                        LblMessaggi.Text = ""

                        ' nI counts rows from 1 for the progress display, as in command 4.
                        nI = 1

                        sSql_Pers = "SELECT ID_MyWellness " & _
                                    " FROM MyWellness " & _
                                    " WHERE Not ID_MyWellness Is Null AND Eliminato=0"

                        dbc.CommandText = sSql_Pers

                        dba.SelectCommand = dbc
                        drr = dba.SelectCommand.ExecuteReader()
                        While drr.Read
                            ID_MyWellness = ""
                            ' The column is read by name. The empty default makes a NULL value
                            ' skip the delete, and the progress still advances.
                            If Not Nullo_Vuoto(drr.Item("ID_MyWellness")) Then ID_MyWellness = drr.Item("ID_MyWellness")
                            If Not Nullo_Vuoto(ID_MyWellness) Then
                                ' ID_MyWellness is passed in place of a client code, because op 3
                                ' treats its second argument as the permanent token. In chain mode
                                ' each facility is signed in to first, as in command 3; nI1 keeps nI
                                ' free as the progress counter.
                                If Not Chain Then
                                    OpType = Gestione_Clienti(3, ID_MyWellness)
                                Else
                                    For nI1 = 0 To UBound(FacilityUrlChain)
                                        FacilityUrl = FacilityUrlChain(nI1)
                                        BaseUrlApplication = BaseUrl + "/" + FacilityUrl + "/application/" & sProfessionalAppID & "/"
                                        BaseUrlCoreFacility = BaseUrl + "/" + FacilityUrl + "/core/facility/"
                                        BaseUrlCoreFacilityUser = BaseUrl + "/" + FacilityUrl + "/core/facilityuser/"
                                        BaseUrlCoreStaff = BaseUrl + "/" + FacilityUrl + "/core/staff/"
                                        BaseUrlCoreUser = BaseUrl + "/" + FacilityUrl + "/core/user/"
                                        caller.AccessIntegration(BaseUrlApplication, Username, Password, APIKey, token, facilityIdNew, ErroreDescrizione, False)
                                        If Not Nullo_Vuoto(ErroreDescrizione) Then
                                            LblMessaggi.Text = "Sincronizzazione non riuscita."
                                            Application.DoEvents()
                                            System.Threading.Thread.Sleep(3000)
                                            Me.Close()
                                            System.Environment.ExitCode = -1
                                            Exit Sub
                                        End If
                                        OpType = Gestione_Clienti(3, ID_MyWellness)
                                    Next
                                End If
                                ' Only a successful delete (OpType 0) marks the row; in chain mode
                                ' OpType comes from the last facility's call. The update runs
                                ' through dbc1 on dbConnection2 because dbc's reader is still
                                ' open.
                                If OpType = 0 Then
                                    sSql_Pers = "UPDATE MyWellness " & _
                                                " SET Eliminato=1 " & _
                                                " WHERE ID_MyWellness=@ID_MyWellness"

                                    dbc1.CommandText = sSql_Pers
                                    dbc1.Parameters.Clear()
                                    dbc1.Parameters.AddWithValue("@ID_MyWellness", ID_MyWellness)
                                    dbc1.ExecuteNonQuery()
                                End If
                            End If


                            ' Progress is shown for every row, deleted or skipped, so the bar
                            ' reaches the count taken above.
                            ProgressBar1.Value = nI
                            LblMessaggi.Text = "Sincronizzati " + CStr(nI) + " di " + CStr(nI0)
                            Application.DoEvents()
                            nI = nI + 1
                        End While


                        drr.Close()
                        drr = Nothing

                End Select

                ' Commands 4 and 6 always report completion and exit with 0, whatever failed per
                ' record, since the failures are in the log. The other commands report and exit
                ' with OpType.
                If lComando = 4 Or lComando = 6 Then
                    LblMessaggi.Text = "Sincronizzazione completata"
                    WriteToFile(Now.ToString + " - Sincronizzazione completata." + vbCrLf, LogFile)
                Else
                    If OpType = 0 Then
                        LblMessaggi.Text = "Sincronizzazione completata"
                        WriteToFile(Now.ToString + " - Sincronizzazione completata." + vbCrLf, LogFile)
                    Else
                        WriteToFile(Now.ToString + " - Sincronizzazione non riuscita." + vbCrLf, LogFile)
                        LblMessaggi.Text = "Sincronizzazione non riuscita."
                    End If
                End If

                ' Keeps the final message on screen for three seconds before the form closes.
                Application.DoEvents()
                System.Threading.Thread.Sleep(3000)
                Me.Close()
                If lComando = 4 Or lComando = 6 Then
                    System.Environment.ExitCode = 0
                Else
                    System.Environment.ExitCode = OpType
                End If
            Else
                ' Reached only when ErroreDescrizione is still set at the dispatch check. It logs
                ' the error and exits with -1.
                WriteToFile(Now.ToString + " - Impossibile connettersi al server MyWellness. - " + ErroreDescrizione + vbCrLf, LogFile)
                LblMessaggi.Text = "Errore di accesso all'integrazione."
                Application.DoEvents()
                System.Threading.Thread.Sleep(3000)
                Me.Close()
                System.Environment.ExitCode = -1
            End If

        Catch ex As Exception
            ' Any exception in the job, whether from the database, the network or a conversion, is
            ' logged with its message and ends the run with exit code -1.
            WriteToFile(Now.ToString + " - " + ex.Message + vbCrLf, LogFile)
            WriteToFile(Now.ToString + " - Sincronizzazione non riuscita." + vbCrLf, LogFile)
            LblMessaggi.Text = "Sincronizzazione non riuscita."
            Application.DoEvents()
            System.Threading.Thread.Sleep(3000)
            Me.Close()
            System.Environment.ExitCode = -1
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Pushes one client to the remote facility and returns 0 on success or -1 on failure. op 1
    ''' creates the facility user and stores its permanent token, op 2 updates a linked user, op 3
    ''' deletes the user whose permanent token is passed in Codice_Cliente, and ops 4-6 do nothing.
    ''' It relies on token, facilityIdNew, FacilityUrl and the URL prefixes set by a prior sign-in.
    ''' The result starts at the Integer default 0 and is only ever set to -1.
    ''' </summary>
    Public Function Gestione_Clienti(ByVal op As Integer, ByVal Codice_Cliente As String) As Integer
        Dim ID_MyWellness As String
        Dim Nome As String
        Dim Cognome As String
        Dim Sesso As Integer
        Dim Data_Nascita As Object
        Dim EMail As String
        Dim Indirizzo As String
        Dim CAP As String
        Dim Citta As String
        Dim Provincia As String
        Dim Telefono As String
        Dim Cellulare As String
        Dim Foto As String
        Dim Note_I As String
        Dim Codice_Istruttore As String
        Dim Cognome_Istruttore As String
        Dim Nome_Istruttore As String
        Dim ID_MyWellness_Istruttore As String
        Dim Codice_Consulente As String
        Dim Cognome_Consulente As String
        Dim Nome_Consulente As String
        Dim ID_MyWellness_Consulente As String
        Dim ErroreDescrizione As String
        Dim Creazione_Istruttore As Boolean
        Dim Creazione_Consulente As Boolean
        Dim Record_Istruttore As Boolean
        Dim Record_Consulente As Boolean
        Dim sSql_Pers As String
        Dim facilityUser As TypeFacilityUser
        Dim assignedStaffs() As TypeStaffList
        Dim staff As TypeStaffList
        Dim facilityUserUpdate As TypeFacilityUser
        Dim dba As New SqlDataAdapter
        Dim drr As SqlDataReader
        Dim dbc As New SqlCommand
        Dim dbc1 As New SqlCommand

        ' A new ServiceCaller per call; the sign-in state comes from the form's fields, not from
        ' this instance.
        Dim caller As New ServiceCaller

        Dim strOperazione As String
        Dim strUrl As String

        Dim staffMemberRoleId As String
        Dim staffMemberRoleId1 As String

        Dim StatoMyWellness As Boolean
        Dim Delete_Staff_Istruttore As Boolean
        Dim Delete_Staff_Consulente As Boolean

        Dim IstruttoreElimina As TypeStaffList
        Dim ConsulenteElimina As TypeStaffList

        Try

            WriteToFile(Now.ToString + " - Gestione_Clienti - cliente: " + Codice_Cliente + " op: " + CStr(op) + vbCrLf, LogFile)

            ' An empty token means no sign-in succeeded, so no remote call is attempted.
            If token = "" Then
                WriteToFile(Now.ToString + " - Impossibile connettersi al server MyWellness." + vbCrLf, LogFile)
                Gestione_Clienti = -1
                Exit Function
            End If

            ' Creazione_* become True when the expected staff member is already assigned. Record_*
            ' say which assignments the client must have.
            Creazione_Istruttore = False
            Creazione_Consulente = False

            Record_Istruttore = False
            Record_Consulente = False

            ' Role IDs the remote API uses for the instructor and consultant assignments.
            ' Gestione_Staff matches staff members by the same two values.
            staffMemberRoleId = "a4e71fa1-dbd3-415e-a95d-368b52750f49"
            staffMemberRoleId1 = "af2cbea8-388e-4eac-a12a-1ae6fd43f8c0"

            ' Facility endpoint used to create and look up users. Ops 1 and 2 later point strUrl
            ' at the facilityuser update URL.
            strUrl = BaseUrlCoreFacility + facilityIdNew + "/"

            Select Case op
                Case 1

                    WriteToFile(Now.ToString + " - Inserimento cliente: " + Codice_Cliente + vbCrLf, LogFile)

                    dbc.Connection = dbConnection1
                    dbc.CommandType = CommandType.Text

                    ' Outside chain mode the instructor and consultant remote IDs come from their
                    ' master tables. In chain mode they come from Gestione_MyWellness, Tipologia 1
                    ' for instructors and 2 for consultants, limited to the current facility's
                    ' FacilityURL. TOP 1 and the key filter give at most one row.
                    If Not Chain Then
                        sSql_Pers = "SELECT TOP 1 a.Nome, a.Cognome, a.Sesso, a.Data_Nascita, a.EMail, a.Indirizzo, a.CAP, b.Descrizione AS Citta, a.Provincia, " & _
                                  "a.Telefono, a.Cellulare, a.Foto, a.Note_I, a.Codice_Istruttore, a.Codice_Consulente,  c.Cognome AS Cognome_Istruttore, c.Nome AS Nome_Istruttore, " & _
                                  "c.ID_MyWellness AS ID_MyWellness_Istruttore, d.Cognome AS Cognome_Consulente, d.Nome AS Nome_Consulente, d.ID_MyWellness AS ID_MyWellness_Consulente " & _
                                  " FROM Anagrafica_Clienti a LEFT JOIN Anagrafica_Citta b ON a.Codice_Citta=b.Codice_Citta" & _
                                  " LEFT JOIN Anagrafica_Istruttori c ON a.Codice_Istruttore=c.Codice_Istruttore" & _
                                  " LEFT JOIN Anagrafica_Consulenti d ON a.Codice_Consulente=d.Codice_Consulente " & _
                                  " WHERE a.Codice_Cliente=@Codice_Cliente"

                        dbc.CommandText = sSql_Pers
                    Else
                        sSql_Pers = "SELECT TOP 1 a.Nome, a.Cognome, a.Sesso, a.Data_Nascita, a.EMail, a.Indirizzo, a.CAP, b.Descrizione AS Citta, a.Provincia, " & _
                                    "a.Telefono, a.Cellulare, a.Foto, a.Note_I, a.Codice_Istruttore, a.Codice_Consulente,  c.Cognome AS Cognome_Istruttore, c.Nome AS Nome_Istruttore, " & _
                                    "d.Cognome AS Cognome_Consulente, d.Nome AS Nome_Consulente, " & _
                                    " (SELECT ID_MyWellness FROM Gestione_MyWellness" & _
                                    " INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro" & _
                                    " WHERE Tipologia=1 AND Gestione_MyWellness.Codice=a.Codice_Istruttore AND FacilityURL=@FacilityUrl) AS ID_MyWellness_Istruttore, " & _
                                    " (SELECT ID_MyWellness FROM Gestione_MyWellness" & _
                                    " INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro" & _
                                    " WHERE Tipologia=2 AND Gestione_MyWellness.Codice=a.Codice_Consulente AND FacilityURL=@FacilityUrl) AS ID_MyWellness_Consulente " & _
                                    " FROM Anagrafica_Clienti a LEFT JOIN Anagrafica_Citta b ON a.Codice_Citta=b.Codice_Citta" & _
                                    " LEFT JOIN Anagrafica_Istruttori c ON a.Codice_Istruttore=c.Codice_Istruttore" & _
                                    " LEFT JOIN Anagrafica_Consulenti d ON a.Codice_Consulente=d.Codice_Consulente " & _
                                    " WHERE a.Codice_Cliente=@Codice_Cliente"

                        dbc.CommandText = sSql_Pers
                    End If
                    ' Both parameters are bound in either mode; each query uses the ones it names,
                    ' and a NULL argument is sent as an empty string.
                    dbc.Parameters.Clear()
                    dbc.Parameters.AddWithValue("@Codice_Cliente", If(Codice_Cliente, ""))
                    dbc.Parameters.AddWithValue("@FacilityUrl", If(FacilityUrl, ""))
                    dba.SelectCommand = dbc
                    drr = dba.SelectCommand.ExecuteReader()
                    ' A column that fails the Nullo_Vuoto test leaves its variable unset, which is
                    ' Nothing for strings and 0 for Sesso. With no matching row every variable
                    ' stays unset.
                    While drr.Read

                        If Not Nullo_Vuoto(drr("Nome")) Then Nome = drr("Nome")
                        If Not Nullo_Vuoto(drr("Cognome")) Then Cognome = drr("Cognome")

                        If Not Nullo_Vuoto(drr("Sesso")) Then Sesso = drr("Sesso")
                        If Not Nullo_Vuoto(drr("Data_Nascita")) Then Data_Nascita = drr("Data_Nascita")
                        If Not Nullo_Vuoto(drr("EMail")) Then EMail = drr("EMail")
                        If Not Nullo_Vuoto(drr("Indirizzo")) Then Indirizzo = drr("Indirizzo")

                        If Not Nullo_Vuoto(drr("CAP")) Then CAP = drr("CAP")
                        If Not Nullo_Vuoto(drr("Citta")) Then Citta = drr("Citta")
                        If Not Nullo_Vuoto(drr("Provincia")) Then Provincia = drr("Provincia")
                        If Not Nullo_Vuoto(drr("Telefono")) Then Telefono = drr("Telefono")
                        If Not Nullo_Vuoto(drr("Cellulare")) Then Cellulare = drr("Cellulare")
                        If Not Nullo_Vuoto(drr("Foto")) Then Foto = drr("Foto")
                        If Not Nullo_Vuoto(drr("Note_I")) Then Note_I = drr("Note_I")
                        If Not Nullo_Vuoto(drr("Codice_Istruttore")) Then Codice_Istruttore = drr("Codice_Istruttore")
                        If Not Nullo_Vuoto(drr("Cognome_Istruttore")) Then Cognome_Istruttore = drr("Cognome_Istruttore")
                        If Not Nullo_Vuoto(drr("Nome_Istruttore")) Then Nome_Istruttore = drr("Nome_Istruttore")
                        If Not Nullo_Vuoto(drr("ID_MyWellness_Istruttore")) Then ID_MyWellness_Istruttore = drr("ID_MyWellness_Istruttore")
                        If Not Nullo_Vuoto(drr("Codice_Consulente")) Then Codice_Consulente = drr("Codice_Consulente")
                        If Not Nullo_Vuoto(drr("Cognome_Consulente")) Then Cognome_Consulente = drr("Cognome_Consulente")
                        If Not Nullo_Vuoto(drr("Nome_Consulente")) Then Nome_Consulente = drr("Nome_Consulente")
                        If Not Nullo_Vuoto(drr("ID_MyWellness_Consulente")) Then ID_MyWellness_Consulente = drr("ID_MyWellness_Consulente")

                    End While

                    drr.Close()
                    drr = Nothing

                    ' A client assigned to an instructor or consultant that has no remote ID for
                    ' this facility is refused with -1 before anything is created, which is why
                    ' command 4 pushes staff first.
                    If Not Nullo_Vuoto(Codice_Istruttore) And Nullo_Vuoto(ID_MyWellness_Istruttore) Then
                        WriteToFile(Now.ToString + " - Sincronizzazione cliente " + Codice_Cliente + " " + Cognome + " " + Nome + " non riuscita. Istruttore non trovato - " + ErroreDescrizione + vbCrLf, LogFile)
                        Gestione_Clienti = -1
                        Exit Function
                    End If

                    ' Same rule for the consultant; the log wording calls this person the seller.
                    If Not Nullo_Vuoto(Codice_Consulente) And Nullo_Vuoto(ID_MyWellness_Consulente) Then
                        WriteToFile(Now.ToString + " - Sincronizzazione cliente " + Codice_Cliente + " " + Cognome + " " + Nome + " non riuscita. Venditore non trovato - " + ErroreDescrizione + vbCrLf, LogFile)
                        Gestione_Clienti = -1
                        Exit Function
                    End If

                    ' Only assignments whose staff member has a remote ID are reconciled in the
                    ' AssignedStaffs list below.
                    If Not Nullo_Vuoto(Codice_Istruttore) And Not Nullo_Vuoto(ID_MyWellness_Istruttore) Then
                        Record_Istruttore = True
                    End If
                    If Not Nullo_Vuoto(Codice_Consulente) And Not Nullo_Vuoto(ID_MyWellness_Consulente) Then
                        Record_Consulente = True
                    End If

                    ' Creation sends only identity fields. The client code becomes externalId,
                    ' gender maps 1 to "M" and 2 to "F" and is left unset otherwise, and the birth
                    ' date is sent as yyyy-MM-dd.
                    facilityUser.externalId = Codice_Cliente
                    facilityUser.firstName = Nome
                    facilityUser.lastName = Cognome
                    Select Case Sesso
                        Case 1
                            facilityUser.gender = "M"
                        Case 2
                            facilityUser.gender = "F"
                        Case Else
                    End Select
                    If Not Nullo_Vuoto(Data_Nascita) Then
                        facilityUser.birthDate = Format$(Data_Nascita, "yyyy-MM-dd")
                    End If

                    Dim OutFacilityUserFromThirdPartyResult As CreateFacilityUserFromThirdPartyResult = caller.CreateFacilityUserFromThirdParty(strUrl, APIKey, token, facilityUser, ErroreDescrizione)

                    ' The "ExternalIdAlreadyUsed" answer means the client code is already taken
                    ' remotely. It is treated as a failure and the local row is left untouched.
                    If Not IsNothing(OutFacilityUserFromThirdPartyResult) And ErroreDescrizione = "ExternalIdAlreadyUsed" Then
                        WriteToFile(Now.ToString + " - Un cliente con lo stesso codice è già presente. Inserimento cliente " + Codice_Cliente + " " + Cognome + " " + Nome + " non riuscita." + vbCrLf, LogFile)
                        Gestione_Clienti = -1
                        Exit Function
                    End If

                    If Not IsNothing(OutFacilityUserFromThirdPartyResult) And OutFacilityUserFromThirdPartyResult.result = "UserEMailAndDataMatchFound" Then
                        ' l'utente non è stato creato poichè è già presente con lo stesso facility URL, ID.esterno, email e data di nascita sullo stesso Facility
                    End If

                    If Nullo_Vuoto(ErroreDescrizione) Then
                        ' On success the permanent token becomes the client's ID_MyWellness and
                        ' Data_MyWellness is cleared, so command 4 no longer selects this client
                        ' for creation or update. An empty token is logged as a failure.
                        If Not Nullo_Vuoto(OutFacilityUserFromThirdPartyResult.permanentToken.ToString) Then
                            ID_MyWellness = OutFacilityUserFromThirdPartyResult.permanentToken.ToString
                            sSql_Pers = "UPDATE Anagrafica_Clienti " & _
                                        " SET ID_MyWellness=@ID_MyWellness, Data_MyWellness=Null " & _
                                        " WHERE Codice_Cliente=@Codice_Cliente"
                            dbc.CommandText = sSql_Pers
                            dbc.Parameters.Clear()
                            dbc.Parameters.AddWithValue("@ID_MyWellness", If(ID_MyWellness, ""))
                            dbc.Parameters.AddWithValue("@Codice_Cliente", If(Codice_Cliente, ""))
                            dbc.ExecuteNonQuery()
                        Else
                            WriteToFile(Now.ToString + " - Inserimento cliente " + Codice_Cliente + " " + Cognome + " " + Nome + " non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                            Gestione_Clienti = -1
                            Exit Function
                        End If
                    Else
                        WriteToFile(Now.ToString + " - Inserimento cliente " + Codice_Cliente + " " + Cognome + " " + Nome + " non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                        Gestione_Clienti = -1
                        Exit Function
                    End If

                    'seleziono le info dell'utente
                    Dim GetFacilityUserFromPermanentTokenResult As TypeFacilityUser = caller.GetFacilityUserFromPermanentToken(strUrl, APIKey, token, ID_MyWellness, ErroreDescrizione)
                    ' The new user is read back by its permanent token to get facilityUserID, the
                    ' current AssignedStaffs and the Membership flag used below.
                    If Not IsNothing(GetFacilityUserFromPermanentTokenResult) Then
                        Dim ListStaff As New List(Of TypeStaffList)
                        Dim lUserid As String
                        lUserid = GetFacilityUserFromPermanentTokenResult.facilityUserID

                        ' Staff list reconciliation, done only when the client has a linked
                        ' instructor or consultant. For each role an entry with the expected
                        ' staffId is kept, an entry with another staffId is dropped, and a missing
                        ' one is added. E.g. for [instructor A, consultant C] with expected
                        ' instructor B and consultant C, A is dropped, C is kept and B is added,
                        ' giving [C, B].
                        If Record_Istruttore Or Record_Consulente Then
                            ListStaff = GetFacilityUserFromPermanentTokenResult.AssignedStaffs
                            Delete_Staff_Istruttore = False
                            Delete_Staff_Consulente = False
                            If Not IsNothing(ListStaff) Then
                                For i As Integer = 0 To ListStaff.Count - 1
                                    Dim singlestaff As TypeStaffList = ListStaff.Item(i)

                                    If Record_Istruttore Then
                                        If ListStaff.Item(i).roleId = staffMemberRoleId Then
                                            If ID_MyWellness_Istruttore = singlestaff.staffId.ToString Then
                                                Creazione_Istruttore = True
                                            Else
                                                Delete_Staff_Istruttore = True
                                                IstruttoreElimina = ListStaff.Item(i)
                                            End If
                                        End If
                                    End If

                                    If Record_Consulente Then
                                        If singlestaff.roleId = staffMemberRoleId1 Then
                                            If ID_MyWellness_Consulente = singlestaff.staffId.ToString Then
                                                Creazione_Consulente = True
                                            Else
                                                Delete_Staff_Consulente = True
                                                ConsulenteElimina = ListStaff.Item(i)
                                            End If
                                        End If
                                    End If
                                Next
                                ' Removal happens after the loop, so the list is never changed
                                ' while it is being indexed.
                                If Delete_Staff_Istruttore Then
                                    ListStaff.Remove(IstruttoreElimina)
                                End If

                                If Delete_Staff_Consulente Then
                                    ListStaff.Remove(ConsulenteElimina)
                                End If
                            End If

                            ' The dropped entry's variable is reused to build the new assignment
                            ' from the role ID and the expected staff ID.
                            If Record_Istruttore = True And Creazione_Istruttore = False Then
                                Dim InsSec As String = ID_MyWellness_Istruttore
                                IstruttoreElimina.roleId = staffMemberRoleId
                                IstruttoreElimina.staffId = InsSec
                                ListStaff.Add(IstruttoreElimina)
                            End If

                            If Record_Consulente = True And Creazione_Consulente = False Then
                                Dim InsSec As String = ID_MyWellness_Consulente
                                ConsulenteElimina.roleId = staffMemberRoleId1
                                ConsulenteElimina.staffId = InsSec
                                ListStaff.Add(ConsulenteElimina)
                            End If
                        End If

                        ' The update body is filled only when the user ID is known. Email is sent
                        ' only when MailAddress accepts it and notes only when present.
                        If Not Nullo_Vuoto(lUserid) Then
                            facilityUserUpdate.firstName = Nome
                            facilityUserUpdate.lastName = Cognome
                            Select Case Sesso
                                Case 1
                                    facilityUserUpdate.gender = "M"
                                Case 2
                                    facilityUserUpdate.gender = "F"
                                Case Else
                            End Select
                            ' The birth date is sent again in the update in the same yyyy-MM-dd
                            ' form used at creation.
                            If Not Nullo_Vuoto(Data_Nascita) Then
                                facilityUserUpdate.birthDate = Format$(Data_Nascita, "yyyy-MM-dd")
                            End If
                            If Not Nullo_Vuoto(EMail) Then
                                If ValidateEmail(EMail) Then
                                    facilityUserUpdate.email = EMail
                                End If
                            End If
                            ' Address and phone fields are copied as read; a column that was NULL
                            ' leaves its field unset.
                            facilityUserUpdate.address1 = Indirizzo
                            facilityUserUpdate.zipCode = CAP
                            facilityUserUpdate.city = Citta
                            facilityUserUpdate.stateProvince = Provincia
                            facilityUserUpdate.phoneNumber = Telefono
                            facilityUserUpdate.mobilePhoneNumber = Cellulare
                            If Not Nullo_Vuoto(Note_I) Then
                                facilityUserUpdate.notes = Note_I
                            End If

                            ' Foto holds a file path. When Dir finds the file, the image is scaled
                            ' to fit 200x200, encoded as JPEG and sent as Base64. ResizeImage
                            ' disposes the loaded image when it scales it.
                            If Not Nullo_Vuoto(Foto) Then
                                If Not Nullo_Vuoto(Dir(Foto)) Then
                                    Dim mstream As New System.IO.MemoryStream()
                                    Dim bt() As Byte
                                    Dim ResizedImage As Image

                                    ResizedImage = ResizeImage(Image.FromFile(Foto), New Size(200, 200), True)
                                    ResizedImage.Save(mstream, System.Drawing.Imaging.ImageFormat.Jpeg)
                                    bt = mstream.ToArray
                                    facilityUserUpdate.PictureContent = Convert.ToBase64String(bt)
                                End If
                            End If
                            facilityUserUpdate.AssignedStaffs = ListStaff
                        End If

                        ' The update goes to core/facilityuser/{facilityUserID}/update.
                        strUrl = BaseUrlCoreFacilityUser + lUserid + "/update"
                        caller.FacilityUserUpdate(strUrl, APIKey, token, facilityUserUpdate, ErroreDescrizione)

                        ' A failed update sets -1 but still lets the membership sync below run.
                        If Not Nullo_Vuoto(ErroreDescrizione) Then
                            WriteToFile(Now.ToString + " - Modifica cliente " + Codice_Cliente + " " + Cognome + " " + Nome + " non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                            Gestione_Clienti = -1
                        End If

                        ' Membership is synced after every push. The Membership flag read before
                        ' the update decides between the Update and Subscribe calls.
                        Gestione_Membership(Codice_Cliente, lUserid, GetFacilityUserFromPermanentTokenResult.Membership)
                    Else
                        ' When the read-back fails, neither the update nor the membership sync is
                        ' attempted.
                        WriteToFile(Now.ToString + " - Modifica cliente " + Codice_Cliente + " " + Cognome + " " + Nome + " non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                        Gestione_Clienti = -1
                    End If

                Case 2

                    WriteToFile(Now.ToString + " - Modifica cliente: " + Codice_Cliente + vbCrLf, LogFile)

                    dbc.Connection = dbConnection1
                    dbc.CommandType = CommandType.Text

                    ' Same lookup as op 1, plus the client's own ID_MyWellness, which must be set
                    ' for an update.
                    If Not Chain Then
                        sSql_Pers = "SELECT TOP 1 a.ID_MyWellness, a.Nome, a.Cognome, a.Sesso, a.Data_Nascita, a.EMail, a.Indirizzo, a.CAP, b.Descrizione AS Citta, a.Provincia, " & _
                                    "a.Telefono, a.Cellulare, a.Foto, a.Note_I, a.Codice_Istruttore, a.Codice_Consulente,  c.Cognome AS Cognome_Istruttore, c.Nome AS Nome_Istruttore, " & _
                                    "c.ID_MyWellness AS ID_MyWellness_Istruttore, d.Cognome AS Cognome_Consulente, d.Nome AS Nome_Consulente, d.ID_MyWellness AS ID_MyWellness_Consulente " & _
                                    " FROM Anagrafica_Clienti a LEFT JOIN Anagrafica_Citta b ON a.Codice_Citta=b.Codice_Citta" & _
                                    " LEFT JOIN Anagrafica_Istruttori c ON a.Codice_Istruttore=c.Codice_Istruttore" & _
                                    " LEFT JOIN Anagrafica_Consulenti d ON a.Codice_Consulente=d.Codice_Consulente " & _
                                    " WHERE a.Codice_Cliente=@Codice_Cliente"

                        dbc.CommandText = sSql_Pers
                    Else
                        sSql_Pers = "SELECT TOP 1 a.ID_MyWellness, a.Nome, a.Cognome, a.Sesso, a.Data_Nascita, a.EMail, a.Indirizzo, a.CAP, b.Descrizione AS Citta, a.Provincia, " & _
                                    "a.Telefono, a.Cellulare, a.Foto, a.Note_I, a.Codice_Istruttore, a.Codice_Consulente,  c.Cognome AS Cognome_Istruttore, c.Nome AS Nome_Istruttore, " & _
                                    "d.Cognome AS Cognome_Consulente, d.Nome AS Nome_Consulente, " & _
                                    " (SELECT ID_MyWellness FROM Gestione_MyWellness" & _
                                    " INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro" & _
                                    " WHERE Tipologia=1 AND Gestione_MyWellness.Codice=a.Codice_Istruttore AND FacilityURL=@FacilityUrl) AS ID_MyWellness_Istruttore, " & _
                                    " (SELECT ID_MyWellness FROM Gestione_MyWellness" & _
                                    " INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro" & _
                                    " WHERE Tipologia=2 AND Gestione_MyWellness.Codice=a.Codice_Consulente AND FacilityURL=@FacilityUrl) AS ID_MyWellness_Consulente " & _
                                    " FROM Anagrafica_Clienti a LEFT JOIN Anagrafica_Citta b ON a.Codice_Citta=b.Codice_Citta" & _
                                    " LEFT JOIN Anagrafica_Istruttori c ON a.Codice_Istruttore=c.Codice_Istruttore" & _
                                    " LEFT JOIN Anagrafica_Consulenti d ON a.Codice_Consulente=d.Codice_Consulente " & _
                                    " WHERE a.Codice_Cliente=@Codice_Cliente"

                        dbc.CommandText = sSql_Pers
                    End If
                    dbc.Parameters.Clear()
                    dbc.Parameters.AddWithValue("@Codice_Cliente", If(Codice_Cliente, ""))
                    dbc.Parameters.AddWithValue("@FacilityUrl", If(FacilityUrl, ""))

                    dba.SelectCommand = dbc
                    drr = dba.SelectCommand.ExecuteReader()
                    While drr.Read

                        ' For op 2 this is the permanent token stored by op 1.
                        If Not Nullo_Vuoto(drr("ID_MyWellness")) Then ID_MyWellness = drr("ID_MyWellness")

                        If Not Nullo_Vuoto(drr("Nome")) Then Nome = drr("Nome")
                        If Not Nullo_Vuoto(drr("Cognome")) Then Cognome = drr("Cognome")

                        If Not Nullo_Vuoto(drr("Sesso")) Then Sesso = drr("Sesso")
                        If Not Nullo_Vuoto(drr("Data_Nascita")) Then Data_Nascita = drr("Data_Nascita")
                        If Not Nullo_Vuoto(drr("EMail")) Then EMail = drr("EMail")
                        If Not Nullo_Vuoto(drr("Indirizzo")) Then Indirizzo = drr("Indirizzo")

                        If Not Nullo_Vuoto(drr("CAP")) Then CAP = drr("CAP")
                        If Not Nullo_Vuoto(drr("Citta")) Then Citta = drr("Citta")
                        If Not Nullo_Vuoto(drr("Provincia")) Then Provincia = drr("Provincia")
                        If Not Nullo_Vuoto(drr("Telefono")) Then Telefono = drr("Telefono")
                        If Not Nullo_Vuoto(drr("Cellulare")) Then Cellulare = drr("Cellulare")
                        If Not Nullo_Vuoto(drr("Foto")) Then Foto = drr("Foto")
                        If Not Nullo_Vuoto(drr("Note_I")) Then Note_I = drr("Note_I")
                        If Not Nullo_Vuoto(drr("Codice_Istruttore")) Then Codice_Istruttore = drr("Codice_Istruttore")
                        If Not Nullo_Vuoto(drr("Cognome_Istruttore")) Then Cognome_Istruttore = drr("Cognome_Istruttore")
                        If Not Nullo_Vuoto(drr("Nome_Istruttore")) Then Nome_Istruttore = drr("Nome_Istruttore")
                        If Not Nullo_Vuoto(drr("ID_MyWellness_Istruttore")) Then ID_MyWellness_Istruttore = drr("ID_MyWellness_Istruttore")
                        If Not Nullo_Vuoto(drr("Codice_Consulente")) Then Codice_Consulente = drr("Codice_Consulente")
                        If Not Nullo_Vuoto(drr("Cognome_Consulente")) Then Cognome_Consulente = drr("Cognome_Consulente")
                        If Not Nullo_Vuoto(drr("Nome_Consulente")) Then Nome_Consulente = drr("Nome_Consulente")
                        If Not Nullo_Vuoto(drr("ID_MyWellness_Consulente")) Then ID_MyWellness_Consulente = drr("ID_MyWellness_Consulente")

                    End While
                    drr.Close()
                    drr = Nothing

                    ' The same staff checks as op 1 refuse a client whose instructor or consultant
                    ' has no remote ID.
                    If Not Nullo_Vuoto(Codice_Istruttore) And Nullo_Vuoto(ID_MyWellness_Istruttore) Then
                        WriteToFile(Now.ToString + " - Sincronizzazione cliente " + Codice_Cliente + " " + Cognome + " " + Nome + " non riuscita. Istruttore non trovato - " + ErroreDescrizione + vbCrLf, LogFile)
                        Gestione_Clienti = -1
                        Exit Function
                    End If

                    If Not Nullo_Vuoto(Codice_Consulente) And Nullo_Vuoto(ID_MyWellness_Consulente) Then
                        WriteToFile(Now.ToString + " - Sincronizzazione cliente " + Codice_Cliente + " " + Cognome + " " + Nome + " non riuscita. Venditore non trovato - " + ErroreDescrizione + vbCrLf, LogFile)
                        Gestione_Clienti = -1
                        Exit Function
                    End If

                    If Not Nullo_Vuoto(Codice_Istruttore) And Not Nullo_Vuoto(ID_MyWellness_Istruttore) Then
                        Record_Istruttore = True
                    End If
                    If Not Nullo_Vuoto(Codice_Consulente) And Not Nullo_Vuoto(ID_MyWellness_Consulente) Then
                        Record_Consulente = True
                    End If

                    ' Without a stored permanent token there is nothing to update, and -1 is
                    ' returned.
                    If Not Nullo_Vuoto(ID_MyWellness) Then
                        Dim GetFacilityUserFromPermanentTokenResult As TypeFacilityUser = caller.GetFacilityUserFromPermanentToken(strUrl, APIKey, token, ID_MyWellness, ErroreDescrizione)
                        ' Resolves the permanent token into the facility user and its current
                        ' AssignedStaffs and Membership.
                        If Not IsNothing(GetFacilityUserFromPermanentTokenResult) Then
                            Dim ListStaff As New List(Of TypeStaffList)
                            Dim lUserid As String
                            lUserid = GetFacilityUserFromPermanentTokenResult.facilityUserID

                            ' Same staff list reconciliation as op 1: keep the expected staffId
                            ' per role, drop the others, add a missing one.
                            If Record_Istruttore Or Record_Consulente Then
                                ListStaff = GetFacilityUserFromPermanentTokenResult.AssignedStaffs
                                Delete_Staff_Istruttore = False
                                Delete_Staff_Consulente = False
                                If Not IsNothing(ListStaff) Then
                                    For i As Integer = 0 To ListStaff.Count - 1
                                        Dim singlestaff As TypeStaffList = ListStaff.Item(i)
                                        If Record_Istruttore Then
                                            If ListStaff.Item(i).roleId = staffMemberRoleId Then
                                                If ID_MyWellness_Istruttore = singlestaff.staffId.ToString Then
                                                    Creazione_Istruttore = True
                                                Else
                                                    Delete_Staff_Istruttore = True   'variabili per la cancellazione
                                                    IstruttoreElimina = ListStaff.Item(i)
                                                End If
                                            End If
                                        End If

                                        If Record_Consulente Then
                                            If singlestaff.roleId = staffMemberRoleId1 Then
                                                If ID_MyWellness_Consulente = singlestaff.staffId.ToString Then
                                                    Creazione_Consulente = True
                                                Else
                                                    Delete_Staff_Consulente = True    'variabili per la cancellazione
                                                    ConsulenteElimina = ListStaff.Item(i)
                                                End If
                                            End If
                                        End If
                                    Next

                                    If Delete_Staff_Istruttore Then
                                        ListStaff.Remove(IstruttoreElimina)
                                    End If

                                    If Delete_Staff_Consulente Then
                                        ListStaff.Remove(ConsulenteElimina)
                                    End If
                                End If
                                If Record_Istruttore = True And Creazione_Istruttore = False Then
                                    Dim InsSec As String = ID_MyWellness_Istruttore
                                    IstruttoreElimina.roleId = staffMemberRoleId
                                    IstruttoreElimina.staffId = InsSec
                                    ListStaff.Add(IstruttoreElimina)
                                End If

                                If Record_Consulente = True And Creazione_Consulente = False Then
                                    Dim InsSec As String = ID_MyWellness_Consulente
                                    ConsulenteElimina.roleId = staffMemberRoleId1
                                    ConsulenteElimina.staffId = InsSec
                                    ListStaff.Add(ConsulenteElimina)
                                End If
                            End If

                            ' The update body is built exactly as in op 1.
                            facilityUserUpdate.firstName = Nome
                            facilityUserUpdate.lastName = Cognome

                            Select Case Sesso
                                Case 1
                                    facilityUserUpdate.gender = "M"
                                Case 2
                                    facilityUserUpdate.gender = "F"
                                Case Else
                            End Select
                            If Not Nullo_Vuoto(Data_Nascita) Then
                                facilityUserUpdate.birthDate = Format$(Data_Nascita, "yyyy-MM-dd")
                            End If
                            If Not Nullo_Vuoto(EMail) Then
                                If ValidateEmail(EMail) Then
                                    facilityUserUpdate.email = EMail
                                End If
                            End If
                            facilityUserUpdate.address1 = Indirizzo
                            facilityUserUpdate.zipCode = CAP
                            facilityUserUpdate.city = Citta
                            facilityUserUpdate.stateProvince = Provincia
                            facilityUserUpdate.phoneNumber = Telefono
                            facilityUserUpdate.mobilePhoneNumber = Cellulare
                            If Not Nullo_Vuoto(Note_I) Then
                                facilityUserUpdate.notes = Note_I
                            End If

                            If Not Nullo_Vuoto(Foto) Then
                                If Not Nullo_Vuoto(Dir(Foto)) Then
                                    Dim mstream As New System.IO.MemoryStream()
                                    Dim bt() As Byte
                                    Dim ResizedImage As Image

                                    ResizedImage = ResizeImage(Image.FromFile(Foto), New Size(200, 200), True)
                                    ResizedImage.Save(mstream, System.Drawing.Imaging.ImageFormat.Jpeg)
                                    bt = mstream.ToArray
                                    facilityUserUpdate.PictureContent = Convert.ToBase64String(bt)
                                End If
                            End If
                            facilityUserUpdate.AssignedStaffs = ListStaff

                            ' Posted to core/facilityuser/{facilityUserID}/update.
                            strUrl = BaseUrlCoreFacilityUser + lUserid + "/update"
                            caller.FacilityUserUpdate(strUrl, APIKey, token, facilityUserUpdate, ErroreDescrizione)
                            ' Clearing Data_MyWellness after a successful update removes the
                            ' pending-change marker that command 4 uses to pick the client.
                            If Nullo_Vuoto(ErroreDescrizione) Then
                                sSql_Pers = "UPDATE Anagrafica_Clienti " & _
                                            " SET Data_MyWellness=Null " & _
                                            " WHERE Codice_Cliente=@Codice_Cliente"
                                dbc.CommandText = sSql_Pers
                                dbc.Parameters.Clear()
                                dbc.Parameters.AddWithValue("@Codice_Cliente", If(Codice_Cliente, ""))
                                dbc.ExecuteNonQuery()
                            Else
                                WriteToFile(Now.ToString + " - Modifica cliente " + Codice_Cliente + " " + Cognome + " " + Nome + " non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                                Gestione_Clienti = -1
                            End If

                            Gestione_Membership(Codice_Cliente, lUserid, GetFacilityUserFromPermanentTokenResult.Membership)

                        Else
                            WriteToFile(Now.ToString + " - Modifica cliente " + Codice_Cliente + " " + Cognome + " " + Nome + " non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                            Gestione_Clienti = -1
                        End If
                        ' When the last remote call answered "UserNotFound", the local link is
                        ' dropped by setting ID_MyWellness and Data_MyWellness to NULL. A client
                        ' with an active flagged enrollment is then picked for creation by the
                        ' next command 4.
                        If ErroreDescrizione = "UserNotFound" Then
                            sSql_Pers = "UPDATE Anagrafica_Clienti " & _
                                            " SET ID_MyWellness=Null, Data_MyWellness=Null " & _
                                            " WHERE Codice_Cliente=@Codice_Cliente"
                            dbc.CommandText = sSql_Pers
                            dbc.Parameters.Clear()
                            dbc.Parameters.AddWithValue("@Codice_Cliente", If(Codice_Cliente, ""))
                            dbc.ExecuteNonQuery()
                        End If
                    Else
                        ' Reached when the client row has no ID_MyWellness.
                        WriteToFile(Now.ToString + " - Modifica cliente " + Codice_Cliente + " " + Cognome + " " + Nome + " non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                        Gestione_Clienti = -1
                    End If

                Case 3

                    ' Op 3 takes the permanent token in place of a client code.
                    ID_MyWellness = Codice_Cliente

                    If Not Nullo_Vuoto(ID_MyWellness) Then

                        ' The token is resolved into a facility user, which is then deleted
                        ' through core/facilityuser/{id}/delete. Every failure path logs and
                        ' returns -1.
                        Dim GetFacilityUserFromPermanentTokenResult As TypeFacilityUser = caller.GetFacilityUserFromPermanentToken(strUrl, APIKey, token, ID_MyWellness, ErroreDescrizione)
                        If Nullo_Vuoto(ErroreDescrizione) Then
                            If Not IsNothing(GetFacilityUserFromPermanentTokenResult) Then
                                Dim lUserId As String = GetFacilityUserFromPermanentTokenResult.facilityUserID
                                If Not Nullo_Vuoto(lUserId.ToString) Then
                                    strUrl = BaseUrlCoreFacilityUser + lUserId + "/delete"
                                    caller.FacilityUserDelete(strUrl, FacilityUrl, APIKey, token, ErroreDescrizione)
                                    If Not Nullo_Vuoto(ErroreDescrizione) Then
                                        WriteToFile(Now.ToString + " - Eliminazione cliente non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                                        Gestione_Clienti = -1
                                    End If
                                Else
                                    WriteToFile(Now.ToString + " - Eliminazione cliente non riuscita." + vbCrLf, LogFile)
                                    Gestione_Clienti = -1
                                End If
                            Else
                                WriteToFile(Now.ToString + " - Eliminazione cliente non riuscita." + vbCrLf, LogFile)
                                Gestione_Clienti = -1
                            End If
                        Else
                            WriteToFile(Now.ToString + " - Eliminazione cliente non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                            Gestione_Clienti = -1
                        End If
                    Else
                        WriteToFile(Now.ToString + " - Eliminazione cliente  non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                        Gestione_Clienti = -1
                    End If

                ' Ops 4, 5 and 6 do nothing and return 0.
                Case 4
                Case 5
                Case 6
            End Select

        Catch ex As Exception
            ' Any exception, such as a database error or an unreadable photo file, is logged and
            ' returns -1.
            WriteToFile(Now.ToString + " - Funzione Gestione_Clienti - Errore: " + ex.Message + vbCrLf, LogFile)
            Gestione_Clienti = -1
        End Try

    End Function
    ''' <summary>
    ''' Scales an image to fit inside size while keeping its aspect ratio, enlarging small images
    ''' too. The smaller of the two ratios wins: 400x300 into 200x200 gives ratios 0.5 and 0.667, so
    ''' 0.5 and a 200x150 result, and 100x50 gives 2 and 4, so 200x100. On the scaled path the input
    ''' image is disposed and a new Bitmap is returned, so the caller must not use the input
    ''' afterwards.
    ''' </summary>
    Public Function ResizeImage(imgToResize As Image, size As Size, Antialias As Boolean) As Image
        Dim intOldWidth As Integer = imgToResize.Width
        Dim intOldHeight As Integer = imgToResize.Height
        Dim sngRatio As Double = 0

        Dim fltYRatio As Double
        Dim fltXRatio As Double
        Dim finRatio As Double

        fltXRatio = Convert.ToDouble(size.Width) / Convert.ToDouble(intOldWidth)
        fltYRatio = Convert.ToDouble(size.Height) / Convert.ToDouble(intOldHeight)

        If fltYRatio < fltXRatio Then
            finRatio = fltYRatio
        Else
            finRatio = fltXRatio
        End If

        ' Assigning a Double to an Integer rounds. 1000x1 into 200x200 gives ratio 0.2 and a
        ' height of 0.2, which rounds to 0, so the check below returns the image unchanged.
        Dim intNewWidth As Integer = Convert.ToDouble(intOldWidth) * finRatio
        Dim intNewHeight As Integer = Convert.ToDouble(intOldHeight) * finRatio

        If intNewWidth > 0 And intNewHeight > 0 Then
            Dim imgThuHi As New Bitmap(intNewWidth, intNewHeight)
            Dim grThuHi As Graphics = Graphics.FromImage(imgThuHi)
            grThuHi.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            grThuHi.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

            ' Drawing one pixel past each edge keeps bicubic interpolation from blending the
            ' border with the empty background.
            grThuHi.DrawImage(imgToResize, -1, -1, intNewWidth + 1, intNewHeight + 1)
            grThuHi.Dispose()

            imgToResize.Dispose()
            Return imgThuHi
        Else
            Return (imgToResize)
        End If
    End Function
    ''' <summary>
    ''' Lets System.Net.Mail.MailAddress parse the text; any exception, including for null or empty
    ''' input, gives False.
    ''' </summary>
    Private Function ValidateEmail(strCheck As String) As Boolean
        Try
            Dim email = New System.Net.Mail.MailAddress(strCheck)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Formats a value as an ODBC date literal for SQL text: a date with year YYYY, month MM and
    ''' day DD gives {d 'YYYY-MM-DD'}. Nothing gives the text Null.
    ''' </summary>
    Public Function Data_SqlQ(ByVal Dat) As Object

        If IsNothing(Dat) Then
            Data_SqlQ = "Null"
            Exit Function
        End If
        Data_SqlQ = "{d '" & Format(Dat, "yyyy") & "-" & Format(Dat, "MM") & "-" & Format(Dat, "dd") & "'}"

    End Function


    ''' <summary>
    ''' Sets the remote membership of one facility user from the client's enrollments in
    ''' Gestione_Iscrizioni. A client with a started, non-expired enrollment is subscribed or
    ''' updated with its dates and group tags, and a current member with none left is unsubscribed.
    ''' Failures are only logged, and the result is never assigned, so the function returns 0.
    ''' </summary>
    Public Function Gestione_Membership(ByVal Codice_Cliente As String, ByVal facilityUserID As String, ByVal Membership As Boolean) As Integer
        Dim dba As New SqlDataAdapter
        Dim drr As SqlDataReader
        Dim dbc As New SqlCommand
        Dim sSql_Pers As String
        Dim dDataInizio As Date
        Dim dDataFine As Date
        Dim dDataScadenza As Date
        Dim sSql_Pers1 As String
        Dim ErroreDescrizione As String
        Dim Stato_Iscritto As Boolean

        Try

            Dim tmpUrl As String
            Dim Membership_FacilityId As String
            Dim Membership_Gruppi As String

            Dim caller As New ServiceCaller

            ' Membership calls go to core/facilityuser/{facilityUserID}/SaveMembership.
            tmpUrl = BaseUrlCoreFacilityUser + facilityUserID + "/SaveMembership"

            dbc.Connection = dbConnection
            dbc.CommandType = CommandType.Text
            ' The single @Codice_Cliente parameter serves every query below, which only swap
            ' CommandText.
            dbc.Parameters.AddWithValue("@Codice_Cliente", If(Codice_Cliente, ""))

            ' Aggregates without GROUP BY always return exactly one row. When no enrollment
            ' matches, all three columns are NULL, and the NULL third column is what sets
            ' Stato_Iscritto to False.
            sSql_Pers = "SELECT DISTINCT Min(Data_Inizio) AS Data_Inizio, Max(Data_Fine) AS Data_Fine, Min(Codice_Iscrizione) " & _
                        " FROM Gestione_Iscrizioni " & _
                        " WHERE Codice_Cliente=@Codice_Cliente AND Scaduta=0 AND Data_Inizio<=Getdate()"


            dbc.CommandText = sSql_Pers

            dba.SelectCommand = dbc
            drr = dba.SelectCommand.ExecuteReader()
            While drr.Read
                If Not Nullo_Vuoto(drr(2)) Then
                    If Not Nullo_Vuoto(drr(0)) Then dDataInizio = drr(0)
                    If Not Nullo_Vuoto(drr(1)) Then dDataFine = drr(1)
                    Stato_Iscritto = True
                Else
                    Stato_Iscritto = False
                End If
            End While
            drr.Close()
            drr = Nothing

            'Procedura per il recupero della data di inizio periodo con condizione di attesa
            'Se ci sono delle iscrizioni precedenti non scadute allora la data di inizio è la data di inizio iscrizione più vecchia
            'Se invece non ho iscrizioni attive e ho solo scadute, prendo la data di scadenza maggiore tra questi
            If Stato_Iscritto Then

                ' Ordered by Data_Inizio ascending, so the row kept is the oldest expired
                ' enrollment that began before the active period, and its start date becomes
                ' dDataScadenza. Data_SqlQ inlines dDataInizio as a date literal.
                sSql_Pers = "SELECT TOP 1 Codice_Iscrizione, Data_Inizio " & _
                            " FROM Gestione_Iscrizioni " & _
                            " WHERE Codice_Cliente=@Codice_Cliente AND Scaduta<>0 AND Data_Inizio<" & Data_SqlQ(dDataInizio) & _
                            " ORDER BY Data_Inizio"

                dbc.CommandText = sSql_Pers

                dba.SelectCommand = dbc
                drr = dba.SelectCommand.ExecuteReader()
                ' Without such an enrollment dDataScadenza equals the active start date
                ' dDataInizio.
                If drr.HasRows Then
                    While drr.Read
                        dDataScadenza = drr(1)
                    End While
                Else
                    dDataScadenza = dDataInizio
                End If
                drr.Close()
                drr = Nothing

            End If

            ' Built for both branches, but sent only when the client is enrolled.
            Dim Elenco_Gruppi_Abbonamento As String
            Elenco_Gruppi_Abbonamento = ""

            ' Group tags come from the groups (Tipologia 4) linked to the subscriptions of the
            ' client's started, non-expired enrollments.
            sSql_Pers = "SELECT Tabella_Gruppi_MyWellness.DesGruppo " & _
                        " FROM Gestione_Gruppi_MyWellness" & _
                        " INNER JOIN Tabella_Gruppi_MyWellness ON Gestione_Gruppi_MyWellness.Cd_Gruppo=Tabella_Gruppi_MyWellness.Cd_Gruppo " & _
                        " WHERE Gestione_Gruppi_MyWellness.Tipologia = 4 And Gestione_Gruppi_MyWellness.Codice" & _
                        " In (Select Codice_Abbonamento" & _
                        " FROM Gestione_Iscrizioni" & _
                        " WHERE Codice_Cliente=@Codice_Cliente AND Scaduta=0 AND Data_Inizio<=Getdate())"

            dbc.CommandText = sSql_Pers

            dba.SelectCommand = dbc
            drr = dba.SelectCommand.ExecuteReader()
            While drr.Read
                ' Each description is lower-cased, its spaces become underscores, and it gets a
                ' leading # and a trailing space, e.g. "Sala Pesi" becomes "#sala_pesi ".
                If Not Nullo_Vuoto(drr(0)) Then
                    Membership_Gruppi = drr(0)
                    Membership_Gruppi = LCase(Membership_Gruppi)
                    Membership_Gruppi = Replace(Membership_Gruppi, " ", "_")
                    Membership_Gruppi = "#" + Membership_Gruppi
                    Elenco_Gruppi_Abbonamento = Elenco_Gruppi_Abbonamento + Membership_Gruppi + " "
                End If
            End While
            drr.Close()
            drr = Nothing

            ' For an enrolled client, a user the remote already marks as a member gets "Update"
            ' and any other user gets "Subscribe", both with dDataScadenza, dDataInizio, dDataFine
            ' and the tag list.
            If Stato_Iscritto Then

                'Devo riattivare l'utente e aggiornare lo stato delle date
                If Membership Then

                    If Not caller.SaveMembership("Update", tmpUrl, APIKey, token, facilityUserID, dDataScadenza, dDataInizio, dDataFine, Elenco_Gruppi_Abbonamento, ErroreDescrizione) Then
                        WriteToFile(Now.ToString + " - Aggiornamento stato membership del cliente " + Codice_Cliente + " non riuscito. - " + ErroreDescrizione + vbCrLf, LogFile)
                    End If

                Else
                    If Not caller.SaveMembership("Subscribe", tmpUrl, APIKey, token, facilityUserID, dDataScadenza, dDataInizio, dDataFine, Elenco_Gruppi_Abbonamento, ErroreDescrizione) Then
                        WriteToFile(Now.ToString + " - Aggiornamento stato membership del cliente " + Codice_Cliente + " non riuscito. - " + ErroreDescrizione + vbCrLf, LogFile)
                    End If
                End If

            Else

                ' For a client who is not enrolled, only a current member is unsubscribed; a
                ' non-member without enrollments is left alone.
                If Membership Then

                    ' The latest Data_Scadenza among the expired enrollments becomes the end date
                    ' sent with "UnSubscribe". With none, dDataFine keeps its default value.
                    sSql_Pers = "SELECT DISTINCT Max(Data_Scadenza) " & _
                                " FROM Gestione_Iscrizioni " & _
                                " WHERE Codice_Cliente=@Codice_Cliente AND Scaduta<>0 "

                    dbc.CommandText = sSql_Pers

                    dba.SelectCommand = dbc
                    drr = dba.SelectCommand.ExecuteReader()
                    While drr.Read
                        If Not Nullo_Vuoto(drr(0)) Then dDataFine = drr(0)
                    End While
                    drr.Close()
                    drr = Nothing

                    If Not caller.SaveMembership("UnSubscribe", tmpUrl, APIKey, token, facilityUserID, Nothing, Nothing, dDataFine, "", ErroreDescrizione) Then
                        WriteToFile(Now.ToString + " - Aggiornamento stato membership del cliente " + Codice_Cliente + " non riuscito. - " + ErroreDescrizione + vbCrLf, LogFile)
                    End If

                End If

            End If

        Catch ex As Exception
            WriteToFile(Now.ToString + " - Funzione Gestione_Membership - Errore: " + ex.Message + vbCrLf, LogFile)
        End Try

    End Function
    ''' <summary>
    ''' Creates or updates remote staff members, instructors with code prefix IS and consultants
    ''' with CO. It writes the remote staff ID back to the master table or, in chain mode, to
    ''' Gestione_MyWellness for the current facility. op 0 selects every qualifying instructor and
    ''' consultant, and ops 1 and 2 select the one person in Codice. It returns 0 unless a step sets
    ''' -1.
    ''' </summary>
    Public Function Gestione_Staff(ByVal op As Integer, Optional ByVal Codice As String = "") As Integer
        Dim ServiziPrenotati As Boolean
        Dim sSql_Pers As String
        Dim Allineamento As Boolean
        Dim Inc_Lista_Staff = "Creazione"
        Try

            Dim Codice_Personale As String
            Dim Nome As String
            Dim Cognome As String
            Dim Data_Nascita As Object
            Dim Indirizzo As String
            Dim Citta As String
            Dim CAP As String
            Dim Provincia As String
            Dim Telefono As String
            Dim Cellulare As String
            Dim ID_MyWellness As String
            Dim Data_MyWellness As String
            Dim Sesso As String
            Dim EMail As String
            Dim Tabella As String
            Dim Tabella_MyWellness As String
            Dim Info_MyWellness As String
            Dim TipoOrig As Short
            Dim OpType As Integer

            Dim dba As New SqlDataAdapter
            Dim drr As SqlDataReader
            Dim dbc As New SqlCommand
            Dim dbc1 As New SqlCommand
            Dim caller As New ServiceCaller

            ' The Select only chooses the query; fetching the staff list and processing each row
            ' are shared by every op.
            Select Case op
                'Sincronizzazione evento Aggiorna_Staff nel centro gestionale
                Case 0
                    ' op 0 picks active staff assigned to a linked client who are either unlinked
                    ' or linked with a pending change, the same rule as command 4's staff pass. In
                    ' chain mode the ID_MyWellness column is the facility's entry in
                    ' Gestione_MyWellness, while the filter still reads the master table's
                    ' columns.
                    If Not Chain Then
                        sSql_Pers = "SELECT Codice_Istruttore AS Codice_Personale, Cognome, Nome, Data_Nascita, Sesso, Indirizzo, Anagrafica_Citta.Descrizione AS Citta, " & _
                                    "Anagrafica_Istruttori.CAP, Anagrafica_Istruttori.Provincia, Telefono, Cellulare, Email, ID_MyWellness, Data_MyWellness " & _
                                    " FROM Anagrafica_Istruttori" & _
                                    " LEFT JOIN Anagrafica_Citta ON Anagrafica_Istruttori.Codice_Citta=Anagrafica_Citta.Codice_Citta " & _
                                    " WHERE ((ID_MyWellness Is Null) OR (Not ID_MyWellness Is Null AND Not Data_MyWellness Is Null)) AND Anagrafica_Istruttori.Attivo<>0 " & _
                                    " AND Codice_Istruttore IN (SELECT DISTINCT Codice_Istruttore FROM Anagrafica_Clienti WHERE Not ID_MyWellness Is Null) " & _
                                    " UNION SELECT Codice_Consulente AS Codice_Personale, Cognome, Nome, Data_Nascita, Sesso, Indirizzo, Anagrafica_Citta.Descrizione AS Citta, " & _
                                    "Anagrafica_Consulenti.CAP, Anagrafica_Consulenti.Provincia, Telefono, Cellulare, Email, ID_MyWellness, Data_MyWellness " & _
                                    " FROM Anagrafica_Consulenti" & _
                                    " LEFT JOIN Anagrafica_Citta ON Anagrafica_Consulenti.Codice_Citta=Anagrafica_Citta.Codice_Citta " & _
                                    " WHERE ((ID_MyWellness Is Null) OR (Not ID_MyWellness Is Null AND Not Data_MyWellness Is Null)) AND Anagrafica_Consulenti.Attivo<>0 " & _
                                    " AND Codice_Consulente IN (SELECT DISTINCT Codice_Consulente FROM Anagrafica_Clienti WHERE Not ID_MyWellness Is Null) "
                    Else
                        sSql_Pers = "SELECT Codice_Istruttore AS Codice_Personale, Cognome, Nome, Data_Nascita, Sesso, Indirizzo, Anagrafica_Citta.Descrizione AS Citta, " & _
                                    "Anagrafica_Istruttori.CAP, Anagrafica_Istruttori.Provincia, Telefono, Cellulare, Email, Data_MyWellness, " & _
                                    " (SELECT ID_MyWellness FROM Gestione_MyWellness" & _
                                    " INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro" & _
                                    " WHERE Tipologia=1 AND Gestione_MyWellness.Codice=Anagrafica_Istruttori.Codice_Istruttore AND FacilityURL=@FacilityUrl) AS ID_MyWellness " & _
                                    " FROM Anagrafica_Istruttori" & _
                                    " LEFT JOIN Anagrafica_Citta ON Anagrafica_Istruttori.Codice_Citta=Anagrafica_Citta.Codice_Citta " & _
                                    " WHERE ((Anagrafica_Istruttori.ID_MyWellness Is Null) OR (Not Anagrafica_Istruttori.ID_MyWellness Is Null AND Not Data_MyWellness Is Null))" & _
                                    " AND Anagrafica_Istruttori.Attivo<>0 " & _
                                    " AND Codice_Istruttore IN (SELECT DISTINCT Codice_Istruttore FROM Anagrafica_Clienti WHERE Not ID_MyWellness Is Null) " & _
                                    " UNION SELECT Codice_Consulente AS Codice_Personale, Cognome, Nome, Data_Nascita, Sesso, Indirizzo, Anagrafica_Citta.Descrizione AS Citta, " & _
                                    "Anagrafica_Consulenti.CAP, Anagrafica_Consulenti.Provincia, Telefono, Cellulare, Email, Data_MyWellness, " & _
                                    " (SELECT ID_MyWellness FROM Gestione_MyWellness" & _
                                    " INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro" & _
                                    " WHERE Tipologia=2 AND Gestione_MyWellness.Codice=Anagrafica_Consulenti.Codice_Consulente AND FacilityURL=@FacilityUrl) AS ID_MyWellness " & _
                                    " FROM Anagrafica_Consulenti" & _
                                    " LEFT JOIN Anagrafica_Citta ON Anagrafica_Consulenti.Codice_Citta=Anagrafica_Citta.Codice_Citta " & _
                                    " WHERE ((Anagrafica_Consulenti.ID_MyWellness Is Null) OR (Not Anagrafica_Consulenti.ID_MyWellness Is Null AND Not Data_MyWellness Is Null)) AND Anagrafica_Consulenti.Attivo<>0 " & _
                                    " AND Codice_Consulente IN (SELECT DISTINCT Codice_Consulente FROM Anagrafica_Clienti WHERE Not ID_MyWellness Is Null) "
                    End If
                    Allineamento = False
                    ServiziPrenotati = False

                Case 1, 2
                    If Not Chain Then
                        ' For ops 1 and 2 the code prefix picks the table: IS reads
                        ' Anagrafica_Istruttori and CO reads Anagrafica_Consulenti, one row by
                        ' key.
                        Select Case Strings.Left(Codice, 2)
                            Case "IS"

                                sSql_Pers = "SELECT Codice_Istruttore AS Codice_Personale, Cognome, Nome, Data_Nascita, Sesso, Indirizzo, Anagrafica_Citta.Descrizione AS Citta, " & _
                                            "Anagrafica_Istruttori.CAP, Anagrafica_Istruttori.Provincia, Telefono, Cellulare, Email, ID_MyWellness, Data_MyWellness " & _
                                            " FROM Anagrafica_Istruttori" & _
                                            " LEFT JOIN Anagrafica_Citta ON Anagrafica_Istruttori.Codice_Citta=Anagrafica_Citta.Codice_Citta " & _
                                            " WHERE Codice_Istruttore=@Codice"

                            Case "CO"
                                sSql_Pers = "SELECT Codice_Consulente AS Codice_Personale, Cognome, Nome, Data_Nascita, Sesso, Indirizzo, Anagrafica_Citta.Descrizione AS Citta, " & _
                                            "Anagrafica_Consulenti.CAP, Anagrafica_Consulenti.Provincia, Telefono, Cellulare, Email, ID_MyWellness, Data_MyWellness " & _
                                            " FROM Anagrafica_Consulenti" & _
                                            " LEFT JOIN Anagrafica_Citta ON Anagrafica_Consulenti.Codice_Citta=Anagrafica_Citta.Codice_Citta " & _
                                            " WHERE Codice_Consulente=@Codice"
                        End Select
                    Else
                        Select Case Strings.Left(Codice, 2)
                            Case "IS"
                                sSql_Pers = "SELECT Codice_Istruttore AS Codice_Personale, Cognome, Nome, Data_Nascita, Sesso, Indirizzo, Anagrafica_Citta.Descrizione AS Citta, " & _
                                            "Anagrafica_Istruttori.CAP, Anagrafica_Istruttori.Provincia, Telefono, Cellulare, Email, Data_MyWellness, " & _
                                            " (SELECT ID_MyWellness FROM Gestione_MyWellness" & _
                                            " INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro" & _
                                            " WHERE Tipologia=1 AND Gestione_MyWellness.Codice=Anagrafica_Istruttori.Codice_Istruttore And FacilityURL=@FacilityUrl) AS ID_MyWellness " & _
                                            " FROM Anagrafica_Istruttori LEFT JOIN Anagrafica_Citta ON Anagrafica_Istruttori.Codice_Citta=Anagrafica_Citta.Codice_Citta " & _
                                            " WHERE Codice_Istruttore=@Codice"

                            Case "CO"
                                sSql_Pers = "SELECT Codice_Consulente AS Codice_Personale, Cognome, Nome, Data_Nascita, Sesso, Indirizzo, Anagrafica_Citta.Descrizione AS Citta, " & _
                                            "Anagrafica_Consulenti.CAP, Anagrafica_Consulenti.Provincia, Telefono, Cellulare, Email, Data_MyWellness, " & _
                                            " (SELECT ID_MyWellness FROM Gestione_MyWellness" & _
                                            " INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro" & _
                                            " WHERE Tipologia=2 AND Gestione_MyWellness.Codice=Anagrafica_Consulenti.Codice_Consulente And FacilityURL=@FacilityUrl) AS ID_MyWellness " & _
                                            " FROM Anagrafica_Consulenti" & _
                                            " LEFT JOIN Anagrafica_Citta ON Anagrafica_Consulenti.Codice_Citta=Anagrafica_Citta.Codice_Citta " & _
                                            " WHERE Codice_Consulente=@Codice"
                        End Select

                    End If
                Case Else
                End Select

                ' currentPage 0 asks for the first page of the facility's staff list.
                Dim currentPage As Integer
                Dim staffList As List(Of TypeStaffList)
                Dim staffCount As Integer
                Dim Cellulare_Appoggio As String
                Dim ErroreDescrizione As String
                Dim Staff_Trovato As Boolean
                Dim StaffMemberRoleId As String
                Dim Staff_Id As String

                ' The staff list is fetched once and used to match every person below. An error
                ' ends the function with -1 before any local read.
                currentPage = 0

                Dim strUrl As String
                strUrl = BaseUrlCoreFacility + facilityIdNew + "/"
                staffList = caller.Staffs(strUrl, FacilityUrl, APIKey, token, currentPage, ErroreDescrizione)
                If Not Nullo_Vuoto(ErroreDescrizione) Then
                    WriteToFile(Now.ToString + " - Verifica elenco staff non riuscita." + ErroreDescrizione + vbCrLf, LogFile)
                    Gestione_Staff = -1
                    Exit Function
                End If

                dbc.Connection = dbConnection
                dbc.CommandType = CommandType.Text

                ' Both commands share dbConnection, so the updates through dbc1 run while dbc's
                ' reader is open, as MultipleActiveResultSets allows.
                dbc1.Connection = dbConnection
                dbc1.CommandType = CommandType.Text

                dbc.CommandText = sSql_Pers
                ' @Codice and @FacilityUrl are both bound; each query uses whichever of them it
                ' names.
                dbc.Parameters.AddWithValue("@Codice", If(Codice, ""))
                dbc.Parameters.AddWithValue("@FacilityUrl", If(FacilityUrl, ""))

                dba.SelectCommand = dbc

                drr = dba.SelectCommand.ExecuteReader()

                If drr.HasRows Then
                    While drr.Read

                        ' Every column is reset on each row, to "" or 0 when NULL, so no value
                        ' carries over from the previous person.
                        If Not Nullo_Vuoto(drr("Codice_Personale")) Then Codice_Personale = drr("Codice_Personale") Else Codice_Personale = ""
                        If Not Nullo_Vuoto(drr("Nome")) Then Nome = drr("Nome") Else Nome = ""
                        If Not Nullo_Vuoto(drr("Cognome")) Then Cognome = drr("Cognome") Else Cognome = ""
                        If Not Nullo_Vuoto(drr("Data_Nascita")) Then Data_Nascita = drr("Data_Nascita") Else Data_Nascita = ""
                        If Not Nullo_Vuoto(drr("Sesso")) Then Sesso = drr("Sesso") Else Sesso = 0
                        If Not Nullo_Vuoto(drr("Indirizzo")) Then Indirizzo = drr("Indirizzo") Else Indirizzo = ""
                        If Not Nullo_Vuoto(drr("Citta")) Then Citta = drr("Citta") Else Citta = ""
                        If Not Nullo_Vuoto(drr("CAP")) Then CAP = drr("CAP") Else CAP = ""
                        If Not Nullo_Vuoto(drr("Provincia")) Then Provincia = drr("Provincia") Else Provincia = ""
                        If Not Nullo_Vuoto(drr("Telefono")) Then Telefono = drr("Telefono") Else Telefono = ""
                        If Not Nullo_Vuoto(drr("Cellulare")) Then Cellulare = drr("Cellulare") Else Cellulare = ""
                        If Not Nullo_Vuoto(drr("EMail")) Then EMail = drr("EMail") Else EMail = ""
                        If Not Nullo_Vuoto(drr("ID_MyWellness")) Then ID_MyWellness = drr("ID_MyWellness") Else ID_MyWellness = ""
                        If Not Nullo_Vuoto(drr("Data_MyWellness")) Then Data_MyWellness = drr("Data_MyWellness") Else Data_MyWellness = ""

                        ' Sesso is a String, so the Case values compare after numeric conversion:
                        ' "1" gives "M", "2" gives "F", and anything else gives "", which fails
                        ' the mandatory-field check below.
                        Select Case Sesso
                            Case 1
                                Sesso = "M"
                            Case 2
                                Sesso = "F"
                            Case Else
                                Sesso = ""
                        End Select

                        ' The code prefix sets the remote role ID, the value passed to
                        ' CreateStaffMember (2 for IS, 0 for CO), the table and key column for the
                        ' write-back, and TipoOrig, the Tipologia used in Gestione_MyWellness (1
                        ' for instructors, 2 for consultants).
                        Select Case Strings.Left(Codice_Personale, 2)
                            Case "IS"
                                OpType = 2
                                StaffMemberRoleId = "a4e71fa1-dbd3-415e-a95d-368b52750f49"
                                Tabella = "Anagrafica_Istruttori"
                                Tabella_MyWellness = "Codice_Istruttore"
                                TipoOrig = 1
                            Case "CO"
                                OpType = 0
                                StaffMemberRoleId = "af2cbea8-388e-4eac-a12a-1ae6fd43f8c0"
                                Tabella = "Anagrafica_Consulenti"
                                Tabella_MyWellness = "Codice_Consulente"
                                TipoOrig = 2
                            Case Else
                        End Select
                        Staff_Trovato = False
                        ' Surname, name, birth date, gender and email are mandatory. Without them
                        ' nothing is sent, a message is logged, and only op 1 returns -1.
                        If Not Nullo_Vuoto(Cognome) And Not Nullo_Vuoto(Nome) And Not Nullo_Vuoto(Data_Nascita) And Sesso <> "" And Not Nullo_Vuoto(EMail) Then
                            For i As Integer = 0 To staffList.Count - 1
                                Dim singlestaff As TypeStaffList = staffList.Item(i)
                                ' Unlinked people, and everyone in chain mode, are matched by
                                ' role, both names, birth date as yyyy-MM-dd, gender and email.
                                ' Linked people outside chain mode are matched by staff ID. The
                                ' first match ends the search.
                                If Nullo_Vuoto(ID_MyWellness) Or Chain Then
                                    If StaffMemberRoleId = staffList.Item(i).roleId And
                                    Nome = singlestaff.firstName And
                                    Cognome = singlestaff.lastName And
                                        Format(drr("Data_Nascita"), "yyyy-MM-dd") = singlestaff.dateOfBirth And
                                    Sesso = singlestaff.gender And
                                    EMail = singlestaff.email Then
                                        Staff_Id = singlestaff.staffId
                                        Staff_Trovato = True
                                        Exit For
                                    End If
                                Else
                                    If singlestaff.staffId.ToString = ID_MyWellness Then
                                        Staff_Id = singlestaff.staffId
                                        Staff_Trovato = True
                                        Exit For
                                    End If

                                End If
                            Next
                            ' A matched person is updated and linked to the matched staff ID. An
                            ' unmatched one is created and then updated with the address and phone
                            ' details, which CreateStaffMember is not given.
                            If Nullo_Vuoto(ID_MyWellness) Or Chain Then
                                If Staff_Trovato Then
                                    strUrl = BaseUrlCoreStaff + Staff_Id
                                    caller.UpdateStaffMember(strUrl, FacilityUrl, APIKey, token, Nome, Cognome, Data_Nascita, Sesso, Indirizzo, Citta, CAP, Provincia, Telefono, Cellulare, EMail, ErroreDescrizione)
                                    If Not Nullo_Vuoto(ErroreDescrizione) Then
                                        WriteToFile(Now.ToString + " - Modifica staff " + Codice_Personale + " " + Cognome + " " + Nome + " non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                                        Gestione_Staff = -1
                                    Else
                                        ' The staff ID is written back and Data_MyWellness
                                        ' cleared, removing the pending-change marker.
                                        sSql_Pers = "UPDATE " + Tabella + " SET ID_MyWellness=@Staff_Id, Data_MyWellness=Null " + _
                                                    " WHERE " + Tabella_MyWellness + "=@Codice_Personale"

                                        dbc1.CommandText = sSql_Pers
                                        dbc1.Parameters.Clear()
                                        dbc1.Parameters.AddWithValue("@Staff_Id", If(Staff_Id, ""))
                                        dbc1.Parameters.AddWithValue("@Codice_Personale", If(Codice_Personale, ""))
                                        ' @FacilityUrl is bound here so the chain-mode DELETE and
                                        ' INSERT below can reuse the same parameter set.
                                        dbc1.Parameters.AddWithValue("@FacilityUrl", If(FacilityUrl, ""))
                                        dbc1.ExecuteNonQuery()
                                        ' In chain mode this person's Gestione_MyWellness entry
                                        ' for the facility is replaced. It is deleted by
                                        ' FacilityURL, Tipologia and code, then one row is
                                        ' inserted per Cd_Centro having that FacilityURL.
                                        If Chain Then
                                            sSql_Pers = "DELETE Gestione_MyWellness " & _
                                                        " FROM Gestione_MyWellness" & _
                                                        " INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro=Tabella_Centri_MyWellness.Cd_Centro " & _
                                                        " WHERE Tabella_Centri_MyWellness.FacilityURL=@FacilityUrl AND Gestione_MyWellness.Tipologia=" + CStr(TipoOrig) + _
                                                        " AND Gestione_MyWellness.Codice=@Codice_Personale"
                                            dbc1.CommandText = sSql_Pers
                                            dbc1.ExecuteNonQuery()
                                            sSql_Pers = "INSERT INTO Gestione_MyWellness (Cd_Centro, Tipologia, Codice, ID_MyWellness) " & _
                                                        " SELECT DISTINCT Cd_Centro, '" + CStr(TipoOrig) + "', @Codice_Personale, @Staff_Id " & _
                                                        " FROM Tabella_Centri_MyWellness " & _
                                                        " WHERE FacilityURL=@FacilityUrl"
                                            dbc1.CommandText = sSql_Pers
                                            dbc1.ExecuteNonQuery()
                                        End If
                                        WriteToFile(Now.ToString + " - Aggiornamento id staff e dati anagrafici" + Codice_Personale + " " + Cognome + " " + Nome + vbCrLf, LogFile)
                                    End If
                                Else
                                    ' Creation passes OpType and returns the new staff ID, which
                                    ' the detail update and the write-back below use.
                                    Staff_Id = caller.CreateStaffMember(strUrl, FacilityUrl, APIKey, token, Nome, Cognome, Data_Nascita, Sesso, EMail, OpType, ErroreDescrizione)

                                    ' A creation failure returns -1. If the follow-up detail
                                    ' update fails, that is logged and the ID is not written back.
                                    If Not Nullo_Vuoto(ErroreDescrizione) Then
                                        WriteToFile(Now.ToString + " - Creazione staff " + Codice_Personale + " " + Cognome + " " + Nome + " non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                                        Gestione_Staff = -1
                                    Else
                                        ' The detail update targets core/staff/{new id}.
                                        strUrl = BaseUrlCoreStaff + Staff_Id
                                        caller.UpdateStaffMember(strUrl, FacilityUrl, APIKey, token, Nome, Cognome, Data_Nascita, Sesso, Indirizzo, Citta, CAP, Provincia, Telefono, Cellulare, EMail, ErroreDescrizione)
                                        If Not Nullo_Vuoto(ErroreDescrizione) Then
                                            WriteToFile(Now.ToString + " - Modifica staff " + Codice_Personale + " " + Cognome + " " + Nome + " non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                                        Else
                                            sSql_Pers = "UPDATE " + Tabella + " SET ID_MyWellness=@Staff_Id, Data_MyWellness=Null " + _
                                                        " WHERE " + Tabella_MyWellness + "=@Codice_Personale"

                                            dbc1.CommandText = sSql_Pers
                                            dbc1.Parameters.Clear()
                                            dbc1.Parameters.AddWithValue("@Staff_Id", If(Staff_Id, ""))
                                            dbc1.Parameters.AddWithValue("@Codice_Personale", If(Codice_Personale, ""))
                                            dbc1.Parameters.AddWithValue("@FacilityUrl", If(FacilityUrl, ""))
                                            dbc1.ExecuteNonQuery()
                                            If Chain Then
                                                sSql_Pers = "DELETE Gestione_MyWellness " & _
                                                            " FROM Gestione_MyWellness" & _
                                                            " INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro=Tabella_Centri_MyWellness.Cd_Centro " & _
                                                            " WHERE Tabella_Centri_MyWellness.FacilityURL=@FacilityUrl AND Gestione_MyWellness.Tipologia=" + CStr(TipoOrig) + _
                                                            " AND Gestione_MyWellness.Codice=@Codice_Personale"
                                                dbc1.CommandText = sSql_Pers
                                                dbc1.ExecuteNonQuery()
                                                sSql_Pers = "INSERT INTO Gestione_MyWellness (Cd_Centro, Tipologia, Codice, ID_MyWellness) " & _
                                                            " SELECT DISTINCT Cd_Centro, '" + CStr(TipoOrig) + "', @Codice_Personale, @Staff_Id " & _
                                                            " FROM Tabella_Centri_MyWellness " & _
                                                            " WHERE FacilityURL=@FacilityUrl"
                                                dbc1.CommandText = sSql_Pers
                                                dbc1.ExecuteNonQuery()
                                            End If
                                            WriteToFile(Now.ToString + " - Creazione staff " + Codice_Personale + " " + Cognome + " " + Nome + vbCrLf, LogFile)
                                        End If
                                    End If
                                End If
                            Else
                                ' A person linked outside chain mode is sent an update only when
                                ' Data_MyWellness marks a change, and that marker is then cleared.
                                If Not Nullo_Vuoto(Data_MyWellness) Then
                                    strUrl = BaseUrlCoreStaff + ID_MyWellness
                                    caller.UpdateStaffMember(strUrl, FacilityUrl, APIKey, token, Nome, Cognome, Data_Nascita, Sesso, Indirizzo, Citta, CAP, Provincia, Telefono, Cellulare, EMail, ErroreDescrizione)
                                    If Not Nullo_Vuoto(ErroreDescrizione) Then
                                        WriteToFile(Now.ToString + " - Modifica staff " + Codice_Personale + " " + Cognome + " " + Nome + " non riuscita. - " + ErroreDescrizione + vbCrLf, LogFile)
                                        Gestione_Staff = -1
                                    Else

                                        ' Only the change marker is cleared, since the stored
                                        ' remote ID is already correct.
                                        sSql_Pers = "UPDATE " + Tabella + " SET Data_MyWellness=Null " + _
                                            " WHERE " + Tabella_MyWellness + "=@Codice_Personale"
                                        dbc1.CommandText = sSql_Pers
                                        dbc1.Parameters.Clear()
                                        dbc1.Parameters.AddWithValue("@Codice_Personale", If(Codice_Personale, ""))
                                        dbc1.ExecuteNonQuery()
                                        WriteToFile(Now.ToString + " - Modifica staff " + Codice_Personale + " " + Cognome + " " + Nome + vbCrLf, LogFile)
                                    End If
                                End If
                            End If
                        Else
                            ' The log wording depends on whether the person was meant to be
                            ' created or updated.
                            If Nullo_Vuoto(ID_MyWellness) Then
                                WriteToFile(Now.ToString + " - Creazione staff " + Codice_Personale + " " + Cognome + " " + Nome + " non riuscita. Dati anagrafici obbligatori mancanti." + vbCrLf, LogFile)
                            Else
                                WriteToFile(Now.ToString + " - Modifica staff " + Codice_Personale + " " + Cognome + " " + Nome + " non riuscita. Dati anagrafici obbligatori mancanti." + vbCrLf, LogFile)
                            End If
                            ' Only a single-person creation reports the missing data as a failure;
                            ' updates and op 0 keep the current result.
                            If op = 1 Then
                                Gestione_Staff = -1
                            End If
                        End If
                    End While
                End If
                drr.Close()
                drr = Nothing

        Catch ex As Exception
            ' Any exception is logged and returns -1.
            WriteToFile(Now.ToString + " - Funzione Gestione_Staff - Errore: " + ex.Message + vbCrLf, LogFile)
            Gestione_Staff = -1
        End Try
    End Function

    Private Sub Form1_MenuStart(sender As Object, e As EventArgs) Handles Me.MenuStart
    End Sub

End Class
