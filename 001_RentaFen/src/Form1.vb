Imports System
Imports System.IO
Imports MimeKit
Imports MailKit
Imports MailKit.Search
Imports MailKit.Net.Smtp
Imports MimeKit.Utils
Imports MimeKit.Cryptography
Imports System.Data.SqlClient
Imports System.ComponentModel

''' <summary>
''' Form that works as an unattended batch mailer. Load reads the command line and opens two
''' database connections, then a one-shot timer calls Avvia_Invio_Mail. That method reads the SMTP
''' settings and the queued rows from wTmp_Mailing, fills each row's template and hands it to
''' InviaMail. The tick then closes the form and uses the batch result as the process exit code. The
''' SMTP settings, sender, shared message and log path are fields because they are set in one method
''' and read in another.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Connection used for the settings, the count, the update and the main queued-row reader; it
    ''' stays busy with an open reader for the whole send loop.
    ''' </summary>
    Dim dbConnection As SqlConnection = New SqlConnection
    ''' <summary>
    ''' Second connection on the same string, used only for the per-message INSERT. A SqlConnection
    ''' without multiple active result sets cannot run another command while dbConnection still has
    ''' its reader open.
    ''' </summary>
    Dim dbConnection1 As SqlConnection = New SqlConnection
    ''' <summary>
    ''' Sender name and address from settings, built once per batch; InviaMail copies it into each
    ''' message's From list.
    ''' </summary>
    Dim author As MailboxAddress
    ''' <summary>
    ''' Message currently being built; it is shared so ClearMimeObject can empty it after a
    ''' successful send.
    ''' </summary>
    Dim mex As MimeMessage
    ''' <summary>
    ''' SMTP connection data filled from Impostazioni_Funzionamento by Avvia_Invio_Mail and read by
    ''' InviaMail for every message; SMTP_Port falls back to 25, and SMTP_SSL selects the protocol
    ''' and whether encryption is negotiated.
    ''' </summary>
    Dim SMTP_Server As String
    Dim SMTP_User As String
    Dim SMTP_PWD As String
    Dim SMTP_Port As Integer
    Dim SMTP_SSL As Integer
    ''' <summary>
    ''' Semicolon-separated file paths from the second command-line argument; the same files are
    ''' attached to every message, and paths that don't exist are skipped.
    ''' </summary>
    Dim Allegati As String
    ''' <summary>
    ''' Optional third argument; when non-empty, both the count and the mailing query are restricted
    ''' to that client code.
    ''' </summary>
    Dim Codice_Cliente_Par As String
    ''' <summary>
    ''' Log path in the application folder; WriteToFile appends to it.
    ''' </summary>
    Dim LogFile As String

    ''' <summary>
    ''' Reads the arguments, prepares the log, opens both connections and arms the timer. Any
    ''' failure here sets a nonzero exit code and closes the form before the timer can start.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim str() As String = System.Environment.GetCommandLineArgs()
        Dim Connessione_stringa As String = Nothing

        LogFile = Application.StartupPath + "\RentaFen.log"

        ' Appending an empty string creates the log file if it is missing, without changing its
        ' content, so the folder is written to before any real entry.
        Try
            WriteToFile("", LogFile)
        Catch ex As IO.IOException
            Console.WriteLine("Errore durante l'inizializzazione del file di log")
            Console.WriteLine(ex.Message)
            If ex.InnerException IsNot Nothing Then
                Console.WriteLine(ex.InnerException.Message)
            End If
            MsgBox("Errore durante l'inizializzazione del file di log")
            ' -2 marks a log set-up failure, distinct from the exit code 1 used for argument and
            ' connection errors.
            Environment.ExitCode = -2
            Return
        End Try

        WriteToFile(Now.ToString() + " - Avviato ALDELIX E-Mail " + vbNewLine, LogFile)

        str = System.Environment.GetCommandLineArgs()

        ' Arguments are positional: index 0 is the executable, 1 the connection string, 2 the
        ' attachment list and 3 the client code. Anything beyond 3 is ignored, and with fewer
        ' arguments the remaining fields stay Nothing.
        For i = 1 To UBound(str)
            Select Case i
                Case 1
                    Connessione_stringa = str(i)
                Case 2
                    Allegati = str(i)
                Case 3
                    Codice_Cliente_Par = str(i)
            End Select
        Next

        ' VB string comparison treats Nothing as equal to "", so this catches both a missing and
        ' an empty first argument.
        If Connessione_stringa = "" Then
            MsgBox("Impossibile avviare l'applicazione.", MsgBoxStyle.OkOnly, "ALDELIX EMail")
            Environment.ExitCode = 1
            Close()
            Return
        End If

        ' Both connections must be open before the timer fires, because Avvia_Invio_Mail uses them
        ' without opening them.
        Try
            dbConnection.ConnectionString = Connessione_stringa
            dbConnection.Open()
            dbConnection1.ConnectionString = Connessione_stringa
            dbConnection1.Open()

            LblMessaggi.Text = ""

            ' The send starts from the timer rather than here so Load can return and the form can
            ' show its progress bar and label. With an interval of 1000 ms the batch begins about
            ' one second after start-up.
            Timer1.Interval = 1000
            Timer1.Enabled = True
            Timer1.Start()

        Catch ex As SqlException
            ' A connection failure ends the run with exit code 1, and the SQL message is logged.
            MsgBox("Errore di connessione", , "SQL Exception Error")
            WriteToFile(Now.ToString() + " - ERRORE di connessione " + ex.Message + vbNewLine, LogFile)
            dbConnection.Close()
            Environment.ExitCode = 1
            Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Errore")
            WriteToFile(Now.ToString() + " - " + ex.Message + vbNewLine, LogFile)
            Environment.ExitCode = 1
            Close()
        End Try

    End Sub

    ''' <summary>
    ''' Runs one whole batch and returns its exit code. It returns 1 for missing settings or any
    ''' exception, otherwise the result of the last InviaMail call (0 sent, -1 failed), or 0 when no
    ''' row qualifies. Order: settings, then the row count for the progress bar, then the Email_CC
    ''' refresh, then each row is read, merged into its template and sent.
    ''' </summary>
    Private Function Avvia_Invio_Mail() As Integer

        Dim Mittente_Nome_db As String = Nothing
        Dim Mittente_EMail_db As String = Nothing
        Dim Testo_Messaggio As String = Nothing
        Dim Oggetto_Messaggio As String = Nothing
        Dim MailUtente As String = Nothing
        Dim NomeUtente As String = Nothing
        Dim CognomeUtente As String = Nothing
        Dim NomeDestinatario As String = Nothing
        Dim Abbonamento As String = Nothing
        Dim Quota_Abbonamento As String = Nothing
        Dim MailCC As String = Nothing
        Dim Certificato As String = Nothing
        Dim Assicurazione As String = Nothing
        Dim Scadenza4 As String = Nothing
        Dim Scadenza5 As String = Nothing
        Dim Scadenza6 As String = Nothing
        Dim Inizio_Abbonamento As String = Nothing
        Dim Importo_Abbonamento As String = Nothing
        Dim Codice_Cliente As String = Nothing
        Dim Password As String = Nothing
        Dim ID_Utente As String = Nothing
        Dim Voucher As String = Nothing
        Dim Coupon As String = Nothing
        Dim Scadenza_Coupon As String = Nothing
        Dim Note_Coupon As String = Nothing
        Dim Nome_Coupon As String = Nothing
        Dim IDGCard As String = Nothing
        Dim ScadenzaGCard As String = Nothing
        Dim NomeGCard As String = Nothing
        Dim ImportoGCard As String = Nothing
        Dim DesAbbonamento As String = Nothing

        ' One adapter and two commands are reused for every statement. oCommand runs on
        ' dbConnection and oCommand1 on dbConnection1, and each new query reassigns CommandText
        ' and its parameters.
        Dim adapter As SqlDataAdapter = New SqlDataAdapter()
        Dim dbReader As SqlDataReader
        Dim oCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim oCommand1 As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim sSQL As String = Nothing

        Dim iEsito As Integer
        Dim TotMailScadenza As Integer
        Dim NumeroMail As Integer
        Dim Formato_Messaggio As Integer
        Dim Des_Appuntamento As String = Nothing

        Try

            oCommand.Connection = dbConnection
            oCommand.CommandType = CommandType.Text
            oCommand1.Connection = dbConnection1
            oCommand1.CommandType = CommandType.Text

            ' Only the first row of the settings table is used. With no row at all, every variable
            ' stays Nothing and the check after the loop stops the batch.
            sSQL = "SELECT TOP 1 EMail_Nome_Mittente, EMail_Indirizzo_Mittente, SMTP_Server, SMTP_User, SMTP_Pwd, SMTP_Port, SMTP_SSL " &
                   " FROM Impostazioni_Funzionamento "

            oCommand.CommandText = sSQL
            adapter.SelectCommand = oCommand

            dbReader = adapter.SelectCommand.ExecuteReader

            While dbReader.Read()

                If Nullo_Vuoto(dbReader(0)) = False Then
                    Mittente_Nome_db = CStr(dbReader(0))
                End If
                If Nullo_Vuoto(dbReader(1)) = False Then
                    Mittente_EMail_db = CStr(dbReader(1))
                End If
                If Nullo_Vuoto(dbReader(2)) = False Then
                    SMTP_Server = CStr(dbReader(2))
                End If
                If Nullo_Vuoto(dbReader(3)) = False Then
                    SMTP_User = CStr(dbReader(3))
                End If
                If Nullo_Vuoto(dbReader(4)) = False Then
                    SMTP_PWD = CStr(dbReader(4))
                End If
                ' A null or zero port falls back to 25, so port 0 never reaches Connect.
                If Nullo_Vuoto(dbReader(5)) = False AndAlso CInt(dbReader(5)) <> 0 Then
                    SMTP_Port = CInt(dbReader(5))
                    Else
                    SMTP_Port = 25
                End If
                If Nullo_Vuoto(dbReader(6)) = False Then
                    SMTP_SSL = CInt(dbReader(6))
                End If

            End While

            dbReader.Close()
            dbReader = Nothing

            ' Nothing compares equal to "" here, so a missing row or a null column gives the same
            ' exit code 1 as an empty value; user, password, port and SSL are optional.
            If (Mittente_Nome_db = "") Or (Mittente_EMail_db = "") Or (SMTP_Server = "") Then
                MessageBox.Show("Impostazioni mancanti")
                Environment.ExitCode = 1
                Close()
                Return 1
            End If

            ' This filter must match the one on the main query below, because the count becomes
            ' the progress bar maximum and the "n of total" label.
            sSQL = "SELECT Count(*) " &
                     " FROM wTmp_Mailing " &
                     " WHERE Conferma<>0 AND Not Email IS Null AND Email<>'' "

            ' The client code is passed as a parameter rather than concatenated. The collection is
            ' cleared first because the same command object is reused.
            If Nullo_Vuoto(Codice_Cliente_Par) = False Then
                sSQL = sSQL & " AND Codice_Cliente=@Codice_Cliente_Par"
                oCommand.Parameters.Clear()
                oCommand.Parameters.AddWithValue("@Codice_Cliente_Par", Codice_Cliente_Par)
            End If

            oCommand.CommandText = sSQL
            adapter.SelectCommand = oCommand

            dbReader = adapter.SelectCommand.ExecuteReader

            While dbReader.Read()
                ' Count(*) yields exactly one row, so this assignment runs once.
                TotMailScadenza = CInt(dbReader(0))
            End While

            dbReader.Close()
            dbReader = Nothing

            ProgressBar1.Maximum = TotMailScadenza
            ProgressBar1.Minimum = 0
            ProgressBar1.Value = 0

            LblMessaggi.Text = ""

            author = New MailboxAddress(Mittente_Nome_db, Mittente_EMail_db)

            'Campo Email_CC non presente su tabella Tmp_Mailing
            sSQL = "UPDATE wTmp_Mailing " &
                     " SET Email_CC=Anagrafica_Clienti.Email_CC " &
                     " FROM wTmp_Mailing " &
                     "INNER JOIN Anagrafica_Clienti ON wTmp_Mailing.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente "

            ' Must run before the main SELECT because that query reads Email_CC. It updates every
            ' queued row with a matching client, regardless of the client-code filter.
            oCommand.CommandText = sSQL
            oCommand.ExecuteNonQuery()

            ' Columns 0 to 17 are read by position below and the rest by name, so inserting a
            ' column before Codice_Coupon would shift the positional reads.
            sSQL = "SELECT Cognome, Nome, Email, Testo_Messaggio, Oggetto_Messaggio, Codice_Cliente, " &
                            "Data_Scadenza1, " &
                            "Data_Scadenza2, " &
                            "Data_Scadenza3, " &
                            "Formato_Messaggio, " &
                            "DesAppuntamento, " &
                            "Data_Scadenza4, " &
                            "Data_Scadenza5, " &
                            "Data_Scadenza6, " &
                            "Data_Scadenza7, " &
                            "Cliente_Pwd, Cliente_User, " &
                            "Voucher, " &
                            "Codice_Coupon, Scadenza_Coupon, Note_Coupon, Nome_Coupon, " &
                            "Codice_GCard, Scadenza_GCard, Nome_GCard, Importo_GCard, " &
                            "DesAbbonamento, " &
                            "Email_CC, " &
                            "Data_Scadenza8, " &
                            "Importo " &
                     " FROM wTmp_Mailing " &
                     " WHERE Conferma<>0 AND Not Email IS Null AND Email<>'' "
            If Nullo_Vuoto(Codice_Cliente_Par) = False Then
                sSQL = sSQL & " AND Codice_Cliente=@Codice_Cliente_Par"
                oCommand.Parameters.Clear()
                oCommand.Parameters.AddWithValue("@Codice_Cliente_Par", Codice_Cliente_Par)
            End If

            oCommand.CommandText = sSQL
            adapter.SelectCommand = oCommand

            ' The counter starts at 1 so the first message shows as "Messaggio 1 di N" and matches
            ' the progress bar value.
            NumeroMail = 1
            dbReader = adapter.SelectCommand.ExecuteReader

            ' InviaMail only ever returns 0 or -1, so the iEsito test never ends the loop early; a
            ' failed send just skips the INSERT and the batch goes on.
            While (dbReader.Read() And iEsito <= 0)

                ' Every column is tested through Nullo_Vuoto on its string form. Most fields get
                ' "" when empty, so no value carries over from the previous row. Email, subject
                ' and client code have no Else branch, so an empty value there keeps the earlier
                ' row's value.
                If Nullo_Vuoto(dbReader.Item(0).ToString()) = False Then
                    CognomeUtente = CStr(dbReader(0))
                Else
                    CognomeUtente = ""
                End If
                If Nullo_Vuoto(dbReader.Item(1).ToString()) = False Then
                    NomeUtente = CStr(dbReader(1))
                Else
                    NomeUtente = ""
                End If
                If Nullo_Vuoto(dbReader.Item(2).ToString()) = False Then
                    MailUtente = CStr(dbReader(2))
                End If
                If Nullo_Vuoto(dbReader.Item(3).ToString()) = False Then
                    Testo_Messaggio = CStr(dbReader(3))
                Else
                    Testo_Messaggio = ""
                End If
                If Nullo_Vuoto(dbReader.Item(4).ToString()) = False Then
                    Oggetto_Messaggio = CStr(dbReader(4))
                End If
                If Nullo_Vuoto(dbReader.Item(5).ToString()) = False Then
                    Codice_Cliente = CStr(dbReader(5))
                End If
                If Nullo_Vuoto(dbReader.Item(6).ToString()) = False Then
                    ' Dates become day-month-year text, with a two-digit day and month and a
                    ' four-digit year, before going into the template.
                    Abbonamento = Format(dbReader(6), "dd-MM-yyyy")
                Else
                    Abbonamento = ""
                End If
                If Nullo_Vuoto(dbReader.Item(7).ToString()) = False Then
                    Quota_Abbonamento = Format(dbReader(7), "dd-MM-yyyy")
                Else
                    Quota_Abbonamento = ""
                End If
                If Nullo_Vuoto(dbReader.Item(8).ToString()) = False Then
                    Certificato = Format(dbReader(8), "dd-MM-yyyy")
                Else
                    Certificato = ""
                End If
                ' Message format: 1 is plain text and 2 is HTML; null defaults to 1.
                If Nullo_Vuoto(dbReader(9)) = False Then
                    Formato_Messaggio = CInt(dbReader(9))
                Else
                    Formato_Messaggio = 1
                End If
                If Nullo_Vuoto(dbReader.Item(10).ToString()) = False Then
                    Des_Appuntamento = CStr(dbReader(10))
                Else
                    Des_Appuntamento = ""
                End If
                If Nullo_Vuoto(dbReader.Item(11).ToString()) = False Then
                    Assicurazione = Format(dbReader(11), "dd-MM-yyyy")
                Else
                    Assicurazione = ""
                End If
                If Nullo_Vuoto(dbReader.Item(12).ToString()) = False Then
                    Scadenza4 = Format(dbReader(12), "dd-MM-yyyy")
                Else
                    Scadenza4 = ""
                End If
                If Nullo_Vuoto(dbReader.Item(13).ToString()) = False Then
                    Scadenza5 = Format(dbReader(13), "dd-MM-yyyy")
                Else
                    Scadenza5 = ""
                End If
                If Nullo_Vuoto(dbReader.Item(14).ToString()) = False Then
                    Scadenza6 = Format(dbReader(14), "dd-MM-yyyy")
                Else
                    Scadenza6 = ""
                End If
                If Nullo_Vuoto(dbReader.Item(15).ToString()) = False Then
                    Password = dbReader.Item(15).ToString
                Else
                    Password = ""
                End If
                If Nullo_Vuoto(dbReader.Item(16).ToString()) = False Then
                    ID_Utente = dbReader.Item(16).ToString
                Else
                    ID_Utente = ""
                End If
                If Nullo_Vuoto(dbReader.Item(17).ToString()) = False Then
                    Voucher = dbReader.Item(17).ToString
                Else
                    Voucher = ""
                End If
                If Nullo_Vuoto(dbReader.Item("Codice_Coupon").ToString()) = False Then
                    Coupon = dbReader.Item("Codice_Coupon").ToString
                Else
                    Coupon = ""
                End If
                If Nullo_Vuoto(dbReader.Item("Scadenza_Coupon").ToString()) = False Then
                    Scadenza_Coupon = Format(dbReader.Item("Scadenza_Coupon"), "dd-MM-yyyy")
                Else
                    Scadenza_Coupon = ""
                End If
                If Nullo_Vuoto(dbReader.Item("Note_Coupon").ToString()) = False Then
                    Note_Coupon = dbReader.Item("Note_Coupon").ToString
                Else
                    Note_Coupon = ""
                End If
                If Nullo_Vuoto(dbReader.Item("Nome_Coupon").ToString()) = False Then
                    Nome_Coupon = dbReader.Item("Nome_Coupon").ToString
                Else
                    Nome_Coupon = ""
                End If
                If Nullo_Vuoto(dbReader.Item("Codice_GCard").ToString()) = False Then
                    IDGCard = dbReader.Item("Codice_GCard").ToString
                Else
                    IDGCard = ""
                End If
                If Nullo_Vuoto(dbReader.Item("Scadenza_GCard").ToString()) = False Then
                    ScadenzaGCard = Format(dbReader.Item("Scadenza_GCard"), "dd-MM-yyyy")
                Else
                    ScadenzaGCard = ""
                End If
                If Nullo_Vuoto(dbReader.Item("Nome_GCard").ToString()) = False Then
                    NomeGCard = dbReader.Item("Nome_GCard").ToString
                Else
                    NomeGCard = ""
                End If
                If Nullo_Vuoto(dbReader.Item("Importo_GCard").ToString()) = False Then
                    ' Two decimal places, e.g. 50 becomes "50.00", with separators taken from the
                    ' current culture.
                    ImportoGCard = FormatNumber(dbReader.Item("Importo_GCard"), 2)
                Else
                    ImportoGCard = ""
                End If
                If Nullo_Vuoto(dbReader.Item("DesAbbonamento").ToString()) = False Then
                    DesAbbonamento = dbReader.Item("DesAbbonamento").ToString
                Else
                    DesAbbonamento = ""
                End If
                If Nullo_Vuoto(dbReader.Item("EMail_CC").ToString()) = False Then
                    MailCC = CStr(dbReader.Item("EMail_CC"))
                Else
                    MailCC = ""
                End If
                If Nullo_Vuoto(dbReader.Item("Data_Scadenza8").ToString()) = False Then
                    Inizio_Abbonamento = Format(dbReader.Item("Data_Scadenza8"), "dd-MM-yyyy")
                Else
                    Inizio_Abbonamento = ""
                End If
                If Nullo_Vuoto(dbReader.Item("Importo")) = False Then
                    ' The pattern prefixes a euro sign and groups thousands. For example, 1234.5
                    ' gives "€ 1,234.50" under a culture with comma grouping and dot decimals.
                    Importo_Abbonamento = Format(dbReader.Item("Importo"), "€ #,##0.00")
                Else
                    Importo_Abbonamento = ""
                End If

                ' The name is lower-cased and then its first character upper-cased, e.g. "ABC"
                ' gives "Abc". Unlike the other tokens, %nome% is replaced only when the name is
                ' non-empty, so an empty name leaves the token in the text.
                If Nullo_Vuoto(NomeUtente) = False Then
                    NomeUtente = LCase(NomeUtente)
                    NomeUtente = UCase(NomeUtente.Substring(0, 1)) & Mid(NomeUtente, 2, Len(NomeUtente) - 1)
                    Testo_Messaggio = Replace(Testo_Messaggio, "%nome%", NomeUtente)
                End If

                ' Same capitalisation as the first name; an empty surname leaves %cognome% in the
                ' text.
                If Nullo_Vuoto(CognomeUtente) = False Then
                    CognomeUtente = LCase(CognomeUtente)
                    CognomeUtente = UCase(CognomeUtente.Substring(0, 1)) & Mid(CognomeUtente, 2, Len(CognomeUtente) - 1)
                    Testo_Messaggio = Replace(Testo_Messaggio, "%cognome%", CognomeUtente)
                End If

                ' Each remaining token is replaced by its value or removed, so none of them
                ' reaches the recipient literally. Replace compares in binary mode by default, so
                ' tokens must appear in the template exactly in this lower-case spelling.
                If Nullo_Vuoto(Abbonamento) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%abbonamento%", Abbonamento)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%abbonamento%", "")
                End If

                If Nullo_Vuoto(Quota_Abbonamento) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%quota%", Quota_Abbonamento)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%quota%", "")
                End If

                If Nullo_Vuoto(Certificato) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%certificato%", Certificato)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%certificato%", "")
                End If

                If Nullo_Vuoto(Des_Appuntamento) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%appuntamento%", Des_Appuntamento)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%appuntamento%", "")
                End If

                If Nullo_Vuoto(Assicurazione) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%assicurazione%", Assicurazione)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%assicurazione%", "")
                End If

                If Nullo_Vuoto(Scadenza4) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%scadenza4%", Scadenza4)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%scadenza4%", "")
                End If

                If Nullo_Vuoto(Scadenza5) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%scadenza5%", Scadenza5)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%scadenza5%", "")
                End If

                If Nullo_Vuoto(Scadenza6) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%scadenza6%", Scadenza6)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%scadenza6%", "")
                End If

                If Nullo_Vuoto(Inizio_Abbonamento) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%inizio abbonamento%", Inizio_Abbonamento)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%inizio abbonamento%", "")
                End If

                If Nullo_Vuoto(Importo_Abbonamento) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%importo abbonamento%", Importo_Abbonamento)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%importo abbonamento%", "")
                End If

                If Nullo_Vuoto(Password) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%password%", Password)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%password%", "")
                End If

                If Nullo_Vuoto(ID_Utente) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%id_utente%", ID_Utente)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%id_utente%", "")
                End If

                If Nullo_Vuoto(Voucher) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%voucher%", Voucher)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%voucher%", "")
                End If

                If Nullo_Vuoto(Coupon) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%coupon%", Coupon)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%coupon%", "")
                End If

                If Nullo_Vuoto(Scadenza_Coupon) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%scadenza coupon%", Scadenza_Coupon)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%scadenza coupon%", "")
                End If

                If Nullo_Vuoto(Note_Coupon) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%note coupon%", Note_Coupon)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%note coupon%", "")
                End If

                If Nullo_Vuoto(Nome_Coupon) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%nome coupon%", Nome_Coupon)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%nome coupon%", "")
                End If

                If Nullo_Vuoto(IDGCard) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%gift card%", IDGCard)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%gift card%", "")
                End If

                If Nullo_Vuoto(ScadenzaGCard) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%scadenza gift card%", ScadenzaGCard)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%scadenza gift card%", "")
                End If

                If Nullo_Vuoto(NomeGCard) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%nome gift card%", NomeGCard)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%nome gift card%", "")
                End If

                If Nullo_Vuoto(ImportoGCard) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%importo gift card%", ImportoGCard)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%importo gift card%", "")
                End If

                If Nullo_Vuoto(DesAbbonamento) = False Then
                    Testo_Messaggio = Replace(Testo_Messaggio, "%des abbonamento%", DesAbbonamento)
                Else
                    Testo_Messaggio = Replace(Testo_Messaggio, "%des abbonamento%", "")
                End If

                ' Display name for the To header, e.g. "Abc" and "Def" give "Abc Def"; with both
                ' empty it is a single space.
                NomeDestinatario = NomeUtente + " " + CognomeUtente

                ' The loop runs on the UI thread inside the timer tick, so DoEvents lets the form
                ' repaint the progress bar and label between messages.
                Application.DoEvents()

                ProgressBar1.Value = NumeroMail
                LblMessaggi.Text = "Messaggio " & NumeroMail & " di " & TotMailScadenza
                Application.DoEvents()

                iEsito = InviaMail(Testo_Messaggio, Oggetto_Messaggio, MailUtente, MailCC, NomeDestinatario, Formato_Messaggio)
                If (iEsito = 0) Then
                    ' A successful send records the client code in wTmp_ClientiEta_SQL through the
                    ' second connection, because dbConnection is still held by the open reader. If
                    ' passes "" when no code has been read yet.
                    sSQL = "INSERT INTO wTmp_ClientiEta_SQL (Codice) " &
                                " SELECT @Codice"

                    oCommand1.CommandText = sSQL
                    oCommand1.Parameters.Clear()
                    oCommand1.Parameters.AddWithValue("@Codice", If(Codice_Cliente, ""))
                    oCommand1.ExecuteNonQuery()
                End If

                NumeroMail = NumeroMail + 1
            End While

            dbReader.Close()
            dbReader = Nothing

            ' Returns the outcome of the last message only; for example, three rows with results
            ' 0, -1, 0 give 0.
            Avvia_Invio_Mail = iEsito

        Catch ex As Exception
            ' Any exception in the batch is shown, logged and mapped to exit code 1. INSERTs
            ' already made for sent rows remain.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Errore")
            WriteToFile(Now.ToString() + " - " + ex.Message + vbNewLine, LogFile)
            Avvia_Invio_Mail = 1
        End Try

    End Function

    ''' <summary>
    ''' Builds and sends one message over a new SMTP connection and returns 0 on success or -1 on
    ''' any failure; errors are logged instead of raised. Plain text (format 1) is used as is. HTML
    ''' (format 2) is rewritten so local images become inline cid: resources and anchors become
    ''' their bare target.
    ''' </summary>
    Private Function InviaMail(ByVal Messaggio As String, _
                              ByVal Oggetto As String, _
                              ByVal IndirizzoDest As String, _
                              ByVal IndirizzoDest_CC As String, _
                              ByVal NomeDest As String, _
                              ByVal Formato_EMail As Integer) As Integer

        Dim AllegatoMail As String = Nothing
        Dim Messaggio_Senza_BaseURL As String = Nothing
        Dim Messaggio_Senza_BaseURL_tmp As String = Nothing
        Dim ImmagineMail As String = Nothing
        Dim SorgenteImmagine As String = Nothing
        Dim NomeLink As String = Nothing
        Dim k As Integer = Nothing
        Dim n As Integer = Nothing
        Dim LinkCodice As String = Nothing
        Dim LinkNome As String = Nothing
        Dim PosFormat As Integer = Nothing
        Dim client As SmtpClient = Nothing

        Try

            WriteToFile(Now.ToString() + " - Creazione email in corso..." + vbNewLine, LogFile)

            Dim addrTo As MailboxAddress
            ' The recipient must parse as a System.Net.Mail.MailAddress. Otherwise the function
            ' returns -1 at once, before any SMTP work and without the closing dispose and
            ' one-second pause.
            If ValidateEmail(IndirizzoDest) Then '3aprile19
                addrTo = New MailboxAddress(NomeDest, IndirizzoDest)
            Else
                Return -1
            End If
            '
            ' *) IndirizzoDest_CC -> copia CC
            '
            Dim addrCC As MailboxAddress
            ' An invalid or empty CC is blanked, so the Cc branch below is skipped and addrCC,
            ' unassigned in that case, is never read.
            If ValidateEmail(IndirizzoDest_CC) Then '3aprile19
                addrCC = New MailboxAddress("", IndirizzoDest_CC)
            Else
                IndirizzoDest_CC = ""
            End If

            mex = New MimeMessage()


            With mex
                .Subject = Oggetto
                ' A fresh MailboxAddress is made for each message, so the shared author object
                ' itself is never placed inside a message.
                .From.Add(New MailboxAddress(author.Name, author.Address))
                .To.Add(addrTo)
                If Nullo_Vuoto(IndirizzoDest_CC) = False Then
                    .Cc.Add(addrCC)
                End If

            End With

            Dim builder As BodyBuilder = New BodyBuilder()

            If Nullo_Vuoto(Allegati) = False Then
                ' Only paths that exist on disk are attached; e.g. "a.pdf;missing.pdf" with only
                ' a.pdf present attaches one file.
                For Each AllegatoMail In Allegati.Split(";"c)
                    If My.Computer.FileSystem.FileExists(AllegatoMail) Then
                        builder.Attachments.Add(AllegatoMail)
                    End If
                Next
            End If

            ' Any format other than 1 or 2 sets no body at all.
            If Formato_EMail = 1 Then
                builder.TextBody = Messaggio
            End If

            If Formato_EMail = 2 Then

                ' Stripping the file URL prefixes turns local references into plain paths that
                ' FileExists can check and LinkedResources can load.
                Messaggio_Senza_BaseURL = Messaggio
                Messaggio_Senza_BaseURL = Replace(Messaggio_Senza_BaseURL, "file:///", "")
                Messaggio_Senza_BaseURL = Replace(Messaggio_Senza_BaseURL, "file://", "")

                ' The scans below read this untouched copy while replacements go into
                ' Messaggio_Senza_BaseURL, so earlier edits never move the positions being
                ' searched.
                Messaggio_Senza_BaseURL_tmp = Messaggio_Senza_BaseURL

                'Ricerca Immagini
                PosFormat = 0
                n = 1

                ' For each "src=", the value begins five characters later, just past the opening
                ' quote. For `<img src="a.png">`, "src=" is at 6, PosFormat is 11 and ReadUntil
                ' returns "a.png". Assigning k past the match makes the next InStr find the
                ' following occurrence.
                For k = 1 To Len(Messaggio_Senza_BaseURL_tmp) - 1

                    If InStr(k, Messaggio_Senza_BaseURL_tmp, "src=") > 0 Then
                        PosFormat = InStr(k, Messaggio_Senza_BaseURL_tmp, "src=") + 5
                        SorgenteImmagine = ReadUntil(Messaggio_Senza_BaseURL_tmp, """", PosFormat)
                        ' %20 is decoded to a space only for the disk check and the resource path;
                        ' the text replacement still matches the original encoded source.
                        ImmagineMail = Replace(SorgenteImmagine, "%20", " ")
                        If My.Computer.FileSystem.FileExists(ImmagineMail) Then
                            NomeLink = "immagine" & CStr(n)
                            SorgenteImmagine = """" & SorgenteImmagine & """"
                            ' The source in double quotes becomes 'cid:immagine1' and so on.
                            ' Single quotes are used because all double quotes are turned into
                            ' apostrophes below.
                            Messaggio_Senza_BaseURL = Replace(Messaggio_Senza_BaseURL, SorgenteImmagine, "'cid:" & NomeLink & "'")
                            ' n counts only images found on disk. The third loop repeats the same
                            ' test in the same order, so its content IDs match these cid names.
                            n = n + 1
                        End If
                        k = PosFormat + 1
                    End If

                Next

                PosFormat = 0
                n = 1

                For k = 1 To Len(Messaggio_Senza_BaseURL_tmp) - 1

                    ' Each anchor with this exact upper-case prefix is replaced by its target. For
                    ' `<A href="u">y</A>` at position 1, "/A>" is at 15, ReadUntil returns 13
                    ' characters, and adding "</A>" rebuilds the whole anchor. From position 10,
                    ' ">" is at 12, so ReadUntil returns "u" and the anchor collapses to u.
                    If InStr(k, Messaggio_Senza_BaseURL_tmp, "<A href=") > 0 Then
                        PosFormat = InStr(k, Messaggio_Senza_BaseURL_tmp, "<A href=")
                        LinkCodice = ReadUntil(Messaggio_Senza_BaseURL_tmp, "/A>", PosFormat) + "</A>"
                        PosFormat = InStr(k, Messaggio_Senza_BaseURL_tmp, "<A href=") + 9
                        LinkNome = ReadUntil(Messaggio_Senza_BaseURL_tmp, ">", PosFormat)
                        Messaggio_Senza_BaseURL = Replace(Messaggio_Senza_BaseURL, LinkCodice, LinkNome)
                        k = PosFormat + 1
                    End If

                Next

                ' This runs after the src replacements, which search for the path in double
                ' quotes; from here on every attribute quote is an apostrophe.
                Messaggio_Senza_BaseURL = Replace(Messaggio_Senza_BaseURL, """", "'")

                'Logo ALDELIX nel testo
                Messaggio_Senza_BaseURL = Messaggio_Senza_BaseURL & _
                    "<td align='left' style='padding-top: 10px; border-top:1px #dfdfdf solid;'>" & _
                    "<span style='color: #7a7a7a; font-size: 11px; font-family: Tahoma, sans-serif;'>" & _
                    "<br /><br />Inviato con ALDELIX&copy; www.mailsuite.example</span></td>"

                'Ripristina il codice HTML per EMail
                PosFormat = 0
                n = 1

                ' Repeats the first scan's test over the same copy and adds each existing image as
                ' a linked resource. LinkedResources(n - 1) is the one just added, because items
                ' are appended in order from index 0.
                For k = 1 To Len(Messaggio_Senza_BaseURL_tmp) - 1

                    If InStr(k, Messaggio_Senza_BaseURL_tmp, "src=") > 0 Then
                        PosFormat = InStr(k, Messaggio_Senza_BaseURL_tmp, "src=") + 5
                        SorgenteImmagine = ReadUntil(Messaggio_Senza_BaseURL_tmp, """", PosFormat)
                        ImmagineMail = Replace(SorgenteImmagine, "%20", " ")
                        If My.Computer.FileSystem.FileExists(ImmagineMail) Then
                            NomeLink = "immagine" & CStr(n)
                            builder.LinkedResources.Add(ImmagineMail)
                            builder.LinkedResources(n - 1).ContentId = NomeLink
                            n = n + 1
                        End If
                        k = PosFormat + 1
                    End If

                Next
                builder.HtmlBody = Messaggio_Senza_BaseURL

            End If

            ' ToMessageBody combines the text or HTML body, the linked resources and the
            ' attachments into one MIME body.
            mex.Body = builder.ToMessageBody()

            client = New SmtpClient()

            ' Math.Abs means a negative setting selects the same protocol as its positive value;
            ' values above 5 leave the client's default protocols.
            Select Case Math.Abs(SMTP_SSL)


                Case 5
                    client.SslProtocols = System.Security.Authentication.SslProtocols.Tls12
                Case 4
                    client.SslProtocols = System.Security.Authentication.SslProtocols.Tls11
                Case 3
                    client.SslProtocols = System.Security.Authentication.SslProtocols.Tls
                Case 2
                    client.SslProtocols = System.Security.Authentication.SslProtocols.Ssl3
                Case 1
                    client.SslProtocols = System.Security.Authentication.SslProtocols.Ssl2
                Case 0
                    client.SslProtocols = System.Security.Authentication.SslProtocols.None
            End Select

            'timeout nell'invio mail
            client.Timeout = 60000

            ' Sets the delivery status notification return type to the full message rather than
            ' headers only.
            client.DeliveryStatusNotificationType = DeliveryStatusNotificationType.Full

            WriteToFile(Now.ToString() + " - Connessione al server SMTP " + SMTP_Server + "(" + CStr(SMTP_Port) + ") in corso..." + vbNewLine, LogFile)
            ' Any nonzero setting lets MailKit choose SSL-on-connect or STARTTLS from the port and
            ' server (Auto); zero forces an unencrypted connection.
            If SMTP_SSL <> 0 Then
                client.Connect(SMTP_Server, SMTP_Port, MailKit.Security.SecureSocketOptions.Auto)
            Else
                client.Connect(SMTP_Server, SMTP_Port, MailKit.Security.SecureSocketOptions.None)
            End If
            ' Authentication happens only when both user and password are non-blank; otherwise the
            ' message is sent without logging in.
            If (Nullo_Vuoto(SMTP_User) = False And Nullo_Vuoto(SMTP_PWD) = False) Then
                WriteToFile(Now.ToString() + " - Autenticazione SMTP in corso..." + vbNewLine, LogFile)
                client.Authenticate(SMTP_User, SMTP_PWD)
            End If

            WriteToFile(Now.ToString() + " - Invio email in corso..." + vbNewLine, LogFile)
            client.Send(mex)

            System.Threading.Thread.Sleep(100)
            WriteToFile(Now.ToString() + " - Invio completato" + vbNewLine, LogFile)
            ' Disconnect(True) sends QUIT to the server before closing the connection.
            client.Disconnect(True)

            ' Only a successful send clears mex; after a failure it keeps that message's data
            ' until the next call replaces it.
            ClearMimeObject(mex)

            InviaMail = 0

        Catch ex As InvalidOperationException
            ' All four handlers do the same thing, log the message and return -1, so the caller
            ' cannot tell which step failed.
            WriteToFile(Now.ToString() + " - " + ex.Message + vbNewLine, LogFile)
            InviaMail = -1
        Catch ex As MailKit.Net.Smtp.SmtpCommandException
            WriteToFile(Now.ToString() + " - " + ex.Message + vbNewLine, LogFile)
            InviaMail = -1

        Catch ex As MailKit.Net.Smtp.SmtpProtocolException
            WriteToFile(Now.ToString() + " - " + ex.Message + vbNewLine, LogFile)
            InviaMail = -1
        Catch ex As Exception
            WriteToFile(Now.ToString() + " - " + ex.Message + vbNewLine, LogFile)
            InviaMail = -1
        End Try

        ' Reached after success or any caught failure, so every client created here is disposed.
        If client IsNot Nothing Then client.Dispose()

        ' A successful attempt takes at least 1.1 s more (100 ms plus 1000 ms), so 60 messages add
        ' over a minute on top of the send time.
        System.Threading.Thread.Sleep(1000)
    End Function

    ''' <summary>
    ''' Has the shape of an asynchronous completion handler; it only resets the shared message
    ''' through ClearMimeObject.
    ''' </summary>
    Private Sub Invio_Completato(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim Risposta As Object = e.UserState
        ClearMimeObject(mex) '2apr19

    End Sub

    ''' <summary>
    ''' Returns True for Nothing, DBNull or text that is blank after trimming. Other values are
    ''' turned into strings by Trim, e.g. 0 gives "0" and counts as not empty. If that conversion
    ''' throws, the error is shown and the result stays False.
    ''' </summary>
    Function Nullo_Vuoto(ByVal NomeVar As Object) As Boolean
        Try
            Nullo_Vuoto = False
            If NomeVar Is Nothing OrElse IsDBNull(NomeVar) Then
                Nullo_Vuoto = True
                Exit Function
            End If
            If Trim(NomeVar) = "" Then Nullo_Vuoto = True

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Errore")
        End Try
    End Function

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Stopping first makes this a one-shot timer, so the batch runs once even though it takes
        ' longer than the interval. The batch result then becomes the process exit code.
        Timer1.Stop()
        Dim ExitC As Integer = Avvia_Invio_Mail()
        Close()
        Environment.ExitCode = ExitC
    End Sub

    ''' <summary>
    ''' Returns the text from PosStart up to a delimiter, or Nothing if the delimiter is absent. For
    ''' a double quote, the length is the distance to it, so the quote is excluded. For any other
    ''' delimiter one more character is dropped, namely the '&lt;' before "/A&gt;" or the closing
    ''' quote before "&gt;".
    ''' </summary>
    Private Function ReadUntil(ByVal sIn As String, _
                           ByVal sDelim As String, _
                           ByVal PosStart As Integer) As String

        Dim w As String
        w = CStr(InStr(PosStart, sIn, sDelim))
        If CDbl(w) > 0 Then
            If sDelim = """" Then
                Return Mid(sIn, PosStart, CDbl(w) - PosStart)
            Else
                Return Mid(sIn, PosStart, CDbl(w) - 1 - PosStart)
            End If

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Appends text to the file, creating it when needed. Every exception is written to the console
    ''' instead of propagated, and the writer is closed in Finally so the file is not left open.
    ''' </summary>
    Private Sub WriteToFile(ByVal content As String, ByVal path As String)
        Dim objWriter As StreamWriter = Nothing
        Try
            objWriter = New StreamWriter(path, True)
            objWriter.Write(content)
        Catch IOExc As IOException
            Console.WriteLine(IOExc.Message)
            Console.Write(IOExc.StackTrace)
            If (IOExc.InnerException IsNot Nothing) Then
                Console.WriteLine("")
                Console.WriteLine(IOExc.InnerException.Message)
                Console.Write(IOExc.InnerException.StackTrace)
            End If
        Catch exc As Exception
            Console.WriteLine(exc.Message)
            Console.Write(exc.StackTrace)
            If (exc.InnerException IsNot Nothing) Then
                Console.WriteLine("")
                Console.WriteLine(exc.InnerException.Message)
                Console.Write(exc.InnerException.StackTrace)
            End If
        Finally
            If (objWriter IsNot Nothing) Then
                objWriter.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' An address counts as valid exactly when the System.Net.Mail.MailAddress constructor accepts
    ''' it; Nothing, "" and malformed text throw and give False.
    ''' </summary>
    Private Function ValidateEmail(strCheck As String) As Boolean
        'verifica validità mail
        Try
            Dim testAddress = New System.Net.Mail.MailAddress(strCheck)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Empties the recipients, subject and body of a message. On Error Resume Next lets each step
    ''' run even if an earlier one fails, including when oMime is Nothing.
    ''' </summary>
    Private Sub ClearMimeObject(oMime As MimeMessage)
        On Error Resume Next
        oMime.[To].Clear()
        oMime.From.Clear()
        oMime.Bcc.Clear()
        oMime.Cc.Clear()
        oMime.Subject = Nothing
        oMime.Body = Nothing
    End Sub

End Class
