' Runs a command-line payment job. Form1_Load reads positional arguments, builds the SQL Server
' connection string and loads one row of settings from Impostazioni_Funzionamento into the form's
' fields. It then checks that the settings the chosen mode needs are present and hands off to
' Gestione_ServicePay or Gestione_SmallPay according to the mode code Aspe. The fields act as
' shared configuration, so the handler methods can rely on them only after Load has filled them.
' The outcome goes to the log file, the LblMessaggi label and Environment.ExitCode: -1 means a
' failed start or run, and -2 means the log file could not be opened.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Net.Mail

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Built in Form1_Load from the server and database arguments; the authentication part depends
    ''' on Aspe.
    ''' </summary>
    Dim ConnString As String
    Dim APIKey_ServicePay As String
    Dim Merchant_ServicePay As String
    Dim SecretKey_ServicePay As String
    ''' <summary>
    ''' The four SmallPay fields below are read only when Aspe is above 100, so they stay Nothing in
    ''' ServicePay modes.
    ''' </summary>
    Dim uniqueId_SmallPay As String
    Dim Merchant_SmallPay As String
    Dim Dominio_SmallPay As String
    Dim Token As String
    Dim BaseUrl As String
    Dim BaseUrl_SmallPay As String
    Dim strSQL As String
    ''' <summary>
    ''' Taken from the ninth command-line argument; stays 0 when fewer arguments are given.
    ''' </summary>
    Dim ID_Sessione As Long
    Dim Cd_Iva As String
    Dim Obbligo_Doc_Associati As Integer
    Dim Cd_Iva_MoneyC As String
    Dim Codice_Operatore_Incassi As String
    Dim DesOperatore As String
    Dim Codice_Cliente_Fittizio As String

    Dim Cd_IVA_ScadenzaFissa1
    Dim Cd_IVA_ScadenzaFissa2
    Dim Cd_IVA_ScadenzaFissa3
    Dim Cd_IVA_ScadenzaFissa4
    Dim Cd_IVA_ScadenzaFissa5
    Dim Cd_IVA_ScadenzaFissa6
    Dim Des_ScadenzaFissa1
    Dim Des_ScadenzaFissa2
    Dim Des_ScadenzaFissa3
    Dim Des_ScadenzaFissa4
    Dim Des_ScadenzaFissa5
    Dim Des_ScadenzaFissa6

    ''' <summary>
    ''' The SmallPay path refuses to start unless this equals 1 and the sender name, sender address
    ''' and SMTP server are all filled.
    ''' </summary>
    Dim EMail_Tipo As Integer
    Dim EMail_Nome_Mittente As String
    Dim EMail_Indirizzo_Mittente As String
    Dim SMTP_Server As String
    Dim SMTP_User As String
    Dim SMTP_Pwd As String
    Dim SMTP_Port As Integer
    Dim SMTP_SSL As Integer
    Dim Cd_Modello As Integer
    Dim Multi_Cassa As Integer

    Private components As System.ComponentModel.IContainer

    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents LblMessaggi As Label

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Drives the whole run from start-up to exit code; the form closes itself at the end, so the
    ''' job needs no user action.
    ''' </summary>
    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Dim args() As String = Environment.GetCommandLineArgs()
        Dim ServerName As String
        Dim DataBaseName As String
        Dim UserName As String
        Dim UserPWD As String
        Dim Aspe As Long
        Dim CD_CASSA As Long
        Dim Scadenze_Raggruppate As Long
        Dim Reparto As String
        Dim RetVal As Integer

        Dim AdpConfig As New SqlDataAdapter
        Dim SqlReader As SqlDataReader

        Dim dbCmdConnRead As New SqlCommand
        Dim dbCmd As New SqlCommand

        args = Environment.GetCommandLineArgs()
        ' Esempio avvio : TEMP_DORVEVEX 192.168.252.11 NomeDB 1 5551234 20190702 MAG-INC
        For I% = 1 To UBound(args)

            Select Case I%
                Case 1
                    ServerName = args(I%)
                Case 2
                    DataBaseName = args(I%)
                Case 3
                    Aspe = args(I%)
                Case 4
                    CD_CASSA = args(I%)
                Case 5
                    Scadenze_Raggruppate = args(I%)
                Case 6
                    Reparto = args(I%)
                Case 7
                    UserName = args(I%)
                Case 8
                    UserPWD = args(I%)
                Case 9
                    ID_Sessione = args(I%)
            End Select

        Next
        ' ServerName, DataBaseName, Aspe and CD_CASSA are the minimum needed to run. This message
        ' is written before LogFile is prefixed with the startup folder below.
        If Nullo_Vuoto(ServerName) = True Or Nullo_Vuoto(DataBaseName) = True Or Nullo_Vuoto(Aspe) = True Or Nullo_Vuoto(CD_CASSA) = True Then
            WriteToFile(Date.Now.ToString & " - " & "Impossibile avviare ALDELIX Pay." & vbCrLf, LogFile)
            Environment.ExitCode = -1
            Close()
            Exit Sub
        End If
        ' Modes 8 and 10 use SQL logins from arguments 7 and 8; every other mode uses the Windows
        ' identity of the process. MultipleActiveResultSets lets several commands keep readers
        ' open on the one shared dbConnection.
        If Aspe = 10 Or Aspe = 8 Then
            ConnString = "Server=" & ServerName & ";DataBase=" & DataBaseName & ";User ID=" & UserName & ";Password=" & UserPWD & ";MultipleActiveResultSets=True"
        Else
            ConnString = "Server=" & ServerName & ";DataBase=" & DataBaseName & ";Integrated Security=SSPI;MultipleActiveResultSets=True"
        End If

        ' From here on, every log write goes to the file beside the executable. The empty write
        ' checks that the file can be opened before any database work starts.
        LogFile = Application.StartupPath & "\" & LogFile
        Try
            WriteToFile("", LogFile)
        Catch ex As System.IO.IOException
            Console.WriteLine("Errore durante l'inizializzazione del file di log")
            Console.WriteLine(ex.Message)
            If ex.InnerException IsNot Nothing Then
                Console.WriteLine(ex.InnerException.Message)
            End If
            Environment.ExitCode = -2
            Exit Sub
        End Try

        Try
            ' Shows the form and pumps messages so the window paints before the blocking database
            ' calls that follow.
            Me.Visible = True
            Application.DoEvents()
            dbConnection.ConnectionString = ConnString
            dbConnection.Open()

            dbCmdConnRead.Connection = dbConnection
            dbCmdConnRead.CommandType = CommandType.Text

            ' Both queries read the same base settings plus the operator's full name through a
            ' LEFT JOIN. The mode above 100 also asks for the four SmallPay columns, which the
            ' reader below touches only in that case.
            If Aspe < 100 Then
                strSQL = "SELECT TOP 1 " &
                        "APIKey_ServicePay, Merchant_ServicePay, SecretKey_ServicePay, " &
                        "URL_ServicePay, Cd_Iva, Obbligo_Doc_Associati, Cd_Iva_MoneyC, " &
                        "Codice_Operatore_Incassi, Anagrafica_Operatori.Nome+' ' +Anagrafica_Operatori.Cognome AS DesOperatore, " &
                        "Codice_Cliente_Fittizio, Impostazioni_Funzionamento.Codice_Centro, " &
                        "EMail_Tipo, EMail_Nome_Mittente, EMail_Indirizzo_Mittente, SMTP_Server, SMTP_User, " &
                        "SMTP_Pwd, SMTP_Port, SMTP_SSL, Cd_Modello_Invio_Doc, Multi_Cassa " &
                        "FROM Impostazioni_Funzionamento " &
                        "LEFT JOIN Anagrafica_Operatori ON Impostazioni_Funzionamento.Codice_Operatore_Incassi=Anagrafica_Operatori.Codice_Operatore"
            ElseIf Aspe > 100 Then
                strSQL = "SELECT TOP 1 " &
                        "APIKey_ServicePay, Merchant_ServicePay, SecretKey_ServicePay, " &
                        "URL_ServicePay, Cd_Iva, Obbligo_Doc_Associati, Cd_Iva_MoneyC, " &
                        "Codice_Operatore_Incassi, Anagrafica_Operatori.Nome+' ' +Anagrafica_Operatori.Cognome AS DesOperatore, " &
                        "Codice_Cliente_Fittizio, Impostazioni_Funzionamento.Codice_Centro, " &
                        "EMail_Tipo, EMail_Nome_Mittente, EMail_Indirizzo_Mittente, SMTP_Server, SMTP_User, " &
                        "SMTP_Pwd, SMTP_Port, SMTP_SSL, Cd_Modello_Invio_Doc, Multi_Cassa, " &
                        "URL_SmallPay, ID_SmallPay, Merchant_SmallPay, Dominio_SmallPay  " &
                        "FROM Impostazioni_Funzionamento " &
                        "LEFT JOIN Anagrafica_Operatori ON Impostazioni_Funzionamento.Codice_Operatore_Incassi=Anagrafica_Operatori.Codice_Operatore"
            End If
            dbCmdConnRead.CommandText = strSQL

            AdpConfig.SelectCommand = dbCmdConnRead
            SqlReader = AdpConfig.SelectCommand.ExecuteReader
            ' TOP 1 gives at most one row. If the table is empty the loop never runs, and every
            ' field keeps its default, which the checks below then reject. A DBNull column leaves
            ' its field unchanged rather than overwriting it.
            Do While SqlReader.Read
                If Not IsDBNull(SqlReader("APIKey_ServicePay")) Then
                    APIKey_ServicePay = SqlReader("APIKey_ServicePay")
                End If
                If Not IsDBNull(SqlReader("Merchant_ServicePay")) Then
                    Merchant_ServicePay = SqlReader("Merchant_ServicePay")
                End If
                If Not IsDBNull(SqlReader("SecretKey_ServicePay")) Then
                    SecretKey_ServicePay = SqlReader("SecretKey_ServicePay")
                End If
                If Not IsDBNull(SqlReader("URL_ServicePay")) Then
                    BaseUrl = SqlReader("URL_ServicePay")
                End If
                ' Must mirror the query choice: reading these columns when Aspe is below 100 would
                ' fail, because the ServicePay query does not select them.
                If Aspe > 100 Then
                    If Not IsDBNull(SqlReader("URL_SmallPay")) Then
                        BaseUrl_SmallPay = SqlReader("URL_SmallPay")
                    End If
                    If Not IsDBNull(SqlReader("ID_SmallPay")) Then
                        uniqueId_SmallPay = SqlReader("ID_SmallPay")
                    End If
                    If Not IsDBNull(SqlReader("Merchant_SmallPay")) Then
                        Merchant_SmallPay = SqlReader("Merchant_SmallPay")
                    End If
                    If Not IsDBNull(SqlReader("Dominio_SmallPay")) Then
                        Dominio_SmallPay = SqlReader("Dominio_SmallPay")
                    End If
                End If
                If Not IsDBNull(SqlReader("Cd_Iva")) Then
                    Cd_Iva = SqlReader("Cd_Iva")
                End If
                If Not IsDBNull(SqlReader("Obbligo_Doc_Associati")) Then
                    Obbligo_Doc_Associati = SqlReader("Obbligo_Doc_Associati")
                End If
                If Not IsDBNull(SqlReader("Cd_Iva_MoneyC")) Then
                    Cd_Iva_MoneyC = SqlReader("Cd_Iva_MoneyC")
                End If
                If Not IsDBNull(SqlReader("Codice_Operatore_Incassi")) Then
                    Codice_Operatore_Incassi = SqlReader("Codice_Operatore_Incassi")
                End If
                If Not IsDBNull(SqlReader("DesOperatore")) Then
                    DesOperatore = SqlReader("DesOperatore")
                End If
                If Not IsDBNull(SqlReader("Codice_Cliente_Fittizio")) Then
                    Codice_Cliente_Fittizio = SqlReader("Codice_Cliente_Fittizio")
                End If
                If Not IsDBNull(SqlReader("Codice_Centro")) Then
                    Codice_Centro = SqlReader("Codice_Centro")
                End If
                If Not IsDBNull(SqlReader("EMail_Tipo")) Then
                    EMail_Tipo = SqlReader("EMail_Tipo")
                End If
                If Not IsDBNull(SqlReader("EMail_Nome_Mittente")) Then
                    EMail_Nome_Mittente = SqlReader("EMail_Nome_Mittente")
                End If
                If Not IsDBNull(SqlReader("EMail_Indirizzo_Mittente")) Then
                    EMail_Indirizzo_Mittente = SqlReader("EMail_Indirizzo_Mittente")
                End If
                If Not IsDBNull(SqlReader("SMTP_Server")) Then
                    SMTP_Server = SqlReader("SMTP_Server")
                End If
                If Not IsDBNull(SqlReader("SMTP_User")) Then
                    SMTP_User = SqlReader("SMTP_User")
                End If
                If Not IsDBNull(SqlReader("SMTP_Pwd")) Then
                    SMTP_Pwd = SqlReader("SMTP_Pwd")
                End If
                If Not IsDBNull(SqlReader("SMTP_Port")) Then
                    SMTP_Port = SqlReader("SMTP_Port")
                End If
                If Not IsDBNull(SqlReader("SMTP_SSL")) Then
                    SMTP_SSL = SqlReader("SMTP_SSL")
                End If
                If Not IsDBNull(SqlReader("Cd_Modello_Invio_Doc")) Then
                    Cd_Modello = SqlReader("Cd_Modello_Invio_Doc")
                End If
                If Not IsDBNull(SqlReader("Multi_Cassa")) Then
                    Multi_Cassa = SqlReader("Multi_Cassa")
                End If


            Loop

            ' Closed before any later command runs, so the handler methods start with no reader
            ' left open from this step.
            SqlReader.Close()
            SqlReader = Nothing

            ' Each mode validates only its own credentials. ServicePay needs the API key, secret
            ' key and base URL, while the merchant code is not checked.
            If Aspe < 100 Then
                If Nullo_Vuoto(APIKey_ServicePay) = True Or Nullo_Vuoto(SecretKey_ServicePay) = True Or Nullo_Vuoto(BaseUrl) = True Then
                    WriteToFile(Date.Now.ToString & " - " & "Impossibile avviare ALDELIX Pay" & vbCrLf & "Verificare le impostazioni.", LogFile)
                    Environment.ExitCode = -1
                    Close()
                    Exit Sub
                End If
            End If
            ' SmallPay needs its ID, URL, merchant and domain, and also working mail settings.
            ' With EMail_Tipo at 2, for example, start-up stops here with exit code -1.
            If Aspe > 100 Then
                If Nullo_Vuoto(uniqueId_SmallPay) = True Or Nullo_Vuoto(BaseUrl_SmallPay) = True Or Nullo_Vuoto(Merchant_SmallPay) = True Or Nullo_Vuoto(Dominio_SmallPay) = True Then
                    WriteToFile(Date.Now.ToString & " - " & "Impossibile avviare ALDELIX Pay" & vbCrLf & "Verificare le impostazioni.", LogFile)
                    Environment.ExitCode = -1
                    Close()
                    Exit Sub
                End If

                If EMail_Tipo <> 1 Or Nullo_Vuoto(EMail_Nome_Mittente) = True Or Nullo_Vuoto(EMail_Indirizzo_Mittente) = True Or Nullo_Vuoto(SMTP_Server) = True Then
                    WriteToFile(Date.Now.ToString & " - " & "Impossibile avviare ALDELIX Pay" & vbCrLf & "Verificare le impostazioni della posta elettronica.", LogFile)
                    Environment.ExitCode = -1
                    Close()
                    Exit Sub
                End If

            End If

            WriteToFile(Date.Now.ToString & " - " & "Avviato ALDELIX Pay " & vbCrLf, LogFile)

            ' Keeps only the first character of the Version column, so "8.1" becomes "8"; an empty
            ' or missing value falls back to "7".
            Versione_Aldelix = DLookupQ("Version", "ImpostazioniBW", Nothing, Nothing)
            If Not Nullo_Vuoto(Versione_Aldelix) Then
                Versione_Aldelix = Strings.Left(Versione_Aldelix, 1)
            Else
                Versione_Aldelix = "7"
            End If

            ' SmallPay codes are the ServicePay codes plus 100. For example, Aspe 105 matches 105
            ' To 107, becomes 5 and is passed as 5 to Gestione_SmallPay. A code matching neither
            ' case calls no handler and leaves RetVal at 0.
            Select Case Aspe
                Case 1 To 8, 10, 22
                    RetVal = Gestione_ServicePay(Aspe, CD_CASSA, Scadenze_Raggruppate, Reparto)
                Case 101, 102, 105 To 107, 111, 122
                    Aspe = Aspe - 100
                    RetVal = Gestione_SmallPay(Aspe, CD_CASSA, Scadenze_Raggruppate, Reparto)
            End Select

            ' Any value other than -1 counts as success here: RetVal 0 and RetVal 3 both log
            ' "Elaborazione completata".
            If RetVal = 0 Or Not (RetVal = -1) Then
                LblMessaggi.Text = "Elaborazione completata"
                WriteToFile(Date.Now.ToString & " - " & "Elaborazione completata." & vbCrLf, LogFile)
            ElseIf RetVal = -1 Then
                WriteToFile(Date.Now.ToString & " - " & "Elaborazione non riuscita." & vbCrLf, LogFile)
                LblMessaggi.Text = "Elaborazione non riuscita."
            End If

            ' Lets the label repaint and keeps the result visible for three seconds before the
            ' form closes.
            Application.DoEvents()
            Threading.Thread.Sleep(3000)
            Close()

            ' Passes the handler's return value straight out as the process exit code, so callers
            ' see the same -1 or other value the handler produced.
            Environment.ExitCode = RetVal
        Catch ex As Exception
            WriteToFile(Date.Now.ToString & " - " & ex.Message & vbCrLf, LogFile)
            WriteToFile(Date.Now.ToString & " - " & "Elaborazione non riuscita." & vbCrLf, LogFile)
            Application.DoEvents()
            Threading.Thread.Sleep(3000)
            Me.Close()
            Environment.ExitCode = -1
            Exit Sub
        End Try



    End Sub


End Class
