' Watches an access table and pops up details of each new entry while staying hidden in the system
' tray. Load reads server, database, staff code and display mode from the command line, opens the
' shared connection cnGlob and sets UltimoID to the current highest ID so only later rows are
' shown. Each Timer1 tick fetches at most one row above UltimoID, filtered by this PC's terminals
' and the staff code. Mode 1 shows a temporary frmAccessi for Tempo_Attesa seconds; mode 2 updates
' the persistent frmAccessi1. Closing is cancelled and the form hidden unless ExitApplication was
' set first.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
Public Class frmAvvio

    ''' <summary>
    ''' The Closing handler cancels every close while this is False; only the tray menu item and a
    ''' failed Load set it.
    ''' </summary>
    Private ExitApplication As Boolean = False
    ''' <summary>
    ''' The first two characters (CO, IS, ME, FI, ET) pick which client column the tick filters on;
    ''' Nothing means no staff filter.
    ''' </summary>
    Private Codice_Personale As String = Nothing
    ''' <summary>
    ''' 1 opens one popup per access, 2 updates the fixed frmAccessi1 window; with any other value
    ''' rows are still consumed but nothing is shown.
    ''' </summary>
    Private TipoOp As Integer
    ''' <summary>
    ''' Highest ID already handled; each tick asks only for IDs above it.
    ''' </summary>
    Private UltimoID As Integer = 0
    ''' <summary>
    ''' Seconds each mode-1 popup stays open.
    ''' </summary>
    Private Tempo_Attesa As Integer = 0

    Private Sub frmAvvio_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim argomenti() As String = Environment.GetCommandLineArgs()
        Dim wStringaConnessione As String
        Dim wRifNum As Integer = 0
        Dim wServer As String
        Dim wDatabase As String
        Dim wTipoOp As String

        Try
            Me.Text = TITOLO
            Me.LabelVersion.Text = "Ver. " & GetAppVersion()
            Me.SospendiTimer(False)
            argomenti = Environment.GetCommandLineArgs
            ' Index 0 is the program path, so positions 1 to 4 are read in order and any further
            ' arguments are ignored.
            For wCt = 1 To UBound(argomenti)
                Select Case wCt
                    Case 1
                        wServer = argomenti(wCt)
                    Case 2
                        wDatabase = argomenti(wCt)
                    Case 3
                        Codice_Personale = argomenti(wCt)
                    Case 4
                        wTipoOp = argomenti(wCt)
                End Select
            Next wCt
            If (Nullo_Vuoto(wServer) Or
                Nullo_Vuoto(wDatabase)) Then
                ' End stops the whole process, so the Closing handler's cancel cannot keep the
                ' form alive here.
                MsgBox("Impossibile avviare il Popup Accessi", vbCritical, TITOLO)
                Me.Close()
                End
            End If
            ' A dash placeholder stands for an empty staff code, so no staff filter is applied.
            If Codice_Personale = "-------" Then Codice_Personale = Nothing
            ' The string is converted to Integer implicitly; non-numeric text throws and lands in
            ' the Catch, which ends the form.
            If Not Nullo_Vuoto(wTipoOp) Then TipoOp = wTipoOp
            ' MultipleActiveResultSets lets more than one open reader share cnGlob.
            wStringaConnessione = "Server=" & wServer & ";DataBase=" & wDatabase & ";Integrated Security=SSPI;MultipleActiveResultSets=true"
            cnGlob.ConnectionString = wStringaConnessione
            cnGlob.Open()
            ' Starting from the current maximum skips accesses recorded before startup; an empty
            ' table leaves UltimoID at 0, so every row is shown.
            wRifNum = DMaxQ("ID", "wTmp_DatiAccessi", "(1=1)")
            If Nullo_Vuoto(wRifNum) Then
                UltimoID = 0
            Else
                UltimoID = wRifNum
            End If
            Me.Tempo_Attesa = DLookUpQ("Tempo_Attesa", "Impostazioni_Funzionamento", "(1=1)")
            ' Mode 2 opens its window before the first tick, with blank labels and the light
            ' hidden until an access arrives.
            If TipoOp = 2 Then
                frmAccessi1.Show()
                frmAccessi1.ShpSemaforo.Visible = False
                frmAccessi1.LblCliente.Text = ""
                frmAccessi1.LblIngresso.Text = ""
            End If
        Catch ex As Exception
            WriteLog(ex.Message.ToString)
            ' Setting the flag first makes Close really close instead of hiding to the tray.
            ExitApplication = True
            Me.Close()
        End Try

    End Sub


    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Me.WindowState = FormWindowState.Minimized
        HideInSysTray()
    End Sub

    ''' <summary>
    ''' Any resize, minimizing included, sends the form to the tray.
    ''' </summary>
    Private Sub frmAvvio_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        HideInSysTray()
    End Sub
    Private Sub HideInSysTray()
        Me.Hide()
        Me.Visible = False
        Me.ShowInTaskbar = False
        Me.BWPopupAccessiNotifyIcon.Visible = True
    End Sub

    Private Sub frmAvvio_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If ExitApplication = False Then
            e.Cancel = True
            Me.WindowState = FormWindowState.Minimized
            HideInSysTray()
        End If
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Dim dcrCursore As SqlDataReader = Nothing
        Dim wWheE As String = Nothing
        Dim wPcName As Object

        Dim wStringaSql As String = Nothing

        Try
            Application.DoEvents()
            ' CLIENTNAME holds the client machine name in a Remote Desktop session; outside one it
            ' is empty and the local computer name is used.
            wPcName = System.Environment.GetEnvironmentVariable("CLIENTNAME")
            If Nullo_Vuoto(wPcName) Then wPcName = System.Environment.GetEnvironmentVariable("computername")
            ' Only when this PC has terminals mapped are rows limited to those terminal addresses;
            ' otherwise accesses from every terminal pass.
            If DCountQ("*", "Dettaglio_Terminali_PC", "Nome_PC=" & CChrQ(wPcName), 0) > 0 Then
                wWheE = " AND wTmp_DatiAccessi.Terminale In  (SELECT DISTINCT Dettaglio_Terminali.Indirizzo " &
                                    " FROM Dettaglio_Terminali_PC INNER JOIN Dettaglio_Terminali ON Dettaglio_Terminali_PC.ID_Terminale=Dettaglio_Terminali.ID " &
                                    " WHERE Dettaglio_Terminali_PC.Nome_PC=" & CChrQ(wPcName) & ") "
            End If
            Dim wDatiFrom As String
            ' With a staff code the client registry is joined so the filter can test the client's
            ' assigned staff, and the consultant comes from the client record; without one it
            ' comes from the access row. An unknown prefix adds no filter, but the inner join
            ' still drops rows with no matching client.
            If Not Nullo_Vuoto(Codice_Personale) Then
                wDatiFrom = " FROM wTmp_DatiAccessi INNER JOIN Anagrafica_Clienti ON wTmp_DatiAccessi.Codice=Anagrafica_Clienti.Codice_Cliente " &
                    "LEFT JOIN Anagrafica_Consulenti ON Anagrafica_Clienti.Codice_Consulente=Anagrafica_Consulenti.Codice_Consulente "
                Select Case Strings.Left(Codice_Personale, 2)
                    Case "CO"
                        wWheE = wWheE & " AND Anagrafica_Clienti.Codice_Consulente=" & CChrQ(Codice_Personale)
                    Case "IS"
                        wWheE = wWheE & " AND Anagrafica_Clienti.Codice_Istruttore=" & CChrQ(Codice_Personale)
                    Case "ME"
                        wWheE = wWheE & " AND Anagrafica_Clienti.Codice_Medico=" & CChrQ(Codice_Personale)
                    Case "FI"
                        wWheE = wWheE & " AND Anagrafica_Clienti.Codice_Fisioterapista=" & CChrQ(Codice_Personale)
                    Case "ET"
                        wWheE = wWheE & " AND Anagrafica_Clienti.Codice_Estetista=" & CChrQ(Codice_Personale)
                End Select
            Else
                wDatiFrom = " FROM wTmp_DatiAccessi LEFT JOIN Anagrafica_Consulenti ON wTmp_DatiAccessi.Codice_Consulente=Anagrafica_Consulenti.Codice_Consulente "
            End If

            ' TOP 1 with ORDER BY ID takes the oldest pending row: with UltimoID 41 and rows 42
            ' and 45 waiting, this tick shows 42 and the next shows 45.
            wStringaSql = "SELECT TOP 1 ID, wTmp_DatiAccessi.Cognome, wTmp_DatiAccessi.Nome, wTmp_DatiAccessi.Foto, wTmp_DatiAccessi.Scadenza, wTmp_DatiAccessi.DesAbbonamento, wTmp_DatiAccessi.Sem1, wTmp_DatiAccessi.Sem2, wTmp_DatiAccessi.Sem3, wTmp_DatiAccessi.Struttura_Ingresso, wTmp_DatiAccessi.TestoIrr, Anagrafica_Consulenti.Cognome AS Cognome_Consulente, Anagrafica_Consulenti.Nome AS Nome_Consulente " &
                    wDatiFrom &
                    " WHERE ID>" & Num_SqlQ(UltimoID) &
                    wWheE &
                    " ORDER BY ID"

            dcrCursore = GetReaderFromSQL(cnGlob, wStringaSql, Nothing, 30)

            If dcrCursore.HasRows = True Then
                Do While dcrCursore.Read()
                    Dim wNome As Object
                    Dim wCognome As Object
                    Dim wAbb As Object
                    Dim wFoto As Object
                    Dim wSem1 As Object
                    Dim wSem2 As Object
                    Dim wSem3 As Object
                    Dim wSem As Object
                    Dim wTerminale As Object
                    Dim wTesto As Object
                    Dim wCognome_Cnsl As Object
                    Dim wNome_Cnsl As Object
                    Dim wInStr As Integer
                    Dim wAbbFin As Object

                    ' The timer stops while a row is shown, because the wait loop's DoEvents could
                    ' otherwise run a nested tick.
                    Me.SospendiTimer()
                    ' The watermark moves before display, so a row whose display fails is not
                    ' fetched again.
                    UltimoID = dcrCursore("ID")
                    If Not IsDBNull(dcrCursore("Nome")) Then
                        wNome = (dcrCursore("Nome"))
                    Else
                        wNome = ""
                    End If
                    If Not IsDBNull(dcrCursore("Cognome")) Then
                        wCognome = (dcrCursore("Cognome"))
                    Else
                        wCognome = ""
                    End If
                    If Not IsDBNull(dcrCursore("DesAbbonamento")) Then
                        wAbb = (dcrCursore("DesAbbonamento"))
                        ' Text from "scadenza" on goes to a second line: "ABC scadenza" gives
                        ' wInStr 5, Right takes 8 characters "scadenza", Left keeps "ABC ", joined
                        ' by a line feed.
                        wInStr = InStr(1, wAbb, "scadenza")
                        If wInStr > 0 Then
                            wAbbFin = Strings.Right(wAbb, Len(wAbb) - wInStr + 1)
                            wAbb = Strings.Left(wAbb, wInStr - 1)
                            wAbb = wAbb & vbLf & wAbbFin
                        End If
                    Else
                        wAbb = ""
                    End If
                    If Not IsDBNull(dcrCursore("Foto")) Then
                        wFoto = dcrCursore("Foto")
                    Else
                        wFoto = ""
                    End If
                    ' The three flags are added without null checks; in mode 2 any non-zero total
                    ' turns the light red.
                    wSem1 = dcrCursore("Sem1")
                    wSem2 = dcrCursore("Sem2")
                    wSem3 = dcrCursore("Sem3")
                    wSem = wSem1 + wSem2 + wSem3
                    If Not IsDBNull(dcrCursore("Struttura_Ingresso")) Then
                        wTerminale = (dcrCursore("Struttura_Ingresso"))
                    Else
                        wTerminale = ""
                    End If
                    If Not IsDBNull(dcrCursore("TestoIrr")) Then
                        wTesto = (dcrCursore("TestoIrr"))
                    Else
                        wTesto = ""
                    End If
                    If Not IsDBNull(dcrCursore("Nome_Consulente")) Then
                        wNome_Cnsl = dcrCursore("Nome_Consulente")
                    Else
                        wNome_Cnsl = ""
                    End If
                    If Not IsDBNull(dcrCursore("Cognome_Consulente")) Then
                        wCognome_Cnsl = dcrCursore("Cognome_Consulente")
                    Else
                        wCognome_Cnsl = ""
                    End If
                    If TipoOp = 1 Then
                        Dim wFrmTmp As frmAccessi = New frmAccessi(wCognome, wNome, wAbb, wFoto, wSem, wTerminale, wTesto, wCognome_Cnsl, wNome_Cnsl) ' Create an instance 
                        wFrmTmp.Show() 'Show the form
                        ' Waits Tempo_Attesa seconds (5 gives 5000 ms) while pumping messages, so
                        ' the popup draws and stays responsive with the timer off.
                        Dim wFineAttesa As DateTime = DateTime.Now.AddMilliseconds(Tempo_Attesa * 1000)
                        Do While DateTime.Now < wFineAttesa
                            Application.DoEvents()
                            System.Threading.Thread.Sleep(50)
                        Loop
                        wFrmTmp.Close()
                    ElseIf TipoOp = 2 Then
                        ' The name label is filled only when both surname and first name are
                        ' present.
                        If Not Nullo_Vuoto(wCognome) And Not Nullo_Vuoto(wNome) Then
                            frmAccessi1.LblCliente.Text = wCognome & " " & wNome
                        Else
                            frmAccessi1.LblCliente.Text = Nothing
                        End If
                        If Not Nullo_Vuoto(wTerminale) Then
                            frmAccessi1.LblIngresso.Text = wTerminale
                        Else
                            frmAccessi1.LblIngresso.Text = Nothing
                        End If
                        frmAccessi1.ShpSemaforo.Visible = True
                        If wSem <> 0 Then
                            frmAccessi1.ShpSemaforo.BackColor = Color.Red
                        Else
                            frmAccessi1.ShpSemaforo.BackColor = Color.Green
                        End If
                        If Not Nullo_Vuoto(wFoto) Then
                            ' Dir returns an empty string for a missing file, so the previous
                            ' photo stays shown.
                            If Not Nullo_Vuoto(Dir(wFoto)) Then
                                Dim wImgPrec As Image = frmAccessi1.ImgFoto.Image
                                ' The picture is copied into a new Bitmap and the loaded image
                                ' disposed, releasing the file; the image it replaces is disposed
                                ' afterwards.
                                Using wImgFile As Image = Image.FromFile(wFoto)
                                    frmAccessi1.ImgFoto.Image = New Bitmap(wImgFile)
                                End Using
                                If wImgPrec IsNot Nothing Then wImgPrec.Dispose()
                            End If
                        End If
                    End If
                    ' Restarting here resumes polling once this row has been shown.
                    Me.SospendiTimer(False)
                    ' Exit Do keeps the loop to a single row even though the query already returns
                    ' at most one.
                    Exit Do
                Loop
            End If
            dcrCursore.Close()
            dcrCursore = Nothing
        Catch ex As Exception
            WriteLog(ex.Message.ToString)
            Try
                ' The cleanup restarts the timer, so one failed poll does not end polling.
                If dcrCursore IsNot Nothing Then dcrCursore.Close()
                Me.SospendiTimer(False)
            Catch ex1 As Exception
                WriteLog(ex1.Message.ToString)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Called with no argument it stops Timer1; False restores TIMER_INTERVAL and starts it again.
    ''' </summary>
    Private Sub SospendiTimer(Optional pOn As Object = True)
        If pOn Then
            Me.Timer1.Enabled = False
            Me.Timer1.Stop()
        Else
            Me.Timer1.Interval = TIMER_INTERVAL
            Me.Timer1.Enabled = True
            Me.Timer1.Start()
        End If
    End Sub
    Private Sub ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem1.Click
        ' Sets the flag so the Closing handler lets this close through and the application ends.
        ExitApplication = True
        Me.Close()
    End Sub
    Private Sub BWPopupAccessiNotifyIcon_MouseClick(sender As Object, e As MouseEventArgs) Handles BWPopupAccessiNotifyIcon.MouseClick
        ' The tray menu, which holds the exit item, opens only on a right click.
        If e.Button = MouseButtons.Right Then
            BWPopupAccessiNotifyIcon.ContextMenuStrip.Show()
        End If
    End Sub
End Class
