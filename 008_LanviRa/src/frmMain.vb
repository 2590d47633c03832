' Polls a remote service on a timer for pending receipt print jobs for this centre and machine,
' prints each one on a serial, shared-folder or network printer, and reports each job's status
' back. Each tick of Timer1 fetches a collection of late-bound job objects and checks the printer
' settings that the job's type needs. It then marks the job as in progress and runs that type's
' path: a temp file plus the serial print routine, a copy to a work folder with optional control
' and hash files, or a line-by-line exchange over TCP through GarraTo. Failures are raised as
' exceptions into one handler, which logs them, reports the failure and decides whether the timer
' resumes or the form closes. The other members keep the window in the system tray and build
' timestamped file names.
Imports System.Threading
Imports System.Configuration
Imports Custom.GarraTo.Enums
Imports Custom.GarraTo.PrinterCodePages
Imports Custom.GarraTo

''' <summary>
''' Window that hosts the polling timer and the tray icon. The fields below persist across ticks,
''' and ExitApplication decides in the Closing handler whether a close request ends the process or
''' only hides the window.
''' </summary>
Public Class frmMain
    ' Rev. 4.26.2.0 dell'11.12.2017
    ' Aggiunta gestione connessione seriale (COM)
    '
    ' Rev. 4.31.31.0 del 12.12.2018
    ' Aggiunto nuovo protocollo di stampa ethernet via GarraTo
    '
    Private FileDSFCol As Collection = New Collection
    Private FileOUTCol As Collection = New Collection

    ''' <summary>
    ''' Set to True only just before a deliberate Close, from the tray menu exit or a fatal tick.
    ''' frmMain_Closing reads it to tell a real exit from the user closing the window, which is
    ''' otherwise cancelled.
    ''' </summary>
    Private ExitApplication As Boolean = False
    ''' <summary>
    ''' One service client is created with the form and reused by every tick, both to fetch jobs and
    ''' to report their status.
    ''' </summary>
    Private oLanviRaServ As LanviRaServiceReference.Service1Client = New LanviRaServiceReference.Service1Client
    ''' <summary>
    ''' Centre identifier read from config in Load and sent with every service call, so jobs and
    ''' status updates are scoped to this centre.
    ''' </summary>
    Private sIDCentro As String = Nothing

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' AppSettingsReader.GetValue throws when a key is missing from appSettings, so both keys
        ' read here must exist in the config file for Load to finish.
        Dim MySettingsReader As New AppSettingsReader
        ' Modifica del 07.01.2014
        ' Aggiunta lettura da config variabile path stampante scontrini classica dal file di config
        Dim sPathStampanteScontrini As String = MySettingsReader.GetValue("PathStampanteScontrini", GetType(String))
        ' Modifica del 30.01.2013
        ' Lettura di id_centro
        sIDCentro = MySettingsReader.GetValue("ID_Centro", GetType(String))

        Me.Text = "*** ALDELIX Print Manager ***"

        ' A non-blank config path is stored in Path_Stampante_Scontrini_CL, and the tick handler
        ' gives it priority over the work path each job carries. A blank value leaves
        ' Path_Stampante_Scontrini_CL untouched.
        If Not (IsNullOrWhiteSpaceOrEmpty(sPathStampanteScontrini)) Then Path_Stampante_Scontrini_CL = sPathStampanteScontrini

        ' Visualizza il numero di versione nell'etichetta della versione.
        Me.LabelVersion.Text = "Ver. " & GetAppVersion()

        ' The timer is started only after sIDCentro has been read, so the first poll already has
        ' the centre id.
        Me.Timer1.Interval = TIMER_INTERVAL
        Me.Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Blocks the calling thread for Ritardo seconds, e.g. 5 becomes 5000 ms, and zero returns at
    ''' once. It is called from the timer handler, which runs on the UI thread, so the window does
    ''' not respond during the wait.
    ''' </summary>
    Private Sub Net92Attendi(ByVal Ritardo As Integer)
        If Not Ritardo = 0 Then
            Thread.Sleep(Ritardo * 1000)
        End If
    End Sub

    ''' <summary>
    ''' Reads the whole named file into one string. A missing or unreadable file makes ReadAllText
    ''' throw, and nothing is caught here.
    ''' </summary>
    Private Function LeggiFile(ByVal NomeDelFile As Object) As String
        Dim BufAppoggio As String
        BufAppoggio = My.Computer.FileSystem.ReadAllText(NomeDelFile)

        Return BufAppoggio
    End Function

    ''' <summary>
    ''' Cuts a string at its first null character. InStr is 1-based and returns 0 when the character
    ''' is absent, so "AB" &amp; vbNullChar &amp; "C" gives nPos 3 and Left(item, 2) = "AB". A
    ''' string without nulls comes back unchanged.
    ''' </summary>
    Private Function StripNull(ByVal item As String)
        Dim nPos As Integer

        nPos = InStr(item, vbNullChar)

        If nPos Then
            StripNull = Microsoft.VisualBasic.Left(item, nPos - 1)
        Else
            StripNull = item
        End If
    End Function

    ''' <summary>
    ''' Returns only the file name, not the path, of the first top-level file matching pWildCards
    ''' whose name contains pFileFilterSearch. For example, the filter "scontr" matches
    ''' "Scontr_1.txt". The order follows GetFiles' enumeration, and the result is vbNullString when
    ''' the folder is missing or nothing matches.
    ''' </summary>
    Private Function GetFirstFileFromFolder(ByVal pFolderPath As String,
                                             ByVal pFileFilterSearch As String,
                                             Optional ByVal pWildCards As String = "*.*") As String

        GetFirstFileFromFolder = vbNullString
        If My.Computer.FileSystem.DirectoryExists(pFolderPath) Then
            For Each foundFile As String In My.Computer.FileSystem.GetFiles(RemoveBackslash(pFolderPath),
                                                                            FileIO.SearchOption.SearchTopLevelOnly,
                                                                            pWildCards)
                ' InStr with CompareMethod.Text ignores case and returns a 1-based position, so
                ' any value above 0 means the filter text occurs somewhere in the name.
                If InStr(1, My.Computer.FileSystem.GetFileInfo(foundFile).Name, pFileFilterSearch, CompareMethod.Text) > 0 Then
                    GetFirstFileFromFolder = My.Computer.FileSystem.GetFileInfo(foundFile).Name
                    Exit Function
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Holds the whole print pipeline for one poll. Control leaves it through Exit Sub, an End
    ''' statement or an exception, and the Finally block then sets the timer's next state.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Dim fScataExists As Boolean = False ' esistenza file di output
        Dim sScataPath2Find$ = Nothing
        Dim sScataFileName$ = Nothing
        Dim sLineaComandoRead$
        Dim fPrintOK As Boolean = False
        Dim fGoOn As Boolean = True
        Dim err_msg$ = Nothing
        ' Set to True right before each Throw that the handler raises itself. In the Catch block,
        ' True leaves fGoOn set, so the timer runs again. Any other exception leaves the flag
        ' False, which clears fGoOn and closes the form.
        Dim fKillApplication As Boolean = False
        Dim nNumTentativi% = 0
        Dim nPrinterType% = 0
        Dim nPrinterCOMPort% = 0
        Dim sPrinterPath$ = Nothing
        Dim sPrinterAddressFtp$ = Nothing
        Dim sPrinterUserFtp$ = Nothing
        Dim sPrinterPwdFtp$ = Nothing
        Dim sPrintCommand$ = Nothing
        ' Id of the job being handled. The Catch block reports the failure against this id, so an
        ' exception before any job's id is read is reported against 0.
        Dim lPrintingID As Long = 0

        Dim ex As Exception
        Dim oPrintingInfoColl As Object = Nothing
        Dim nPrintingStatus% = 0
        Try
            ' Disabilita temporaneamente il Timer per eseguire il codice del timer stesso
            Me.Timer1.Enabled = False

            Try
                ' Modifica del 22.03.2013
                ' Chiamo web method interrogazione MySQL per sapere se devo stampare un po' parametrizzando sul'ID_centro gestito e sul nome della macchina dove gira il prg
                ' oLanviRaServ.GetPrintingInfo restituisce una collection di oggetti
                oPrintingInfoColl = oLanviRaServ.GetPrintingInfo(sIDCentro, My.Computer.Name)
            Catch ex
                ' A failed service call is only logged here. oPrintingInfoColl stays Nothing, so
                ' the check below leaves the handler and the Finally block re-enables the timer
                ' for the next poll.
                FS_WriteTextFile(AppFileLog, Now & ":" & ex.Message.ToString & vbCrLf, False, False)
            End Try
            ' Exit Sub inside the Try still runs the Finally block, where fGoOn is still True, so
            ' an empty poll just waits for the next tick.
            If IsNothing(oPrintingInfoColl) Then
                ' Esce se la function di recupero gestione stampe non dà errore ma niente bisogna stampare
                Exit Sub
            End If

            ' Each job is a late-bound Object, so every property read below is resolved at run
            ' time. A missing member raises an exception that goes to the outer Catch and leaves
            ' the loop, so later jobs in the collection are not handled in this tick.
            For Each oPrintingInfo As Object In oPrintingInfoColl
                ' PrinterType selects the delivery path: 2 is serial, 3 is a file system folder
                ' and 4 is a network printer. Both Select blocks below branch on it.
                nPrinterType = oPrintingInfo.PrinterInfo.PrinterType
                ' 1.27.21.02
                ' Se il path della stampante è stato passato da config deve prevalere quello
                If IsNullOrWhiteSpaceOrEmpty(Path_Stampante_Scontrini_CL) Then
                    sPrinterPath = AddBackslash(oPrintingInfo.PrinterInfo.PrinterWorkPath)
                Else
                    sPrinterPath = AddBackslash(Path_Stampante_Scontrini_CL)
                End If
                nPrinterCOMPort = oPrintingInfo.PrinterInfo.PrinterCOMPort
                sPrinterAddressFtp = oPrintingInfo.PrinterInfo.PrinterAddressFtp
                sPrinterUserFtp = oPrintingInfo.PrinterInfo.PrinterUserFtp
                sPrinterPwdFtp = oPrintingInfo.PrinterInfo.PrinterPwdFtp
                ' PrintingCommand is the raw text to print. It is written to a file for types 2
                ' and 3 and split into lines for type 4.
                sPrintCommand = oPrintingInfo.PrintingCommand
                lPrintingID = oPrintingInfo.PrintingID

                ' Comprensivo di comando da fare 
                Select Case nPrinterType
                    ' This Select only validates settings. Any missing value shows a message, and
                    ' End stops the whole process at once, with no status sent to the service for
                    ' this job.
                    Case 2 'COM
                        If (IsNullOrWhiteSpaceOrEmpty(nPrinterCOMPort)) Then
                            MsgBox("Porta COM della stampante degli scontrini non definita. Impossibile proseguire.",
                                   MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "*** ALDELIX Print Manager ***")
                            End
                        End If
                        If (IsNullOrWhiteSpaceOrEmpty(sPrintCommand)) Then
                            MsgBox("Nessun comando da inviare alla stampante. Impossibile proseguire.",
                                   MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "*** ALDELIX Print Manager ***")
                            End
                        End If
                        ' For COM the path may be blank; it is only used to name the receipt and
                        ' log files below.
                        If Not (IsNullOrWhiteSpaceOrEmpty(sPrinterPath)) Then _
                            sPrinterPath = AddBackslash(sPrinterPath)
                    ' A folder printer needs both a work path and a command, since the job is
                    ' delivered by copying a file into that folder.
                    Case 3  'Wifi/Filesystem
                        If (IsNullOrWhiteSpaceOrEmpty(sPrinterPath)) Then
                            MsgBox("Percorso di lavoro della stampante degli scontrini non definito. Impossibile proseguire.",
                                   MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "*** ALDELIX Print Manager ***")
                            End
                        End If
                        If (IsNullOrWhiteSpaceOrEmpty(sPrintCommand)) Then
                            MsgBox("Nessun comando da inviare alla stampante. Impossibile proseguire.",
                                   MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "*** ALDELIX Print Manager ***")
                            End
                        End If
                        sPrinterPath = AddBackslash(sPrinterPath)
                    Case 4  'Ethernet/FTP
                        If (0 = 1) Then
                            If Not (IsNullOrWhiteSpaceOrEmpty(sPrinterPath)) Then _
                                sPrinterPath = AddBackslash(sPrinterPath)
                            If (IsNullOrWhiteSpaceOrEmpty(sPrinterAddressFtp)) Then
                                MsgBox("Percorso FTP non definito. Impossibile proseguire.",
                                       MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "*** ALDELIX Print Manager ***")
                                End
                            End If
                            If (IsNullOrWhiteSpaceOrEmpty(sPrinterUserFtp)) Then
                                MsgBox("Utente FTP non definito. Impossibile proseguire.",
                                       MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "*** ALDELIX Print Manager ***")
                                End
                            End If
                            If (IsNullOrWhiteSpaceOrEmpty(sPrinterPwdFtp)) Then
                                MsgBox("Password FTP non definita. Impossibile proseguire.",
                                       MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "*** ALDELIX Print Manager ***")
                                End
                            End If
                            If (IsNullOrWhiteSpaceOrEmpty(sPrintCommand)) Then
                                MsgBox("Nessun comando da inviare alla stampante. Impossibile proseguire.",
                                       MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "*** ALDELIX Print Manager ***")
                                End
                            End If
                        Else ' Nuovo protocollo di stampa
                            ' For the TCP exchange the job's FTP address field is used as the
                            ' printer host, and it is the only field required here.
                            If (IsNullOrWhiteSpaceOrEmpty(sPrinterAddressFtp)) Then
                                MsgBox("Indirizzo IP non definito. Impossibile proseguire.",
                                       MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "*** ALDELIX Print Manager ***")
                                End
                            End If
                        End If
                    ' Any type other than 2, 3 or 4 ends the process after the message, even if
                    ' other jobs are still queued in the collection.
                    Case Else
                        ' nPrinterType = 40 può capitare in caso di errore 
                        MsgBox("Modello stampante degli scontrini non corretto. Impossibile proseguire.",
                               MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "*** ALDELIX Print Manager ***")
                        End
                End Select


                ' Modifica del 15.02.2013
                ' Dichiaro stato di PRINTING
                ' Modifica dell'11.12.2017
                ' Rimosso modifica dell'11.12.2017 in quanto:
                '  - l'aggiunta di nPrinterTYpe come riferimento in questa function non è necess in quanto alcune tipologie saranno rimosse dalla web 
                '  e inoltre modifica stored SP_Print_Insert non ancora effettuata
                ' Modifica dell'04.11.2020
                oLanviRaServ.SetPrintingStatusByID(sIDCentro, INSTAMPA, lPrintingID, Nothing)

                ' Reached only after validation has passed and the job has been marked INSTAMPA
                ' with no message. Each later outcome replaces that status with STAMPATO or
                ' ERRORESTAMPA, unless the process ends or the final status call itself fails.
                FS_WriteTextFile(AppFileLog, Now & ":Directory di lavoro della stampante -> " & sPrinterPath & vbCrLf, False, False)
                ' Modifica del 14.05.2012
                ' Lo scontrino va comunque scritto su HD per motivi di LOG di sistema
                Select Case nPrinterType
                    Case 2 ' COM
                        ' The same timestamp pattern feeds both the temp file name and the suffix.
                        ' The suffix "_<ts>" turns Scontr.txt into Scontr_<ts>.txt and Scontr.log
                        ' into Scontr_<ts>.log, giving one pair of files per job in the work
                        ' folder.
                        Dim sDataString$ = "_" & Format(Now, "yyyMMddhhmmss")
                        Dim sSourcePath As String = AddBackslash(My.Computer.FileSystem.SpecialDirectories.Temp) & Format(Now, "yyyMMddhhmmss") & ".$$$"

                        Dim sScontr_txt_File As String = sPrinterPath & AddMySuffix("Scontr.txt", sDataString)
                        Dim sScontr_log_File As String = sPrinterPath & AddMySuffix("Scontr.log", sDataString)
                        ' Crea file scontrino 
                        If Not FS_WriteTextFile(sSourcePath, sPrintCommand, True, True) Then
                            err_msg = "Impossibile creare il file dello scontrino."
                            fKillApplication = True
                            Throw New ArgumentException(err_msg)
                        End If
                        FS_WriteTextFile(AppFileLog, Now & ":Creazione scontrino temporaneo eseguita con successo in " & sSourcePath & vbCrLf, False, False)

                        If Not FS_CopyFile(sSourcePath, sScontr_txt_File, True) Then
                            err_msg = "Impossibile copiare il file dello scontrino nella directory di lavoro della stampante."
                            fKillApplication = True
                            Throw New ArgumentException(err_msg)
                        Else

                            FS_WriteTextFile(AppFileLog, Now & ":Scontrino " & AddMySuffix("Scontr.txt", sDataString) & " creato con successo nella directory di lavoro della stampante." & vbCrLf, False, False)

                            ' The serial print routine receives the port, the folder, the receipt
                            ' file and the log file. A return of 0 counts as printed and anything
                            ' else as a print error; either way the status is sent below rather
                            ' than thrown.
                            If Avvia_Stampa_Ditron(nPrinterCOMPort, sPrinterPath, sScontr_txt_File, sScontr_log_File) = 0 Then
                                nPrintingStatus = STAMPATO
                                err_msg = "Stampa scontrino eseguita correttamente."
                                FS_WriteTextFile(AppFileLog, Now & ":" & err_msg & vbCrLf, False, False)
                            Else
                                nPrintingStatus = ERRORESTAMPA
                                err_msg = "Errore durante la stampa dello scontrino."
                                FS_WriteTextFile(AppFileLog, Now & ":" & err_msg & vbCrLf, False, False)
                            End If
                            ' Prepara messaggio di log da inviare al server
                            If My.Computer.FileSystem.FileExists(sScontr_log_File) Then
                                sLineaComandoRead = My.Computer.FileSystem.ReadAllText(sScontr_log_File)
                            End If
                            ' Se non c'è neanche il messaggio di log 
                            If IsNullOrWhiteSpaceOrEmpty(sLineaComandoRead) Then sLineaComandoRead = err_msg
                            ' Aggiorna Log di stampa che il comando è stato eseguito con i relativi messaggi di log di stampa (LOG_Ditron.log oppure LOG_Ditron.err)
                            ' Modifica dell'11.12.2017 per inserimento dti nel log di stampa
                            ' Modifica dell'04.11.2020
                            oLanviRaServ.SetPrintingStatusByID(sIDCentro, nPrintingStatus, lPrintingID, sLineaComandoRead)
                        End If
                    Case 3 ' Wifi/Filesystem
                        ' These settings are read from config on every job of this type. A missing
                        ' key makes GetValue throw, and because that does not set
                        ' fKillApplication, the Catch closes the form.
                        Dim sSourcePath$ = AddBackslash(My.Computer.FileSystem.SpecialDirectories.Temp) & Format(Now, "yyyMMddhhmmss") & ".$$$"
                        Dim sDataString$ = "_" & Format(Now, "yyyMMddhhmmss")
                        Dim ba As New AppSettingsReader
                        ' Modifica dell'27.09.2017
                        ' Accertamento se fare o meno la sincronizzazione se si tratta di stampante fiscale
                        Dim sEPSON_SINCRO As String = Trim(ba.GetValue("EPSON_Sincronizzazione", GetType(String)))
                        ' Modifica del 14.01.2013
                        ' Lettura estensione file di controllo
                        Dim sEPSON_EstensioneFileControllo = Trim(ba.GetValue("EPSON_EstensioneFileControllo", GetType(String)))
                        ' Modifica dell'09.02.2017
                        ' Aggiunta lettura da config attiva o meno MD5
                        Dim sEPSON_ControlloIntegrita As String = Trim(ba.GetValue("EPSON_ControlloIntegrita", GetType(String)))
                        ' Modifica dell'09.02.2017
                        ' Aggiunta lettura da config dove è indicata la tipologia del metodo di hash
                        Dim sEPSON_TipoControlloIntegrita As String = Trim(ba.GetValue("EPSON_TipoControlloIntegrita", GetType(String)))
                        ' Modifica dell'04.11.2020
                        Dim sFileOnFakeName As String = AddMySuffix("Scontr.on", sDataString)

                        ' The control file is built in the temp folder under the same suffixed
                        ' name as the receipt, e.g. Scontr_<ts>.on.
                        Dim sFileOnLocal As String = AddBackslash(My.Computer.FileSystem.SpecialDirectories.Temp) & sFileOnFakeName

                        ' Replace with start 1 and count 1 changes only the first ".on" in the
                        ' whole local path. With extension "ctl" the name becomes Scontr_<ts>.ctl;
                        ' with "on" it is left as is.
                        If sEPSON_EstensioneFileControllo <> "on" Then sFileOnLocal = Replace(sFileOnLocal, ".on", "." & sEPSON_EstensioneFileControllo, 1, 1)

                        ' Crea file scontrino 
                        If Not FS_WriteTextFile(sSourcePath, sPrintCommand, True, True) Then
                            err_msg = "Impossibile creare il file dello scontrino."
                            fKillApplication = True
                            Throw New ArgumentException(err_msg)
                        End If
                        FS_WriteTextFile(AppFileLog, Now & ":Creazione scontrino temporaneo eseguita con successo in " & sSourcePath & vbCrLf, False, False)

                        ' Modifica del 14.12.2012
                        ' Copiamo il file dello scontrino nella cartella di lavoro della stampante
                        ' Modifica dell'04.11.2020
                        If Not FS_CopyFile(sSourcePath, sPrinterPath & AddMySuffix("Scontr.txt", sDataString), True) Then
                            err_msg = "Impossibile copiare il file dello scontrino nella directory di lavoro della stampante."
                            fKillApplication = True
                            Throw New ArgumentException(err_msg)
                        Else
                            FS_WriteTextFile(AppFileLog, Now & ":Scontrino " & AddMySuffix("Scontr.txt", sDataString) & " creato con successo nella directory di lavoro della stampante." & vbCrLf, False, False)

                            ' Modifica del 07.01.2013
                            ' Eseguo la sincronizzazione controllando se in .config è impostato si
                            If CBool(sEPSON_SINCRO) Then
                                ' The receipt is copied first and the control file follows after a
                                ' fixed 5-second wait, so in the work folder the control file
                                ' cannot appear before its receipt.
                                Thread.Sleep(5000)
                                ' Modifica del 05.01.2013
                                ' Aggiungiamo il file di controllo
                                ' Modifica del 15.01.2013
                                ' Cambiata estensione file di controllo
                                If Not FS_WriteTextFile(sFileOnLocal, Nothing, True, True) Then
                                    err_msg = "Impossibile creare il file di controllo dello scontrino."
                                    fKillApplication = True
                                    Throw New ArgumentException(err_msg)
                                End If
                                FS_WriteTextFile(AppFileLog, Now & ":Creazione file di controllo dello scontrino eseguita con successo in " & sFileOnLocal & vbCrLf, False, False)
                                ' Modifica dell'09.02.2017
                                ' Se è attiva della verifica MD5 ci scriviamo dentro il file di controllo la firma MD5 del file scontrino
                                If CBool(sEPSON_ControlloIntegrita) Then
                                    ' The hash type is compared in upper case, so "md5" or "Md5"
                                    ' in config both select MD5. Any other value is rejected with
                                    ' an ArgumentException.
                                    Dim sEPSON_TipoControlloIntegrita2 As String = UCase(sEPSON_TipoControlloIntegrita)
                                    If sEPSON_TipoControlloIntegrita2 = "MD5" Then
                                        ' Generiamo la firma Digitale del file scontrino
                                        Dim sFileScontr_txtHash As String = GenerateHashDigest(sPrinterPath & AddMySuffix("Scontr.txt", sDataString), HashMethod.MD5)
                                        ' Scriviamo nel file di controllo il risultato del check
                                        If Not FS_WriteTextFile(sFileOnLocal, sFileScontr_txtHash, True, False) Then
                                            err_msg = "Impossibile scrivere il Check di integrità nel file di controllo dello scontrino."
                                            fKillApplication = True
                                            Throw New ArgumentException(err_msg)
                                        End If
                                        FS_WriteTextFile(AppFileLog, Now & ":Scrittura del Check di integrità nel file di controllo dello scontrino eseguita con successo in " & sFileOnLocal & vbCrLf, False, False)
                                    Else
                                        err_msg = "Tipologia Check di integrità attualmente non supportato."
                                        fKillApplication = True
                                        Throw New ArgumentException(err_msg)
                                    End If
                                End If


                                ' Finito di scrivere il file di controllo lo copio nella stampante
                                ' Modifica dell'04.11.2020
                                If Not FS_CopyFile(sFileOnLocal, sPrinterPath & Replace(sFileOnFakeName, ".on", "." & sEPSON_EstensioneFileControllo, 1, 1), True) Then
                                    err_msg = "Impossibile copiare il file di controllo dello scontrino nella directory di lavoro della stampante."
                                    fKillApplication = True
                                    Throw New ArgumentException(err_msg)
                                Else
                                    FS_WriteTextFile(AppFileLog, Now & ":File di controllo dello scontrino inviato con successo nella directory di lavoro della stampante." & vbCrLf, False, False)
                                End If
                            End If
                        End If
                        ' Se l'invio dello scontrino è andato benone (in assenza di errori) significa che è in stato di PRINTED
                        ' quindi lo rendiamo disponibile per InCassiOnline
                        oLanviRaServ.SetPrintingStatusByID(sIDCentro, STAMPATO, lPrintingID, "Scontrino inviato con successo nella directory di lavoro della stampante.")

                    Case 4 ' Eth FTP
                        If (0 = 1) Then ' 14/12/2020 - attivata la stampa senza elaborazione risposta
                            ' Modifica dell'19.04.2013
                            ' Gestione del warning della stampa del 19.04.2013
                            fPrintOK = True
                            ' Modifica dell'04.11.2020
                            Dim sDataString$ = "_" & Format(Now, "yyyMMddhhmmss")
                            Dim sSourcePath$ = AddBackslash(My.Computer.FileSystem.SpecialDirectories.Temp) & Format(Now, "yyyMMddhhmmss") & ".$$$"
                            sScataFileName = AddMySuffix("Scontr.dsf", sDataString)
                            Dim sScataFileNameOut As String = AddMySuffix("scontr.out", sDataString)
                            Dim sFileDSFLocal_PrinterPath As String = sPrinterPath & sScataFileName
                            Dim sFileOutLocal_PrinterPath As String = sPrinterPath & sScataFileNameOut
                            ' Crea file scontrino
                            If Not FS_WriteTextFile(sSourcePath, sPrintCommand, True, True) Then
                                err_msg = "Impossibile creare il file dello scontrino."
                                fKillApplication = True
                                Throw New ArgumentException(err_msg)
                            End If
                            FS_WriteTextFile(AppFileLog, Now & ":Creazione scontrino temporaneo eseguita con successo in " & sSourcePath & vbCrLf, False, False)

                            'Copia file dsf nella cartella di lavoro della stampante
                            If Not FS_CopyFile(sSourcePath, sFileDSFLocal_PrinterPath, True) Then


                                err_msg = "Impossibile copiare il file dello scontrino nella directory di lavoro della stampante."
                                fKillApplication = True
                                Throw New ArgumentException(err_msg)

                            Else

                                FS_WriteTextFile(AppFileLog, Now & ":Scontrino " & sScataFileName & " creato con successo nella directory di lavoro della stampante." & vbCrLf, False, False)


                                ' Cancella eventuali file residui nella stampante
                                DeleteItemsFromCollection(FileDSFCol)
                                Do
                                    sScataPath2Find = Nothing
                                    sScataPath2Find = FTPFindFileByExtension(sPrinterAddressFtp, sPrinterUserFtp, sPrinterPwdFtp, ".dsf", FileDSFCol)
                                    If IsNullOrWhiteSpaceOrEmpty(sScataPath2Find) Then Exit Do
                                    FileDSFCol.Add(sScataPath2Find)
                                    If Not FTPDeleteFile(sPrinterAddressFtp & "/" & sScataPath2Find, sPrinterUserFtp, sPrinterPwdFtp) Then _
                                        FS_WriteTextFile(AppFileLog, Date.Now.ToString & ":Errore nella cancellazione del file <" & sScataPath2Find & "> nella stampante." & vbCrLf, False, False)
                                Loop

                                DeleteItemsFromCollection(FileOUTCol)
                                ' Carica file scontrino
                                Do
                                    ' Va subito cancellato il file .out della stampante
                                    sScataPath2Find = Nothing
                                    sScataPath2Find = FTPFindFileByExtension(sPrinterAddressFtp, sPrinterUserFtp, sPrinterPwdFtp, ".out", FileOUTCol)
                                    If IsNullOrWhiteSpaceOrEmpty(sScataPath2Find) Then Exit Do
                                    FileOUTCol.Add(sScataPath2Find)
                                    If Not FTPDeleteFile(sPrinterAddressFtp & "/" & sScataPath2Find, sPrinterUserFtp, sPrinterPwdFtp) Then _
                                        FS_WriteTextFile(AppFileLog, Date.Now.ToString & ":Errore nella cancellazione del file <" & sScataPath2Find & "> nella stampante." & vbCrLf, False, False)
                                Loop

                                If Not FTPUploadFile(sPrinterAddressFtp, sPrinterUserFtp, sPrinterPwdFtp, sScataFileName, sFileDSFLocal_PrinterPath) Then
                                    err_msg = "Errore durante il trasferimento del file <" & sFileDSFLocal_PrinterPath & "> dello scontrino alla stampante."
                                    fKillApplication = True
                                    Throw New ArgumentException(err_msg)
                                Else

                                    ' Scontrino inviato correttamente
                                    FS_WriteTextFile(AppFileLog, Now & ":Scontrino " & sScataFileName & " inviato con successo nel server FTP della stampante." & vbCrLf, False, False)
                                    ' Rileva l'esistenza file di uscita della stampante scontrino.
                                    ' Questo indica che il valore restituito dalla stampante è OK o KO

                                    fScataExists = False
                                    nNumTentativi = 0
                                    Do While nNumTentativi < 3
                                        Net92Attendi(5) ' Attendi 5 secondi prima della verifica dell'esistenza del file di uscita - default
                                        If FTPFindFile(sPrinterAddressFtp, sPrinterUserFtp, sPrinterPwdFtp, sScataFileNameOut) Then  ' nuovo metodo di gestione output stampante
                                            fScataExists = True
                                            Exit Do
                                        End If
                                        nNumTentativi += 1
                                    Loop

                                    If Not fScataExists Then
                                        err_msg = "File output di stampa non trovato nella stampante."
                                        fKillApplication = True
                                        Throw New ArgumentException(err_msg)
                                    End If


                                    ' Prendiamo il file di uscita della stampante e lo portiamo alla workdir 
                                    If Not FTPDownloadFile(sPrinterAddressFtp & "/" & sScataFileNameOut, sPrinterUserFtp, sPrinterPwdFtp, sFileOutLocal_PrinterPath) Then
                                        err_msg = "Errore durante il trasferimento del file di output al pc."
                                        fKillApplication = True
                                        Throw New ArgumentException(err_msg)
                                    End If
                                    FS_WriteTextFile(AppFileLog, Now & ":Trasferimento del file " & sScataFileNameOut & " eseguito con successo dal server FTP della stampante a " & sFileOutLocal_PrinterPath & "." & vbCrLf, False, False)
                                    Net92Attendi(3) ' Attendi 3 secondi prima della cancellazione di DSF - default
                                    nNumTentativi = 0
                                    Do While nNumTentativi < 3
                                        Net92Attendi(2) ' Attendi 2 secondi prima del recupero del file nella cartella - default
                                        If My.Computer.FileSystem.FileExists(sFileOutLocal_PrinterPath) Then Exit Do
                                        nNumTentativi += 1
                                    Loop

                                    If Not My.Computer.FileSystem.FileExists(sFileOutLocal_PrinterPath) Then
                                        err_msg = "File output di stampa non trovato nella cartella."
                                        fKillApplication = True
                                        Throw New ArgumentException(err_msg)
                                    End If

                                    If Not FTPDeleteFile(sPrinterAddressFtp & "/" & sScataFileNameOut, sPrinterUserFtp, sPrinterPwdFtp) Then
                                        err_msg = "Errore durante l'eliminazione del file di output nella stampante."
                                        fKillApplication = True
                                        Throw New ArgumentException(err_msg)
                                    End If
                                    FS_WriteTextFile(AppFileLog, Now & ":Eliminazione del file " & sScataFileNameOut & " eseguita con successo nel server FTP della stampante." & vbCrLf, False, False)
                                    sLineaComandoRead = My.Computer.FileSystem.ReadAllText(sFileOutLocal_PrinterPath)
                                    FS_WriteTextFile(AppFileLog, Now & ":Lettura del file " & sFileOutLocal_PrinterPath & " eseguita con successo." & vbCrLf, False, False)

                                    ' Va controllata la linea di stampa e va emesso un messaggio di avvenuta stampa o meno
                                    fPrintOK = True
                                    If 0 < InStr(1, sLineaComandoRead, "ERR", CompareMethod.Binary) Then
                                        ' Modifica dell'11.12.2017
                                        ' Aggiorna Log di stampa che il comando è stato eseguito con i relativi messaggi di log di stampa (LOG_Ditron.log oppure LOG_Ditron.err)
                                        ' Modifica dell'04.11.2020
                                        oLanviRaServ.SetPrintingStatusByID(sIDCentro, ERRORESTAMPA, lPrintingID, sLineaComandoRead)
                                        err_msg = "Errore durante la stampa dello scontrino."
                                        fPrintOK = False
                                        fKillApplication = True
                                        Throw New ArgumentException(err_msg)
                                    Else
                                        ' Modifica dell'11.12.2017
                                        ' Questo codice sotto non si dovrebbe mai verificare
                                        ' Se apre l'SP arrivano errore - quit o warning al massimo
                                        If fPrintOK Then
                                            oLanviRaServ.SetPrintingStatusByID(sIDCentro, STAMPATO, lPrintingID, sLineaComandoRead)
                                            ' Modifica dell'04.11.2020
                                            err_msg = "Stampa scontrino eseguita correttamente."
                                            FS_WriteTextFile(AppFileLog, Now & ":" & err_msg & vbCrLf, False, False)
                                        End If
                                    End If
                                End If
                            End If


                        Else ' 14/12/2020 - attivata la stampa senza elaborazione risposta

                            ' Collects one reply per command line, each followed by a newline. The
                            ' final text is both checked for errors and sent as the job's status
                            ' message.
                            Dim sKyoResponse As String = Nothing ' la risposta della stampante viene inserita in questo campo di memoria

                            Dim clEpsonTCP As GarraTo
                            Dim sPCType As String
                            Dim cComandoSenzaPT As String
                            ' Raw TCP port used for every GarraTo connection. It is not read
                            ' from the service or from the config file.
                            Dim lPortTCP As Integer = 9100
                            Dim lEsito As Integer
                            fPrintOK = True

                            ' Split runs on vbNewLine with no limit, so a command ending in a
                            ' newline yields an empty last element. For example, "A" & vbNewLine &
                            ' "B" & vbNewLine gives {"A","B",""} with UBound 2.
                            Dim aEpsonCommand() As String = Split(sPrintCommand, vbNewLine, -1, CompareMethod.Binary)

                            clEpsonTCP = New GarraTo
                            clEpsonTCP.CurrentProtocol = ProtocolTypeEnum.Tcp_Ip
                            clEpsonTCP.LogLevel = LogLevelEnum.None
                            clEpsonTCP.EncodingType = EncodingTypeEnum.InterPoint_82_TCPIP__LATIN_5_Multilingual

                            ' elimino ultimo riga vuota
                            For i As Integer = 0 To UBound(aEpsonCommand) - 1

                                ' The loop runs from 0 to UBound - 1, so with {"A","B",""} only A
                                ' and B are sent, and a command with no newline at all sends
                                ' nothing. Each line opens a fresh connection to the host on port
                                ' 9100. A non-zero open result stops the loop at once and keeps
                                ' that value in lEsito.
                                lEsito = clEpsonTCP.CEFOpenEth(sPrinterAddressFtp, lPortTCP)
                                If lEsito <> 0 Then
                                    Exit For
                                End If

                                cComandoSenzaPT = aEpsonCommand(i)
                                ' Each line must have at least four characters, because
                                ' Substring(0, 4) below throws otherwise. That exception reaches
                                ' the Catch without fKillApplication, which closes the form.
                                clEpsonTCP.CEFWrite(cComandoSenzaPT)

                                ' The read receives the first four characters of the sent line,
                                ' the reply lands in sPCType, and the timeout is 5 * 60000 =
                                ' 300000 ms.
                                clEpsonTCP.CEFRead(cComandoSenzaPT.Substring(0, 4), sPCType, 5 * 60000)   'attesa 5 minuti

                                ' The connection is closed after each reply, before the next line
                                ' reopens it.
                                clEpsonTCP.CEFClose()

                                sKyoResponse = sKyoResponse + sPCType + vbNewLine ' aggiungo a responso

                            Next
                            ' A failed open replaces any replies gathered so far. For example, a
                            ' result of 5 gives "ERRORE: 5", which contains "ERR" and so takes the
                            ' error path below.
                            If lEsito <> 0 Then sKyoResponse = "ERRORE: " & lEsito
                            ' The search is case-sensitive (CompareMethod.Binary), so only
                            ' upper-case "ERR" counts. With no lines sent, sKyoResponse is
                            ' Nothing, InStr returns 0 and the job is marked STAMPATO with an
                            ' empty message.
                            If 0 < InStr(1, sKyoResponse, "ERR", CompareMethod.Binary) Then
                                oLanviRaServ.SetPrintingStatusByID(sIDCentro, ERRORESTAMPA, lPrintingID, sKyoResponse)
                                err_msg = "Errore durante la stampa dello scontrino. " & sKyoResponse
                                fPrintOK = False
                                fKillApplication = True
                                Throw New ArgumentException(err_msg)
                            Else
                                If fPrintOK Then
                                    oLanviRaServ.SetPrintingStatusByID(sIDCentro, STAMPATO, lPrintingID, sKyoResponse)
                                    ' Modifica dell'04.11.2020
                                    err_msg = "Stampa scontrino eseguita correttamente."
                                    FS_WriteTextFile(AppFileLog, Now & ":" & err_msg & vbCrLf, False, False)
                                End If
                            End If


                        End If
                End Select


            Next


        Catch ex
            ' Scrivo tanto sul file di log di sistema e sulla web per finire in Centro_Errori
            FS_WriteTextFile(AppFileLog, Now & ":" & ex.Message.ToString & vbCrLf, False, False)

            ' Every exception from the job loop ends here, so jobs after the failing one wait for
            ' a later tick.
            err_msg = "Stampa scontrino fallita." & vbCrLf & "Controllare il file di log per maggiori dettagli."
            ' The closing notice is added, and fGoOn cleared, only when fKillApplication is False,
            ' meaning the handler did not throw this exception itself, as with a failed status
            ' call or a bad config value. Errors it threw itself keep the timer running.
            If Not fKillApplication Then
                err_msg = err_msg & vbCrLf & "L'applicazione verrà chiusa."
            End If
            If Not fKillApplication Then fGoOn = False
            MsgBox(err_msg, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "*** ALDELIX Print Manager ***")
            ' Modifica del 19.04.2013
            Try
                ' This call has its own Try, so a service failure while reporting the error is
                ' only logged and the Finally block still runs. The status goes to the last
                ' lPrintingID read.
                oLanviRaServ.SetPrintingStatusByID(sIDCentro, ERRORESTAMPA, lPrintingID, ex.Message.ToString)
            Catch ex2 As Exception
                FS_WriteTextFile(AppFileLog, Now & ":" & ex2.Message.ToString & vbCrLf, False, False)
            End Try

        Finally
            ' While fGoOn is True the timer resumes for the next poll. Otherwise ExitApplication
            ' is set first, so the Closing handler lets the form close instead of hiding it.
            If fGoOn Then
                Me.Timer1.Enabled = True
            Else
                ExitApplication = True
                Me.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' The OK button only sends the window to the tray; it does not end the process.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        ' Chiude il form (si nasconde nella barra di sistema).
        Me.WindowState = FormWindowState.Minimized
        Me.HideInSysTray()
    End Sub

    ''' <summary>
    ''' Any close that did not set ExitApplication is cancelled and turned into hiding in the tray.
    ''' On a real exit, errors from the Close call that follows are ignored by On Error Resume Next,
    ''' and End then stops the process.
    ''' </summary>
    Private Sub frmMain_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If ExitApplication Then
            On Error Resume Next
            frmStampaDitron.Close()
            End
        Else
            e.Cancel = True 'True se non faccio chiudere
            Me.WindowState = FormWindowState.Minimized
            HideInSysTray()
        End If
    End Sub

    ''' <summary>
    ''' Undoes HideInSysTray for the window itself: normal size, back in the taskbar and visible.
    ''' The tray icon's visibility is not changed.
    ''' </summary>
    Private Sub ToolStripShouUI_Click(sender As Object, e As EventArgs) Handles ToolStripShouUI.Click
        ' Riapre il form nascosto e lo porta in primo piano.
        Me.WindowState = FormWindowState.Normal
        Me.ShowInTaskbar = True
        Me.Visible = True
    End Sub

    ''' <summary>
    ''' Setting ExitApplication before Close is what lets frmMain_Closing end the process instead of
    ''' cancelling the close.
    ''' </summary>
    Private Sub ToolStripChiudiApp_Click(sender As Object, e As EventArgs) Handles ToolStripChiudiApp.Click
        ' Chiudi l'applicazione.
        ExitApplication = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' A VB Collection is 1-based, so removing index 1 until Count reaches 0 empties it from the
    ''' front. Under On Error Resume Next, any failure inside is silent.
    ''' </summary>
    Private Sub DeleteItemsFromCollection(pColl As Collection)

        On Error Resume Next

        While (pColl.Count > 0)
            pColl.Remove(1)
        End While

    End Sub

    Private Sub frmMain_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        ' Minimising by any route, including the title bar button, sends the window to the tray
        ' and takes it off the taskbar.
        If Me.WindowState = FormWindowState.Minimized Then Me.HideInSysTray()
    End Sub

    ''' <summary>
    ''' Takes the window off screen and off the taskbar and shows the tray icon;
    ''' ToolStripShouUI_Click restores the first two.
    ''' </summary>
    Private Sub HideInSysTray()
        ' Nasconde il form.
        Me.Hide()
        Me.Visible = False
        ' Cancella dalla barra delle applicazioni.
        Me.ShowInTaskbar = False
        ' Icona NotifyIcon nella barra di sistema.
        Me.LanviRaNotifyIcon.Visible = True
    End Sub

    ''' <summary>
    ''' Prepends a timestamp and an underscore, so "Scontr.txt" becomes
    ''' "&lt;timestamp&gt;_Scontr.txt". Blank or null input returns Nothing.
    ''' </summary>
    Private Function AddPrefixDate(ByVal pText As String) As String
        If IsNullOrWhiteSpaceOrEmpty(pText) Then
            Return Nothing
        Else
            Return Format(Now, "yyyMMddhhmmss") & "_" & pText
        End If
    End Function

    ''' <summary>
    ''' Inserts "_" plus a timestamp before the last dot, so "Scontr.txt" becomes
    ''' "Scontr_&lt;timestamp&gt;.txt" and "a.b.txt" becomes "a.b_&lt;timestamp&gt;.txt". Without a
    ''' dot the suffix is appended at the end, and blank input returns Nothing.
    ''' </summary>
    Private Function AddSuffixDate(ByVal pText As String) As String
        Dim n As Integer = 0
        Dim s As String = Nothing
        If IsNullOrWhiteSpaceOrEmpty(pText) Then
            Return Nothing
        Else
            ' InStrRev gives the 1-based position of the last dot, e.g. 7 in "Scontr.txt", so Left
            ' takes 6 characters and Mid from position 7 keeps ".txt".
            n = InStrRev(pText, ".")
            If n > 0 Then
                Dim a As String = Microsoft.VisualBasic.Left(pText, n - 1)
                s = Microsoft.VisualBasic.Mid(pText, n)
                Return a & "_" & Format(Now, "yyyMMddhhmmss") & s
            Else
                Return pText & "_" & Format(Now, "yyyMMddhhmmss")
            End If
        End If
    End Function

    ''' <summary>
    ''' Splits the name the same way as AddSuffixDate but with a caller-supplied suffix:
    ''' "Scontr.txt" with "_X" gives "Scontr_X.txt", and "Scontr" gives "Scontr_X". A blank suffix
    ''' returns pText unchanged. A blank pText returns Nothing, which leaves a caller's concatenated
    ''' path ending at the folder.
    ''' </summary>
    Private Function AddMySuffix(ByVal pText As String, ByVal pSuffix As String) As String
        Dim n As Integer = 0
        Dim s As String = Nothing
        If IsNullOrWhiteSpaceOrEmpty(pText) Then
            Return Nothing
        Else
            If IsNullOrWhiteSpaceOrEmpty(pSuffix) Then
                Return pText
            Else
                n = InStrRev(pText, ".")
                If n > 0 Then
                    Dim a As String = Microsoft.VisualBasic.Left(pText, n - 1)
                    s = Microsoft.VisualBasic.Mid(pText, n)
                    Return a & pSuffix & s
                Else
                    Return pText & pSuffix
                End If
            End If
        End If
    End Function

End Class
