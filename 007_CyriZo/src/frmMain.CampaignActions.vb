' Handles the campaign tab of the main form and a few shared helpers: campaign rows are read from
' the tblCampaign table of MailChimpDataSet, filtered into a DataView, and bound to dgvCampaigns.
' The send, clone and delete buttons call modMain for the server work and then run
' LoadCampaignListTable followed by ShowCampaignList, so the grid is rebuilt from freshly loaded
' data. Contact handling works the same way, reading checkbox column 1 of a grid and calling
' RemoveSubscriber, or reading and writing rows of tblContact through DataTable.Select filters.
' Most handlers send exceptions to GenerateErrorLog, and the log menu opens or deletes the
' application's .log file.
Imports System.IO

Imports CyriZo.modConst
Imports CyriZo.modErrorMng
Imports CyriZo.modCommonFunction
Imports CyriZo.modMain
Imports CyriZo.frmSend

Imports Newtonsoft

Imports MailChimp.Net.Core
Imports MailChimp.Net.Models
Imports MailChimp.Net.Interfaces

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Ricerca Campagne"

    '-------------------------------------------------------------
    'Conta gli elementi selezionati
    '-------------------------------------------------------------
    Private Sub AggiornaContatoreSelezionati(ByVal ctrlDataGrid As DataGridView, ByVal lblShowSelected As Label)
        ' Counts rows whose checkbox in column 1 is ticked and writes the count to the given
        ' label. It only does this when the current cell is in the "Sel." column.
        Dim iQtaSelected As Integer

        iQtaSelected = 0

        ' An empty grid leaves the label untouched.
        If ctrlDataGrid.Rows.Count = 0 Then Exit Sub

        If ctrlDataGrid.CurrentCell.OwningColumn.HeaderText <> "Sel." Then Exit Sub
        ' Without EndEdit, a checkbox the user just clicked would still hold its old value and the
        ' count would be one off.
        ctrlDataGrid.EndEdit()

        For Each itmSelected In ctrlDataGrid.Rows
            If ctrlDataGrid.Rows(itmSelected.index).Cells(1).Value Then
                iQtaSelected = iQtaSelected + 1
            End If
        Next

        ' The integer is converted implicitly to the label's text.
        lblShowSelected.Text = iQtaSelected

    End Sub

    Private Sub Button1_MouseDown(sender As Object, e As MouseEventArgs) Handles Button1.MouseDown
        If e.Button = MouseButtons.Left Then
            ' The cmElimina menu opens under btnRemoveContact, with its top-left corner at that
            ' button's bottom-left corner, whichever button raised the event.
            cmElimina.Show(btnRemoveContact, 0, btnRemoveContact.Height)
        End If


    End Sub

    Private Sub tsEliminaPerm_Click(sender As Object, e As EventArgs) Handles tsEliminaPerm.Click
        Dim pdTitle As String
        Try
            pdTitle = My.Application.Info.Title.ToString()

            Dim bSelContact As Boolean = False

            ' An ArgumentException thrown here goes to the Catch below, so the message reaches the
            ' user through GenerateErrorLog.
            If dgvContactsList.Rows.Count = 0 Then
                Throw New ArgumentException("Nessun Contatto visualizzato!")
            End If

            ' The audience ID is taken from the label that is filled when the contact list is
            ' shown, not from a combo box.
            Dim pdAudienceListID As String = lblAudienceListID2.Text

            ' This first pass only checks that at least one row is ticked, so the confirmation
            ' dialog is never shown when there is nothing to remove.
            For Each itmSelected In dgvContactsList.Rows
                If dgvContactsList.Rows(itmSelected.index).Cells(1).Value = True Then
                    bSelContact = True
                End If
            Next

            If bSelContact = False Then
                Throw New ArgumentException("Nessun Contatto selezionato!")
            End If

            If MsgBox("Eliminare in modo permanente tutti i contatti selezionati " + _
                      "dall'Audience corrente?" + vbNewLine + _
                      "Tale operazione è irreversibile e non permetterà più l'importazione " + _
                      "di questi contatti nell'Audience corrente.", MsgBoxStyle.Question + MsgBoxStyle.YesNo, pdTitle) = MsgBoxResult.No Then Exit Sub

            For Each itmSelected In dgvContactsList.Rows
                If dgvContactsList.Rows(itmSelected.index).Cells(1).Value = True Then
                    ' Cell 4 supplies the email address that RemoveSubscriber receives for each
                    ' ticked row, with the third argument set to True for the permanent removal.
                    RemoveSubscriber(pdAudienceListID, dgvContactsList.Rows(itmSelected.index).Cells(4).Value.ToString(), True)
                End If
            Next

            ' Blocks the UI thread for one second between the removals and the reload of the
            ' contact list.
            System.Threading.Thread.Sleep(1000)

            ' Rebuilds the contact grid with the current tag and status filter choices, so the
            ' removed contacts drop out of view.
            ShowContactList(cmbAudienceList2, dgvAllTagsList2, chkFilterTags.Checked, dgvAllStatusList, chkFilterStatus.Checked)


        Catch ex As Exception
            'Visualizza errore e registralo su log.
            GenerateErrorLog(ex, True, False)
        End Try
    End Sub

    Private Sub wbCampaign_DocumentCompleted(ByVal sender As Object, ByVal e As WebBrowserDocumentCompletedEventArgs) Handles wbCampaign.DocumentCompleted
        If Not mblHasSetZoom Then
            ' Runs only on the first completed document of this form instance; the flag keeps
            ' later navigations from repeating the call.
            wbCampaign.ActiveXInstance.ExecWB(63, 2, 30)
            mblHasSetZoom = True
        End If

    End Sub

    Private Sub btnSendCampaign_Click(sender As Object, e As EventArgs) Handles btnSendCampaign.Click
        Try
            ' Column 1 of the current campaign row holds the campaign ID. If there is no current
            ' row, the exception lands in the Catch.
            Dim sCampaignID As String = dgvCampaigns.CurrentRow.Cells(1).Value.ToString()

            Dim sTitle As String = My.Application.Info.Title.ToString()

            If MsgBox("Inviare ora la Campagna corrente?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, sTitle) = MsgBoxResult.No Then

                ' Exit Sub inside Try still runs the Finally block, so the cursor is reset on this
                ' path too.
                Exit Sub
            End If

            Cursor.Current = Cursors.WaitCursor
            ' The local table must be reloaded before ShowCampaignList, because the view is built
            ' over tblCampaign and would otherwise show the stale status.
            If modMain.SendCampaign(sCampaignID) Then
                LoadCampaignListTable() 'ricarica dal server mc in tbl locale.
                ShowCampaignList()
            Else
                Throw New ArgumentException("Si sono verificati errori nell'invio della campagna.")
            End If

        Catch ex As Exception
            'Visualizza errore e registralo su log.
            GenerateErrorLog(ex, True, False)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    Private Sub btnCloneCampaign_Click(sender As Object, e As EventArgs) Handles btnCloneCampaign.Click
        Try
            Dim sCampaignID As String = dgvCampaigns.CurrentRow.Cells(1).Value.ToString()

            Dim sTitle As String = My.Application.Info.Title.ToString()

            If MsgBox("Clonare la Campagna corrente?", _
                      MsgBoxStyle.YesNo + MsgBoxStyle.Question, sTitle) = MsgBoxResult.No Then

                Exit Sub
            End If

            Dim pdNewCampaignID As String

            Cursor.Current = Cursors.WaitCursor
            ' The empty string, Nothing and 0 are passed as given. Success is judged only by a
            ' non-blank new campaign ID coming back.
            pdNewCampaignID = modMain.CloneCampaign(sCampaignID, "", Nothing, 0)
            If Not IsNullOrWhiteSpaceOrEmpty(pdNewCampaignID) Then
                LoadCampaignListTable() 'ricarica dal server mc in tbl locale.
                ShowCampaignList()
            Else
                Throw New ArgumentException("Si sono verificati errori nella clonazione della campagna.")
            End If

        Catch ex As Exception
            'Visualizza errore e registralo su log.
            GenerateErrorLog(ex, True, False)
        Finally
            ' Runs on every path, including the user answering No.
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    Private Sub btnDeleteCampaign_Click(sender As Object, e As EventArgs) Handles btnDeleteCampaign.Click
        Try
            Dim sCampaignID As String = dgvCampaigns.CurrentRow.Cells(1).Value.ToString()

            Dim sTitle As String = My.Application.Info.Title.ToString()

            If MsgBox("Eliminare la Campagna corrente?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, sTitle) = MsgBoxResult.No Then

                Exit Sub
            End If

            Cursor.Current = Cursors.WaitCursor
            ' A False result becomes an exception, so the user sees a message and the local list
            ' is left as it was.
            If modMain.RemoveCampaign(sCampaignID) Then
                LoadCampaignListTable() 'ricarica dal server mc in tbl locale.
                ShowCampaignList()
            Else
                Throw New ArgumentException("Si sono verificati errori nell'eliminazione della campagna.")
            End If

        Catch ex As Exception
            'Visualizza errore e registralo su log.
            GenerateErrorLog(ex, True, False)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Builds a grayscale copy of the picture box image and leaves the original image unchanged.
    ''' Each pixel becomes 0.3R + 0.59G + 0.11B. For example, (200,100,50) gives 60 + 59 + 5.5 =
    ''' 124.5, which CType rounds to even, giving 124. Because the weights add up to 1, the result
    ''' stays within 0 to 255.
    ''' </summary>
    Private Function PictureBoxToGrayscale(ByRef pbControl As PictureBox) As Bitmap
        Dim objBitmap As Bitmap

        'Create a second instance of the bitmap you want to make grayscale
        objBitmap = New Bitmap(pbControl.Image)

        Dim lX As Integer
        Dim lY As Integer
        Dim iGrayScale As Integer
        Dim objColour As Color

        'Here I loop through every pixel in the image. This is a long process and can be sped up by using the LockBits method on the bitmap.
        For lY = 0 To objBitmap.Height - 1
            For lX = 0 To objBitmap.Width - 1
                objColour = objBitmap.GetPixel(lX, lY)
                ' The conversion to Integer rounds rather than truncates, and .5 cases go to the
                ' even neighbour.
                iGrayScale = CType(((objColour.R * 0.3) + (objColour.G * 0.59) + (objColour.B * 0.11)), Integer)
                ' The alpha is reset to opaque, because FromArgb with three values does not carry
                ' over the source pixel's alpha.
                objBitmap.SetPixel(lX, lY, Color.FromArgb(iGrayScale, iGrayScale, iGrayScale))
            Next
        Next

        'Now at the end simply return the grayscale filtered bitmap.
        Return objBitmap

    End Function

    Private Sub pbShareFacebook_Click(sender As Object, e As EventArgs) Handles pbShareFacebook.Click
        Dim sURL As String
        Dim sTag As String

        ' The archive URL is appended to the share endpoint as it is, without URL encoding, and
        ' Process.Start hands the result to the default browser.
        sURL = dgvCampaigns.CurrentRow.Cells("LongArchiveUrl").Value.ToString()
        sTag = "https://www.facebook.com/sharer.php?u="
        sURL = sTag + sURL

        Process.Start(sURL)
    End Sub

    Private Sub pbShareTwitter_Click(sender As Object, e As EventArgs) Handles pbShareTwitter.Click
        Dim sURL As String
        Dim sTag As String

        ' Built the same way as the Facebook link, with the archive URL placed after the tweet
        ' intent's url parameter.
        sURL = dgvCampaigns.CurrentRow.Cells("LongArchiveUrl").Value.ToString()
        sTag = "https://twitter.com/intent/tweet?url="
        sURL = sTag + sURL

        Process.Start(sURL)
    End Sub

    Private Sub btnEditCampaign_Click(sender As Object, e As EventArgs) Handles btnEditCampaign.Click
        Try
            ' The flag is reset before the modal dialog opens, so a True left over from an earlier
            ' edit cannot trigger a reload. Only a value set while this dialog was open counts.
            modMain.EditCampaignWithSuccess = False
            frmEditCampaign.ShowDialog()

            Cursor.Current = Cursors.WaitCursor
            ' Cancelling the dialog or failing the edit skips the server reload, and the grid
            ' keeps its current view.
            If modMain.EditCampaignWithSuccess Then
                LoadCampaignListTable() 'ricarica dal server mc in tbl locale.
                ShowCampaignList()
            End If

        Catch ex As Exception
            'Visualizza errore e registralo su log.
            GenerateErrorLog(ex, True, False)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the campaign grid from tblCampaign with every active filter combined by AND, newest
    ''' SendTime first. With the audience filter and the search text abc active, sFilter becomes
    ''' "(1=1) AND (ListId = '…') AND (Title Like '%abc%')".
    ''' </summary>
    Private Sub ShowCampaignList()
        Try
            Dim sFilter As String = Nothing
            Dim sFilterSearchText As String = Nothing
            Dim sFilterData As String = Nothing
            Dim sFilterHideClone As String = Nothing
            Dim sFilterStatus2 As String = Nothing
            Dim sFilterCompose As String = Nothing
            Dim bFilterAudience As Boolean = False
            Dim bFilterSearchText As Boolean = False
            Dim bFilterStatus2 As Boolean = False
            Dim bFilterData As Boolean = False
            Dim bFilterHideClone As Boolean = False

            Dim dvRow As DataRowView
            dvRow = cmbAudienceList3.SelectedItem
            Dim sAudienceListID As String = Nothing
            Dim dtDaData As DateTime = Nothing
            Dim dtAData As DateTime = Nothing
            Dim dtLastDate As DateTime = Nothing

            ' With no audience item selected, only the detail panel is refreshed and the grid
            ' keeps whatever it was bound to.
            If IsNothing(dvRow) Then
                ShowDetailCampaign()
                Exit Sub
            End If

            '*******************************************************************************
            'Trucco per prevenire il bug che lascia ampio spazio vuoto tra le colonne della 
            'griglia... Se lo scroll orizzontale si estende verso sx.
            dgvCampaigns.DataSource = Nothing
            '*******************************************************************************

            'Costruisco e applico il filtro all'elenco campagne.

            bFilterAudience = chkFilterAudience.Checked
            ' Text that is blank or only whitespace does not count as a search.
            bFilterSearchText = Not IsNullOrWhiteSpaceOrEmpty(txtSearchCampaign.Text)
            bFilterStatus2 = chkFilterStatus2.Checked
            bFilterData = chkFilterDate.Checked
            bFilterHideClone = chkFilterHideClone.Checked

            If bFilterAudience Then
                sAudienceListID = dvRow("ID").ToString()
                sFilterCompose = "ListId = '" & sAudienceListID & "'"
            End If

            If bFilterSearchText Then
                ' Single quotes are doubled so typed text cannot end the filter literal early. For
                ' example, O'Neil becomes O''Neil.
                sFilterSearchText = "Title Like '%" & Replace(txtSearchCampaign.Text, "'", "''") & "%'"
            End If

            If bFilterStatus2 Then
                ' The status filter compares the combo text directly with the Status column, so
                ' the combo entries must be the same descriptions that the table stores.
                sFilterStatus2 = "Status = '" & Replace(cmbStatusViewList.Text, "'", "''") & "'"
            End If

            If bFilterData Then
                'Seleziono intervallo di tempo per la ricerca
                Select Case cmbDateViewList.Text
                    Case MAILCHIMPFILTERDATEOP1, MAILCHIMPFILTERDATEOP2, MAILCHIMPFILTERDATEOP3
                        'Carica data iniziale minima di ricerca.
                        If cmbDateViewList.Text = MAILCHIMPFILTERDATEOP1 Then
                            dtLastDate = Today().AddDays(-15)
                        End If

                        If cmbDateViewList.Text = MAILCHIMPFILTERDATEOP2 Then
                            dtLastDate = Today().AddMonths(-1)
                        End If

                        If cmbDateViewList.Text = MAILCHIMPFILTERDATEOP3 Then
                            dtLastDate = Today().AddMonths(-3)
                        End If

                        ' DataView expressions read #…# date literals as month/day/year, so the
                        ' parts are put together in that order whatever the machine's culture is.
                        sFilterData = "SendTime >= #" & Month(dtLastDate) & "/" & DateAndTime.Day(dtLastDate) & "/" & Year(dtLastDate) & " 00:00:00 AM#"
                        ' The upper bound is the last second of today, so campaigns sent later
                        ' today are still included.
                        sFilterData = sFilterData & " AND SendTime <= #" & Month(Today()) & "/" & DateAndTime.Day(Today()) & "/" & Year(Today()) & " 11:59:59 PM#"

                    Case MAILCHIMPFILTERDATEOPRANGE
                        dtDaData = dtpDaData.Value
                        dtAData = dtpAData.Value
                        sFilterData = "SendTime >= #" & Month(dtDaData) & "/" & DateAndTime.Day(dtDaData) & "/" & Year(dtDaData) & " 00:00:00 AM#"
                        ' The chosen start date is taken from midnight and the end date through
                        ' 11:59:59 PM, so both end days are fully covered whatever time the
                        ' pickers hold.
                        sFilterData = sFilterData & " AND SendTime <= #" & Month(dtAData) & "/" & DateAndTime.Day(dtAData) & "/" & Year(dtAData) & " 11:59:59 PM#"

                End Select
            End If

            If bFilterHideClone Then
                ' Hides titles ending in _CLONE or _AUTOCOM. In DataColumn expressions only % and
                ' * are wildcards, so the underscore must be present literally.
                sFilterHideClone = "(Title NOT LIKE '%_CLONE') AND (Title NOT LIKE '%_AUTOCOM')"
            End If

            ' The always-true seed lets every active clause be added with the same " AND (…)"
            ' form, and with no filters every row matches.
            sFilter = "(1=1)"
            If bFilterAudience Then
                sFilter = sFilter & " AND (" & sFilterCompose & ")"
            End If

            If bFilterData Then
                sFilter = sFilter & " AND (" & sFilterData & ")"
            End If

            If bFilterSearchText Then
                sFilter = sFilter & " AND (" & sFilterSearchText & ")"
            End If

            If bFilterStatus2 Then
                sFilter = sFilter & " AND (" & sFilterStatus2 & ")"
            End If

            If bFilterHideClone Then
                sFilter = sFilter & " AND (" & sFilterHideClone & ")"
            End If

            ' CurrentRows excludes rows marked deleted but not yet committed.
            Dim dvQuery As New DataView(MailChimpDataSet.Tables("tblCampaign"), _
                                        sFilter, _
                                        "SendTime Desc", _
                                        DataViewRowState.CurrentRows)
            dgvCampaigns.DataSource = dvQuery

            ShowDetailCampaign()

        Catch ex As Exception
            'Visualizza errore e registralo su log.
            GenerateErrorLog(ex, True, False)
        End Try

    End Sub

    Private Sub cmbAudienceList3_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAudienceList3.SelectedIndexChanged
        Try
            'Showing cursor.
            Cursor.Current = Cursors.WaitCursor

            Dim sItemID As String = Nothing

            ' Filling the combo box raises this event too. Nothing runs unless the campaign tab is
            ' the one showing, and the cursor is still reset by Finally.
            If TabControl1.SelectedTab.Text <> TabPage3.Text Then Exit Sub

            If cmbAudienceList3.Text = MAILCHIMPNEWAUDIENCETEXT Then
                ' The proposed name is MyAudience_ followed by the current date and time in the
                ' machine's default format.
                Dim pdInputBoxText As String = InputBox("Inserire un nome per la nuova Audience", My.Application.Info.AssemblyName, "MyAudience_" & Now.ToString)
                ' InputBox returns an empty string on Cancel, and VB treats an empty string as
                ' equal to Nothing, so cancelling goes to the Else branch.
                If pdInputBoxText <> Nothing Then
                    'Prendo l'id del membership service corrente.
                    sItemID = DirectCast(cmbAudienceList3.Items(0), DataRowView).Item("ID").ToString()
                    modMain.NewList(pdInputBoxText, sItemID)
                    LoadAudienceListTable(False)
                Else
                    ' Moves the combo box off the special new-audience entry, so it cannot stay
                    ' selected after a cancel.
                    cmbAudienceList3.SelectedIndex = 0
                End If
            End If

            'Carico le campagne nella lista.
            ShowCampaignList()
        Catch ex As Exception
            'Visualizza errore e registralo su log.
            GenerateErrorLog(ex, True, False)
        Finally
            'Cancel cursor.
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    Private Sub btnAddContact_Click(sender As Object, e As EventArgs) Handles btnAddContact.Click


    End Sub

    Private Sub chkFilterAudience_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilterAudience.CheckedChanged
        If chkFilterAudience.Checked Then
            ' Only enables the controls. The grid is refiltered the next time ShowCampaignList
            ' runs.
            cmbAudienceList3.Enabled = True
            lblAudienceList3.Enabled = True
        Else
            cmbAudienceList3.Enabled = False
            lblAudienceList3.Enabled = False
        End If
    End Sub

    Private Sub txtSearchCampaign_TextChanged(sender As Object, e As EventArgs) Handles txtSearchCampaign.TextChanged
        ' A Nothing data source means the grid has not been filled yet, or is being rebuilt. In
        ' that state a change to the text does not trigger a refresh, and every other change to
        ' the text refilters the grid.
        If Not IsNothing(dgvCampaigns.DataSource) Then
            ShowCampaignList()
        End If
    End Sub

    Private Sub LoadFilterCampaignDate()
        'Clear combo all items.
        cmbDateViewList.Items.Clear()

        ' These four entries are exactly the cases handled by the date Select Case in
        ' ShowCampaignList.
        cmbDateViewList.Items.Add(MAILCHIMPFILTERDATEOP1)
        cmbDateViewList.Items.Add(MAILCHIMPFILTERDATEOP2)
        cmbDateViewList.Items.Add(MAILCHIMPFILTERDATEOP3)
        cmbDateViewList.Items.Add(MAILCHIMPFILTERDATEOPRANGE)

    End Sub

    Private Sub LoadFilterCampaignStatus()
        cmbStatusViewList.Items.Clear()

        ' The descriptions added here are the texts that the status filter compares with the
        ' Status column of tblCampaign.
        cmbStatusViewList.Items.Add(GetCampaignStatusDescriptionByID(CampaignStatus.Save, False))
        cmbStatusViewList.Items.Add(GetCampaignStatusDescriptionByID(CampaignStatus.Paused, False))
        cmbStatusViewList.Items.Add(GetCampaignStatusDescriptionByID(CampaignStatus.Schedule, False))
        cmbStatusViewList.Items.Add(GetCampaignStatusDescriptionByID(CampaignStatus.Sending, False))
        cmbStatusViewList.Items.Add(GetCampaignStatusDescriptionByID(CampaignStatus.Sent, False))
    End Sub

    Private Sub chkFilterDate_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilterDate.CheckedChanged
        If chkFilterDate.Checked Then
            cmbDateViewList.Enabled = True

            ' Turning on the date filter starts from the first option; the filter itself applies
            ' the next time ShowCampaignList runs.
            cmbDateViewList.Text = MAILCHIMPFILTERDATEOP1
        Else
            cmbDateViewList.Enabled = False
        End If
    End Sub

    Private Sub cmbDateViewList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbDateViewList.SelectedIndexChanged
        ' The two date pickers take part only in the custom range option, so they are disabled for
        ' the fixed periods.
        If cmbDateViewList.Text = MAILCHIMPFILTERDATEOPRANGE Then
            lbldtpAData.Enabled = True
            lbldtpDaData.Enabled = True
            dtpAData.Enabled = True
            dtpDaData.Enabled = True
        Else
            lbldtpAData.Enabled = False
            lbldtpDaData.Enabled = False
            dtpAData.Enabled = False
            dtpDaData.Enabled = False
        End If
    End Sub

    Private Sub btnResetSearch_Click(sender As Object, e As EventArgs) Handles btnResetSearch.Click
        If Not IsNothing(dgvCampaigns.DataSource) Then
            ' Clearing a non-empty box already refreshes the grid through TextChanged; the direct
            ' call below also covers a box that was already empty.
            txtSearchCampaign.Text = Nothing
            ShowCampaignList()
        End If
    End Sub

    Private Sub chkFilterStatus2_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilterStatus2.CheckedChanged
        If chkFilterStatus2.Checked Then
            cmbStatusViewList.Enabled = True

            ' Turning on the status filter preselects the description for the Save status.
            cmbStatusViewList.Text = GetCampaignStatusDescriptionByID(CampaignStatus.Save, False)
        Else
            cmbStatusViewList.Enabled = False
        End If
    End Sub

    Private Sub btnSynMailing_Click(sender As Object, e As EventArgs) Handles btnSynMailing.Click
        Cursor.Current = Cursors.WaitCursor

        ShowAldelixContactList()
        ' The label shows the total number of rows in the grid, not just the ticked ones. No Try
        ' block surrounds this handler.
        lblContactSel.Text = dgvAldelixContactsList.Rows.Count

        Cursor.Current = Cursors.Default

    End Sub

    Private Sub btnSynCampaign_Click(sender As Object, e As EventArgs) Handles btnSynCampaign.Click
        Try
            'Mostra cursore.
            Cursor.Current = Cursors.WaitCursor

            'Recupera le campagne dal server allla tabella locale.
            LoadCampaignListTable()

            '*******************************************************************************
            'Trucco per prevenire il bug che lascia ampio spazio vuoto tra le colonne della 
            'griglia... Se lo scroll orizzontale si estende verso sx.
            dgvCampaigns.DataSource = Nothing
            '*******************************************************************************
            txtSearchCampaign.Text = Nothing
            ' The data source was set to Nothing before the text was cleared, so the TextChanged
            ' handler skipped its own refresh and the list is built only once, here.
            ShowCampaignList()

        Catch
            'Non visualizza errore e non lo traccia in log.
        Finally
            ' Any failure during the sync leaves the grid as it was at that moment, and the user
            ' sees no message.
            Cursor.Current = Cursors.Default
        End Try

    End Sub

#End Region '   Ricerca Campagne

#Region "---Aggiorno Database Locale---."

    ''' <summary>
    ''' Looks up a contact by email and list ID in tblContact. If a match is found, the status code
    ''' of the last matching row is returned through pStatusIfExist together with True.
    ''' </summary>
    Private Function ExistSubscriber(ByVal ListID As String, ByVal pEmail As String, ByRef pStatusIfExist As Integer) As Boolean
        Dim bFoundResult As Boolean = False
        Dim dtContacts As DataTable = MailChimpDataSet.Tables("tblContact")
        ' Both values have their quotes doubled, so addresses containing an apostrophe still form
        ' a valid filter.
        Dim sSearchString As String = "EmailAddress = '" + Replace(pEmail, "'", "''") + "' AND ListId = '" + Replace(ListID, "'", "''") + "'"

        Dim sTrovato As String = Nothing
        Dim itmDataList As DataRow()
        Dim iX As Integer


        itmDataList = dtContacts.Select(sSearchString)
        For iX = 0 To itmDataList.GetUpperBound(0)
            ' Column 7 is read by position. With more than one match, the last row overwrites the
            ' earlier ones.
            sTrovato = itmDataList(iX)(7)
        Next

        ' An empty string also counts as not found, and pStatusIfExist is then left unchanged.
        If sTrovato <> Nothing Then
            ' it "may" exist:
            pStatusIfExist = modMain.GetContactStatusID(sTrovato)
            bFoundResult = True
        End If

        Return bFoundResult
    End Function

    ''' <summary>
    ''' Finds a subscribed contact whose CDTOMMYS value matches the code given, and returns its
    ''' email through pEmailFound.
    ''' </summary>
    Public Function ExistAldelixSubscriber(ByVal ListID As String, ByVal CdAldelix As String, ByRef pEmailFound As String) As Boolean
        Dim bFoundResult As Boolean = False
        Dim dtContacts As DataTable = MailChimpDataSet.Tables("tblContact")
        ' Only rows whose Status text matches the description of Subscribed are considered, so
        ' unsubscribed or pending contacts are ignored.
        Dim sSearchString As String = "CDTOMMYS = '" + Replace(CdAldelix, "'", "''") + "' AND Status='" + modMain.GetContactStatusDescription(Global.MailChimp.Net.Models.Status.Subscribed) + "'"

        Dim sTrovato As String = Nothing

        Dim itmDataList As DataRow()
        Dim iX As Integer

        itmDataList = dtContacts.Select(sSearchString)
        For iX = 0 To itmDataList.GetUpperBound(0)
            ' Column 2 is read by position, and the last matching row wins.
            sTrovato = itmDataList(iX)(2)
        Next

        If sTrovato <> Nothing Then
            ' it "may" exist:
            pEmailFound = sTrovato
            bFoundResult = True
        End If

        Return bFoundResult
    End Function

    ''' <summary>
    ''' Overwrites the first tblContact row that has the given email, putting in the new name,
    ''' status and code. If no row has that email, nothing is changed.
    ''' </summary>
    Private Sub UpdateContactListTable(ByVal Email As String, ByVal CdAldelix As String, ByVal pName As String, ByVal pSurname As String, ByVal MemberStatus As String)
        Try

            Dim dtContacts As DataTable = MailChimpDataSet.Tables("tblContact")

            ' Only the email is matched here, with no list ID, so a contact present in several
            ' audiences updates whichever matching row comes first.
            Dim sSearchString As String = "EmailAddress = '" + Replace(Email, "'", "''") + "'"

            Dim rows As DataRow() = dtContacts.Select(sSearchString)

            Dim bFound As Boolean = False
            ' The loop just detects whether the result is non-empty; only rows(0) is updated.
            For i As Integer = 0 To rows.GetUpperBound(0)
                bFound = True
            Next

            If bFound Then
                rows(0)("Name") = pName
                rows(0)("Surname") = pSurname
                rows(0)("EmailAddress") = Email
                rows(0)("EmailClient") = vbNull 'Personal,Business or Other.
                rows(0)("EmailType") = vbNull 'Type of Email Client.

                rows(0)("Id") = vbNull '------------------------------------------------
                'impossibile da server non indicato.
                rows(0)("ListId") = cmbAudienceList.SelectedItem.Item("ID").ToString
                rows(0)("Status") = MemberStatus

                rows(0)("MemberRating") = vbNull
                rows(0)("StatusIfNew") = vbNull
                rows(0)("TagsCount") = vbNull
                rows(0)("UnsubscribeReason") = vbNull
                rows(0)("WebId") = vbNull

                rows(0)("TagList") = vbNull
                rows(0)("CDTOMMYS") = CdAldelix

            End If

            ' Commits the edits in the DataSet so the rows are marked unchanged; this happens even
            ' when no row matched.
            dtContacts.AcceptChanges()

        Catch ex As Exception
            'Cattura e Logga Errore.
            GenerateErrorLog(ex, False, False)
        End Try

    End Sub

    ''' <summary>
    ''' Appends a new tblContact row using the same field layout as UpdateContactListTable, without
    ''' checking whether the email is already there; callers decide between insert and update.
    ''' </summary>
    Private Sub InsertContactListTable(ByVal Email As String, ByVal CdAldelix As String, ByVal pName As String, ByVal pSurname As String, ByVal MemberStatus As String)
        Try
            Dim rwNewContactList As DataRow = MailChimpDataSet.Tables("tblContact").NewRow()

            rwNewContactList("Name") = pName
            rwNewContactList("Surname") = pSurname
            rwNewContactList("EmailAddress") = Email
            rwNewContactList("EmailClient") = vbNull 'Personal,Business or Other.
            rwNewContactList("EmailType") = vbNull 'Type of Email Client.

            rwNewContactList("Id") = vbNull '-----------------------------------------------
            ' impossibile da server non indicato.
            rwNewContactList("ListId") = cmbAudienceList.SelectedItem.Item("ID").ToString
            rwNewContactList("Status") = MemberStatus

            rwNewContactList("MemberRating") = vbNull
            rwNewContactList("StatusIfNew") = vbNull
            rwNewContactList("TagsCount") = vbNull
            rwNewContactList("UnsubscribeReason") = vbNull
            rwNewContactList("WebId") = vbNull

            rwNewContactList("TagList") = vbNull
            rwNewContactList("CDTOMMYS") = CdAldelix

            'Aggiungo e salvo nel database.
            MailChimpDataSet.Tables("tblContact").Rows.Add(rwNewContactList)
            ' AcceptChanges marks the added row as unchanged in the DataSet.
            MailChimpDataSet.Tables("tblContact").AcceptChanges()

        Catch ex As Exception
            'Cattura e Logga Errore.
            GenerateErrorLog(ex, False, False)
        End Try

    End Sub

#End Region '    Aggiorno Database Locale

#Region "Log"

    Private Sub sbViewLog_ButtonClick(sender As Object, e As EventArgs) Handles sbViewLog.ButtonClick
        Dim pdPath As String
        Dim pdTitle As String
        Dim pdLogFile As String

        pdPath = My.Application.Info.DirectoryPath.ToString()
        pdTitle = My.Application.Info.Title.ToString()
        ' The log file sits in the application directory and is named after the application title
        ' with a .log extension.
        pdLogFile = AddBackslash(pdPath) + pdTitle + ".log"

        Try
            If My.Computer.FileSystem.FileExists(pdLogFile) Then
                'open notepad
                Process.Start(pdLogFile)
            Else
                ' A missing log file is first created empty, so there is always a document to
                ' open.
                My.Computer.FileSystem.WriteAllText(pdLogFile, String.Empty, False)
                Process.Start(pdLogFile)
            End If
        Catch ex As System.ComponentModel.Win32Exception
            ' Mono on Linux does not hand a document to the desktop's opener; xdg-open does, given a path
            ' with this system's separators.
            Process.Start("xdg-open", """" & pdLogFile.Replace("\"c, IO.Path.DirectorySeparatorChar) & """")
        End Try
    End Sub

    Private Sub smPulisciLog_Click(sender As Object, e As EventArgs) Handles smPulisciLog.Click
        Dim pdPath As String
        Dim pdTitle As String
        Dim pdLogFile As String

        pdPath = My.Application.Info.DirectoryPath.ToString()
        pdTitle = My.Application.Info.Title.ToString()
        pdLogFile = AddBackslash(pdPath) + pdTitle + ".log"

        ' The user is asked only when the file exists; otherwise the menu item does nothing.
        If My.Computer.FileSystem.FileExists(pdLogFile) Then
            'cancella il file di log
            If MsgBox("Cancellare tutto il contenuto del file di log?", _
                      MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' Nothing happens when the file does not exist. (Mono's runtime cannot send a file to a
                ' Recycle Bin through shell dialogs, so the file is deleted outright.)
                My.Computer.FileSystem.DeleteFile(pdLogFile)
            End If
        End If
    End Sub

    Private Sub frmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        'Codice che ri-disegna i controlli in base a come viene ridimensionata la form.

        _resizer.ResizeAllControls(Me)


    End Sub


#End Region '   Log

    Private Sub btnCreateCampaign_Click_1(sender As Object, e As EventArgs) Handles btnCreateCampaign.Click
        ' Unlike the edit button, nothing is reloaded here after the creation form is opened.
        OpenCampaignFormCreation()
    End Sub

End Class
