' Runs a reminder that lives in the notification area, polls SQL Server agenda tables once a
' minute and announces appointments whose reminder lead time has just been reached. frmMain_Load
' reads the server, database, operating mode and a personnel code from the command line, opens the
' shared cnGlob connection and, in mode 2, loads the push endpoint settings. Timer1_Tick then
' either shows one person's matching appointment in frmMessage (mode 1) or sends every match
' across all agenda tables through Invia_Push (mode 2). ExitApplication decides whether closing
' the form really exits the program or only hides the form in the tray.
Imports System.Data.SqlClient
Imports System.IO
Public Class frmMain

    ''' <summary>
    ''' Read by frmMain_Closing: while False, every close request is cancelled and the form goes to
    ''' the tray. It is set True just before a Close that must end the program.
    ''' </summary>
    Private ExitApplication As Boolean = False

    ''' <summary>
    ''' Holds the fourth command-line argument for mode 1. In mode 2, Timer1_Tick overwrites it with
    ''' each row's code before calling Invia_Push.
    ''' </summary>
    Private Codice_Personale As String = Nothing

    ''' <summary>
    ''' 1 shows reminders for one person on screen and 2 sends push notifications for everyone. It
    ''' is set from the third argument, otherwise 1.
    ''' </summary>
    Private TipoOp As Integer
    Private IP_Push As String
    Private Centro_Push As String

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim mySrc As String
        Dim comando As String
        Dim appo As String
        Dim lettore As SqlDataReader
        Dim argomenti() As String = System.Environment.GetCommandLineArgs()

        Dim i As Integer
        Dim appoServer As String
        Dim appoDatabase As String
        Dim appoTipoOp As String

        ' Under Mono, Load comes again when ShowInTaskbar (ToolStripShouUI_Click) re-creates the handle.
        ' The form is set up once, by the Load that opened cnGlob.
        If cnGlob.State <> ConnectionState.Closed Then Exit Sub

        Try

            Me.Text = "*** ALDELIX Reminder ***"
            LabelVersion.Text = "Ver. " + GetAppVersion()

            ' Arms Timer1 at 60 seconds. A WinForms timer cannot tick until Load returns, so
            ' cnGlob is open before the first poll.
            Call SospendiTimer(False)

            argomenti = System.Environment.GetCommandLineArgs()

            ' Positional arguments are 1 server, 2 database, 3 operating mode and 4 personnel
            ' code. Index 0 is the executable path and anything past 4 is ignored, so with fewer
            ' arguments the remaining locals stay Nothing.
            For i = 1 To UBound(argomenti)
                Select Case i
                    Case 1
                        appoServer = argomenti(i)
                    Case 2
                        appoDatabase = argomenti(i)
                    Case 3
                        appoTipoOp = argomenti(i)
                    Case 4
                        Codice_Personale = argomenti(i)
                End Select
            Next

            ' ExitApplication is still False here, so frmMain_Closing cancels this Close; End is
            ' what actually terminates the process.
            If Nullo_Vuoto(appoServer) <> 0 Or Nullo_Vuoto(appoDatabase) <> 0 Then
                MsgBox("Impossibile avviare Zalradex Reminder", MsgBoxStyle.Critical, "*** ALDELIX Reminder ***")
                Call Me.Close()
                End
            End If

            If Nullo_Vuoto(Codice_Personale) <> 0 Then
                Codice_Personale = Nothing
            End If

            If Not Nullo_Vuoto(appoTipoOp) Then
                ' This is an implicit String-to-Integer conversion, so a non-numeric argument
                ' throws and the Catch below logs it and exits.
                TipoOp = appoTipoOp
            Else
                TipoOp = 1
            End If

            ' MultipleActiveResultSets is needed because in mode 2 Timer1_Tick opens the
            ' client-name reader on cnGlob while the agenda reader is still open.
            mySrc = "Server=" + appoServer + ";DataBase=" + appoDatabase + ";Integrated Security=SSPI;MultipleActiveResultSets=true"
            cnGlob.ConnectionString = mySrc

            cnGlob.Open()

            If TipoOp = 2 Then
                comando = "SELECT TOP 1 IP_Push, Centro_Push " _
                & " FROM Impostazioni_Funzionamento "

                ' TOP 1 returns at most one row, so the loop runs once at most; NULL columns leave
                ' the fields Nothing.
                lettore = GetReaderFromSQL(cnGlob, comando, Nothing, 30)
                If lettore.HasRows Then
                    Do While lettore.Read()
                        If Not IsDBNull(lettore("IP_Push")) Then
                            IP_Push = lettore("IP_Push")
                        End If
                        If Not IsDBNull(lettore("Centro_Push")) Then
                            Centro_Push = lettore("Centro_Push")
                        End If
                    Loop
                End If
                lettore.Close()
                lettore = Nothing

                ' ExitApplication is set before Close so frmMain_Closing accepts it instead of
                ' turning it into hiding in the tray.
                If Nullo_Vuoto(IP_Push) <> 0 Or Nullo_Vuoto(Centro_Push) <> 0 Then
                    appo = "Inserire le impostazioni per l'invio delle notifiche push"
                    Call WriteLog(appo)
                    ExitApplication = True
                    Call Me.Close()
                End If
            End If

        Catch ex As Exception
            ' Any startup error, including a failed cnGlob.Open, is logged and ends the program
            ' the same way.
            appo = ex.Message.ToString()
            Call WriteLog(appo)
            ExitApplication = True
            Call Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs every 60 seconds. Each query selects appointments with Attiva_Prom set whose start
    ''' (Data_Appuntamento plus ' ' plus DaOre) is exactly Tempo_Prom minutes after GetDate().
    ''' Example: with Tempo_Prom 15 and DaOre 10:30, DateDiff(minute) counts minute boundaries, so
    ''' the row matches from 10:15:00 to 10:15:59, and a one-minute interval normally hits that
    ''' minute once.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Dim comando As String
        Dim appoTable As String
        Dim appoWhere As String
        Dim msg As String
        Dim FrmAperto As Boolean
        Dim appoData As String
        Dim appoDaOre As String
        Dim appoAOre As String
        Dim MsgAperto As Boolean
        Dim appoCliente As String
        Dim appoCognomeCliente As String
        Dim appoNomeCliente As String

        Dim lettore As SqlDataReader
        Dim lettoreCliente As SqlDataReader

        Dim appo As String

        Try
            ' Lets pending window messages run before the database calls block the UI thread.
            Call Application.DoEvents()
            Select Case TipoOp
                Case 1
                    'Personale Specifico
                    Select Case Strings.Left(Codice_Personale, 2)
                        Case "CO"
                            appoTable = " FROM Agenda_Consulente "
                            appoWhere = " WHERE Codice_Consulente=" + CChrQ(Codice_Personale)
                        Case "ET"
                            appoTable = " FROM Agenda_Estetista "
                            appoWhere = " WHERE Codice_Estetista=" + CChrQ(Codice_Personale)
                        Case "FI"
                            appoTable = " FROM Agenda_Fisioterapista "
                            appoWhere = " WHERE Codice_Fisioterapista=" + CChrQ(Codice_Personale)
                        Case "IS"
                            appoTable = " FROM Agenda_Istruttore "
                            appoWhere = " WHERE Codice_Istruttore=" + CChrQ(Codice_Personale)
                        Case "ME"
                            appoTable = " FROM Agenda_Medico "
                            appoWhere = " WHERE Codice_Medico=" + CChrQ(Codice_Personale)

                    End Select

                    ' The table and key filter come from the first two characters of the personnel
                    ' code, e.g. 'ME...' queries Agenda_Medico by Codice_Medico. For any other
                    ' prefix, or no code, both parts stay Nothing and the command has no FROM
                    ' clause, so the server rejects it and the Catch logs the error.
                    comando = "SELECT TOP 1 Data_Appuntamento, DaOre, AOre, Descrizione, Codice_Cliente " & appoTable & appoWhere & " AND Attiva_Prom<>0 AND DateDiff(minute, GetDate(),Data_Appuntamento + ' ' + DaOre)=Tempo_Prom "

                    lettore = GetReaderFromSQL(cnGlob, comando, Nothing, 30)
                    If lettore.HasRows Then
                        ' Records that a row matched, and the message is built only in that case.
                        FrmAperto = True
                        Do While lettore.Read()
                            If Not IsDBNull(lettore("Descrizione")) Then
                                msg = lettore("Descrizione")
                            End If
                            If Not IsDBNull(lettore("Data_Appuntamento")) Then
                                appoData = Format(lettore("Data_Appuntamento"), "dd-MM-yyyy")
                            End If
                            If Not IsDBNull(lettore("DaOre")) Then
                                appoDaOre = Format(lettore("DaOre"), "HH:mm")
                            End If
                            If Not IsDBNull(lettore("AOre")) Then
                                appoAOre = Format(lettore("AOre"), "HH:mm")
                            End If
                            If Not IsDBNull(lettore("Codice_Cliente")) Then
                                appoCliente = lettore("Codice_Cliente")
                            End If
                        Loop
                    End If
                    lettore.Close()
                    lettore = Nothing

                    ' Produces the description, date, start, optional end and optional client,
                    ' e.g. '<Descrizione> dd-MM-yyyy dalle 10:30 alle 11:00 utente <Cognome>
                    ' <Nome>'.
                    If FrmAperto Then
                        msg = msg + " " + appoData + " dalle " + appoDaOre
                        If Not Nullo_Vuoto(appoAOre) Then
                            msg = msg + " alle " + appoAOre
                        End If

                        If Not Nullo_Vuoto(appoCliente) Then
                            comando = "SELECT Cognome, Nome " _
                                & " FROM Anagrafica_Clienti " _
                                & " WHERE Codice_Cliente=" & CChrQ(appoCliente)

                            lettoreCliente = GetReaderFromSQL(cnGlob, comando, Nothing, 30)
                            If lettoreCliente.HasRows Then
                                Do While lettoreCliente.Read()
                                    If Not IsDBNull(lettoreCliente("Cognome")) Then
                                        appoCognomeCliente = lettoreCliente("Cognome")
                                    End If
                                    If Not IsDBNull(lettoreCliente("Nome")) Then
                                        appoNomeCliente = lettoreCliente("Nome")
                                    End If
                                Loop
                            End If
                            lettoreCliente.Close()
                            lettoreCliente = Nothing

                            msg = msg + " utente " + appoCognomeCliente + " " + appoNomeCliente

                        End If

                        ' frmMessage is used through its default instance. Scanning OpenForms by
                        ' Name tells whether it is already showing, so a new reminder is appended
                        ' on a new line instead of replacing an earlier one.
                        Dim Frm As Form
                        For Each Frm In Application.OpenForms
                            If Frm.Name.Equals("frmMessage") Then
                                MsgAperto = True
                            End If
                        Next

                        If MsgAperto Then
                            frmMessage.lblMessaggio.Text = frmMessage.lblMessaggio.Text & vbNewLine & msg
                        Else
                            ' The form is shown before its text is set, and an empty message
                            ' leaves the label as it was.
                            frmMessage.Show()
                            If Not Nullo_Vuoto(msg) Then
                                frmMessage.lblMessaggio.Text = msg
                            End If
                        End If
                    End If

                ' A single UNION covers the five agenda tables and aliases each staff key to
                ' Codice_Personale, so every row reads the same way. UNION also collapses rows
                ' that are identical in all columns.
                Case 2
                    'Tutti
                    comando = "SELECT Codice_Consulente AS Codice_Personale, Data_Appuntamento, DaOre, AOre, Descrizione, Codice_Cliente " _
                            & " FROM Agenda_Consulente " _
                            & " WHERE Attiva_Prom<>0 AND DateDiff(minute, GetDate(),Data_Appuntamento + ' ' + DaOre)=Tempo_Prom " _
                            & " UNION SELECT Codice_Estetista AS Codice_Personale, Data_Appuntamento, DaOre, AOre, Descrizione, Codice_Cliente " _
                            & " FROM Agenda_Estetista " _
                            & " WHERE Attiva_Prom<>0 AND DateDiff(minute, GetDate(),Data_Appuntamento + ' ' + DaOre)=Tempo_Prom " _
                            & " UNION SELECT Codice_Fisioterapista AS Codice_Personale, Data_Appuntamento, DaOre, AOre, Descrizione, Codice_Cliente " _
                            & " FROM Agenda_Fisioterapista " _
                            & " WHERE Attiva_Prom<>0 AND DateDiff(minute, GetDate(),Data_Appuntamento + ' ' + DaOre)=Tempo_Prom " _
                            & " UNION SELECT Codice_Istruttore AS Codice_Personale, Data_Appuntamento, DaOre, AOre, Descrizione, Codice_Cliente " _
                            & " FROM Agenda_Istruttore " _
                            & " WHERE Attiva_Prom<>0 AND DateDiff(minute, GetDate(),Data_Appuntamento + ' ' + DaOre)=Tempo_Prom " _
                            & " UNION SELECT Codice_Medico AS Codice_Personale, Data_Appuntamento, DaOre, AOre, Descrizione, Codice_Cliente " _
                            & " FROM Agenda_Medico " _
                            & " WHERE Attiva_Prom<>0 AND DateDiff(minute, GetDate(),Data_Appuntamento + ' ' + DaOre)=Tempo_Prom "

                    lettore = GetReaderFromSQL(cnGlob, comando, Nothing, 30)
                    If lettore.HasRows Then
                        ' The agenda reader stays open while the client lookup and the HTTP call
                        ' run for each row.
                        Do While lettore.Read()
                            ' Each row starts from empty values, so a NULL column carries nothing of the row before.
                            msg = Nothing
                            appoAOre = Nothing
                            appoCliente = Nothing
                            appoCognomeCliente = Nothing
                            appoNomeCliente = Nothing
                            If Not IsDBNull(lettore("Codice_Personale")) Then
                                Codice_Personale = lettore("Codice_Personale")
                            End If
                            If Not IsDBNull(lettore("Descrizione")) Then
                                msg = lettore("Descrizione")
                            End If
                            If Not IsDBNull(lettore("Data_Appuntamento")) Then
                                appoData = Format(lettore("Data_Appuntamento"), "dd-MM-yyyy")
                            End If
                            If Not IsDBNull(lettore("DaOre")) Then
                                appoDaOre = Format(lettore("DaOre"), "HH:mm")
                            End If
                            If Not IsDBNull(lettore("AOre")) Then
                                appoAOre = Format(lettore("AOre"), "HH:mm")
                            End If
                            If Not IsDBNull(lettore("Codice_Cliente")) Then
                                appoCliente = lettore("Codice_Cliente")
                            End If

                            msg = msg + " " + appoData + " dalle " + appoDaOre
                            If Not Nullo_Vuoto(appoAOre) Then
                                msg = msg + " alle " + appoAOre
                            End If

                            If Not Nullo_Vuoto(appoCliente) Then
                                comando = "SELECT Cognome, Nome " _
                                    & " FROM Anagrafica_Clienti " _
                                    & " WHERE Codice_Cliente=" & CChrQ(appoCliente)

                                lettoreCliente = GetReaderFromSQL(cnGlob, comando, Nothing, 30)
                                If lettoreCliente.HasRows Then
                                    Do While lettoreCliente.Read()
                                        If Not IsDBNull(lettoreCliente("Cognome")) Then
                                            appoCognomeCliente = lettoreCliente("Cognome")
                                        End If
                                        If Not IsDBNull(lettoreCliente("Nome")) Then
                                            appoNomeCliente = lettoreCliente("Nome")
                                        End If
                                    Loop
                                End If
                                lettoreCliente.Close()
                                lettoreCliente = Nothing

                                msg = msg + " utente " + appoCognomeCliente + " " + appoNomeCliente

                            End If

                            ' Sends one push per matching row, addressed to that row's staff code.
                            ' Invia_Push logs both success and failure itself.
                            Call Invia_Push(Codice_Personale, msg)

                        Loop
                    End If

                    lettore.Close()
                    lettore = Nothing

            End Select

        Catch ex As Exception
            ' Logs the error and sets Timer1 back to a running 60-second interval. Rows after the
            ' failing one are not processed in this tick.
            Call SospendiTimer(False)
            appo = ex.Message.ToString()
            Call WriteLog(appo)
        End Try
    End Sub

    ''' <summary>
    ''' pOn True (the default) stops Timer1, and False sets a 60000 ms interval and starts it. The
    ''' parameter is an Object converted with CBool.
    ''' </summary>
    Private Sub SospendiTimer(Optional ByVal pOn As Object = True)
        If CBool(pOn) Then
            Timer1.Enabled = False
            Timer1.Stop()
        Else
            Timer1.Interval = 60000
            Timer1.Enabled = True
            Timer1.Start()
        End If
    End Sub

    ''' <summary>
    ''' Sends Msg as a GET query string to the push service at IP_Push. Returns -1 when the reply's
    ''' status part is 'OK:NO', otherwise 0 (the function's default), also when an exception is
    ''' caught and logged. Timer1_Tick passes the personnel code as Codice_Cliente, which becomes
    ''' UserCode.
    ''' </summary>
    Public Function Invia_Push(ByVal Codice_Cliente As String, ByVal Msg As String) As Integer

        Dim result As String
        Dim tStr() As String
        Dim appoEsito As String
        Dim appoMsg As String

        Try
            ' URL-encodes the text so spaces and symbols survive in the query string. The success
            ' log below therefore records the encoded form.
            Msg = URLEncode(Msg)

            Dim http = System.Net.WebRequest.Create("http://" + IP_Push + "/WcfSignalPush/service1.svc/wbh/sendPushAldelix?UserCode=" + Codice_Cliente + "&Msg=" + Msg + "&NomeCentro=" + Centro_Push)
            ' With no proxy, the request goes straight to IP_Push.
            http.Proxy = Nothing
            http.Method = "GET"

            Using response As System.Net.WebResponse = http.GetResponse()

                Console.WriteLine(DirectCast(response, System.Net.HttpWebResponse).StatusDescription)

                result = New StreamReader(response.GetResponseStream()).ReadToEnd()
            End Using

            ' The reply is read as a quoted 'status|message' string: quotes are removed, then it
            ' is split at '|'. A reply without '|' makes tStr(1) throw, and the Catch logs it.
            result = Replace(result, """", "")
            tStr = Split(result, "|")
            appoEsito = tStr(0)
            appoMsg = tStr(1)

            If appoEsito = "OK:NO" Then
                Call WriteLog("Errore invio push utente: " + Codice_Cliente + " - " + appoMsg)
                Invia_Push = -1
            Else
                Call WriteLog("Invio push utente: " + Codice_Cliente + " - " + Msg)
            End If
        Catch ex As Exception
            Dim appo As String = ex.Message.ToString
            Call WriteLog(appo)
        End Try

    End Function

    ''' <summary>
    ''' Hides the window and its taskbar button, leaving RenbeTiaNotifyIcon visible; polling goes on
    ''' because Timer1 is not touched.
    ''' </summary>
    Private Sub HideInSysTray()
        ' Minimize the form
        Me.Hide()
        Me.Visible = False
        ShowInTaskbar = False

        ' Show the Notify Icon
        RenbeTiaNotifyIcon.Visible = True
    End Sub

    ''' <summary>
    ''' Minimizing also raises Resize, which already calls HideInSysTray, so the explicit call
    ''' repeats the same steps.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Me.WindowState = FormWindowState.Minimized
        Call HideInSysTray()
    End Sub

    ''' <summary>
    ''' Turns a close request into hiding in the tray unless ExitApplication was set first.
    ''' </summary>
    Private Sub frmMain_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Not ExitApplication Then
            ' Cancel close event
            e.Cancel = True

            ' Minimize Windows
            Me.WindowState = FormWindowState.Minimized

            ' Hide in system tray
            Call HideInSysTray()
        End If
    End Sub

    ''' <summary>
    ''' Sets the flag so that frmMain_Closing lets this Close through.
    ''' </summary>
    Private Sub ToolStripChiudiApp_Click(sender As Object, e As EventArgs) Handles ToolStripChiudiApp.Click
        ' Exit application by closing and disposing
        ExitApplication = True
        Call Me.Close()
    End Sub

    ''' <summary>
    ''' WindowState is set to Normal first, so frmMain_Resize, which hides only on Minimized, leaves
    ''' the restored window visible.
    ''' </summary>
    Private Sub ToolStripShouUI_Click(sender As Object, e As EventArgs) Handles ToolStripShouUI.Click
        ' Show window
        Me.WindowState = FormWindowState.Normal

        ' Show in taskbar
        ShowInTaskbar = True

        ' Show in form
        Me.Visible = True
    End Sub

    ''' <summary>
    ''' Catches minimizing from the title bar as well as from cmdOK, and sends the window to the
    ''' tray.
    ''' </summary>
    Private Sub frmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If WindowState = FormWindowState.Minimized Then
            Call HideInSysTray()
        End If
    End Sub

End Class
