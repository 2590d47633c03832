' Windows Forms batch job that takes server, database and an operation number from the command
' line and turns invoices flagged in wTmp_MovimentiPN into e-invoices. Operation 1 builds
' FatturaPA 1.2 XML files, operation 2 also verifies and sends them through the WebTec manager,
' and operation 3 only refreshes the remote status of invoices already queued. Form1_Load does all
' the work on the UI thread while the form shows progress, then turns Gestione_Fatture's result
' into the process exit code. For operations 1 and 2, Gestione_Fatture first fills the line work
' table with a fixed sequence of SQL statements, then builds and saves one XML per header and
' writes file name, queue id and status back to Testate_FA. One shared connection with multiple
' active result sets carries these statements, and small helpers quote values into SQL text,
' format amounts and append to the log.
Imports System.IO
Imports System.Data.SqlClient
Imports Dylog.WebTec

''' <summary>
''' Everything runs inside this form. Form1_Load fills the fields below and opens dbConnection, and
''' Gestione_Fatture reads them, so Gestione_Fatture must only run after Form1_Load has loaded the
''' settings and opened the connection.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Starts as a bare file name. Form1_Load adds the application folder only after the argument
    ''' check, so the failure logged for missing arguments goes to this name resolved against the
    ''' current working directory.
    ''' </summary>
    Private LogFile As String = "MileLor.log"
    ''' <summary>
    ''' User_FE, Pwd_FE, Licenza_FE and Path_FE come from the first row of
    ''' Impostazioni_Funzionamento. A DBNull column leaves its field Nothing, which the
    ''' per-operation checks in Form1_Load then reject.
    ''' </summary>
    Private User_FE As String
    Private Pwd_FE As String
    Private Licenza_FE As String
    ''' <summary>
    ''' Folder the XML files are saved to. A missing trailing backslash is added when the full path
    ''' is built, and Form1_Load does not check this value for any operation.
    ''' </summary>
    Private Path_FE As String

    ''' <summary>
    ''' Built once from the command-line server and database with Windows integrated security.
    ''' DLookupQ and DCountQ open their own short-lived connections from this same string.
    ''' </summary>
    Private ConnString As String
    ''' <summary>
    ''' Shared by Form1_Load and Gestione_Fatture. MultipleActiveResultSets in ConnString is needed
    ''' because Gestione_Fatture keeps the header reader open on this connection while dbCMD1 runs
    ''' lookups, inserts and updates for each invoice.
    ''' </summary>
    Private dbConnection As SqlConnection = New SqlConnection()

    Public Sub New()
        MyBase.New()

        'Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        'Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent()

    End Sub

    ''' <summary>
    ''' Runs the whole job inside the Load event: parse arguments, prepare the log, read settings,
    ''' check the settings the operation needs, call Gestione_Fatture, show the outcome for three
    ''' seconds and close. The exit code is -1 for bad arguments, missing settings or an exception
    ''' caught here, and -2 in the log-initialisation catch. Otherwise it is Gestione_Fatture's
    ''' result.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Param() As String = System.Environment.GetCommandLineArgs()

        Dim P_Server As String
        Dim P_DataBase As String
        Dim P_Operazione As Long

        Dim dbRead As SqlDataReader
        Dim dt As New SqlDataAdapter
        Dim dbCMD As New SqlCommand
        Dim dbCMD1 As New SqlCommand

        Param = System.Environment.GetCommandLineArgs()

        ' GetCommandLineArgs puts the executable path at index 0, so positions 1, 2 and 3 are
        ' server, database and operation. Extra arguments are ignored and missing ones leave their
        ' variables unset. A non-numeric third argument makes CLng throw here, before any check
        ' runs.
        For i As Integer = 1 To UBound(Param, 1)
            Select Case i
                Case 1
                    P_Server = Param(i)
                Case 2
                    P_DataBase = Param(i)
                Case 3
                    P_Operazione = CLng(Param(i))
            End Select
        Next

        ' Nullo_Vuoto treats Nothing as empty, so a missing server or database stops the run. A
        ' missing operation leaves P_Operazione at 0, which Nullo_Vuoto does not count as empty.
        ' Operation 0, or any value outside 1 to 3, skips both the settings check and the
        ' dispatch, and the run ends as completed with exit code 0.
        If Nullo_Vuoto(P_Server) Or Nullo_Vuoto(P_DataBase) Or Nullo_Vuoto(P_Operazione) Then
            WriteToFile(Now.ToString() & " - Impossibile avviare ALDELIX Invoicer." & ControlChars.NewLine, LogFile)
            System.Environment.ExitCode = -1
            Me.Close()
            Exit Sub
        End If

        ' Integrated Security=SSPI means the Windows account running the process needs access to
        ' the database; no user or password goes into the string.
        ConnString = "Server=" & P_Server & ";DataBase=" & P_DataBase & ";Integrated Security=SSPI;MultipleActiveResultSets=True"

        ' From here on, every log line goes to the file in the application folder.
        LogFile = Application.StartupPath & "\" & LogFile

        Try
            ' Appending an empty string creates the log file if it is absent without adding any
            ' text. This is the first write to the full path.
            WriteToFile("", LogFile)
        Catch examineIOException As IOException
            ' Handle IO errors here
            Console.WriteLine("Errore durante l'inizializzazione del file di log")
            Console.WriteLine(examineIOException.Message)
            If Not (examineIOException.InnerException Is Nothing) Then
                Console.WriteLine(examineIOException.InnerException.Message)
            End If
            System.Environment.ExitCode = -2
            Exit Sub
        End Try

        ' The form is made visible and painted explicitly because all the work below runs
        ' synchronously inside Load, before the form would normally be shown. DoEvents lets the
        ' label and progress bar repaint.
        Me.Visible = True
        Application.DoEvents()

        dbConnection.ConnectionString = ConnString
        ' Opened once and left open for Gestione_Fatture. An exception here is not caught inside
        ' this method.
        dbConnection.Open()

        dbCMD.Connection = dbConnection
        dbCMD.CommandType = CommandType.Text

        Dim strSQL As String = "SELECT TOP 1 User_FE, Pwd_FE, Licenza_FE, Path_FE " _
                & " FROM Impostazioni_Funzionamento "
        dbCMD.CommandText = strSQL
        dt.SelectCommand = dbCMD

        ' TOP 1 without ORDER BY takes whichever row the server returns first. Each DBNull column
        ' leaves its field Nothing, so the Nullo_Vuoto checks below treat it as missing.
        dbRead = dt.SelectCommand.ExecuteReader()
        While dbRead.Read()
            If Not IsDBNull(dbRead(0)) Then
                User_FE = dbRead(0)
            End If
            If Not IsDBNull(dbRead(1)) Then
                Pwd_FE = dbRead(1)
            End If
            If Not IsDBNull(dbRead(2)) Then
                Licenza_FE = dbRead(2)
            End If
            If Not IsDBNull(dbRead(3)) Then
                Path_FE = dbRead(3)
            End If
        End While
        dbRead.Close()
        dbRead = Nothing

        ' Operation 1 only writes files, so it needs just the license. Operations 2 and 3 also log
        ' in to the remote service, so they additionally need user and password.
        Select Case P_Operazione
            Case 1 To 3
                Select Case P_Operazione
                    Case 1
                        If Nullo_Vuoto(Licenza_FE) Then
                            WriteToFile(Now.ToString() & " - Impossibile avviare ALDELIX Invoicer." & ControlChars.NewLine & "Verificare le impostazioni.", LogFile)
                            System.Environment.ExitCode = -1
                            Me.Close()
                            Exit Sub
                        End If
                    Case 2, 3
                        If Nullo_Vuoto(User_FE) Or Nullo_Vuoto(Pwd_FE) Or Nullo_Vuoto(Licenza_FE) Then
                            WriteToFile(Now.ToString() & " - Impossibile avviare ALDELIX Invoicer." & ControlChars.NewLine & "Verificare le impostazioni.", LogFile)
                            System.Environment.ExitCode = -1
                            Me.Close()
                            Exit Sub
                        End If
                End Select
        End Select

        ' Written only after the arguments and the settings for the operation have passed their
        ' checks.
        WriteToFile(Now.ToString() & " - Avviato ALDELIX Invoicer " & ControlChars.NewLine, LogFile)

        Try
            Dim Ris As Integer

            ' All three operations call Gestione_Fatture with the same number, and the branching
            ' by operation happens inside it. Ris stays 0 when P_Operazione falls outside 1 to 3.
            Select Case P_Operazione
                Case 1 To 3
                    Select Case P_Operazione
                        Case 1
                            Ris = Gestione_Fatture(CInt(P_Operazione))
                        Case 2
                            Ris = Gestione_Fatture(CInt(P_Operazione))
                        Case 3
                            Ris = Gestione_Fatture(CInt(P_Operazione))
                    End Select

            End Select

            ' Result codes: 0 means done, including when no invoice was selected; 1 is the partial
            ' failure Gestione_Fatture reports after its invoice loop; negative means the run was
            ' aborted. The label is left unchanged for any other value.
            If Ris = 0 Then
                LblMessaggi.Text = "Elaborazione completata"
                WriteToFile(Now.ToString() & " - Elaborazione completata." & ControlChars.NewLine, LogFile)
            ElseIf Ris = 1 Then
                WriteToFile(Now.ToString() & " - Elaborazione non riuscita per alcune fatture." & ControlChars.NewLine, LogFile)
                LblMessaggi.Text = "Elaborazione non riuscita per alcune fatture."
            ElseIf Ris < 0 Then
                WriteToFile(Now.ToString() & " - Elaborazione non riuscita." & ControlChars.NewLine, LogFile)
                LblMessaggi.Text = "Elaborazione non riuscita."
            End If

            Application.DoEvents()
            ' The three-second pause keeps the final message on screen before the form closes.
            ' ExitCode is set after Close and is still the value the process reports when it ends.
            System.Threading.Thread.Sleep(3000)
            Me.Close()

            System.Environment.ExitCode = Ris

        Catch ex As Exception
            ' Gestione_Fatture catches its own exceptions and returns -1, so this block covers
            ' failures in the label, log and form handling around the call.
            WriteToFile(Now.ToString() & " - " & ex.Message & ControlChars.NewLine, LogFile)
            WriteToFile(Now.ToString() & " - Elaborazione non riuscita." & ControlChars.NewLine, LogFile)

            Application.DoEvents()
            System.Threading.Thread.Sleep(3000)
            Me.Close()
            System.Environment.ExitCode = -1

            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when the operation ran through, including when there is nothing to process, and 1
    ''' when a per-invoice flag is still cleared after the operation 1 or 2 loop. It returns -1 when
    ''' a component, login, license, IBAN or payment-code check fails, or when an exception is
    ''' caught. Exit Try leaves with whatever value has been assigned so far. Operations 1 and 2
    ''' rebuild the line work table and then create files, with 2 also verifying and sending;
    ''' operation 3 only polls queued invoices.
    ''' </summary>
    Public Function Gestione_Fatture(ByVal op As Integer) As Integer
        Dim Codice As String
        Dim Bollo_Des As String
        Dim Bollo_Importo As Decimal
        Dim ImportoBollo As Decimal

        Dim CodiceCliente As String
        Dim Codice_CUP_FE As String
        Dim Codice_CIG_FE As String
        Dim CodiceContatore As String
        Dim NumeroFatt As Integer
        Dim TotFatture As Integer
        Dim DataFatt As Date
        Dim PartitaIVA As String
        Dim CodiceFisc As String
        Dim Cognome As String
        Dim Nome As String
        Dim Citta As String
        Dim Comune As String
        Dim Provincia As String
        Dim CAP As String
        Dim Indirizzo As String
        Dim Rag_Soc_Int As String
        Dim Indirizzo_Int As String
        Dim Comune_Int As String
        Dim CAP_Int As String
        Dim Provincia_Int As String
        Dim PartitaIVA_Int As String
        Dim CodiceFisc_Int As String
        Dim CodiceD As String
        Dim CodDest As String
        Dim PECDest As String
        Dim CodNaz As String
        Dim Rag_Soc_Dest As String
        Dim Cd_Cessionario As String
        Dim EnteFatt As Integer
        Dim Rif_Fiscale As String
        Dim CondPag As String
        Dim Num_Doc_FE As String
        Dim Data_Doc_FE As Date?
        Dim Note_Fattura As String
        Dim ImportoTotFattura As Decimal
        Dim FormatoFE As String
        Dim IBAN As String
        Dim Cd_Prov As String
        Dim CodiceContatoreProv As String
        Dim DataFattProv As Date
        Dim TotImponibile As Decimal
        Dim ModalProg As String

        ' Per-invoice outcome flags, set to True at the start of each header row. WF covers the
        ' data checks, WFC the XML file existing, WDC remote validation, and WSF the remote send
        ' returning a queue id.
        Dim WFC As Boolean
        Dim WDC As Boolean
        Dim WSF As Boolean
        Dim WF As Boolean

        Dim WUserID As Boolean = True

        Dim dbRead As SqlDataReader
        Dim dbRead1 As SqlDataReader
        Dim dt As New SqlDataAdapter
        Dim dbCMD As New SqlCommand
        Dim dbCMD1 As New SqlCommand
        Dim Msg_Err() As String

        Dim WC_TipoDoc As Integer
        Dim Versione As String

        ' Indices 1 to 6 are filled from Tabella_ScadenzeFisse and become the descriptions for
        ' Tipologia 10, 11, 12, 21, 22 and 23. Index 0 is never filled. A seventh row in that
        ' table overflows the array, and the resulting exception ends the run with -1.
        ReDim Msg_Err(6)

        Dim strSQL As String
        Dim StRec As Integer
        Dim i As Integer
        Dim ID As Integer
        Dim StatoFE As Integer


        ' FE builds and saves the XML. WT talks to the remote service for login, license,
        ' validation, sending and status. Both report failures through their Error property, which
        ' this method checks after each call rather than relying on exceptions.
        Dim FE As Dylog.FatturaPA.FatturaPAManager
        Dim WT As New Dylog.WebTec.WebTecManager
        Dim WTLic As New Dylog.WebTec.License

        Dim Log As String = Nothing

        FE = New Dylog.FatturaPA.FatturaPAManager

        Dim DataUs As String
        Dim IDCli As Integer
        Dim NomeFunzione As String
        Dim Modulo As String
        Dim ErrLog As String

        Dim Codice_Contabile As String

        Dim NomeFE As String
        Dim CodiceUt As String
        Dim Data_Rinnovo As Date?
        Dim Data_Miss As Date?
        Dim Data_Agg As Date?


        Try
            ' Both commands share dbConnection. dbCMD drives the outer header readers and the bulk
            ' statements, while dbCMD1 runs the per-invoice queries and updates while the dbCMD
            ' reader is still open.
            dbCMD.Connection = dbConnection
            dbCMD.CommandType = CommandType.Text

            dbCMD1.Connection = dbConnection
            dbCMD1.CommandType = CommandType.Text

            If op = 2 Or op = 3 Then

                ' A non-empty Error right after construction means the component could not start,
                ' and the run stops with -1 before any login is attempted.
                If Not String.IsNullOrEmpty(WT.Error) Then
                    strSQL = "Si è verificato un errore durante l'istanza del componente WebTec - " & WT.Error

                    WriteToFile(Now.ToString() & " - " & strSQL & ControlChars.NewLine, LogFile)

                    Gestione_Fatture = -1
                    Exit Try
                End If

                ' LicenseID is set before Login. Error is read again after each step because that
                ' property is the only place the component reports a failure.
                WT.LicenseID = Licenza_FE
                WT.Login(User_FE, Pwd_FE)

                If Not String.IsNullOrEmpty(WT.Error) Then
                    strSQL = "Si è verificato un errore durante la login a PA Digitale - " & WT.Error

                    WriteToFile(Now.ToString() & " - " & strSQL & ControlChars.NewLine, LogFile)

                    Gestione_Fatture = -1
                    Exit Try
                End If

                ' A failed license request also stops the run with -1.
                WTLic = WT.WT_GetLicense()

                If Not String.IsNullOrEmpty(WT.Error) Then
                    strSQL = "Si è verificato un errore durante la richiesta della licenza di PA Digitale - " & WT.Error

                    WriteToFile(Now.ToString() & " - " & strSQL & ControlChars.NewLine, LogFile)

                    Gestione_Fatture = -1
                    Exit Try
                End If

                Dim WTabilitato = WTLic.Enabled
                Dim WTFEPA = WTLic.FEPAEnabled
            End If

            If op = 1 Or op = 2 Then
                ' Operation 3 never creates files, so the FatturaPA component is checked and given
                ' the license only for operations 1 and 2.
                If Not String.IsNullOrEmpty(FE.Error) Then

                    strSQL = "Si è verificato un errore durante l'istanza del componente FatturaPA - " & FE.Error

                    WriteToFile(Now.ToString() & " - " & strSQL & ControlChars.NewLine, LogFile)

                    Gestione_Fatture = -1
                    Exit Try
                End If

                FE.LicenseID = Licenza_FE
            End If

            If op = 1 Or op = 2 Then
                ' i starts at 1 so the rows land in Msg_Err(1) to Msg_Err(6) in Tipo_Scadenza
                ' order.
                i = 1

                strSQL = "SELECT Scadenza " _
                        & " FROM Tabella_ScadenzeFisse " _
                        & " ORDER BY Tipo_Scadenza"

                dbCMD.CommandText = strSQL
                dt.SelectCommand = dbCMD

                dbRead = dt.SelectCommand.ExecuteReader()
                While dbRead.Read()
                    Msg_Err(i) = dbRead("Scadenza")

                    i = i + 1
                End While
                dbRead.Close()

                ' The work table is emptied on every run of operations 1 and 2, so rows from a
                ' previous run, including the stamp rows inserted per invoice below, never carry
                ' over.
                strSQL = "DELETE FROM wTmp_Esporta_Fatture "
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' First pass: lines of Sottotipo_FA 1 invoices whose ID_Movimento matches a
                ' PN_Movimenti row, for invoices flagged in wTmp_MovimentiPN. Each CASE takes the
                ' _S columns when Aliquota_IVA_S is non-zero, and Competenza records which set was
                ' used (1 for _S); the VAT summary later reads it as SplitPay. Qta_FE replaces Qta
                ' unless it is 0. Rows are inserted through wTmp_Esporta_Fatture_SQL and read back
                ' from wTmp_Esporta_Fatture.
                strSQL = "INSERT INTO wTmp_Esporta_Fatture_SQL " _
                        & "(Codice,            CodiceContatore, Codice_Prodotto,          Tipologia, " _
                        & "                                                                              Cd_Iva, " _
                        & "                                                                                    Aliquota_Iva, " _
                        & "         Prezzo_Unitario, Sconto, " _
                        & "                                                                    Qta, Imponibile, " _
                        & "                                                                           IVA, " _
                        & "             CodiceN, Codice_Prov, CodiceContatore_Prov, ID_Prov, " _
                        & "                               Cd_Centro,          DesProdotto, " _
                        & "        IdPag, " _
                        & "                                                  Competenza, " _
                        & "         IDRiga, ID_Pagamento) " _
                        & " SELECT " _
                        & "                            Testate_FA.Codice, Testate_FA.CodiceContatore, Codice_Prodotto, Righe_FA.Tipologia, " _
                        & "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.Cd_IVA ELSE Righe_FA.Cd_IVA_S END, " _
                        & "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.Aliquota_IVA ELSE Righe_FA.Aliquota_IVA_S END, " _
                        & "Righe_FA.Prezzo_Unitario, Sconto, " _
                        & "CASE WHEN Righe_FA.Qta_FE=0 THEN Righe_FA.Qta ELSE Righe_FA.Qta_FE END, " _
                        & "Imponibile, " _
                        & "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.IVA ELSE Righe_FA.IVA_S END, " _
                        & "PN_Movimenti.CodiceN, Codice_Prov, CodiceContatore_Prov, " _
                        & "PN_Movimenti.ID_Scadenza, PN_Movimenti.ID_TipoMC, " _
                        & "Righe_FA.DesManuale, Righe_FA.ID_Pacchetto, " _
                        & "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN 0 ELSE 1 END, " _
                        & "Righe_FA.Cd_Transazione, Righe_FA.ID_Pagamento " _
                        & " FROM Testate_FA " _
                        & "INNER JOIN Righe_FA " _
                        & "ON Testate_FA.Codice = dbo.Righe_FA.Codice AND Testate_FA.CodiceContatore = Righe_FA.CodiceContatore " _
                        & "INNER JOIN PN_Movimenti ON Righe_FA.ID_Movimento = PN_Movimenti.ID " _
                        & " INNER JOIN wTmp_MovimentiPN " _
                        & "ON Testate_FA.Codice=wTmp_MovimentiPN.Codice AND Testate_FA.CodiceContatore=wTmp_MovimentiPN.Codice_Struttura " _
                        & " WHERE Testate_FA.Sottotipo_FA=1 AND wTmp_MovimentiPN.Selezionato<>0"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' Second pass: Sottotipo_FA 1 lines with ID_Movimento 0 or Null, which the first
                ' pass's inner join cannot reach, so no line is inserted twice. These rows get no
                ' CodiceN, ID_Prov or Cd_Centro.
                strSQL = "INSERT INTO wTmp_Esporta_Fatture_SQL " _
                        & "(Codice,            CodiceContatore, Codice_Prodotto,          Tipologia, " _
                        & "                                                                              Cd_Iva, " _
                        & "                                                                                    Aliquota_Iva, " _
                        & "         Prezzo_Unitario, Sconto, " _
                        & "                                                                    Qta, Imponibile, " _
                        & "                                                                           IVA, Codice_Prov, CodiceContatore_Prov, DesProdotto, " _
                        & "                 IDPag, " _
                        & "                                                  Competenza, " _
                        & "         IDRiga,                  ID_Pagamento) " _
                        & " SELECT " _
                        & "                            Testate_FA.Codice, Testate_FA.CodiceContatore, Codice_Prodotto, Righe_FA.Tipologia, " _
                        & "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.Cd_IVA ELSE Righe_FA.Cd_IVA_S END, " _
                        & "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.Aliquota_IVA ELSE Righe_FA.Aliquota_IVA_S END, " _
                        & "Righe_FA.Prezzo_Unitario, Sconto, " _
                        & "CASE WHEN Righe_FA.Qta_FE=0 THEN Righe_FA.Qta ELSE Righe_FA.Qta_FE END, " _
                        & "Imponibile, " _
                        & "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.IVA ELSE Righe_FA.IVA_S END, " _
                        & "Codice_Prov, CodiceContatore_Prov, Righe_FA.DesManuale, Righe_FA.ID_Pacchetto, " _
                        & "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN 0 ELSE 1 END, " _
                        & "Righe_FA.Cd_Transazione, Righe_FA.ID_Pagamento " _
                        & " FROM Testate_FA " _
                        & "INNER JOIN Righe_FA " _
                        & "ON Testate_FA.Codice = dbo.Righe_FA.Codice AND Testate_FA.CodiceContatore = Righe_FA.CodiceContatore " _
                        & " INNER JOIN wTmp_MovimentiPN " _
                        & "ON Testate_FA.Codice=wTmp_MovimentiPN.Codice AND Testate_FA.CodiceContatore=wTmp_MovimentiPN.Codice_Struttura " _
                        & " WHERE Testate_FA.Sottotipo_FA=1 AND wTmp_MovimentiPN.Selezionato<>0 AND (Righe_FA.ID_Movimento=0 OR Righe_FA.ID_Movimento Is Null)"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' Third pass: Sottotipo_FA 2 lines. Here CodiceN holds Righe_FA.ID_Prov, the id of
                ' the referenced line, and Codice_Prov and CodiceContatore_Prov name the
                ' referenced invoice. IDPag, IDRiga and ID_Pagamento are not filled for these
                ' rows.
                strSQL = "INSERT INTO wTmp_Esporta_Fatture_SQL " _
                        & "(Codice,         CodiceContatore, Codice_Prodotto,          Tipologia, " _
                        & "                                                                              Cd_Iva, " _
                        & "                                                                                    Aliquota_Iva, " _
                        & "         Prezzo_Unitario, Sconto, " _
                        & "                                                                    Qta, Imponibile, " _
                        & "                                                                           IVA,          CodiceN, Codice_Prov, CodiceContatore_Prov, DesProdotto, " _
                        & "                                                   Competenza) " _
                        & " SELECT " _
                        & "                         Testate_FA.Codice, Testate_FA.CodiceContatore, Codice_Prodotto, Righe_FA.Tipologia, " _
                        & "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.Cd_IVA ELSE Righe_FA.Cd_IVA_S END, " _
                        & "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.Aliquota_IVA ELSE Righe_FA.Aliquota_IVA_S END, " _
                        & "Righe_FA.Prezzo_Unitario, Sconto, " _
                        & "CASE WHEN Righe_FA.Qta_FE=0 THEN Righe_FA.Qta ELSE Righe_FA.Qta_FE END, " _
                        & "Imponibile, " _
                        & "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.IVA ELSE Righe_FA.IVA_S END, " _
                        & "Righe_FA.ID_Prov, Codice_Prov, CodiceContatore_Prov, Righe_FA.DesManuale, " _
                        & "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN 0 ELSE 1 END " _
                        & " FROM Testate_FA " _
                        & "INNER JOIN Righe_FA " _
                        & "ON Testate_FA.Codice = dbo.Righe_FA.Codice AND Testate_FA.CodiceContatore = Righe_FA.CodiceContatore " _
                        & "LEFT OUTER JOIN PN_Movimenti " _
                        & "ON Righe_FA.ID_Movimento = PN_Movimenti.ID " _
                        & " INNER JOIN wTmp_MovimentiPN " _
                        & "ON Testate_FA.Codice=wTmp_MovimentiPN.Codice AND Testate_FA.CodiceContatore=wTmp_MovimentiPN.Codice_Struttura " _
                        & " WHERE Testate_FA.Sottotipo_FA=2 AND wTmp_MovimentiPN.Selezionato<>0"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' For rows that reference another invoice, CodiceN is used as a Righe_FA.ID, and
                ' the referenced line's product, type, description and package are copied over
                ' along with its movement data. The same statement replaces CodiceN with the
                ' movement's CodiceN, so afterwards these rows are keyed like first-pass rows and
                ' the description and date updates below handle them alike.
                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.Codice_Prodotto=Righe_FA.Codice_Prodotto, " _
                        & "wTmp_Esporta_Fatture.Tipologia=Righe_FA.Tipologia, " _
                        & "wTmp_Esporta_Fatture.CodiceN=PN_Movimenti.CodiceN, " _
                        & "wTmp_Esporta_Fatture.ID_Prov=PN_Movimenti.ID_Scadenza, " _
                        & "wTmp_Esporta_Fatture.Cd_Centro=PN_Movimenti.ID_TipoMC, " _
                        & "wTmp_Esporta_Fatture.DesProdotto=Righe_FA.DesManuale, " _
                        & "wTmp_Esporta_Fatture.IDPag=Righe_FA.ID_Pacchetto " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Righe_FA ON wTmp_Esporta_Fatture.CodiceN=Righe_FA.ID " _
                        & "INNER JOIN PN_Movimenti ON Righe_FA.ID_Movimento=PN_Movimenti.ID " _
                        & "WHERE Not wTmp_Esporta_Fatture.Codice_Prov Is Null "
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' Copies the referenced invoice's registration date, as Data_Acquisto, and its
                ' order number, order date, CUP and CIG onto each referencing row. These are read
                ' back later as linked-invoice and contract data when building a document that is
                ' not TD01.
                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.Data_Acquisto=Testate_FA.Data_Reg, " _
                        & "wTmp_Esporta_Fatture.Num_Doc_FE=Testate_FA.Num_Doc_FE, " _
                        & "wTmp_Esporta_Fatture.Data_Doc_FE=Testate_FA.Data_Doc_FE, " _
                        & "wTmp_Esporta_Fatture.Codice_CUP_FE=Testate_FA.Codice_CUP_FE, " _
                        & "wTmp_Esporta_Fatture.Codice_CIG_FE=Testate_FA.Codice_CIG_FE " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Testate_FA " _
                        & "ON wTmp_Esporta_Fatture.Codice_Prov=Testate_FA.Codice AND " _
                        & "wTmp_Esporta_Fatture.CodiceContatore_Prov=Testate_FA.CodiceContatore " _
                        & " WHERE Not wTmp_Esporta_Fatture.Codice_Prov Is Null "
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' Description cascade: every update from here on fills DesProdotto only while it
                ' is still Null or empty, so the first statement that matches wins and the order
                ' of statements sets the priority. For packages, Note_EF replaces Descrizione when
                ' Des_EF is non-zero and Note_EF is not Null. Rows of Tipologia 1 to 3 reach the
                ' package through the Gestione_Aggiunte row whose ID equals CodiceN.
                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=CASE WHEN Anagrafica_Pacchetti.Des_EF<>0 AND Not Anagrafica_Pacchetti.Note_EF Is Null THEN Anagrafica_Pacchetti.Note_EF ELSE Anagrafica_Pacchetti.Descrizione END " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Gestione_Aggiunte ON wTmp_Esporta_Fatture.CodiceN = Gestione_Aggiunte.ID " _
                        & "INNER Join Anagrafica_Pacchetti ON Gestione_Aggiunte.Codice_Pacchetto = Anagrafica_Pacchetti.Codice_Pacchetto " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia IN (1,2,3) AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' Rows with Tipologia 0 and CodiceN 0 have no linked addition, so their
                ' Codice_Prodotto is matched directly against the package code.
                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=CASE WHEN Anagrafica_Pacchetti.Des_EF<>0 AND Not Anagrafica_Pacchetti.Note_EF Is Null THEN Anagrafica_Pacchetti.Note_EF ELSE Anagrafica_Pacchetti.Descrizione END " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Anagrafica_Pacchetti ON wTmp_Esporta_Fatture.Codice_Prodotto = Anagrafica_Pacchetti.Codice_Pacchetto " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=0 AND wTmp_Esporta_Fatture.CodiceN=0 AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.Data_Inizio=Gestione_Aggiunte.Data_Inizio, " _
                        & "wTmp_Esporta_Fatture.Data_Fine=Gestione_Aggiunte.Data_Fine " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Gestione_Aggiunte ON wTmp_Esporta_Fatture.CodiceN = Gestione_Aggiunte.ID  " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia IN (1,2,3)"
                dbCMD.CommandText = strSQL

                ' The same two lookups are repeated for multi-packages through Codice_PacchettoM.
                ' They only affect rows the single-package updates left without a description.
                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=CASE WHEN Anagrafica_Pacchetti_Multipli.Des_EF<>0 AND Not Anagrafica_Pacchetti_Multipli.Note_EF Is Null THEN Anagrafica_Pacchetti_Multipli.Note_EF ELSE Anagrafica_Pacchetti_Multipli.Descrizione END " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Gestione_Aggiunte ON wTmp_Esporta_Fatture.CodiceN = Gestione_Aggiunte.ID " _
                        & "INNER Join Anagrafica_Pacchetti_Multipli ON Gestione_Aggiunte.Codice_PacchettoM = Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia IN (1,2,3) AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=CASE WHEN Anagrafica_Pacchetti_Multipli.Des_EF<>0 AND Not Anagrafica_Pacchetti_Multipli.Note_EF Is Null THEN Anagrafica_Pacchetti_Multipli.Note_EF ELSE Anagrafica_Pacchetti_Multipli.Descrizione END " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Anagrafica_Pacchetti_Multipli ON wTmp_Esporta_Fatture.Codice_Prodotto = Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=0 AND wTmp_Esporta_Fatture.CodiceN=0 AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' Period dates for Tipologia 1 to 3 come from the linked Gestione_Aggiunte row.
                ' Unlike descriptions they overwrite any earlier value, and they become
                ' DataInizioPeriodo and DataFinePeriodo on the XML lines.
                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.Data_Inizio=Gestione_Aggiunte.Data_Inizio, " _
                        & "wTmp_Esporta_Fatture.Data_Fine=Gestione_Aggiunte.Data_Fine" _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Gestione_Aggiunte ON wTmp_Esporta_Fatture.CodiceN = Gestione_Aggiunte.ID " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia IN (1,2,3)"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' Tipologia 1 takes the structure description, first through the linked addition's
                ' Codice_Struttura. It then tries Codice_Prodotto for rows with CodiceN 0 or that
                ' reference another invoice.
                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Strutture.Descrizione " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Gestione_Aggiunte ON wTmp_Esporta_Fatture.CodiceN = Gestione_Aggiunte.ID " _
                        & "INNER Join Anagrafica_Strutture ON Gestione_Aggiunte.Codice_Struttura = Anagrafica_Strutture.Codice_Struttura " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=1 AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Strutture.Descrizione " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Anagrafica_Strutture ON wTmp_Esporta_Fatture.Codice_Prodotto = Anagrafica_Strutture.Codice_Struttura " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=1 AND (wTmp_Esporta_Fatture.CodiceN=0 OR Not Codice_Prov Is Null) AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.Data_Inizio=Gestione_Aggiunte.Data_Inizio, " _
                        & "wTmp_Esporta_Fatture.Data_Fine=Gestione_Aggiunte.Data_Fine " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Gestione_Aggiunte ON wTmp_Esporta_Fatture.CodiceN = Gestione_Aggiunte.ID " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=1"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' Tipologia 2 follows the same two-step lookup against Anagrafica_Corsi, with the
                ' addition's Codice_Struttura holding the course code.
                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Corsi.Descrizione " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Gestione_Aggiunte ON wTmp_Esporta_Fatture.CodiceN = Gestione_Aggiunte.ID " _
                        & "INNER Join Anagrafica_Corsi ON Gestione_Aggiunte.Codice_Struttura  = Anagrafica_Corsi.Codice_Corso " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=2 AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Corsi.Descrizione " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Anagrafica_Corsi ON wTmp_Esporta_Fatture.Codice_Prodotto = Anagrafica_Corsi.Codice_Corso " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=2 AND (wTmp_Esporta_Fatture.CodiceN=0 OR Not Codice_Prov Is Null) AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()


                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.Data_Inizio=Gestione_Aggiunte.Data_Inizio, " _
                        & "wTmp_Esporta_Fatture.Data_Fine=Gestione_Aggiunte.Data_Fine " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Gestione_Aggiunte ON wTmp_Esporta_Fatture.CodiceN = Gestione_Aggiunte.ID " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=2"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' Tipologia 3 repeats the pattern against Anagrafica_Servizi, again first through
                ' the addition and then through Codice_Prodotto.
                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Servizi.Descrizione " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Gestione_Aggiunte ON wTmp_Esporta_Fatture.CodiceN = Gestione_Aggiunte.ID " _
                        & "INNER Join Anagrafica_Servizi ON Gestione_Aggiunte.Codice_Struttura  = Anagrafica_Servizi.Codice_Servizio " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=3 AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Servizi.Descrizione " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Anagrafica_Servizi ON wTmp_Esporta_Fatture.Codice_Prodotto = Anagrafica_Servizi.Codice_Servizio " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=3 AND (wTmp_Esporta_Fatture.CodiceN=0 OR Not Codice_Prov Is Null) AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.Data_Inizio=Gestione_Aggiunte.Data_Inizio, " _
                        & "wTmp_Esporta_Fatture.Data_Fine=Gestione_Aggiunte.Data_Fine " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Gestione_Aggiunte ON wTmp_Esporta_Fatture.CodiceN = Gestione_Aggiunte.ID " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=3 "
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' Tipologia 4 goes through Gestione_Iscrizioni, where CodiceN equals
                ' Cd_Iscrizione, to the subscription, with the same Des_EF and Note_EF choice as
                ' packages. Its period dates come from the enrolment row a few statements below.
                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=CASE WHEN Anagrafica_Abbonamenti.Des_EF<>0 AND Not Anagrafica_Abbonamenti.Note_EF Is Null THEN Anagrafica_Abbonamenti.Note_EF ELSE Anagrafica_Abbonamenti.Descrizione END " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Gestione_Iscrizioni ON wTmp_Esporta_Fatture.CodiceN = Gestione_Iscrizioni.Cd_Iscrizione " _
                        & "INNER JOIN Anagrafica_Abbonamenti ON Gestione_Iscrizioni.Codice_Abbonamento = Anagrafica_Abbonamenti.Codice_Abbonamento " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=4 AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=CASE WHEN Anagrafica_Abbonamenti.Des_EF<>0 AND Not Anagrafica_Abbonamenti.Note_EF Is Null THEN Anagrafica_Abbonamenti.Note_EF ELSE Anagrafica_Abbonamenti.Descrizione END " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Anagrafica_Abbonamenti ON wTmp_Esporta_Fatture.Codice_Prodotto = Anagrafica_Abbonamenti.Codice_Abbonamento " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=4 AND (wTmp_Esporta_Fatture.CodiceN=0 OR Not Codice_Prov Is Null) AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.Data_Inizio=Gestione_Iscrizioni.Data_Inizio, " _
                        & "wTmp_Esporta_Fatture.Data_Fine=Gestione_Iscrizioni.Data_Fine " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Gestione_Iscrizioni ON wTmp_Esporta_Fatture.CodiceN = Gestione_Iscrizioni.Cd_Iscrizione " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=4"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' Tipologia 5 is matched only by Codice_Prodotto against the article code.
                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Articoli.Descrizione " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Anagrafica_Articoli ON wTmp_Esporta_Fatture.Codice_Prodotto = Anagrafica_Articoli.Codice_Articolo " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=5 AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' Tipologia 9 uses the Cd_Centro copied from PN_Movimenti.ID_TipoMC. Rows still
                ' empty afterwards get the fixed text of the next statement.
                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=Tabella_MoneyCard.Descrizi " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Tabella_MoneyCard ON wTmp_Esporta_Fatture.Cd_Centro=Tabella_MoneyCard.ID_TipoMC  " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=9 AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto='RICARICA MONEY CARD' " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=9 AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' Tipologia 10, 11, 12, 21, 22 and 23 with ID_Prov 0 get Msg_Err(1) to Msg_Err(6)
                ' respectively. CChrQ quotes the text so that an apostrophe inside it stays part
                ' of the literal.
                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=" & CChrQ(Msg_Err(1)) _
                        & " FROM wTmp_Esporta_Fatture " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=10 AND ID_Prov=0 AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=" & CChrQ(Msg_Err(2)) _
                        & " FROM wTmp_Esporta_Fatture " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=11 AND ID_Prov=0 AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=" & CChrQ(Msg_Err(3)) _
                        & " FROM wTmp_Esporta_Fatture " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=12 AND ID_Prov=0 AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=" & CChrQ(Msg_Err(4)) _
                        & " FROM wTmp_Esporta_Fatture " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=21 AND ID_Prov=0 AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=" & CChrQ(Msg_Err(5)) _
                        & " FROM wTmp_Esporta_Fatture " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=22 AND ID_Prov=0 AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=" & CChrQ(Msg_Err(6)) _
                        & " FROM wTmp_Esporta_Fatture " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia=23 AND ID_Prov=0 AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' The same types with ID_Prov above 0 take the matching ScadenzeFisse_Dettaglio
                ' text instead; ID_Prov came from PN_Movimenti.ID_Scadenza. Rows with a Null
                ' ID_Prov match neither this statement nor the ones above.
                strSQL = " UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=ScadenzeFisse_Dettaglio.Scadenza " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN ScadenzeFisse_Dettaglio ON wTmp_Esporta_Fatture.ID_Prov=ScadenzeFisse_Dettaglio.ID_Scadenza " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia IN (10,11,12,21,22,23) AND wTmp_Esporta_Fatture.ID_Prov>0 AND (DesProdotto Is Null OR DesProdotto='')"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()


                ' For these types the period comes from the customer's Data_Rinnovo and
                ' Data_Scadenza, with CodiceN used as an AnagraficaC_Clienti.ID.
                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.Data_Inizio=AnagraficaC_Clienti.Data_Rinnovo, " _
                        & "wTmp_Esporta_Fatture.Data_Fine=AnagraficaC_Clienti.Data_Scadenza " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN AnagraficaC_Clienti ON wTmp_Esporta_Fatture.CodiceN = AnagraficaC_Clienti.ID " _
                        & " WHERE wTmp_Esporta_Fatture.Tipologia IN (10,11,12,21,22,23) "
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' Last fallback for any row still without a description: the movement-type name
                ' for its Tipologia. Because this is an inner join, a Tipologia with no entry
                ' there leaves DesProdotto Null or empty.
                strSQL = "UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.DesProdotto=wCab_TipiMovimenti.Descrizione " _
                        & " FROM wTmp_Esporta_Fatture INNER JOIN wCab_TipiMovimenti ON wTmp_Esporta_Fatture.Tipologia=wCab_TipiMovimenti.Codice_Tipo " _
                        & " WHERE wTmp_Esporta_Fatture.DesProdotto Is Null OR wTmp_Esporta_Fatture.DesProdotto=''"
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' Codice_Contabile gets the Natura_FE of the row's IVA code. It is read back as
                ' Natura for zero-rate lines and summaries, where an empty value falls back to N1.
                strSQL = " UPDATE wTmp_Esporta_Fatture " _
                        & " SET wTmp_Esporta_Fatture.Codice_Contabile=Tabella_IVA.Natura_FE " _
                        & " FROM wTmp_Esporta_Fatture " _
                        & "INNER JOIN Tabella_IVA ON wTmp_Esporta_Fatture.Cd_IVA=Tabella_IVA.Cd_IVA "
                dbCMD.CommandText = strSQL
                StRec = dbCMD.ExecuteNonQuery()

                ' TotFatture only sizes the progress bar and the empty check. The header query
                ' below also needs a matching Anagrafica_Intestazioni_FA row, so it can return
                ' fewer rows than this count.
                strSQL = "SELECT Count(*) " _
                        & " FROM wTmp_MovimentiPN " _
                        & " WHERE wTmp_MovimentiPN.Selezionato<>0"

                dbCMD.CommandText = strSQL
                dt.SelectCommand = dbCMD

                dbRead = dt.SelectCommand.ExecuteReader()
                While dbRead.Read()
                    TotFatture = dbRead(0)
                End While
                dbRead.Close()
                dbRead = Nothing

                ' With nothing selected, the method leaves the Try with its result still 0, which
                ' Form1_Load reports as completed. WT.Error is appended to the message as it
                ' stands.
                If TotFatture = 0 Then 'nessuna fattura da elaborare
                    strSQL = "Nessuna fattura da elaborare " & WT.Error

                    WriteToFile(Now.ToString() & " - " & strSQL & ControlChars.NewLine, LogFile)

                    Exit Try
                End If

                ' In the loop, Value is set to the 1-based row counter i, so the bar reaches
                ' Maximum on the last counted invoice.
                ProgressBar1.Maximum = TotFatture
                ProgressBar1.Minimum = 0
                ProgressBar1.Value = 0
                LblMessaggi.Text = ""

                i = 1

                ' Header data come from wTmp_MovimentiPN columns renamed to what the loop reads:
                ' DareAvere is the subtype, Automatico the customer or entity switch, Fatturato
                ' the stamp amount, DesVendita the stored file name and Cd_Iva_S the payment
                ' terms. Importo_Fattura adds four absolute amounts, so Importo -100,
                ' Importo_Provv 0, Fatturato 2 and ImportoProvv_Sconto 0 give 102. Only the
                ' Anagrafica_Intestazioni_FA Nome keeps that name; the wTmp_MovimentiPN one is
                ' read as Bollo_Des.
                strSQL = "SELECT Codice_Cliente, Codice_Struttura AS CodiceContatore, Cd_Transazione AS Numero, Codice, " _
                        & "Data_Mov AS Data_Reg, DareAvere AS Sottotipo_FA, Automatico AS EnteFatt, Causale AS Note_Fattura, " _
                        & "ABS(Importo)+ABS(Importo_Provv)+ABS(Fatturato)+ABS(ImportoProvv_Sconto) AS Importo_Fattura, " _
                        & "Fatturato AS Bollo_Importo, wTmp_MovimentiPN.Nome AS Bollo_Des, Anagrafica_Intestazioni_FA.Cd_Intestazione, Anagrafica_Intestazioni_FA.Nome, Anagrafica_Intestazioni_FA.Indirizzo, Anagrafica_Intestazioni_FA.CAP, " _
                        & "Anagrafica_Intestazioni_FA.Comune, Anagrafica_Intestazioni_FA.Provincia, Anagrafica_Intestazioni_FA.Partita_IVA, " _
                        & "Anagrafica_Intestazioni_FA.Codice_Fisc, Anagrafica_Intestazioni_FA.Regime_Fiscale, " _
                        & "DesVendita AS Nome_File_FE, Data_Pagamento AS Data_Agg_FE, Codice_Abbonamento AS Num_Doc_FE, " _
                        & "Ora_Mov AS Data_Doc_FE, Codice_Consulente AS Codice_CUP_FE, Codice_Operatore AS Codice_CIG_FE, " _
                        & "Cd_Iva_S AS Cond_Pag_FE, Anagrafica_Intestazioni_FA.IBAN " _
                        & " FROM wTmp_MovimentiPN " _
                        & "INNER JOIN Anagrafica_Intestazioni_FA ON wTmp_MovimentiPN.Cd_Intestazione = Anagrafica_Intestazioni_FA.Cd_Intestazione " _
                        & " WHERE wTmp_MovimentiPN.Selezionato<>0"

                dbCMD.CommandText = strSQL
                dt.SelectCommand = dbCMD

                dbRead = dt.SelectCommand.ExecuteReader()

                While dbRead.Read()
                    ' The progress bar and label are updated per row, and DoEvents keeps the
                    ' window responsive because this loop runs on the UI thread inside Form1_Load.
                    ProgressBar1.Value = i
                    ProgressBar1.Refresh()
                    LblMessaggi.Text = "Elaborate fatture: " & CStr(i) & " di " & CStr(TotFatture)
                    Application.DoEvents()

                    ' Each column goes through Nullo_Vuoto, which counts DBNull and blank text as
                    ' missing. The variables ending in _Int hold the seller data from
                    ' Anagrafica_Intestazioni_FA.
                    If Not Nullo_Vuoto(dbRead("Codice_Cliente")) Then
                        CodiceCliente = dbRead("Codice_Cliente")
                    End If
                    If Not Nullo_Vuoto(dbRead("Codice")) Then
                        Codice = dbRead("Codice")
                    End If
                    If Not Nullo_Vuoto(dbRead("Numero")) Then
                        NumeroFatt = dbRead("Numero")
                    End If
                    If Not Nullo_Vuoto(dbRead("CodiceContatore")) Then
                        CodiceContatore = dbRead("CodiceContatore")
                    End If
                    If Not Nullo_Vuoto(dbRead("Data_Reg")) Then
                        DataFatt = dbRead("Data_Reg")
                    End If
                    If Not Nullo_Vuoto(dbRead("EnteFatt")) Then
                        EnteFatt = dbRead("EnteFatt")
                    End If
                    ' A missing total becomes 0, and a zero total later omits
                    ' ImportoTotaleDocumento. A missing stamp amount also becomes 0, which means
                    ' no stamp line, and a default stamp of 2 when Bollo_Des is set.
                    If Not Nullo_Vuoto(dbRead("Importo_Fattura")) Then
                        ImportoTotFattura = dbRead("Importo_Fattura")
                    Else
                        ImportoTotFattura = 0
                    End If
                    If Not Nullo_Vuoto(dbRead("Bollo_Importo")) Then
                        Bollo_Importo = dbRead("Bollo_Importo")
                    Else
                        Bollo_Importo = 0
                    End If
                    If Not Nullo_Vuoto(dbRead("Bollo_Des")) Then
                        Bollo_Des = dbRead("Bollo_Des")
                    Else
                        Bollo_Des = ""
                    End If
                    If Not Nullo_Vuoto(dbRead("Nome")) Then
                        Rag_Soc_Int = dbRead("Nome")
                    Else
                        Rag_Soc_Int = ""
                    End If
                    If Not Nullo_Vuoto(dbRead("Indirizzo")) Then
                        Indirizzo_Int = dbRead("Indirizzo")
                    Else
                        Indirizzo_Int = ""
                    End If
                    If Not Nullo_Vuoto(dbRead("Comune")) Then
                        Comune_Int = dbRead("Comune")
                    Else
                        Comune_Int = ""
                    End If
                    If Not Nullo_Vuoto(dbRead("CAP")) Then
                        CAP_Int = dbRead("CAP")
                    Else
                        CAP_Int = ""
                    End If
                    If Not Nullo_Vuoto(dbRead("Provincia")) Then
                        Provincia_Int = dbRead("Provincia")
                    Else
                        Provincia_Int = ""
                    End If
                    If Not Nullo_Vuoto(dbRead("Partita_IVA")) Then
                        PartitaIVA_Int = dbRead("Partita_IVA")
                    Else
                        PartitaIVA_Int = ""
                    End If
                    If Not Nullo_Vuoto(dbRead("Codice_Fisc")) Then
                        CodiceFisc_Int = dbRead("Codice_Fisc")
                    Else
                        CodiceFisc_Int = ""
                    End If
                    If Not Nullo_Vuoto(dbRead("Regime_Fiscale")) Then
                        Rif_Fiscale = dbRead("Regime_Fiscale")
                    End If
                    If Not Nullo_Vuoto(dbRead("Sottotipo_FA")) Then
                        WC_TipoDoc = dbRead("Sottotipo_FA")
                    Else
                        WC_TipoDoc = ""
                    End If
                    If Not Nullo_Vuoto(dbRead("Note_Fattura")) Then
                        Note_Fattura = dbRead("Note_Fattura")
                    Else
                        Note_Fattura = ""
                    End If
                    If Not Nullo_Vuoto(dbRead("Nome_File_FE")) Then
                        NomeFE = dbRead("Nome_File_FE")
                    Else
                        NomeFE = ""
                    End If
                    ' The stored Data_Agg_FE is kept in Data_Miss and is only used to decide the
                    ' progressive digit of the file name.
                    If Not Nullo_Vuoto(dbRead("Data_Agg_FE")) Then
                        Data_Miss = dbRead("Data_Agg_FE")
                    Else
                        Data_Miss = Nothing
                    End If
                    If Not Nullo_Vuoto(dbRead("Num_Doc_FE")) Then
                        Num_Doc_FE = dbRead("Num_Doc_FE")
                    Else
                        Num_Doc_FE = ""
                    End If
                    If Not Nullo_Vuoto(dbRead("Data_Doc_FE")) Then
                        Data_Doc_FE = dbRead("Data_Doc_FE")
                    Else
                        Data_Doc_FE = Nothing
                    End If
                    If Not Nullo_Vuoto(dbRead("Codice_CUP_FE")) Then
                        Codice_CUP_FE = dbRead("Codice_CUP_FE")
                    Else
                        Codice_CUP_FE = ""
                    End If
                    If Not Nullo_Vuoto(dbRead("Codice_CIG_FE")) Then
                        Codice_CIG_FE = dbRead("Codice_CIG_FE")
                    Else
                        Codice_CIG_FE = ""
                    End If
                    If Not Nullo_Vuoto(dbRead("Cond_Pag_FE")) Then
                        CondPag = dbRead("Cond_Pag_FE")
                    Else
                        CondPag = ""
                    End If
                    If Not Nullo_Vuoto(dbRead("IBAN")) Then
                        IBAN = dbRead("IBAN")
                    Else
                        IBAN = ""
                    End If

                    ' EnteFatt 0 reads Anagrafica_Clienti by Codice_Cliente, and the buyer is
                    ' named by Cognome and Nome. Any other value reads Anagrafica_Enti_Fattura,
                    ' using the same code as Codice_Ente, and takes the company name. Both
                    ' branches fill the same address, tax-code, nationality, PEC and
                    ' recipient-code variables used for the buyer section of the XML.
                    If EnteFatt = 0 Then 'fattura a cliente
                        strSQL = "SELECT Cognome, Nome, Indirizzo, Anagrafica_Clienti.Cap, Anagrafica_Clienti.Provincia, Anagrafica_Citta.Descrizione AS Citta, " _
                                & "Codice_Fisc, Partita_IVA, Tabella_Nazionalita.Codice AS Nazionalita, EMailPEC_FE, Codice_Destinatario_FE " _
                                & " FROM Anagrafica_Clienti " _
                                & "LEFT JOIN Anagrafica_Citta ON Anagrafica_Clienti.Codice_Citta = Anagrafica_Citta.Codice_Citta " _
                                & "LEFT JOIN Tabella_Nazionalita ON Anagrafica_Clienti.Nazionalita = Tabella_Nazionalita.Nazionalita " _
                                & " WHERE Codice_Cliente=" & CChrQ(CodiceCliente)

                        dbCMD1.CommandText = strSQL
                        dt.SelectCommand = dbCMD1

                        dbRead1 = dt.SelectCommand.ExecuteReader()

                        While dbRead1.Read()
                            If Not Nullo_Vuoto(dbRead1("Cognome")) Then
                                Cognome = dbRead1("Cognome")
                            Else
                                Cognome = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("Nome")) Then
                                Nome = dbRead1("Nome")
                            Else
                                Nome = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("Indirizzo")) Then
                                Indirizzo = dbRead1("Indirizzo")
                            Else
                                Indirizzo = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("CAP")) Then
                                CAP = dbRead1("CAP")
                            Else
                                CAP = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("Provincia")) Then
                                Provincia = dbRead1("Provincia")
                            Else
                                Provincia = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("Citta")) Then
                                Comune = dbRead1("Citta")
                            Else
                                Comune = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("Codice_Fisc")) Then
                                CodiceFisc = dbRead1("Codice_Fisc")
                            Else
                                CodiceFisc = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("Partita_IVA")) Then
                                PartitaIVA = dbRead1("Partita_IVA")
                            Else
                                PartitaIVA = ""
                            End If
                            ' Nationality is Tabella_Nazionalita.Codice. When it is empty, both
                            ' the buyer's IdPaese and the buyer's Nazione default to IT.
                            If Not Nullo_Vuoto(dbRead1("Nazionalita")) Then
                                CodNaz = dbRead1("Nazionalita")
                            Else
                                CodNaz = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("EMailPEC_FE")) Then
                                PECDest = dbRead1("EMailPEC_FE")
                            Else
                                PECDest = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("Codice_Destinatario_FE")) Then
                                CodDest = dbRead1("Codice_Destinatario_FE")
                            Else
                                CodDest = ""
                            End If
                        End While
                        dbRead1.Close()
                        dbRead1 = Nothing

                    Else 'fattura a ente
                        strSQL = "SELECT Rag_Soc, Indirizzo, Anagrafica_Enti_Fattura.Cap, Anagrafica_Enti_Fattura.Provincia, Anagrafica_Citta.Descrizione AS Citta, " _
                                & "Codice_Fisc, Partita_IVA, Tipo_Ente, EMailPEC_FE, Codice_Destinatario_FE, Tabella_Nazionalita.Codice AS Nazionalita " _
                                & " FROM Anagrafica_Enti_Fattura " _
                                & "LEFT JOIN Anagrafica_Citta ON Anagrafica_Enti_Fattura.Codice_Citta = Anagrafica_Citta.Codice_Citta " _
                                & "LEFT JOIN Tabella_Nazionalita ON Anagrafica_Enti_Fattura.Nazionalita = Tabella_Nazionalita.Nazionalita " _
                                & " WHERE Codice_Ente=" & CChrQ(CodiceCliente)

                        dbCMD1.CommandText = strSQL
                        dt.SelectCommand = dbCMD1

                        dbRead1 = dt.SelectCommand.ExecuteReader()

                        While dbRead1.Read()
                            If Not Nullo_Vuoto(dbRead1("Rag_Soc")) Then
                                Rag_Soc_Dest = dbRead1("Rag_Soc")
                            Else
                                Rag_Soc_Dest = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("Indirizzo")) Then
                                Indirizzo = dbRead1("Indirizzo")
                            Else
                                Indirizzo = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("CAP")) Then
                                CAP = dbRead1("CAP")
                            Else
                                CAP = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("Provincia")) Then
                                Provincia = dbRead1("Provincia")
                            Else
                                Provincia = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("Citta")) Then
                                Comune = dbRead1("Citta")
                            Else
                                Comune = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("Codice_Fisc")) Then
                                CodiceFisc = dbRead1("Codice_Fisc")
                            Else
                                CodiceFisc = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("Partita_IVA")) Then
                                PartitaIVA = dbRead1("Partita_IVA")
                            Else
                                PartitaIVA = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("Tipo_Ente")) Then
                                Cd_Cessionario = dbRead1("Tipo_Ente")
                            Else
                                Cd_Cessionario = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("EMailPEC_FE")) Then
                                PECDest = dbRead1("EMailPEC_FE")
                            Else
                                PECDest = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("Codice_Destinatario_FE")) Then
                                CodDest = dbRead1("Codice_Destinatario_FE")
                            Else
                                CodDest = ""
                            End If
                            If Not Nullo_Vuoto(dbRead1("Nazionalita")) Then
                                CodNaz = dbRead1("Nazionalita")
                            Else
                                CodNaz = ""
                            End If
                        End While
                        dbRead1.Close()
                        dbRead1 = Nothing
                    End If


                    ' Flags, log and queue id are reset for each invoice so that one invoice's
                    ' failure does not mark the next. Data_Agg is reset so that only a send in
                    ' this iteration sets it.
                    WF = True
                    WFC = True
                    WDC = True
                    WSF = True
                    Log = Nothing
                    Data_Agg = Nothing
                    ErrLog = ""
                    ID = 0

                    ' Seller check: tax code, VAT number, address, CAP, comune and tax regime must
                    ' all be present. Each missing group is appended to ErrLog so one log line
                    ' lists them all. The invoice is then skipped by clearing WF, and the loop
                    ' continues with the next header.
                    If Nullo_Vuoto(PartitaIVA_Int) Or Nullo_Vuoto(CodiceFisc_Int) Or Nullo_Vuoto(Indirizzo_Int) Or Nullo_Vuoto(CAP_Int) Or Nullo_Vuoto(Comune_Int) Or Nullo_Vuoto(Rif_Fiscale) Then
                        If Nullo_Vuoto(PartitaIVA_Int) Or Nullo_Vuoto(CodiceFisc_Int) Then
                            ErrLog = ErrLog & " - codice fiscale o partita IVA"
                        End If
                        If Nullo_Vuoto(Indirizzo_Int) Then
                            ErrLog = ErrLog & " - indirizzo"
                        End If
                        If Nullo_Vuoto(Comune_Int) Then
                            ErrLog = ErrLog & " - comune"
                        End If
                        If Nullo_Vuoto(CAP_Int) Then
                            ErrLog = ErrLog & " - CAP"
                        End If
                        If Nullo_Vuoto(Rif_Fiscale) Then
                            ErrLog = ErrLog & " - regime fiscale"
                        End If
                        WriteToFile(Now.ToString() & " - Dati anagrafici della ragione sociale mancanti per la fattura " & CodiceContatore & " " & Codice & " del " & DataFatt & " : " & ErrLog & ControlChars.NewLine, LogFile)
                        WF = False
                    End If

                    ErrLog = ""
                    ' Buyer check: VB's And binds tighter than Or, so this reads as (both tax
                    ' codes empty) or any address part empty, and one of CodiceFisc and PartitaIVA
                    ' is enough. The inner message test uses Or, so with CodiceFisc set and both
                    ' PartitaIVA and CAP empty, the log lists the tax-code part as well as CAP.
                    If Nullo_Vuoto(CodiceFisc) And Nullo_Vuoto(PartitaIVA) Or Nullo_Vuoto(Indirizzo) Or Nullo_Vuoto(CAP) Or Nullo_Vuoto(Comune) Or Nullo_Vuoto(Provincia) Then
                        If Nullo_Vuoto(PartitaIVA) Or Nullo_Vuoto(CodiceFisc) Then
                            ErrLog = ErrLog & " - codice fiscale o partita IVA"
                        End If
                        If Nullo_Vuoto(Indirizzo) Then
                            ErrLog = ErrLog & " - indirizzo"
                        End If
                        If Nullo_Vuoto(CAP) Then
                            ErrLog = ErrLog & " - CAP"
                        End If
                        If Nullo_Vuoto(Comune) Then
                            ErrLog = ErrLog & " - comune"
                        End If
                        If Nullo_Vuoto(Provincia) Then
                            ErrLog = ErrLog & " - provincia"
                        End If
                        WriteToFile(Now.ToString() & " - Dati anagrafici dell'utente mancanti per la fattura " & CodiceContatore & " " & Codice & " del " & DataFatt & " : " & ErrLog & ControlChars.NewLine, LogFile)
                        WF = False
                    End If

                    'controllo validità provincia
                    If Not Nullo_Vuoto(Provincia) Then
                        ' A province longer than two characters, such as a spelled-out name, also
                        ' skips the invoice.
                        If Len(Provincia) > 2 Then
                            WriteToFile(Now.ToString() & " - Provincia dell'utente non valida per la fattura " & CodiceContatore & " " & Codice & " del " & DataFatt & ControlChars.NewLine, LogFile)
                            WF = False
                        End If
                    End If

                    If WF Then 'elaborazione fatture

                        ' DLookupQ returns Nothing when the counter is missing or the lookup
                        ' fails. Assigning Nothing to an Integer gives 0, so the file name then
                        ' carries 00 in that position.
                        Dim IDContatore As Integer = DLookupQ("ID", "Contatori_Fatture_Testate", "CodiceContatore=" & CChrQ(CodiceContatore))
                        Dim NumIns As Integer

                        ' NomeFE holds the file name stored by an earlier run. The progressive
                        ' digit follows "IT" and CodiceFisc_Int. The digit is raised only
                        ' when Data_Agg_FE is also set, and only a successful send in operation 2
                        ' writes that date. So rebuilding an unsent invoice reuses digit 0 and
                        ' overwrites the same file, while rebuilding a sent one produces a new
                        ' name.
                        If Not Nullo_Vuoto(NomeFE) And Not Nullo_Vuoto(Data_Miss) Then
                            NumIns = Mid(NomeFE, Len("IT" & CodiceFisc_Int) + 1, 1)
                            NumIns = NumIns + 1
                        Else
                            NumIns = 0
                        End If

                        ' Name layout: IT, seller tax code, NumIns, two-digit year of DataFatt,
                        ' counter id, underscore, invoice number, .xml. RiempiTronca with s
                        ' left-pads with zeros and keeps the rightmost digits when the value is
                        ' too long. IDContatore 3 gives 03 and 123 gives 23, while NumeroFatt 42
                        ' gives 00042.
                        NomeFE = "IT" & CodiceFisc_Int & NumIns & Format(DataFatt, "yy") & RiempiTronca(CStr(IDContatore), 2, "0", "s") & "_" & RiempiTronca(CStr(NumeroFatt), 5, "0", "s") & ".xml"

                        Dim Fattura As New FatturaElettronica_v1_2.FatturaElettronicaType
                        Dim FatturaHeader As New FatturaElettronica_v1_2.FatturaElettronicaHeaderType
                        Dim Trasmissione As New FatturaElettronica_v1_2.DatiTrasmissioneType()
                        Dim CodFiscTrasTmp As New FatturaElettronica_v1_2.IdFiscaleType()
                        Dim Tmp As FatturaElettronica_v1_2.AnagraficaType

                        ' The transmitter is identified by IT plus the seller's tax code. The
                        ' seller's VAT number is used in the seller section instead.
                        CodFiscTrasTmp.IdPaese = "IT"
                        CodFiscTrasTmp.IdCodice = CodiceFisc_Int

                        Trasmissione.IdTrasmittente = CodFiscTrasTmp
                        ' Takes the first 10 characters of the counter code followed by the
                        ' invoice code without underscores. CodiceContatore A1 with Codice X_0015
                        ' gives A1X0015.
                        Trasmissione.ProgressivoInvio = Strings.Left(CodiceContatore & Replace(Codice, "_", ""), 10)

                        ' Without a recipient code, the fixed seven-zero value is written. The PEC
                        ' address is added only when one is stored.
                        If Not Nullo_Vuoto(CodDest) Then
                            Trasmissione.CodiceDestinatario = CodDest
                        Else
                            Trasmissione.CodiceDestinatario = "0000000"
                        End If

                        If Not Nullo_Vuoto(PECDest) Then
                            Trasmissione.PECDestinatario = PECDest
                        End If

                        ' An empty contact block is attached as it is.
                        Dim Contatto As New FatturaElettronica_v1_2.ContattiTrasmittenteType
                        Trasmissione.ContattiTrasmittente = Contatto
                        FatturaHeader.DatiTrasmissione = Trasmissione

                        Dim CedenPrest As New FatturaElettronica_v1_2.CedentePrestatoreType()
                        Dim DatiAnag As New FatturaElettronica_v1_2.DatiAnagraficiCedenteType()
                        Dim CodFiscTmp As New FatturaElettronica_v1_2.IdFiscaleType()
                        Dim AnagFiscTmp As New FatturaElettronica_v1_2.AnagraficaType()
                        Dim SedeTmp As New FatturaElettronica_v1_2.IndirizzoType()

                        ' The seller's VAT id always uses country IT with the issuer's
                        ' Partita_IVA, and the seller address always has Nazione IT.
                        CodFiscTmp.IdPaese = "IT"
                        CodFiscTmp.IdCodice = PartitaIVA_Int

                        DatiAnag.IdFiscaleIVA = CodFiscTmp

                        AnagFiscTmp.Denominazione = Rag_Soc_Int

                        DatiAnag.Anagrafica = AnagFiscTmp

                        DatiAnag.RegimeFiscale = Rif_Fiscale

                        SedeTmp.Indirizzo = Indirizzo_Int
                        SedeTmp.CAP = CAP_Int
                        SedeTmp.Comune = Comune_Int
                        SedeTmp.Nazione = "IT"

                        CedenPrest.DatiAnagrafici = DatiAnag
                        CedenPrest.Sede = SedeTmp

                        FatturaHeader.CedentePrestatore = CedenPrest

                        Dim CEssCom As New FatturaElettronica_v1_2.CessionarioCommittenteType()
                        Dim DatiAnagCC As New FatturaElettronica_v1_2.DatiAnagraficiCessionarioType()
                        Dim AnagFiscCC As New FatturaElettronica_v1_2.AnagraficaType()
                        Dim SedeCC As New FatturaElettronica_v1_2.IndirizzoType()

                        ' With a buyer VAT number, IdFiscaleIVA is filled with the nationality
                        ' code, or IT when empty, and the tax code is added when present. Without
                        ' one, only CodiceFiscale is set. The buyer check above guarantees it is
                        ' non-empty, because that check passes only when at least one of the two
                        ' is filled.
                        If Not Nullo_Vuoto(PartitaIVA) Then
                            Dim CodFiscTmp1 As New FatturaElettronica_v1_2.IdFiscaleType()
                            If Nullo_Vuoto(CodNaz) Then
                                CodFiscTmp1.IdPaese = "IT"
                            Else
                                CodFiscTmp1.IdPaese = CodNaz
                            End If
                            CodFiscTmp1.IdCodice = PartitaIVA

                            DatiAnagCC.IdFiscaleIVA = CodFiscTmp1

                            If Not Nullo_Vuoto(CodiceFisc) Then
                                DatiAnagCC.CodiceFiscale = CodiceFisc
                            End If
                        Else
                            DatiAnagCC.CodiceFiscale = CodiceFisc
                        End If

                        ' Buyers from Anagrafica_Clienti are named by Cognome and Nome, and entity
                        ' buyers by Denominazione.
                        If EnteFatt = 0 Then
                            AnagFiscCC.Cognome = Cognome
                            AnagFiscCC.Nome = Nome
                        Else
                            AnagFiscCC.Denominazione = Rag_Soc_Dest
                        End If
                        DatiAnagCC.Anagrafica = AnagFiscCC

                        SedeCC.Indirizzo = Indirizzo
                        SedeCC.CAP = CAP
                        SedeCC.Comune = Comune
                        SedeCC.Provincia = Provincia
                        If Nullo_Vuoto(CodNaz) Then
                            SedeCC.Nazione = "IT"
                        Else
                            SedeCC.Nazione = CodNaz
                        End If
                        CEssCom.Sede = SedeCC
                        CEssCom.DatiAnagrafici = DatiAnagCC
                        FatturaHeader.CessionarioCommittente = CEssCom

                        Fattura.FatturaElettronicaHeader = FatturaHeader

                        Dim FatturaBody As New FatturaElettronica_v1_2.FatturaElettronicaBodyType()
                        Dim Generali As New FatturaElettronica_v1_2.DatiGeneraliType()
                        Dim tmpGenDoc As New FatturaElettronica_v1_2.DatiGeneraliDocumentoType()

                        ' Sottotipo 1 produces TD01. Any other value produces TD04 and collects
                        ' the invoices it refers to from the work table. IdDocumento is built as
                        ' CodiceContatore_Codice, the same pattern this method uses for Numero, so
                        ' it matches the number written for the referenced invoice.
                        If WC_TipoDoc = 1 Then
                            tmpGenDoc.TipoDocumento = "TD01"
                        Else
                            tmpGenDoc.TipoDocumento = "TD04"

                            strSQL = "SELECT Codice_Prov, CodiceContatore_Prov, Data_Acquisto AS Data_Reg_Prov " _
                                    & " FROM wTmp_Esporta_Fatture " _
                                    & " WHERE Codice=" & CChrQ(Codice) _
                                    & " AND CodiceContatore=" & CChrQ(CodiceContatore) _
                                    & " AND Not Codice_Prov Is Null " _
                                    & " GROUP BY Codice_Prov, CodiceContatore_Prov, Data_Acquisto"
                            dbCMD1.CommandText = strSQL
                            dt.SelectCommand = dbCMD1

                            dbRead1 = dt.SelectCommand.ExecuteReader()

                            While dbRead1.Read()
                                ' A referenced invoice is listed only when code, counter and
                                ' registration date are all present. The GROUP BY gives one entry
                                ' per referenced invoice even when several lines point at it.
                                If Not Nullo_Vuoto(dbRead1("Codice_Prov")) And Not Nullo_Vuoto(dbRead1("CodiceContatore_Prov")) _
                                    And Not Nullo_Vuoto(dbRead1("Data_Reg_Prov")) Then
                                    Cd_Prov = dbRead1("Codice_Prov")
                                    CodiceContatoreProv = dbRead1("CodiceContatore_Prov")
                                    DataFattProv = dbRead1("Data_Reg_Prov")
                                    Dim Rif As New FatturaElettronica_v1_2.DatiDocumentiCorrelatiType()
                                    Rif.IdDocumento = CodiceContatoreProv & "_" & Cd_Prov
                                    Rif.Data = Format(DataFattProv, "yyyy-MM-dd")
                                    Generali.AddDatoFattureCollegate(Rif)
                                End If
                            End While
                            dbRead1.Close()
                            dbRead1 = Nothing
                        End If

                        tmpGenDoc.Divisa = "EUR"
                        tmpGenDoc.Data = Format(DataFatt, "yyyy-MM-dd")
                        ' Document number is the counter code, an underscore and the invoice code,
                        ' so A1 with X_0015 gives A1_X_0015.
                        tmpGenDoc.Numero = CodiceContatore & "_" & Codice

                        ' The causale is cut to its first 200 characters before it is added.
                        If Not Nullo_Vuoto(Note_Fattura) Then
                            Note_Fattura = Strings.Left(Note_Fattura, 200)
                            tmpGenDoc.AddCausale(Note_Fattura)
                        End If

                        ' The total is written only when non-zero and as an absolute value, so
                        ' FormattaNumero, which turns anything not above zero into 0.00, receives
                        ' a positive amount.
                        If ImportoTotFattura <> 0 Then
                            ImportoTotFattura = Math.Abs(ImportoTotFattura)
                            tmpGenDoc.ImportoTotaleDocumento = FormattaNumero(ImportoTotFattura, 1)
                        End If


                        ' For TD01, the contract block comes from the header's order data and is
                        ' added only when a CIG exists; a missing order number is written as 0.
                        ' After either branch, Codice_CIG_FE holds the last value seen, and that
                        ' value chooses the transmission format below.
                        If WC_TipoDoc = 1 Then
                            If Not Nullo_Vuoto(Codice_CIG_FE) Then
                                Dim Ordine_Acq As New FatturaElettronica_v1_2.DatiDocumentiCorrelatiType()
                                If Nullo_Vuoto(Num_Doc_FE) Then
                                    Num_Doc_FE = "0"
                                End If
                                Ordine_Acq.IdDocumento = Num_Doc_FE
                                If Not Nullo_Vuoto(Data_Doc_FE) Then
                                    Ordine_Acq.Data = Format(Data_Doc_FE, "yyyy-MM-dd")
                                End If
                                If Not Nullo_Vuoto(Codice_CUP_FE) Then
                                    Ordine_Acq.CodiceCUP = Codice_CUP_FE
                                End If
                                Ordine_Acq.CodiceCIG = Codice_CIG_FE
                                Generali.AddDatoContratto(Ordine_Acq)
                            End If
                        Else
                            ' DISTINCT over the invoice's work-table rows yields one combination
                            ' per referenced order, and each combination with a CIG adds one
                            ' contract block. Rows that do not reference another invoice have
                            ' these columns Null, so their combination adds nothing.
                            strSQL = "SELECT DISTINCT Num_Doc_FE, Data_Doc_FE, Codice_CUP_FE, Codice_CIG_FE " _
                                    & " FROM wTmp_Esporta_Fatture " _
                                    & " WHERE Codice=" & CChrQ(Codice) _
                                    & " AND CodiceContatore=" & CChrQ(CodiceContatore)
                            dbCMD1.CommandText = strSQL
                            dt.SelectCommand = dbCMD1

                            dbRead1 = dt.SelectCommand.ExecuteReader()

                            While dbRead1.Read()
                                If Not Nullo_Vuoto(dbRead1("Num_Doc_FE")) Then
                                    Num_Doc_FE = dbRead1("Num_Doc_FE")
                                Else
                                    Num_Doc_FE = ""
                                End If
                                If Not Nullo_Vuoto(dbRead1("Data_Doc_FE")) Then
                                    Data_Doc_FE = dbRead1("Data_Doc_FE")
                                Else
                                    Data_Doc_FE = Nothing
                                End If
                                If Not Nullo_Vuoto(dbRead1("Codice_CUP_FE")) Then
                                    Codice_CUP_FE = dbRead1("Codice_CUP_FE")
                                Else
                                    Codice_CUP_FE = ""
                                End If
                                If Not Nullo_Vuoto(dbRead1("Codice_CIG_FE")) Then
                                    Codice_CIG_FE = dbRead1("Codice_CIG_FE")
                                Else
                                    Codice_CIG_FE = ""
                                End If
                                If Not Nullo_Vuoto(Codice_CIG_FE) Then
                                    Dim Ordine_Acq As New FatturaElettronica_v1_2.DatiDocumentiCorrelatiType()
                                    If Nullo_Vuoto(Num_Doc_FE) Then
                                        Num_Doc_FE = "0"
                                    End If
                                    Ordine_Acq.IdDocumento = Num_Doc_FE
                                    If Not Nullo_Vuoto(Data_Doc_FE) Then
                                        Ordine_Acq.Data = Format(Data_Doc_FE, "yyyy-MM-dd")
                                    End If
                                    If Not Nullo_Vuoto(Codice_CUP_FE) Then
                                        Ordine_Acq.CodiceCUP = Codice_CUP_FE
                                    End If
                                    Ordine_Acq.CodiceCIG = Codice_CIG_FE
                                    Generali.AddDatoContratto(Ordine_Acq)
                                End If
                            End While
                            dbRead1.Close()
                            dbRead1 = Nothing
                        End If

                        ' A CIG on the invoice selects FPA12, otherwise FPR12. The same test later
                        ' sets Fattura.versione, so the two values always agree.
                        If Not Nullo_Vuoto(Codice_CIG_FE) Then
                            Trasmissione.FormatoTrasmissione = "FPA12"
                        Else
                            Trasmissione.FormatoTrasmissione = "FPR12"
                        End If

                        Generali.DatiGeneraliDocumento = tmpGenDoc
                        FatturaBody.DatiGenerali = Generali

                        ' The virtual stamp is declared whenever Bollo_Des is set, and an amount
                        ' of 0 falls back to 2. A stamp line in the body is added only for a
                        ' positive amount, in the next step.
                        If Not Nullo_Vuoto(Bollo_Des) Then
                            Dim Bollo As New FatturaElettronica_v1_2.DatiBolloType
                            Bollo.BolloVirtuale = "SI"

                            If Bollo_Importo = 0 Then
                                ImportoBollo = 2
                            Else
                                ImportoBollo = Bollo_Importo
                            End If

                            Bollo.ImportoBollo = FormattaNumero(ImportoBollo, 1)

                            tmpGenDoc.DatiBollo = Bollo
                        End If

                        Dim DatiBeniServizi As New FatturaElettronica_v1_2.DatiBeniServiziType()

                        ' The stamp becomes a work-table row for this invoice with quantity 1,
                        ' price and taxable equal to the stamp amount, and Codice_Contabile N1, so
                        ' the VAT summary below includes it. Num_SqlQ writes the amount with a
                        ' period as separator whatever the culture.
                        If Bollo_Importo > 0 Then
                            strSQL = "INSERT INTO wTmp_Esporta_Fatture " _
                                   & "(Codice, CodiceContatore, DesProdotto, Qta, Prezzo_Unitario, Imponibile, Codice_Contabile) " _
                                   & " VALUES " _
                                   & "(" & CChrQ(Codice) & ", " & CChrQ(CodiceContatore) & ", 'Bollo in fattura', 1, " _
                                   & Num_SqlQ(Bollo_Importo) & ", " & Num_SqlQ(Bollo_Importo) & ", 'N1')"
                            dbCMD1.CommandText = strSQL
                            StRec = dbCMD1.ExecuteNonQuery()
                        End If
                        ' Progres numbers lines from 1 across both detail queries, so lines
                        ' outside packages come first and package lines continue the sequence.
                        Dim Progres As Integer = 1

                        ' Rows with IDPag 0, which are not part of a package, become one XML line
                        ' each.
                        strSQL = "SELECT DesProdotto, Qta, Prezzo_Unitario, Imponibile, Imponibile+IVA AS Totale, Aliquota_IVA, Codice_Contabile AS Natura, Data_Inizio, Data_Fine " _
                                & " FROM wTmp_Esporta_Fatture " _
                                & " WHERE Codice=" & CChrQ(Codice) _
                                & " AND CodiceContatore=" & CChrQ(CodiceContatore) _
                                & " AND IDPag=0"
                        dbCMD1.CommandText = strSQL
                        dt.SelectCommand = dbCMD1

                        dbRead1 = dt.SelectCommand.ExecuteReader()

                        While dbRead1.Read()
                            Dim Linea As New FatturaElettronica_v1_2.DettaglioLineeType()
                            Linea.NumeroLinea = Progres
                            Linea.Descrizione = dbRead1("DesProdotto")
                            Linea.Quantita = FormattaNumero(dbRead1("Qta"), 1)
                            ' The unit price is recomputed as taxable divided by quantity, rounded
                            ' to 8 places, then formatted to two decimals by FormattaNumero.
                            ' Imponibile 10 with Qta 3 gives 3.33333333 and then 3.33, while
                            ' PrezzoTotale stays 10.00.
                            TotImponibile = dbRead1("Imponibile") / dbRead1("Qta")
                            TotImponibile = Math.Round(TotImponibile, 8)
                            Linea.PrezzoUnitario = FormattaNumero(TotImponibile, 1)

                            If Not Nullo_Vuoto(dbRead1("Data_Inizio")) Then
                                Linea.DataInizioPeriodo = Format(dbRead1("Data_Inizio"), "yyyy-MM-dd")
                            End If
                            If Not Nullo_Vuoto(dbRead1("Data_Fine")) Then
                                Linea.DataFinePeriodo = Format(dbRead1("Data_Fine"), "yyyy-MM-dd")
                            End If

                            Linea.PrezzoTotale = FormattaNumero(dbRead1("Imponibile"), 1)
                            ' FormattaNumero writes 0.00 for a zero rate, and a zero-rate line
                            ' then needs a Natura: the work-table value, or N1 when that is empty.
                            Linea.AliquotaIVA = FormattaNumero(dbRead1("Aliquota_IVA"), 1)

                            If dbRead1("Aliquota_IVA") = 0 Then
                                If Not Nullo_Vuoto(dbRead1("Natura")) Then
                                    Linea.Natura = dbRead1("Natura")
                                Else
                                    Linea.Natura = "N1"
                                End If
                            End If

                            DatiBeniServizi.AddDettaglioLinee(Linea)
                            Progres = Progres + 1
                        End While
                        dbRead1.Close()
                        dbRead1 = Nothing

                        ' Rows of one package (IDPag other than 0) are merged per package,
                        ' description, quantity, rate, nature and period, and the line shows the
                        ' summed taxable with a unit price derived from it. Two rows of one
                        ' package with Qta 2 and taxable 30 and 20 give PrezzoTotale 50.00 and
                        ' PrezzoUnitario 25.00.
                        strSQL = "SELECT DesProdotto, Qta, SUM(Imponibile) AS TotImponibile, SUM(Imponibile+IVA) AS Totale, Aliquota_IVA, Codice_Contabile AS Natura, Data_Inizio, Data_Fine " _
                                & " FROM wTmp_Esporta_Fatture " _
                                & " WHERE Codice=" & CChrQ(Codice) _
                                & " AND CodiceContatore=" & CChrQ(CodiceContatore) _
                                & " AND IDPag<>0 " _
                                & " GROUP BY IDPag, DesProdotto, Qta, Aliquota_IVA, Codice_Contabile, Data_Inizio, Data_Fine"
                        dbCMD1.CommandText = strSQL
                        dt.SelectCommand = dbCMD1

                        dbRead1 = dt.SelectCommand.ExecuteReader()

                        While dbRead1.Read()
                            Dim Linea As New FatturaElettronica_v1_2.DettaglioLineeType()
                            Linea.NumeroLinea = Progres
                            Linea.Descrizione = dbRead1("DesProdotto")
                            Linea.Quantita = FormattaNumero(dbRead1("Qta"), 1)
                            TotImponibile = dbRead1("TotImponibile") / dbRead1("Qta")
                            TotImponibile = Math.Round(TotImponibile, 8)
                            Linea.PrezzoUnitario = FormattaNumero(TotImponibile, 1)

                            If Not Nullo_Vuoto(dbRead1("Data_Inizio")) Then
                                Linea.DataInizioPeriodo = Format(dbRead1("Data_Inizio"), "yyyy-MM-dd")
                            End If
                            If Not Nullo_Vuoto(dbRead1("Data_Fine")) Then
                                Linea.DataFinePeriodo = Format(dbRead1("Data_Fine"), "yyyy-MM-dd")
                            End If

                            Linea.PrezzoTotale = FormattaNumero(dbRead1("TotImponibile"), 1)
                            Linea.AliquotaIVA = FormattaNumero(dbRead1("Aliquota_IVA"), 1)

                            If dbRead1("Aliquota_IVA") = 0 Then
                                If Not Nullo_Vuoto(dbRead1("Natura")) Then
                                    Linea.Natura = dbRead1("Natura")
                                Else
                                    Linea.Natura = "N1"
                                End If
                            End If

                            DatiBeniServizi.AddDettaglioLinee(Linea)
                            Progres = Progres + 1
                        End While
                        dbRead1.Close()
                        dbRead1 = Nothing


                        Dim ProgrDatiRiep As Object = 1

                        ' VAT summary: one DatiRiepilogo per combination of rate, nature and
                        ' Competenza across all the invoice's rows, including the stamp row.
                        ' Competenza is 1 for lines priced with the _S columns, and those
                        ' summaries get EsigibilitaIVA S with the split-payment reference text.
                        strSQL = "SELECT Aliquota_IVA, SUM(Imponibile) AS TotImponibile, SUM(IVA) AS TotIVA, Codice_Contabile AS Natura, Competenza AS SplitPay " _
                                & " FROM wTmp_Esporta_Fatture " _
                                & " WHERE Codice=" & CChrQ(Codice) _
                                & " AND CodiceContatore=" & CChrQ(CodiceContatore) _
                                & " GROUP BY Aliquota_IVA, Codice_Contabile, Competenza "

                        dbCMD1.CommandText = strSQL
                        dt.SelectCommand = dbCMD1

                        dbRead1 = dt.SelectCommand.ExecuteReader()
                        While dbRead1.Read()
                            Dim RigaRiep As New FatturaElettronica_v1_2.DatiRiepilogoType
                            RigaRiep.AliquotaIVA = FormattaNumero(dbRead1("Aliquota_IVA"), 1)

                            If dbRead1("Aliquota_IVA") = 0 Then
                                If Not Nullo_Vuoto(dbRead1("Natura")) Then
                                    RigaRiep.Natura = dbRead1("Natura")
                                Else
                                    RigaRiep.Natura = "N1"
                                End If
                            End If
                            If dbRead1("SplitPay") <> 0 Then
                                RigaRiep.EsigibilitaIVA = "S"
                                RigaRiep.RiferimentoNormativo = "IVA scissione dei pagamenti - Art. 17-ter del D.P.R. n. 633/1972"
                            End If
                            RigaRiep.ImponibileImporto = FormattaNumero(dbRead1("TotImponibile"), 1)
                            RigaRiep.Imposta = FormattaNumero(dbRead1("TotIVA"), 1)
                            DatiBeniServizi.AddDatiRiepilogo(RigaRiep)
                            ProgrDatiRiep = ProgrDatiRiep + 1
                        End While
                        dbRead1.Close()
                        dbRead1 = Nothing
                        FatturaBody.DatiBeniServizi = DatiBeniServizi


                        ' Payment data are written only when payment terms are set. A missing
                        ' seller IBAN stops the whole run with -1 at this invoice, and the
                        ' remaining headers are not processed.
                        If Not Nullo_Vuoto(CondPag) Then
                            If Nullo_Vuoto(IBAN) Then
                                Gestione_Fatture = -1
                                strSQL = "IBAN mancante per la ragione sociale"
                                WriteToFile(Now.ToString() & " - " & strSQL & ControlChars.NewLine, LogFile)
                                Exit Try
                            End If

                            Dim WTrovaMov As Boolean = False

                            Dim DatiPagamento As New FatturaElettronica_v1_2.DatiPagamentoType()
                            DatiPagamento.CondizioniPagamento = CondPag

                            ' wTmp_VenditeTrans is reused as a scratch list of instalments for
                            ' this one invoice: Cd_Intestazione holds the payment type,
                            ' Data_Transazione the due date and Importo the amount. It is emptied
                            ' for each invoice so instalments never mix between invoices.
                            strSQL = "DELETE FROM wTmp_VenditeTrans "
                            dbCMD1.CommandText = strSQL
                            StRec = dbCMD1.ExecuteNonQuery()

                            ' Instalments for lines with an ID_Pagamento are found through
                            ' PN_Movimenti.CodiceN used as a Gestione_Pagamenti id. The next
                            ' insert covers lines without one by matching their IDRiga to
                            ' Gestione_Pagamenti.Cd_Transazione. DISTINCT removes duplicates
                            ' within each insert but not across the two.
                            strSQL = "INSERT INTO wTmp_VenditeTrans_SQL (Cd_Intestazione, Data_Transazione, Importo) " _
                                    & " SELECT DISTINCT Gestione_Pagamenti.Tipo_Scadenza, Gestione_Pagamenti.Scadenza_Pagamento, Gestione_Pagamenti.Costo_Pagamento " _
                                    & " FROM wTmp_Esporta_Fatture INNER JOIN PN_Movimenti ON wTmp_Esporta_Fatture.ID_Pagamento = PN_Movimenti.ID INNER JOIN Gestione_Pagamenti ON PN_Movimenti.CodiceN = Gestione_Pagamenti.ID " _
                                    & " WHERE wTmp_Esporta_Fatture.Codice=" & CChrQ(Codice) _
                                    & " AND wTmp_Esporta_Fatture.CodiceContatore=" & CChrQ(CodiceContatore) _
                                    & " AND wTmp_Esporta_Fatture.ID_Pagamento<>0 "
                            dbCMD1.CommandText = strSQL
                            StRec = dbCMD1.ExecuteNonQuery()

                            strSQL = "INSERT INTO wTmp_VenditeTrans_SQL (Cd_Intestazione, Data_Transazione, Importo) " _
                                    & " SELECT DISTINCT Gestione_Pagamenti.Tipo_Scadenza, Gestione_Pagamenti.Scadenza_Pagamento, Gestione_Pagamenti.Costo_Pagamento " _
                                    & " FROM Gestione_Pagamenti " _
                                    & " WHERE Cd_Transazione IN (SELECT IDRiga FROM wTmp_Esporta_Fatture WHERE Codice=" & CChrQ(Codice) _
                                    & " AND CodiceContatore=" & CChrQ(CodiceContatore) _
                                    & " AND wTmp_Esporta_Fatture.ID_Pagamento=0) "
                            dbCMD1.CommandText = strSQL
                            StRec = dbCMD1.ExecuteNonQuery()


                            ' Only instalments whose type exists in Tabella_Pagamento are listed.
                            ' Codice_FE there is the payment method code written to the XML.
                            strSQL = "SELECT Cd_Intestazione AS Tipo_Scadenza, Data_Transazione AS Scadenza_Pagamento, Importo AS Costo_Pagamento, Tabella_Pagamento.Pagamento, " _
                                    & "Tabella_Pagamento.Codice_FE " _
                                    & " FROM wTmp_VenditeTrans INNER JOIN Tabella_Pagamento ON wTmp_VenditeTrans.Cd_Intestazione=Tabella_Pagamento.Cd_Pagamento "

                            dbCMD1.CommandText = strSQL
                            dt.SelectCommand = dbCMD1

                            dbRead1 = dt.SelectCommand.ExecuteReader()

                            While dbRead1.Read()
                                WTrovaMov = True

                                Dim DettPagamento As New FatturaElettronica_v1_2.DettaglioPagamentoType
                                Dim Tipo_Scadenza As Integer = dbRead1("Tipo_Scadenza")
                                Dim Scadenza_Pagamento As Date = dbRead1("Scadenza_Pagamento")
                                Dim Costo_Pagamento As Decimal = dbRead1("Costo_Pagamento")
                                Dim Pagamento As String = dbRead1("Pagamento")

                                If Not Nullo_Vuoto(dbRead1("Codice_FE")) Then
                                    ModalProg = dbRead1("Codice_FE")
                                Else
                                    ModalProg = ""
                                End If

                                ' Each instalment becomes one DettaglioPagamento with the seller's
                                ' IBAN, its due date and its amount. An instalment without
                                ' Codice_FE stops the whole run with -1, leaving the remaining
                                ' invoices unprocessed.
                                If Not Nullo_Vuoto(ModalProg) Then
                                    DettPagamento.ModalitaPagamento = ModalProg
                                    DettPagamento.DataScadenzaPagamento = Format(Scadenza_Pagamento, "yyyy-MM-dd")
                                    DettPagamento.ImportoPagamento = FormattaNumero(Costo_Pagamento, 1)
                                    DettPagamento.IBAN = IBAN
                                    DatiPagamento.AddDettaglioPagamento(DettPagamento)
                                Else
                                    Gestione_Fatture = -1
                                    strSQL = "Codice per fatturazione elettronica non definito per la modalità di pagamento: " & Pagamento
                                    WriteToFile(Now.ToString() & " - " & strSQL & ControlChars.NewLine, LogFile)
                                    Exit Try
                                End If
                            End While
                            dbRead1.Close()
                            dbRead1 = Nothing

                            ' If no instalment was found, the payment block is left out even
                            ' though payment terms are set.
                            If WTrovaMov Then
                                FatturaBody.AddDatoPagamento(DatiPagamento)
                            End If
                        End If


                        Fattura.AddFatturaElettronicaBody(FatturaBody)

                        If Not Nullo_Vuoto(Codice_CIG_FE) Then
                            Fattura.versione = "FPA12"
                        Else
                            Fattura.versione = "FPR12"
                        End If

                        Dim Path As String

                        ' Joins folder and file name with exactly one backslash, whether or not
                        ' Path_FE already ends with one.
                        If Strings.Right(Path_FE, 1) = "\" Then
                            Path = Path_FE & NomeFE
                        Else
                            Path = Path_FE & "\" & NomeFE
                        End If

                        FE.SaveFatturaPA_v1_2(Fattura, Path)

                        ' Whether SaveFatturaPA_v1_2 succeeded is judged by Dir finding the file
                        ' afterwards. If it is not found, WFC is cleared and operation 2 neither
                        ' verifies nor sends this invoice.
                        If String.IsNullOrEmpty(Dir(Path, FileAttribute.Normal)) Then
                            WFC = False
                            strSQL = "Si è verificato un errore durante la creazione del file XML per la fattura: " & CodiceContatore & " " & Codice
                            WriteToFile(Now.ToString() & " - " & strSQL & ControlChars.NewLine, LogFile)
                        End If

                        ' Operation 2 continues only when the file exists. Remote validation must
                        ' leave WT.Error empty before the send, and its error text is kept in Log
                        ' so it can be stored in Testate_FA.
                        If op = 2 Then
                            If WFC Then
                                WT.FAE_Verify(Path, "")

                                If Not Nullo_Vuoto(WT.Error) Then
                                    WDC = False
                                    Log = WT.Error
                                    strSQL = "Errore durante la validazione del file XML per la fattura: " & CodiceContatore & " " & Codice & " - " & Log
                                    WriteToFile(Now.ToString() & " - " & strSQL & ControlChars.NewLine, LogFile)
                                End If

                                If WDC Then
                                    ' FAE_Send returns the remote queue id, and a positive id
                                    ' counts as sent, with today's date becoming Data_Agg. The
                                    ' status is requested at once and kept in StatoFE. A failed
                                    ' status request is only logged, and the row is still updated
                                    ' with the queue id below.
                                    ID = WT.FAE_Send(Path, False, "EC01")  '*** WebTec - Invio della fattura elettronica
                                    If ID > 0 Then
                                        Data_Agg = Now().Date
                                        Dim Stato As New StatusCoda

                                        Stato = WT.FAE_GetStatus(ID)

                                        If Not String.IsNullOrEmpty(WT.Error) Then
                                            Log = WT.Error
                                            strSQL = "Si è verificato un errore durante la richiesta dello stato fattura a PA Digitale: " & CodiceContatore & " " & Codice & " - Errore: " & Log
                                            WriteToFile(Now.ToString() & " - " & strSQL & ControlChars.NewLine, LogFile)
                                        Else
                                            StatoFE = Stato.Code
                                        End If
                                    Else
                                        WSF = False
                                        If Not String.IsNullOrEmpty(WT.Error) Then
                                            Log = WT.Error
                                            strSQL = "Si è verificato un errore durante l’invio della fattura a PA Digitale: " & CodiceContatore & " " & Codice & " - Errore: " & Log
                                            WriteToFile(Now.ToString() & " - " & strSQL & ControlChars.NewLine, LogFile)
                                        End If
                                    End If
                                End If

                                ' After a send, Testate_FA gets the file name, queue id, status,
                                ' date and log, cut to 1000 characters. Without a send, only a
                                ' non-empty log is stored, so the stored file name and queue data
                                ' keep their previous values.
                                If WFC Then
                                    If ID > 0 Then
                                        strSQL = "UPDATE Testate_FA " _
                                                & " SET Nome_File_FE=" & CChrQ(NomeFE) _
                                                & ", ID_Coda_FE=" & CStr(ID) _
                                                & ", Stato_FE=" & CStr(StatoFE) _
                                                & ", Data_Agg_FE=" & Data_SqlQ(Data_Agg) _
                                                & ", Log_FE=" & CChrQ(Strings.Left(Log, 1000)) _
                                                & " WHERE Codice=" & CChrQ(Codice) _
                                                & " AND CodiceContatore=" & CChrQ(CodiceContatore)
                                        dbCMD1.CommandText = strSQL
                                        StRec = dbCMD1.ExecuteNonQuery()
                                    ElseIf Not Nullo_Vuoto(Log) Then
                                        strSQL = "UPDATE Testate_FA " _
                                                & " SET Log_FE=" & CChrQ(Strings.Left(Log, 1000)) _
                                                & " WHERE Codice=" & CChrQ(Codice) _
                                                & " AND CodiceContatore=" & CChrQ(CodiceContatore)
                                        dbCMD1.CommandText = strSQL
                                        StRec = dbCMD1.ExecuteNonQuery()
                                    End If
                                End If
                            End If
                        End If

                        ' Operation 1 writes only the file name and the log, and leaves queue id,
                        ' status and Data_Agg_FE untouched.
                        If op = 1 Then
                            strSQL = "UPDATE Testate_FA " _
                                    & " SET Nome_File_FE=" & CChrQ(NomeFE)
                            strSQL = strSQL & ", Log_FE=" & CChrQ(Strings.Left(Log, 1000))
                            strSQL = strSQL & " WHERE Codice=" & CChrQ(Codice) _
                                    & " AND CodiceContatore=" & CChrQ(CodiceContatore)
                            dbCMD1.CommandText = strSQL
                            StRec = dbCMD1.ExecuteNonQuery()

                        End If
                    End If
                    i = i + 1
                End While
                dbRead.Close()
                dbRead = Nothing
                ' This is reached only when no step aborted the run with -1, and a result of 1 is
                ' what Form1_Load logs as failure for some invoices.
                If WF = False Or WFC = False Or WDC = False Or WSF = False Then
                    Gestione_Fatture = 1
                End If
            End If
            ' Operation 3 polls the remote status of invoices already queued. In wTmp_MovimentiPN,
            ' ID_Pacchetto carries the queue id and Tipologia the stored status. Rows whose stored
            ' status is 3, 4, 6, 7, 8, 9 or 11, or whose queue id is 0, are neither counted nor
            ' polled.
            If op = 3 Then
                strSQL = "SELECT Count(*) " _
                       & " FROM wTmp_MovimentiPN " _
                       & " WHERE Selezionato<>0 AND ID_Pacchetto<>0 AND Tipologia Not In (3,4,6,7,8,9,11)"

                dbCMD.CommandText = strSQL
                dt.SelectCommand = dbCMD

                dbRead = dt.SelectCommand.ExecuteReader()
                While dbRead.Read()
                    TotFatture = dbRead(0)
                End While
                dbRead.Close()
                dbRead = Nothing
                ' With no row to poll, the method returns 0, as in operations 1 and 2.
                If TotFatture = 0 Then 'nessuna fattura da elaborare
                    strSQL = "Nessuna fattura da elaborare " & WT.Error

                    WriteToFile(Now.ToString() & " - " & strSQL & ControlChars.NewLine, LogFile)

                    Exit Try
                End If

                ProgressBar1.Maximum = TotFatture
                ProgressBar1.Minimum = 0
                ProgressBar1.Value = 0
                LblMessaggi.Text = ""

                i = 1


                ' Rows are read with the same filter as the count, with the queue id and stored
                ' status renamed ID_Coda and Stato.
                strSQL = "SELECT ID_Pacchetto AS ID_Coda, Tipologia AS Stato, Codice_Struttura AS CodiceContatore, Codice " _
                        & " FROM wTmp_MovimentiPN " _
                        & "  WHERE Selezionato<>0 AND ID_Pacchetto<>0 AND Tipologia Not In (3,4,6,7,8,9,11)"
                dbCMD.CommandText = strSQL
                dt.SelectCommand = dbCMD

                dbRead = dt.SelectCommand.ExecuteReader()

                While dbRead.Read()
                    ProgressBar1.Value = i
                    ProgressBar1.Refresh()
                    LblMessaggi.Text = "Elaborate fatture " & CStr(i) & " di " & CStr(TotFatture)
                    Application.DoEvents()

                    If Not Nullo_Vuoto(dbRead("Codice")) Then
                        Codice = dbRead("Codice")
                    End If
                    If Not Nullo_Vuoto(dbRead("CodiceContatore")) Then
                        CodiceContatore = dbRead("CodiceContatore")
                    End If
                    If Not Nullo_Vuoto(dbRead("ID_Coda")) Then
                        ID = dbRead("ID_Coda")
                    End If


                    Dim Stato1 As New StatusCoda

                    ' ID is not reset between rows, but the filter ID_Pacchetto<>0 also excludes
                    ' Null, so each row supplies its own non-zero id before this call.
                    Stato1 = WT.FAE_GetStatus(ID)

                    ' Error code -4 is handled as a reset: ID becomes 0 and the invoice's remote
                    ' fields are cleared below. Any other error is only logged.
                    If Not String.IsNullOrEmpty(WT.Error) Then
                        'Aggiornato 20200602-1
                        If WT.ErrorCode = -4 Then
                            ID = 0
                        Else
                            Log = WT.Error
                            strSQL = "Si è verificato un errore durante la richiesta dello stato fattura a PA Digitale: " & CodiceContatore & " " & Codice & " - Errore: " & Log
                            WriteToFile(Now.ToString() & " - " & strSQL & ControlChars.NewLine, LogFile)
                        End If
                    Else
                        StatoFE = Stato1.Code
                    End If

                    ' With a queue id, Testate_FA is written only when the status differs from the
                    ' stored one, and Data_Agg_FE is then set to today. With ID 0, status, date,
                    ' queue id and log are cleared so the invoice reads as unsent again, while
                    ' Nome_File_FE is kept.
                    If ID > 0 Then
                        '*** PA Digitale ***
                        If dbRead("Stato") <> StatoFE Then
                            strSQL = "UPDATE Testate_FA " _
                                    & " SET Stato_FE=" & CStr(StatoFE) _
                                    & ", Data_Agg_FE=" & Data_SqlQ(Now.Date) _
                                    & " WHERE Codice=" & CChrQ(Codice) _
                                    & " AND CodiceContatore=" & CChrQ(CodiceContatore)
                            dbCMD1.CommandText = strSQL
                            StRec = dbCMD1.ExecuteNonQuery()

                        End If
                    Else
                        strSQL = "UPDATE Testate_FA " _
                             & " SET Stato_FE=0, Data_Agg_FE=Null, ID_Coda_FE=0, Log_FE=Null " _
                             & " WHERE Codice=" & CChrQ(Codice) _
                             & " AND CodiceContatore=" & CChrQ(CodiceContatore)
                        dbCMD1.CommandText = strSQL
                        StRec = dbCMD1.ExecuteNonQuery()

                    End If

                    i = i + 1
                End While
            End If
        Catch ex As Exception
            ' Any exception, such as a SQL error in the bulk statements or an overflow of Msg_Err,
            ' is logged and the method returns -1.
            WriteToFile(Now.ToString() & " - Funzione Gestione_Fatture - Errore: " & ex.Message & ControlChars.NewLine, LogFile)
            Gestione_Fatture = -1
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Opens the file at path in append mode, which creates it when missing, writes content
    ''' unchanged and closes the writer in Finally. Any exception is printed to the console with its
    ''' inner exception and swallowed, so a logging failure never stops the caller.
    ''' </summary>
    Private Sub WriteToFile(ByVal content As String, ByVal path As String)
        Dim writer As StreamWriter = Nothing
        Try
            writer = New StreamWriter(path, True)
            writer.Write(content)
        Catch examineIOException As IOException
            Console.WriteLine(examineIOException.Message)
            Console.Write(examineIOException.StackTrace)

            If Not (examineIOException.InnerException Is Nothing) Then
                Console.WriteLine("")
                Console.WriteLine(examineIOException.InnerException.Message)
                Console.Write(examineIOException.InnerException.StackTrace)
            End If
            Exit Sub
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Console.Write(ex.StackTrace)

            If Not (ex.InnerException Is Nothing) Then
                Console.WriteLine("")
                Console.WriteLine(ex.InnerException.Message)
                Console.Write(ex.InnerException.StackTrace)
            End If

            Exit Sub
        Finally
            If Not (writer Is Nothing) Then
                writer.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True for DBNull, for Nothing and for text that is empty after Trim. Numbers and
    ''' dates are turned into text first, so 0 is not empty, while a Date? without a value arrives
    ''' as Nothing and counts as empty. An exception during the conversion is logged and the result
    ''' is False.
    ''' </summary>
    Public Function Nullo_Vuoto(ByVal NomeVar) As Boolean
        Try
            Nullo_Vuoto = False
            If IsDBNull(NomeVar) Then
                Nullo_Vuoto = True
                Exit Function
            Else
                If Trim(NomeVar) = "" Then
                    Nullo_Vuoto = True
                    Exit Function
                End If
            End If
        Catch ex As Exception
            WriteToFile(Now.ToString() & " - Funzione Nullo_Vuoto - Errore: " & ex.Message & ControlChars.NewLine, LogFile)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Builds a SQL string literal by doubling every apostrophe and wrapping the text in single
    ''' quotes, so l'anno becomes 'l''anno'. Text values concatenated into SQL in this file go
    ''' through it, while numbers and dates use Num_SqlQ, Data_SqlQ or CStr.
    ''' </summary>
    Public Function CChrQ(ByVal c As String) As String
        CChrQ = "'" & Replace(c, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Nothing gives the SQL keyword Null. Any other date gives an ODBC date escape {d
    ''' 'yyyy-MM-dd'} with the time dropped, which SQL Server reads the same way whatever the
    ''' session's language or date-format settings.
    ''' </summary>
    Public Function Data_SqlQ(ByVal Dat)
        If IsNothing(Dat) Then
            Data_SqlQ = "Null"
        Else
            Data_SqlQ = "{d '" & Format(Dat, "yyyy") & "-" & Format(Dat, "MM") & "-" & Format(Dat, "dd") & "'}"
        End If
    End Function

    ''' <summary>
    ''' Str always uses a period as decimal separator and puts a leading space before non-negative
    ''' values, so 2.5 becomes Convert(Float,  2.5) and the comma replacement only matters if a
    ''' comma appears. Nothing returns the number 0 rather than text.
    ''' </summary>
    Public Function Num_SqlQ(ByVal Numero)
        Dim s As String
        Dim n As Short

        If IsNothing(Numero) Then
            Num_SqlQ = 0
        Else
            s = Str(Numero)
            n = InStr(s, ",")
            If n > 0 Then
                Mid(s, n, 1) = "."
            End If
            Num_SqlQ = "Convert(Float, " & s & ")"
        End If
    End Function

    ''' <summary>
    ''' Returns the first value of NomeCampo from NomeTabella, optionally filtered by Condizione, as
    ''' an Object. It opens and disposes its own connection from ConnString, so it can run while
    ''' dbConnection has a reader open. No row, or a DBNull value, returns Nothing, and an exception
    ''' is logged and also returns Nothing.
    ''' </summary>
    Public Function DLookupQ(ByVal NomeCampo, ByVal NomeTabella, Optional ByVal Condizione = Nothing, Optional ByVal ReturnNull = Nothing)
        Dim cmd As New SqlCommand
        Dim i As Integer
        Dim j As Integer
        Dim dbRead As SqlDataReader
        Dim dt As New SqlDataAdapter
        Dim sql As String
        Dim SubStringa As Integer
        Dim dbConn As New SqlConnection(ConnString)

        Try
            dbConn.Open()
            cmd.Connection = dbConn
            cmd.CommandType = CommandType.Text

            If Strings.Left(Trim(NomeTabella), 6) = "SELECT" Then
                i = InStr(1, NomeTabella, "FROM", vbTextCompare)
                SubStringa = Strings.Right(NomeTabella, Len(NomeTabella) - i + 1)
                j = InStr(1, SubStringa, "ORDER BY", vbTextCompare)
                If j Then
                    SubStringa = Strings.Left(SubStringa, j - 1)
                End If
                sql = "SELECT TOP 1 " & NomeCampo & " "
                sql = sql & SubStringa
            Else
                sql = "SELECT TOP 1 " & NomeCampo
                sql = sql & " FROM " & NomeTabella
            End If

            ' Condizione is appended verbatim after WHERE, so callers quote values themselves, as
            ' Gestione_Fatture does with CChrQ.
            If Not Nullo_Vuoto(Condizione) Then
                If Not Nullo_Vuoto(Condizione) Then
                    sql = sql & " WHERE " & Condizione
                End If
            End If

            cmd.CommandText = sql

            dt.SelectCommand = cmd

            dbRead = dt.SelectCommand.ExecuteReader()

            ' TOP 1 makes the loop run at most once. HasRows separates the no-row case from a
            ' DBNull value, though both return Nothing.
            If dbRead.HasRows Then
                While dbRead.Read()
                    If Not IsDBNull(dbRead(0)) Then
                        DLookupQ = dbRead(0)
                    Else
                        DLookupQ = Nothing
                    End If
                End While
            Else
                DLookupQ = Nothing
            End If
            dbRead.Close()
            dbRead = Nothing

            Exit Function
        Catch ex As Exception
            WriteToFile(Now.ToString() & " - Errore funzione " & Reflection.MethodBase.GetCurrentMethod().ToString & ": " & ex.Message & ControlChars.NewLine, LogFile)
            Exit Function
        Finally
            If Not dbConn Is Nothing Then dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts rows when NomeCampo is *, otherwise non-null values of that field, or distinct values
    ''' when op is not 0. It returns 0 for no row, a DBNull count or an error, which is logged. Like
    ''' DLookupQ it uses its own connection, and the field name is put inside square brackets, so
    ''' NomeCampo must be a single column name.
    ''' </summary>
    Public Function DCountQ(ByVal NomeCampo, ByVal NomeTabella, Optional ByVal Condizione = Nothing, Optional ByVal op = 0) As Integer
        Dim cmd As New SqlCommand
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim z As Integer
        Dim dbRead As SqlDataReader
        Dim dt As New SqlDataAdapter
        Dim sql As String
        Dim SubStringa As Integer
        Dim dbConn As New SqlConnection(ConnString)

        Try
            dbConn.Open()
            cmd.Connection = dbConn
            cmd.CommandType = CommandType.Text

            ' An ORDER BY in NomeTabella is cut off before counting. When the text is a derived
            ' table aliased AS Vista, the closing parenthesis and alias removed with it are
            ' appended again.
            z = InStr(1, NomeTabella, "AS Vista")

            i = InStr(1, NomeTabella, "ORDER BY")
            If i > 0 Then
                If z > 0 Then
                    NomeTabella = Strings.Left(NomeTabella, i - 1) & ") AS Vista"
                Else
                    NomeTabella = Strings.Left(NomeTabella, i - 1)
                End If
            End If

            If Strings.Left(Trim(NomeTabella), 6) = "SELECT" Then
                j = InStr(1, NomeTabella, "FROM", vbTextCompare)
                SubStringa = Strings.Right(NomeTabella, Len(NomeTabella) - j + 1)
                k = InStr(1, SubStringa, "ORDER BY", vbTextCompare)
                If k Then
                    SubStringa = Strings.Left(SubStringa, k - 1)
                End If
                ' With NomeCampo *, op is ignored and COUNT(*) is used.
                If NomeCampo = "*" Then
                    sql = "SELECT Count(*) AS E1 "
                Else
                    If op = 0 Then
                        sql = "SELECT Count([" & NomeCampo & "]) AS E1 "
                    Else
                        sql = "SELECT Count(Distinct [" & NomeCampo & "]) AS E1 "
                    End If
                End If
                sql = sql & SubStringa
            Else
                If NomeCampo = "*" Then
                    sql = "SELECT Count(*) AS E1 "
                Else
                    If op = 0 Then
                        sql = "SELECT Count([" & NomeCampo & "]) AS E1 "
                    Else
                        sql = "SELECT Count(Distinct [" & NomeCampo & "]) AS E1 "
                    End If
                End If
                sql = sql & " FROM " & NomeTabella
            End If

            If Not Nullo_Vuoto(Condizione) Then
                sql = sql & " WHERE " & Condizione
            End If

            cmd.CommandText = sql

            dt.SelectCommand = cmd

            dbRead = dt.SelectCommand.ExecuteReader()

            If dbRead.HasRows Then
                While dbRead.Read()
                    If Not IsDBNull(dbRead(0)) Then
                        DCountQ = dbRead(0)
                    Else
                        DCountQ = 0
                    End If
                End While
            Else
                DCountQ = 0
            End If
            dbRead.Close()
            dbRead = Nothing

            Exit Function
        Catch ex As Exception
            WriteToFile(Now.ToString() & " - Errore funzione " & Reflection.MethodBase.GetCurrentMethod().ToString & ": " & ex.Message & ControlChars.NewLine, LogFile)
            Exit Function
        Finally
            If Not dbConn Is Nothing Then dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Pads or cuts POggetto to exactly PLunghezza characters. Shorter input is padded with
    ''' PCarattere on the left for PVerso s and on the right otherwise. Null or blank input counts
    ''' as empty, so (Nothing, 3, 0, s) gives 000 and (7, 2, 0, s) gives 07. Errors are logged and
    ''' return Nothing.
    ''' </summary>
    Public Function RiempiTronca(ByVal POggetto, ByVal PLunghezza, ByVal PCarattere, ByVal PVerso) As String
        Try
            Dim Oggetto As Object
            Dim Aggiunta As String

            If Nullo_Vuoto(POggetto) Then
                Oggetto = ""
            Else
                Oggetto = POggetto
            End If

            ' Input at least as long as the target keeps the leftmost characters for PVerso d and
            ' the rightmost otherwise. So (123, 2, 0, s) gives 23, and with d it would give 12.
            If Len(Oggetto) >= PLunghezza Then
                If PVerso = "d" Then
                    RiempiTronca = Strings.Left(Oggetto, CInt(PLunghezza))
                    Exit Function
                Else
                    RiempiTronca = Strings.Right(Oggetto, CInt(PLunghezza))
                    Exit Function
                End If
            End If

            If PVerso = "s" Then
                Aggiunta = New String(CChar(PCarattere), CInt(PLunghezza - Len(Oggetto)))
                RiempiTronca = Aggiunta & Oggetto
            Else
                Aggiunta = New String(CChar(PCarattere), CInt(PLunghezza - Len(Oggetto)))
                RiempiTronca = Oggetto & Aggiunta
            End If

            Exit Function
        Catch ex As Exception
            WriteToFile(Now.ToString() & " - Errore funzione " & Reflection.MethodBase.GetCurrentMethod().ToString & ": " & ex.Message & ControlChars.NewLine, LogFile)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Formats amounts for the XML. A value above zero is rounded by Conversione_Euro_Dett,
    ''' formatted as #0.00, and any comma from the current culture is turned into a period, so 3.335
    ''' gives 3.34. Zero and negative values give 0.00. With Arr 0 the value is only converted to
    ''' text, but every call in this file passes 1.
    ''' </summary>
    Public Function FormattaNumero(ByVal Valore, ByVal Arr) As String
        If Valore > 0 Then
            If Arr = 0 Then
                FormattaNumero = Valore
            Else
                Valore = Conversione_Euro_Dett(Valore, 0)
                FormattaNumero = Format(Valore, "#0.00")
            End If
            FormattaNumero = Replace(FormattaNumero, ",", ".")
        Else
            FormattaNumero = "0.00"
        End If
    End Function

    ''' <summary>
    ''' Rounds by reading the decimal digits in the value's text. It looks for a comma, so it rounds
    ''' only when the current culture writes decimals with one; otherwise CDbl returns the value
    ''' unchanged and Format rounds it later. Null input returns 0, and errors are logged and return
    ''' Nothing.
    ''' </summary>
    Public Function Conversione_Euro_Dett(ByVal Valore, Optional ByVal ArrDex = 0)
        Dim ImportoS As String
        Dim IndiceP As Integer
        Dim NumeroInt As Integer
        Dim Decimale As Integer

        Try
            If Nullo_Vuoto(Valore) Then
                Conversione_Euro_Dett = 0
                Exit Function
            End If

            Valore = Math.Round(Valore, 10)
            ImportoS = Valore
            IndiceP = InStr(1, ImportoS, ",")
            If IndiceP = 0 Then
                Conversione_Euro_Dett = CDbl(ImportoS)
                Exit Function
            End If

            ' NumeroInt is the count of digits after the comma: 3,335 has IndiceP 2 and length 5,
            ' so 3 digits. Two digits or fewer need no rounding.
            NumeroInt = Len(ImportoS) - IndiceP
            If NumeroInt <= 2 Then
                If ArrDex = 1 Then
                    Conversione_Euro_Dett = CLng(ImportoS)
                Else
                    Conversione_Euro_Dett = CDbl(ImportoS)
                End If
            Else
                ' With ArrDex 0 the third decimal decides: 3,335 keeps 3,33 and adds 0.01 times
                ' the sign because 5 is at least 5, giving 3.34, while 3,334 gives 3.33. With
                ' ArrDex 1 the first two decimals choose the integer part (below 10), the integer
                ' plus a half (10 to 59), or the next integer (60 and above), so 7,255 gives 7.5.
                If ArrDex = 0 Then
                    Decimale = CInt(Mid(ImportoS, IndiceP + 3, 1))

                    If Decimale < 5 Then
                        Conversione_Euro_Dett = CDbl(Strings.Left(ImportoS, IndiceP + 2))
                    Else
                        Conversione_Euro_Dett = CDbl(Strings.Left(ImportoS, IndiceP + 2)) + 1 / 100 * Math.Sign(CDbl(Valore))
                    End If
                Else
                    Decimale = CInt(Mid(ImportoS, IndiceP + 1, 2))

                    If Decimale < 10 Then
                        Conversione_Euro_Dett = CDbl(Strings.Left(ImportoS, IndiceP - 1))
                    ElseIf Decimale >= 10 And Decimale < 60 Then
                        Conversione_Euro_Dett = CDbl(Strings.Left(ImportoS, IndiceP - 1)) + 1 / 2
                    Else
                        Conversione_Euro_Dett = CDbl(Strings.Left(ImportoS, IndiceP - 1)) + 1
                    End If
                End If
            End If

            Exit Function
        Catch ex As Exception
            WriteToFile(Now.ToString() & " - Errore funzione " & Reflection.MethodBase.GetCurrentMethod().ToString & ": " & ex.Message & ControlChars.NewLine, LogFile)
            Exit Function
        End Try
    End Function

End Class
