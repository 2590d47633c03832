' Imports the MailChimp status enumeration under a short alias, and defines the part of the main
' form that pushes the contacts shown in the grid into a chosen MailChimp audience and then checks
' the result. ImportContactsInMailchimp makes a first pass with the asynchronous add and update
' calls. It then reloads the audience and verifies each row, and reprocesses the rows still
' flagged with the synchronous calls, which also log and update the local contact table. Grid
' column 1 acts as a flag for rows still to process or that failed, and OpenCampaignFormCreation
' later relies on it to decide which addresses a campaign may use. TaskOperationEnableAllCtrl and
' FormCanclose lock the controls, the tab change and form closing while an import runs.
Imports MailChimpStatus = MailChimp.Net.Models.Status

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Richiesto da Progettazione Windows Form

    Private Sub FormatRowOnError(ByRef pRow As DataGridViewRow, pCellStyle As DataGridViewCellStyle, pSelError As Boolean, Optional pRowToolTipText As String = Nothing)
        ' Column 1 is the selection flag, so marking a row as failed (True) also queues it for the
        ' next pass, while False means the row went through.
        pRow.Cells(1).Value = pSelError
        pRow.DefaultCellStyle = pCellStyle
        ' The tooltip goes only on the data cells 2 to 5 (code, first name, last name, email), so
        ' a call without a message keeps any previous tooltip.
        If pRowToolTipText <> Nothing Then
            pRow.Cells(2).ToolTipText = pRowToolTipText
            pRow.Cells(3).ToolTipText = pRowToolTipText
            pRow.Cells(4).ToolTipText = pRowToolTipText
            pRow.Cells(5).ToolTipText = pRowToolTipText
        End If
    End Sub

    Private Sub TaskOperationEnableAllCtrl(Optional pOn As Boolean = True)
        ' Resume Next lets every remaining control still be switched if one assignment fails, so
        ' the form is never left partly locked.
        On Error Resume Next
        dgvAldelixContactsList.Enabled = pOn
        btnSynMailing.Enabled = pOn
        cmbAudienceList.Enabled = pOn
        dgvAllTagsList.Enabled = pOn
        btnImport.Enabled = pOn
        btnCreateCampaign.Enabled = pOn

        ' The same flag gates frmMain_Closing and the tab change, so disabling the controls also
        ' blocks closing the form until they are enabled again.
        FormCanclose = pOn
    End Sub

    Private Sub frmMain_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Not FormCanclose Then
            e.Cancel = True
        End If
    End Sub

    Private Sub TabControl1_Selecting(sender As Object, e As System.Windows.Forms.TabControlCancelEventArgs) Handles TabControl1.Selecting
        ' SelectedTab is still the tab being left while Selecting runs, so only leaving TabPage3
        ' is blocked while an operation holds FormCanclose at False.
        Select Case TabControl1.SelectedTab.Text
            Case TabPage1.Text
            Case TabPage2.Text
            Case TabPage3.Text
                If Not FormCanclose Then
                    e.Cancel = True
                End If
            Case Else
        End Select
    End Sub

    Private Sub ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem1.Click
        ' Copies only when at least one cell is selected, since GetClipboardContent has nothing to
        ' give otherwise.
        If dgvAldelixContactsList.GetCellCount(DataGridViewElementStates.Selected) > 0 Then
            Try
                ' SetDataObject raises ExternalException when another process holds the clipboard;
                ' the user is only told to retry.
                Clipboard.SetDataObject(dgvAldelixContactsList.GetClipboardContent())
            Catch ex As System.Runtime.InteropServices.ExternalException
                MsgBox("The Clipboard could not be accessed. Please try again.")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the Try block runs to its end; validation errors, a user cancel and
    ''' service failures all pass through the Catch and give False.
    ''' </summary>
    Private Function ImportContactsInMailchimp() As Boolean
        Dim pReturn As Boolean = True
        Dim operationSuccessfull As Boolean = False

        Try
            Dim pEmailAddress As String = Nothing
            Dim pFirstName As String = Nothing
            Dim pLastName As String = Nothing
            Dim pCdAldelix As String = Nothing
            Dim pTags As New List(Of String)
            Dim count As Integer = 0
            Dim pOperationInError As Boolean = False
            Dim pApplicationName As String = My.Application.Info.Title.ToString
            Dim pIdAudience As String = Nothing
            Dim pSelectedAudience As DataRowView = cmbAudienceList.SelectedItem
            Dim pExist As Boolean
            Dim pArchived As Boolean
            Dim pSubscribed As Boolean
            Dim pPending As Boolean
            Dim pExistAldelix As Boolean
            Dim pCdAldelixExistMc As String
            Dim pStatus As Integer
            Dim pMsg As String
            Dim pCellStyleRed As New DataGridViewCellStyle
            Dim pCellStyleYellow As New DataGridViewCellStyle
            Dim pCellStyleOrriginal As New DataGridViewCellStyle
            Dim pCellStyleBlack As New DataGridViewCellStyle
            Dim pErrorOnAdd As Boolean
            Dim pIsAudit As Boolean = False
            ' Carries Not IsAutomaticSend into GenerateErrorLog in the Catch, so the error
            ' handling differs between interactive and automatic runs.
            pReturn = Not IsAutomaticSend

            pCellStyleRed.ForeColor = Color.Red
            pCellStyleYellow.ForeColor = Color.Red
            pCellStyleOrriginal.ForeColor = Color.Red
            pCellStyleBlack.ForeColor = Color.Black

            ' These checks throw ArgumentException on purpose so the shared Catch logs the message
            ' and the Finally restores the cursor and controls.
            If dgvAldelixContactsList.Rows.Count = 0 Then Throw New ArgumentException("Nessun Contatto visualizzato!")
            If IsNothing(pSelectedAudience) Then Throw New ArgumentException("Nessuna Audience selezionata.")

            ' The audience combo is bound to a DataRowView copy of tblAudience, so the ID column
            ' is read through the row view.
            pIdAudience = pSelectedAudience("ID").ToString

            'Seleziono tutti i contatti
            For Each row In dgvAldelixContactsList.Rows
                ' Every row starts flagged, so the first pass processes the whole grid.
                row.Cells(1).Value = True
            Next

            ' In automatic mode no prompt is shown and the import always proceeds; a No answer
            ' aborts through the Catch like any other error.
            If Not IsAutomaticSend AndAlso (MsgBox("Importare i contatti visualizzati nell'Audience <" & pSelectedAudience("Name") & ">?", vbQuestion + vbYesNo, pApplicationName) = vbNo) Then
                Throw New ArgumentException("Operazione annullata dall'utente.")
            Else
                Cursor.Current = Cursors.WaitCursor
                If Not IsAutomaticSend Then
                    Call TaskOperationEnableAllCtrl(False)
                End If

                'Ricerco nell'audience in uso se esiste "CDTOMMYS" come custom field
                If Not ExistMergeField(pIdAudience, MAILCHIMPMERGEFIELDTOMMYS) Then
                    ' The merge field must exist in the audience before subscribers are written
                    ' with MAILCHIMPMERGEFIELDTOMMYS values below.
                    AddCustomTextMergeField(pIdAudience, "CDTOMMYS", MAILCHIMPMERGEFIELDTOMMYS, False, False)
                End If

                'Mi riposo
                System.Threading.Thread.Sleep(1000)

                pTags.Clear()

                WriteLog("Inizio importazione contatti.")
                'Carico i contatti in tabella
                LoadContactListTable(pIdAudience)
                ' An empty local table while the audience reports contacts means the load failed,
                ' so the import stops rather than judging subscribers from missing data; And
                ' evaluates GetContactsCount even when the table is not empty.
                If MailChimpDataSet.Tables("tblContact").Rows.Count = 0 And GetContactsCount(pIdAudience) > 0 Then
                    Throw New ArgumentException("Errore durante l'analisi dei contatti. Impossibile procedere." & vbNewLine & "Consultare il file di log per maggiori informazioni.")
                End If

                ' The Do runs at most twice: a first pass with the asynchronous calls (pIsAudit
                ' False), then a verification loop, then a second synchronous pass over rows still
                ' flagged, which exits at the check after the row loop.
                Do
                    ' Reset on each pass, so the final message reflects only the second pass once
                    ' it has run.
                    pOperationInError = False
                    count = 0
                    If Not IsAutomaticSend Then Call ProgressBar_Inizializza(pbImport, lblContactSel.Text, ProgressBarStyle.Continuous)
                    For Each row In dgvAldelixContactsList.Rows
                        If row.Cells(1).Value = True Then 'o colonna "Sel"
                            ' Clears the flag and colour before the calls, so a row stays selected
                            ' only if one of the checks below flags it again.
                            FormatRowOnError(row, pCellStyleBlack, False)
                            pFirstName = row.Cells(3).Value 'Nome
                            pLastName = row.Cells(4).Value 'Cognome
                            pEmailAddress = row.Cells(5).Value 'EmailAddress
                            pCdAldelix = row.Cells(2).Value 'Codice Aldelix
                            ' Reset before the lookup; the status comparisons below read pStatus
                            ' after ExistSubscriber.
                            pStatus = 0 'Stato contatto all'interno di MailChimp
                            pExist = ExistSubscriber(pIdAudience, pEmailAddress, pStatus)

                            If pExist Then
                                pArchived = (pStatus = MailChimpStatus.Archived)
                                pSubscribed = (pStatus = MailChimpStatus.Subscribed)
                                pPending = (pStatus = MailChimpStatus.Pending)
                                ' An archived or pending address is brought back to Subscribed
                                ' instead of being added again; the add and update helpers return
                                ' True on success, so False in pErrorOnAdd means failure.
                                If (pArchived Or pPending) Then
                                    'lo stato del contatto deve passare in subscribed se l'operazione va in buon fine 
                                    pErrorOnAdd = False
                                    If pIsAudit Then
                                        pErrorOnAdd = UpdateSubscriber(pIdAudience, pEmailAddress, MAILCHIMPMERGEFIELDTOMMYS, pCdAldelix, pFirstName, pLastName, pTags, MailChimpStatus.Subscribed)
                                    Else
                                        pErrorOnAdd = UpdateSubscriber_Async(pIdAudience, pEmailAddress, MAILCHIMPMERGEFIELDTOMMYS, pCdAldelix, pFirstName, pLastName, pTags, MailChimpStatus.Subscribed)
                                    End If
                                    If Not pErrorOnAdd Then
                                        pMsg = "Impossibile modificare il contatto: " & pFirstName & " " & pLastName & ". Errore nell'aggiornamento dello stato del contatto. Stato attuale <" & UCase(GetContactStatusDescription(pStatus)) & ">"
                                        If pIsAudit Then
                                            WriteLog(pMsg)
                                        End If
                                        pOperationInError = True
                                        FormatRowOnError(row, pCellStyleYellow, True, pMsg)
                                    Else
                                        ' Only the second pass keeps the local contact table in
                                        ' step; the first pass leaves it to the reload after the
                                        ' row loop.
                                        If pIsAudit Then
                                            'Aggiorno l'utilizzo attuale del contatto, stato <1>
                                            UpdateContactListTable(pEmailAddress, pCdAldelix, pFirstName, pLastName, GetContactStatusDescription(MailChimpStatus.Subscribed))
                                        End If
                                    End If
                                End If

                                ' Any status other than archived or subscribed marks the row as
                                ' failed, with the status read before the update in the message.
                                If Not pArchived And Not pSubscribed Then
                                    pMsg = "Impossibile modificare il contatto: " & pFirstName & " " & pLastName & ". Impossibile impostare lo stato del contatto come <ISCRITTO>. Stato attuale <" & UCase(GetContactStatusDescription(pStatus)) & ">"
                                    If pIsAudit Then
                                        WriteLog(pMsg)
                                    End If
                                    pOperationInError = True
                                    FormatRowOnError(row, pCellStyleYellow, True, pMsg)
                                End If
                            End If

                            If Not pExist Then
                                'Verifico se il codice Aldelix è già associato ad un contatto attivato
                                pCdAldelixExistMc = Nothing
                                pExistAldelix = ExistAldelixSubscriber(pIdAudience, pCdAldelix, pCdAldelixExistMc)

                                ' The address is new but its code already belongs to another
                                ' address, which is archived with the code wrapped in '#' so the
                                ' code is free for the new address.
                                If pExistAldelix Then
                                    'Modifico il contatto e lo porto in stato <ARCHIVIATO>
                                    'Il contatto si reiscriverà con un nuovo indirizzo mail
                                    pErrorOnAdd = False
                                    ' No new contact is added for this row in this pass, so the
                                    ' verification loop finds the new address missing and reflags
                                    ' it for the second pass.
                                    If pIsAudit Then
                                        pErrorOnAdd = UpdateSubscriber(pIdAudience, pCdAldelixExistMc, MAILCHIMPMERGEFIELDTOMMYS, "#" & pCdAldelix & "#", pFirstName, pLastName, Nothing, MailChimpStatus.Archived)
                                    Else
                                        pErrorOnAdd = UpdateSubscriber_Async(pIdAudience, pCdAldelixExistMc, MAILCHIMPMERGEFIELDTOMMYS, "#" & pCdAldelix & "#", pFirstName, pLastName, Nothing, MailChimpStatus.Archived)
                                    End If
                                    If Not pErrorOnAdd Then
                                        pMsg = "Impossibile modificare il contatto: " & pCdAldelixExistMc & ". Impossibile impostare lo stato del contatto come <ARCHIVIATO>. Stato attuale <" & UCase(GetContactStatusDescription(pStatus)) & ">"
                                        If pIsAudit Then
                                            WriteLog(pMsg)
                                        End If
                                        pOperationInError = True
                                        FormatRowOnError(row, pCellStyleOrriginal, True, pMsg)
                                    Else
                                        'ARCHIVE
                                        If pIsAudit Then
                                            'Aggiorno il contatto archiviato
                                            UpdateContactListTable(pCdAldelixExistMc, "#" & pCdAldelix & "#", pFirstName, pLastName, GetContactStatusDescription(MailChimpStatus.Archived))
                                        End If
                                    End If
                                End If

                                ' Only when neither the address nor the code is known is a fresh
                                ' subscriber created, with pTags (cleared above) and the three
                                ' Nothing arguments left empty.
                                If Not pExistAldelix Then
                                    'Importare il contatto.
                                    'Importante, siccome i campi "EMail" e "Codice Aldelix" sono univoci, se il contatto è stato precedentemente cancellato o archiviato
                                    'il tentativo di importazione del contatto causa un errore. Per aggirare il problema si deve verificare prima se nella audiencie esiste l'indirizzo mail,
                                    'se tale indirizzo è stato usato in precedenza, si deve modificare lo stato del contatto in "SUBSCRIBE" (nelle date di eliminazione login/password MANAGER)
                                    'Se non esiste deve essere reimortato.
                                    pErrorOnAdd = False
                                    If pIsAudit Then
                                        pErrorOnAdd = NewSubscriber(pIdAudience, pFirstName, pLastName, Nothing, Nothing, Nothing, pEmailAddress, MAILCHIMPMERGEFIELDTOMMYS, pCdAldelix, pTags)
                                    Else
                                        pErrorOnAdd = NewSubscriber_Async(pIdAudience, pFirstName, pLastName, Nothing, Nothing, Nothing, pEmailAddress, MAILCHIMPMERGEFIELDTOMMYS, pCdAldelix, pTags)
                                    End If
                                    If Not pErrorOnAdd Then
                                        pMsg = "Impossibile importare il contatto: " & pFirstName & " " & pLastName & ". Errore nella creazione del nuovo contatto."
                                        If pIsAudit Then
                                            WriteLog(pMsg)
                                        End If
                                        pOperationInError = True
                                        FormatRowOnError(row, pCellStyleRed, True, pMsg)
                                    Else
                                        'SUBSCRIBE
                                        If pIsAudit Then
                                            'Aggiorno l'utilizzo attuale del contatto, stato <1>
                                            InsertContactListTable(pEmailAddress, pCdAldelix, pFirstName, pLastName, GetContactStatusDescription(MailChimpStatus.Subscribed))
                                        End If
                                    End If
                                End If
                            End If

                        End If
                        ' Counted for every row, flagged or not, so the progress bar advances
                        ' against the full grid.
                        count += 1
                        If pIsAudit Then
                            If Not IsAutomaticSend Then Call ProgressBar_Updating(pbImport, "Verifica dei Contatti importati in corso (2/2)...", count)
                        Else
                            If Not IsAutomaticSend Then Call ProgressBar_Updating(pbImport, "Importazione Contatti in corso...", count)
                        End If
                    Next

                    ' The second pass ends the loop here, skipping the reload and verification
                    ' that follow.
                    If pIsAudit Then Exit Do

                    'Carico i contatti in tabella
                    LoadContactListTable(pIdAudience)
                    If MailChimpDataSet.Tables("tblContact").Rows.Count = 0 And GetContactsCount(pIdAudience) > 0 Then
                        Throw New ArgumentException("Errore durante l'analisi dei contatti. Impossibile procedere." & vbNewLine & "Consultare il file di log per maggiori informazioni.")
                    End If

                    If Not IsAutomaticSend Then Call ProgressBar_Inizializza(pbImport, lblContactSel.Text, ProgressBarStyle.Continuous)
                    count = 0
                    For Each row In dgvAldelixContactsList.Rows
                        ' Only rows the first pass cleared are checked; an address still missing
                        ' from the audience is turned red and flagged, so the second pass retries
                        ' it.
                        If row.Cells(1).Value = False Then 'o colonna "Sel"
                            FormatRowOnError(row, pCellStyleBlack, False)
                            pEmailAddress = row.Cells(5).Value
                            pExist = ExistSubscriber(pIdAudience, pEmailAddress, pStatus)
                            If Not pExist Then
                                FormatRowOnError(row, pCellStyleRed, True)
                            End If
                        End If
                        count += 1
                        If Not IsAutomaticSend Then Call ProgressBar_Updating(pbImport, "Verifica dei Contatti importati in corso (1/2)...", count)
                    Next
                    ' Set after verification, so the next iteration is the synchronous second pass
                    ' over the rows flagged so far.
                    pIsAudit = True
                Loop

                pbImport.Value = 0

                pMsg = vbNewLine
                pMsg &= "Consultare il file di log per maggiori informazioni."
                ' pOperationInError holds the result of the last pass only, so errors fixed by the
                ' second pass are not reported.
                If pOperationInError Then
                    pMsg = "Operazione completata con errori." & vbNewLine & pMsg
                    If Not IsAutomaticSend Then
                        MsgBox(pMsg, vbExclamation, pApplicationName)
                    End If
                Else
                    pMsg = "Operazione completata con successo." & vbNewLine
                    If Not IsAutomaticSend Then
                        MsgBox(pMsg, vbInformation, pApplicationName)
                    End If
                End If

                ' Sorting column 1 in descending order moves the rows still flagged (True) to the
                ' top of the grid.
                dgvAldelixContactsList.Sort(dgvAldelixContactsList.Columns(1), System.ComponentModel.ListSortDirection.Descending)
            End If

            If Not IsAutomaticSend Then
                ' Refreshes the per-status counters after the import, only in interactive mode.
                Call ShowAllCounterContacts(lblArchived, lblCleaned, lblPending, lblSubscribers, lblUnsubscribed, cmbAudienceList)
            End If

            operationSuccessfull = True
            WriteLog("Fine importazione contatti.")
        Catch ex As Exception
            operationSuccessfull = False
            GenerateErrorLog(ex, pReturn, False)
        Finally
            ' Setting the function name in Finally fixes the return value whichever path left the
            ' Try.
            ImportContactsInMailchimp = operationSuccessfull
            Cursor.Current = Cursors.Default
            If Not IsAutomaticSend Then
                ' Runs even after an early cancel, when the controls were never disabled, and then
                ' has no effect.
                Call TaskOperationEnableAllCtrl()
            End If
        End Try
    End Function

    Private Sub OpenCampaignFormCreation()
        Try
            Dim nCount As Integer = 0
            ' A missing audience selection fails here inside the Try and is reported through
            ' GenerateErrorLog.
            Dim pIdAudience As String = cmbAudienceList.SelectedItem.Item("ID").ToString
            Dim pEmailAddress As String = Nothing
            Dim pExist As Boolean
            Dim pIgnoredCodes As Boolean = False
            Dim pApplicationName As String = My.Application.Info.Title.ToString

            If dgvAldelixContactsList.Rows.Count = 0 Then Throw New ArgumentException("Nessun Contatto visualizzato!")

            'Se l'utente ha settato dei contatti erronei li ignoro.
            For Each row In dgvAldelixContactsList.Rows
                ' Rows still flagged from the import count as bad addresses, and the user confirms
                ' before they are left out.
                If row.Cells(1).Value = True Then pIgnoredCodes = True
            Next

            If pIgnoredCodes Then
                If MsgBox("La lista dei destinatari contiene uno o più indirizzi mail non importati correttamente." & vbNewLine & "Tali indirizzi verranno ignorati." & vbNewLine & "Si desidera continuare ugualmente?", vbQuestion + vbYesNo, pApplicationName) = vbNo Then Exit Sub
            End If


            Cursor.Current = Cursors.WaitCursor

            'Verifico che gli indirizzi mail da importare siano registrati nell'audience selezionata
            For Each row In dgvAldelixContactsList.Rows
                ' Every unflagged address must exist in the audience with status Subscribed; the
                ' first one that does not aborts before any template is loaded.
                If row.Cells(1).Value = False Then
                    nCount = 0
                    pEmailAddress = row.Cells(5).Value
                    ' nCount is reused here as the status filled by ExistSubscriber, reset to 0
                    ' before each lookup.
                    pExist = ExistSubscriber(pIdAudience, pEmailAddress, nCount)
                    If pExist Then
                        'Verifico che non sia archiviato, nel caso lo segnalo con un errore
                        If nCount <> MailChimpStatus.Subscribed Then
                            Throw New ArgumentException("<" & pEmailAddress & "> non risulta iscritto. Effettuare una nuova importazione per tentare di risolvere il problema.")
                        End If
                    Else
                        Throw New ArgumentException("<" & pEmailAddress & "> non risulta iscritto. Effettuare una nuova importazione per tentare di risolvere il problema.")
                    End If
                End If
            Next

            'Carico tutti i template in tabella
            Call LoadTemplateListTable()

            ' Reset before the modal dialog, so only a True left after it closes triggers the
            ' reload of the campaign list.
            CreateCampaignWithSuccess = False
            frmCreateCampaign.ShowDialog()

            If CreateCampaignWithSuccess Then
                Cursor.Current = Cursors.WaitCursor
                Call LoadCampaignListTable()
                Call ShowCampaignList()
            End If


        Catch ex As Exception
            GenerateErrorLog(ex, True, False)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    Private Function GetAlternativeTitleIfCloned(pTitle As String) As String
        ' A cloned title is resolved through tblCampaign: the text before the first underscore is
        ' the ID, so a title such as "A7_" followed by the clone suffix looks up ID "A7".
        If InStr(pTitle, CLONECAMPAIGNSUFFIX) > 0 Then
            Dim pID As String = Mid(pTitle, 1, InStr(pTitle, "_") - 1)
            Dim pResult As String = Nothing

            ' Single quotes are doubled for the DataTable filter; when several rows match, the
            ' last one's column 1 wins.
            For Each pRow As DataRow In MailChimpDataSet.Tables("tblCampaign").Select("ID = '" & pID.Replace("'", "''") & "'")
                pResult = pRow.Item(1)
            Next

            ' A clone whose ID has no campaign row falls through to the final Return, so the
            ' caller gets Nothing rather than the original title.
            If pResult <> Nothing Then
                Return pResult
            End If
        Else
            Return pTitle
        End If
        Return Nothing
    End Function

    Private Sub SetDataSourceAudience(cmbAudience As ComboBox, Optional IdAudience As String = Nothing)
        ' The old binding is cleared before the new table is built, so the combo never holds a
        ' view over the replaced data.
        cmbAudience.DataSource = Nothing

        Dim PartenskaDataView As DataView
        ' With no ID every audience is shown in table order; with an ID the view is filtered to
        ' that audience and sorted by Name.
        If IsNullOrWhiteSpaceOrEmpty(IdAudience) Then
            PartenskaDataView = New DataView(MailChimpDataSet.Tables("tblAudience"))
        Else
            PartenskaDataView = New DataView(MailChimpDataSet.Tables("tblAudience"), "ID='" & IdAudience.Replace("'", "''") & "'", "Name Asc", DataViewRowState.CurrentRows)
        End If

        Dim dt As New DataTable
        ' ToTable copies the filtered rows, so the combo is bound to a snapshot unaffected by
        ' later changes to tblAudience.
        dt = PartenskaDataView.ToTable()

        cmbAudience.DataSource = dt
        cmbAudience.DisplayMember = "Name"
    End Sub

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Components are released only on an explicit Dispose, while the base Form cleanup in
            ' Finally runs in both cases.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
