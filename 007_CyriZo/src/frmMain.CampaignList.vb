' Event handlers and loaders behind the main form's campaign, audience, contact, status-filter and
' template views, built on MailChimp data. The loaders fetch lists of "<>"-delimited strings from
' GetCampaigns, GetContacts and GetTemplates. They split each string by position and fill the
' matching table of MailChimpDataSet, clearing that table first. Grid and combo events then read
' those rows: moving onto a campaign row calls ShowDetailCampaign, which rebuilds the detail panel
' from the current row and switches on the Status text that GetCampaignStatusDescription produced
' at load time. The audience combos treat MAILCHIMPNEWAUDIENCETEXT as a request to create an
' audience, and act only while TabControl1 shows TabPage1 or TabPage2 respectively.
Imports MailChimp.Net
Imports MailChimp.Net.Models
Imports MailChimp.Net.Core
Imports MailChimp.Net.Interfaces

Partial Public Class frmMain
    Inherits Form


    ''' <summary>
    ''' When the user leaves a cell of the tag grid's placeholder (new) row with column 1 still
    ''' empty, that cell is filled with MAILCHIMPNEWTAGTEXT, so a new tag never starts with a blank
    ''' name.
    ''' </summary>
    Private Sub dgvAllTagsList_CellLeave(sender As Object, e As DataGridViewCellEventArgs) Handles dgvAllTagsList.CellLeave

        With dgvAllTagsList

            ' Only the uncommitted new row is touched; existing tags keep whatever name they have,
            ' even if empty.
            If .Rows(e.RowIndex).IsNewRow Then
                If .Rows(e.RowIndex).Cells(1).Value = Nothing Then
                    .Rows(e.RowIndex).Cells(1).Value = MAILCHIMPNEWTAGTEXT
                End If
            End If

        End With

    End Sub

#Region "Route list"

    ''' <summary>
    ''' Checks every row of this contacts grid; here the check box is column 1, not column 0 as in
    ''' SelectAllTags, so SelectAllTags cannot be reused for this grid.
    ''' </summary>
    Private Sub btnSelAldelixContact_Click(sender As Object, e As EventArgs) Handles btnSelAldelixContact.Click
        ' The loop variable is late bound, so row.index is resolved at run time and used to
        ' address the row through the grid again.
        For Each row In dgvAldelixContactsList.Rows
            dgvAldelixContactsList.Rows(row.index).Cells(1).Value = True
        Next
        ' The counter label is refreshed only after all check values are written, so it sees the
        ' final state.
        AggiornaContatoreSelezionati(dgvAldelixContactsList, lblContactSel)
    End Sub

    ''' <summary>
    ''' Mirror of the select-all button: clears column 1 on every row, then refreshes the same
    ''' counter.
    ''' </summary>
    Private Sub btnDeselAldelixContact_Click(sender As Object, e As EventArgs) Handles btnDeselAldelixContact.Click
        For Each row In dgvAldelixContactsList.Rows
            dgvAldelixContactsList.Rows(row.index).Cells(1).Value = False
        Next
        AggiornaContatoreSelezionati(dgvAldelixContactsList, lblContactSel)
    End Sub

#End Region

#Region "Add new Contact"

    ''' <summary>
    ''' Both tag buttons of the import area delegate to SelectAllTags on dgvAllTagsList, whose check
    ''' column is 0.
    ''' </summary>
    Private Sub btnSelImportTag_Click(sender As Object, e As EventArgs)
        SelectAllTags(dgvAllTagsList, True)
    End Sub

    Private Sub btnDeselImportTag_Click(sender As Object, e As EventArgs)
        SelectAllTags(dgvAllTagsList, False)
    End Sub

#End Region

#Region "Newsletters"
    ''' <summary>
    ''' Rebuilds tblCampaign from scratch: the table is cleared first, so calling this again
    ''' replaces the rows instead of appending duplicates. Each campaign string must carry at least
    ''' 22 "&lt;&gt;"-separated fields; a shorter one throws IndexOutOfRange on the first missing
    ''' index, the exception goes to GenerateErrorLog, and rows added before it stay in the table.
    ''' </summary>
    Private Sub LoadCampaignListTable()

        Dim lstCampaign As List(Of String) = Nothing
        Dim partsOfCampaign() As String = Nothing
        Dim row As DataRow

        Try
            'Get the records
            MailChimpDataSet.Tables("tblCampaign").Clear()

            ' When GetCampaigns returns an empty list, the table stays empty, so the grid shows no
            ' campaigns.
            lstCampaign = GetCampaigns()

            If lstCampaign.Count > 0 Then

                '0 ID, 1 ArchiveUrl, 2 LongArchiveUrl, 3 CreateTime, 4 ListId, 5 ListIsActive, 6 ListName, 7 RecipientCount, 
                '8 SendTime, 9 FromName, 10 PreviewText, 11 ReplyTo, 12 SubjectLine, 13 TemplateId, 14 Title, 15 Status, 
                '16 SegmentID, 17 SegmentText (segmentID), 18 Clicks, 19 ClickRate, 20 Opens, 21 OpenRate
                For Each items In lstCampaign
                    partsOfCampaign = Split(items, "<>")
                    row = MailChimpDataSet.Tables("tblCampaign").NewRow
                    row("ID") = partsOfCampaign(0)
                    row("ArchiveUrl") = partsOfCampaign(1)
                    row("LongArchiveUrl") = partsOfCampaign(2)
                    row("CreateTime") = partsOfCampaign(3)
                    row("ListId") = partsOfCampaign(4)
                    row("ListIsActive") = partsOfCampaign(5)
                    row("ListName") = partsOfCampaign(6)
                    row("RecipientCount") = partsOfCampaign(7)
                    ' In VB a string compared with Nothing is compared as an empty string, so an
                    ' empty send-time field stores DBNull rather than an empty string in SendTime.
                    If partsOfCampaign(8) <> Nothing Then
                        row("SendTime") = partsOfCampaign(8)
                    Else
                        row("SendTime") = DBNull.Value
                    End If
                    row("FromName") = partsOfCampaign(9)
                    row("PreviewText") = partsOfCampaign(10)
                    row("ReplyTo") = partsOfCampaign(11)
                    row("SubjectLine") = partsOfCampaign(12)
                    row("TemplateId") = partsOfCampaign(13)
                    ' The template thumbnail is looked up only when TemplateId is neither empty
                    ' nor "0", so campaigns without a template get no GetTemplatesThumbnail call
                    ' and leave TemplateThumbnail unset.
                    If row("TemplateId") <> Nothing And row("TemplateId") <> "0" Then row("TemplateThumbnail") = GetTemplatesThumbnail(row("TemplateId"))
                    row("Title") = partsOfCampaign(14)
                    ' Status is stored as the description text, not the raw code;
                    ' ShowDetailCampaign relies on this when it compares against
                    ' GetCampaignStatusDescription("sent").
                    row("Status") = GetCampaignStatusDescription(partsOfCampaign(15))
                    ' Title fallback chain: an empty title takes SubjectLine, and if that is empty
                    ' too it becomes "Untitled". A campaign with title "" and subject "Promo" is
                    ' therefore shown as "Promo".
                    If row("Title") = Nothing Then
                        If row("SubjectLine") = Nothing Then
                            row("Title") = "Untitled"
                        Else
                            row("Title") = row("SubjectLine")
                        End If
                    End If
                    row("SegmentID") = partsOfCampaign(16)
                    row("SegmentText") = partsOfCampaign(17)
                    row("Clicks") = partsOfCampaign(18)
                    row("ClickRate") = partsOfCampaign(19)
                    row("Opens") = partsOfCampaign(20)
                    row("OpenRate") = partsOfCampaign(21)
                    MailChimpDataSet.Tables("tblCampaign").Rows.Add(row)
                Next

            End If

        Catch ex As Exception
            GenerateErrorLog(ex, True, False)
        End Try

    End Sub



    ''' <summary>
    ''' Runs only when TabPage1 is the selected tab, so changes to this combo while another page is
    ''' shown do nothing.
    ''' </summary>
    Private Sub cmbAudienceList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAudienceList.SelectedIndexChanged
        Try
            Cursor.Current = Cursors.WaitCursor
            Dim ListID As String = Nothing
            If TabControl1.SelectedTab.Text = TabPage1.Text Then
                ' MAILCHIMPNEWAUDIENCETEXT is a sentinel entry: choosing it prompts for a name and
                ' creates an audience instead of selecting one.
                If cmbAudienceList.Text = MAILCHIMPNEWAUDIENCETEXT Then
                    ' The suggested name is "MiaLista_" plus today's date. Cancelling InputBox
                    ' returns an empty string, which the test below treats like Nothing.
                    Dim mlist As String = InputBox("Inserire un nome per la nuova Audience", My.Application.Info.AssemblyName, "MiaLista_" & Today.ToString)
                    If mlist <> Nothing Then
                        ' NewList receives the new name together with the ID of the combo's first
                        ' item (Items(0)), read from its DataRowView.
                        ListID = CType(cmbAudienceList.Items(0), DataRowView)("ID").ToString
                        NewList(mlist, ListID)
                        ' Reloads the audience table so the new audience appears in the combo,
                        ' then refreshes the status counters.
                        LoadAudienceListTable(False)
                        ShowAllCounterContacts(lblArchived, lblCleaned, lblPending, lblSubscribers, lblUnsubscribed, cmbAudienceList)
                    Else
                        ' On cancel the combo is reset to index 0; this change raises
                        ' SelectedIndexChanged again and re-enters this handler.
                        cmbAudienceList.SelectedIndex = 0
                    End If
                Else
                    ShowAllCounterContacts(lblArchived, lblCleaned, lblPending, lblSubscribers, lblUnsubscribed, cmbAudienceList)
                End If
            End If
        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Every cell entry refreshes the detail panel, but only while at least one row is selected.
    ''' </summary>
    Private Sub dgvCampaigns_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgvCampaigns.CellEnter
        Try
            If dgvCampaigns.SelectedRows.Count > 0 Then
                ShowDetailCampaign()
            End If
        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
        End Try
    End Sub

    Private Sub dgvCampaigns_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvCampaigns.CellContentClick
        Try
            'Apre l'archiveUrl
            If dgvCampaigns.CurrentCell.OwningColumn.HeaderText = "ArchiveUrl" Then
                Dim link As String = dgvCampaigns.CurrentCell.Value.ToString()
                Process.Start(link)
            End If
        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
        End Try
    End Sub

    Private Sub lblDetailArchiveUrl_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblDetailArchiveUrl.LinkClicked
        'Apre l'archiveUrl
        Process.Start(lblDetailArchiveUrl.Text)
    End Sub

    ''' <summary>
    ''' Works in two phases: it first resets every detail control to its empty, disabled state, then
    ''' fills and enables them from the current row. Any selection change therefore starts from a
    ''' known baseline.
    ''' </summary>
    Private Sub ShowDetailCampaign()
        Try

            ' On the first call the share icons' original colour images are cached in Tag. This
            ' must happen before the grayscale step below replaces Image, or the colour version
            ' would be lost for good.
            If IsNothing(pbShareFacebook.Tag) Then pbShareFacebook.Tag = pbShareFacebook.Image
            If IsNothing(pbShareTwitter.Tag) Then pbShareTwitter.Tag = pbShareTwitter.Image
            pbCampaign.ImageLocation = Nothing
            ' Navigating to about:blank clears the previous campaign's preview before any new page
            ' loads.
            wbCampaign.Navigate(New Uri("about:blank"))
            lblDetailAudience.Text = Nothing
            lblDetailCreateTime.Text = Nothing
            lblDetailRecipientCount.Text = Nothing
            lblDetailArchiveUrl.Text = Nothing
            lblDetailTitle.Text = Nothing
            pbShareFacebook.Image = PictureBoxToGrayscale(pbShareFacebook)
            pbShareFacebook.Enabled = False
            pbShareTwitter.Image = PictureBoxToGrayscale(pbShareTwitter)
            pbShareTwitter.Enabled = False
            btnEditCampaign.Enabled = False
            btnSendCampaign.Enabled = False
            btnCloneCampaign.Enabled = False
            btnDeleteCampaign.Enabled = False
            lblClicks.Text = "0"
            lblClickRate.Text = "0 %"
            lblOpens.Text = "0"
            lblOpenRate.Text = "0 %"

            ' All four action buttons start enabled; the status branch below then narrows which
            ' ones stay on.
            If dgvCampaigns.RowCount > 0 And dgvCampaigns.SelectedRows.Count > 0 Then
                btnEditCampaign.Enabled = True
                btnSendCampaign.Enabled = True
                btnCloneCampaign.Enabled = True
                btnDeleteCampaign.Enabled = True
                ' The preview browser loads the campaign's ArchiveUrl taken from the current row.
                wbCampaign.Navigate(New Uri(dgvCampaigns.CurrentRow.Cells("ArchiveUrl").Value.ToString()))
                ' The preview is shown but disabled, so clicks inside the archive page are not
                ' followed. Under Mono the browser control refuses Enabled; the preview then stays enabled.
                Try : wbCampaign.Enabled = False : Catch nse As NotSupportedException : End Try
                lblDetailAudience.Text = dgvCampaigns.CurrentRow.Cells("ListName").Value.ToString()
                lblDetailCreateTime.Text = dgvCampaigns.CurrentRow.Cells("CreateTime").Value.ToString
                lblDetailRecipientCount.Text = dgvCampaigns.CurrentRow.Cells("RecipientCount").Value.ToString & " Destinatari"
                lblDetailArchiveUrl.Text = dgvCampaigns.CurrentRow.Cells("ArchiveUrl").Value.ToString
                ' The title shown comes from GetAlternativeTitleIfCloned rather than straight from
                ' the Title cell.
                lblDetailTitle.Text = GetAlternativeTitleIfCloned(dgvCampaigns.CurrentRow.Cells("Title").Value.ToString)
                ' Status holds description text (set in LoadCampaignListTable), so the comparison
                ' uses the same GetCampaignStatusDescription mapping applied to "sent".
                If dgvCampaigns.CurrentRow.Cells("Status").Value.ToString = GetCampaignStatusDescription("sent") Then
                    btnSendCampaign.Enabled = False
                    ' Sent campaigns get their cached colour icons back from Tag and sharing
                    ' enabled; they cannot be sent or edited again. Only these campaigns show
                    ' click and open statistics.
                    pbShareFacebook.Image = pbShareFacebook.Tag
                    pbShareFacebook.Enabled = True
                    pbShareTwitter.Image = pbShareTwitter.Tag
                    pbShareTwitter.Enabled = True
                    btnEditCampaign.Enabled = False
                    lblClicks.Text = dgvCampaigns.CurrentRow.Cells("Clicks").Value.ToString
                    lblClickRate.Text = dgvCampaigns.CurrentRow.Cells("ClickRate").Value.ToString
                    lblOpens.Text = dgvCampaigns.CurrentRow.Cells("Opens").Value.ToString
                    lblOpenRate.Text = dgvCampaigns.CurrentRow.Cells("OpenRate").Value.ToString
                Else
                    ' Campaigns that are not sent can be edited and sent. Sharing stays grayed out
                    ' and the statistics stay at zero, repeating the reset from the first phase.
                    btnSendCampaign.Enabled = True
                    btnEditCampaign.Enabled = True
                    pbShareFacebook.Image = PictureBoxToGrayscale(pbShareFacebook)
                    pbShareFacebook.Enabled = False
                    pbShareTwitter.Image = PictureBoxToGrayscale(pbShareTwitter)
                    pbShareTwitter.Enabled = False
                    lblClicks.Text = "0"
                    lblClickRate.Text = "0 %"
                    lblOpens.Text = "0"
                    lblOpenRate.Text = "0 %"
                End If
            End If
        Catch ex As Exception
            GenerateErrorLog(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a wait cursor around ShowCampaignList and restores the default cursor in Finally, even
    ''' if an error is logged.
    ''' </summary>
    Private Sub btnViewAllCampaigns_Click(sender As Object, e As EventArgs) Handles btnViewAllCampaigns.Click
        Try
            Cursor.Current = Cursors.WaitCursor
            ShowCampaignList()
        Catch ex As Exception
            GenerateErrorLog(ex, True, False)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub


#End Region

#Region "Audience"

#Region "Contact List"

    Private Sub btnSelFilterTag2_Click(sender As Object, e As EventArgs) Handles btnSelFilterTag2.Click
        SelectAllTags(dgvAllTagsList2, True)
    End Sub

    Private Sub btnDeselFilterTag2_Click(sender As Object, e As EventArgs) Handles btnDeselFilterTag2.Click
        SelectAllTags(dgvAllTagsList2, False)
    End Sub

    ''' <summary>
    ''' Shared by the tag and status grids, whose check box is column 0. When checking, the
    ''' placeholder new row is skipped so that setting a value does not turn it into a real row.
    ''' When unchecking, every row is cleared, including the new row.
    ''' </summary>
    Private Sub SelectAllTags(ctrlTagListGrid As DataGridView, Optional pOn As Boolean = True)
        For Each row In ctrlTagListGrid.Rows
            If pOn Then
                If Not row.IsNewRow Then ctrlTagListGrid.Rows(row.index).Cells(0).Value = True
            Else
                ctrlTagListGrid.Rows(row.index).Cells(0).Value = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns the tag filter controls on or off. Unchecking leaves existing tag ticks in the grid;
    ''' ShowContactList ignores them because it receives chkFilterTags.Checked as False.
    ''' </summary>
    Private Sub chkFilterTags_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilterTags.CheckedChanged
        Try
            Cursor.Current = Cursors.WaitCursor
            If chkFilterTags.Checked Then
                dgvAllTagsList2.Enabled = True
                btnSelFilterTag2.Enabled = True
                btnDeselFilterTag2.Enabled = True
                ' The counters are refreshed only when the filter is switched on, using the
                ' contact-list audience combo (cmbAudienceList2), not cmbAudienceList.
                ShowAllCounterContacts(lblArchived, lblCleaned, lblPending, lblSubscribers, lblUnsubscribed, cmbAudienceList2)
            Else
                dgvAllTagsList2.Enabled = False
                btnSelFilterTag2.Enabled = False
                btnDeselFilterTag2.Enabled = False
            End If
        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    Private Sub btnViewSubscribers_Click(sender As Object, e As EventArgs) Handles btnViewSubscribers.Click
        Try
            Cursor.Current = Cursors.WaitCursor
            ' Both filter grids are always passed, and each is applied only when its check box is
            ' checked; the selection counter is updated after the list is rebuilt.
            ShowContactList(cmbAudienceList2, dgvAllTagsList2, chkFilterTags.Checked, dgvAllStatusList, chkFilterStatus.Checked)
            AggiornaContatoreSelezionati(dgvContactsList, lblContactSel2)
        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

#End Region

#Region "Contact Import"

    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click
        ImportContactsInMailchimp()
    End Sub

#End Region


    ''' <summary>
    ''' Same new-audience flow as cmbAudienceList but guarded by TabPage2, with default name
    ''' "MyAudience_" plus the current date and time. Counters are not refreshed here.
    ''' </summary>
    Private Sub cmbAudienceList2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAudienceList2.SelectedIndexChanged
        Try
            Cursor.Current = Cursors.WaitCursor
            Dim ListID As String = Nothing
            If TabControl1.SelectedTab.Text = TabPage2.Text Then
                If cmbAudienceList2.Text = MAILCHIMPNEWAUDIENCETEXT Then
                    Dim mlist As String = InputBox("Inserire un nome per la nuova Audience", My.Application.Info.AssemblyName, "MyAudience_" & Now.ToString)
                    If mlist <> Nothing Then
                        ListID = CType(cmbAudienceList2.Items(0), DataRowView)("ID").ToString
                        NewList(mlist, ListID)
                        LoadAudienceListTable(False)
                    Else
                        cmbAudienceList2.SelectedIndex = 0
                    End If
                Else
                    ' Choosing an existing audience clears both filters. Setting Checked raises
                    ' each CheckedChanged handler, which disables its grid and buttons, so the new
                    ' audience is listed unfiltered.
                    chkFilterTags.Checked = False
                    chkFilterStatus.Checked = False
                End If
                ' Reached after every branch, including a cancelled prompt, so the contact list
                ' always matches the combo after the handler runs.
                ShowContactList(cmbAudienceList2, dgvAllTagsList2, chkFilterTags.Checked, dgvAllStatusList, chkFilterStatus.Checked)
                AggiornaContatoreSelezionati(dgvContactsList, lblContactSel2)
            End If
        Catch ex As Exception
            GenerateErrorLog(ex, True, False)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    Private Sub lblDetailRecipientCount_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblDetailRecipientCount.LinkClicked
        Try
            Cursor.Current = Cursors.WaitCursor
            ' The recipients dialog opens modally through the form's default instance.
            frmCampaignMembers.ShowDialog()
        Catch ex As Exception
            GenerateErrorLog(ex, True, False)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds tblContact for ListID the same way LoadCampaignListTable fills campaigns: clear,
    ''' fetch, split on "&lt;&gt;", and copy 15 fields by position. A string with fewer fields
    ''' throws; the error is logged and the rows added before it remain.
    ''' </summary>
    Private Sub LoadContactListTable(ListID As String)

        Dim lstContacts As List(Of String) = Nothing
        Dim partsOfContact() As String = Nothing
        Dim row As DataRow

        Try
            'Get the records
            MailChimpDataSet.Tables("tblContact").Clear()

            lstContacts = GetContacts(ListID)

            If lstContacts.Count > 0 Then

                For Each items In lstContacts
                    partsOfContact = Split(items, "<>")
                    row = MailChimpDataSet.Tables("tblContact").NewRow
                    row("Name") = partsOfContact(0)
                    row("Surname") = partsOfContact(1)
                    row("EmailAddress") = partsOfContact(2)
                    row("EmailClient") = partsOfContact(3)
                    row("EmailType") = partsOfContact(4)
                    row("Id") = partsOfContact(5)
                    row("ListId") = partsOfContact(6)
                    row("Status") = partsOfContact(7)
                    row("MemberRating") = partsOfContact(8)
                    row("StatusIfNew") = partsOfContact(9)
                    row("TagsCount") = partsOfContact(10)
                    row("UnsubscribeReason") = partsOfContact(11)
                    row("WebId") = partsOfContact(12)
                    row("TagList") = partsOfContact(13)
                    row("CDTOMMYS") = partsOfContact(14)
                    MailChimpDataSet.Tables("tblContact").Rows.Add(row)
                Next
            End If
        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
        End Try
    End Sub

    Private Sub dgvContactsList_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvContactsList.CellContentClick
        ' The tag detail dialog opens only for the column named "TagDetail" (matched on Name, not
        ' header). The selection counter is refreshed after any content click in the grid.
        If dgvContactsList.CurrentCell.OwningColumn.Name = "TagDetail" Then
            frmTagsDetail.ShowDialog()
        End If
        AggiornaContatoreSelezionati(dgvContactsList, lblContactSel2)
    End Sub

#Region "filter status"

    ''' <summary>
    ''' When checked, enables the status filter controls and reloads the status choices for the
    ''' audience selected in cmbAudienceList2; unchecking only disables them.
    ''' </summary>
    Private Sub chkFilterStatus_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilterStatus.CheckedChanged
        Try
            Cursor.Current = Cursors.WaitCursor
            If chkFilterStatus.Checked Then
                dgvAllStatusList.Enabled = True
                btnSelFilterStatus.Enabled = True
                btnDeselFilterStatus.Enabled = True
                ShowAllStatusList(dgvAllStatusList, cmbAudienceList2)
            Else
                dgvAllStatusList.Enabled = False
                btnSelFilterStatus.Enabled = False
                btnDeselFilterStatus.Enabled = False
            End If
        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Fills the status grid with one unchecked row (check column 0) per status that GetAllStatus
    ''' returns for the selected audience's ID. The grid is cleared before the lookup, so a failed
    ''' lookup, such as no selected item, leaves it empty and the error logged.
    ''' </summary>
    Private Sub ShowAllStatusList(ByRef ctrlStatusListGrid As DataGridView, ByRef ctrlAudienceList As ComboBox)

        Dim lstStatus As List(Of String) = Nothing
        Dim drv As DataRowView

        Try

            'Get the records
            drv = ctrlAudienceList.SelectedItem
            ctrlStatusListGrid.Rows.Clear()

            lstStatus = GetAllStatus(drv("ID").ToString())

            If lstStatus.Count > 0 Then

                ctrlStatusListGrid.Rows.Clear()

                For Each items In lstStatus
                    ctrlStatusListGrid.Rows.Add(0, items.ToString)
                Next

            End If

        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
        End Try

    End Sub

    ''' <summary>
    ''' The status grid shares column 0 as its check box, so the tag helper SelectAllTags works for
    ''' it unchanged.
    ''' </summary>
    Private Sub btnSelFilterStatus_Click(sender As Object, e As EventArgs) Handles btnSelFilterStatus.Click
        SelectAllTags(dgvAllStatusList, True)
    End Sub

    Private Sub btnDeselFilterStatus_Click(sender As Object, e As EventArgs) Handles btnDeselFilterStatus.Click
        SelectAllTags(dgvAllStatusList, False)
    End Sub

#End Region

#Region "Template"

    ''' <summary>
    ''' Rebuilds tblTemplate by the same clear, fetch, split and positional-copy steps as the other
    ''' loaders, with 10 fields per template string; a shorter string throws and is logged.
    ''' </summary>
    Private Sub LoadTemplateListTable()

        Dim lstTemplates As List(Of String) = Nothing
        Dim partsOfTemplate() As String = Nothing
        Dim row As DataRow

        Try
            'Get the records
            MailChimpDataSet.Tables("tblTemplate").Clear()

            lstTemplates = GetTemplates()

            If lstTemplates.Count > 0 Then

                '0 Id, 1 Name, 2 Thumbnail, 3 Active, 4 Category, 5 CreatedBy, 6 DateCreated, 7 FolderId, 8 ShareUrl, 9 Responsive
                For Each items In lstTemplates
                    partsOfTemplate = Split(items, "<>")
                    row = MailChimpDataSet.Tables("tblTemplate").NewRow
                    row("Id") = partsOfTemplate(0)
                    row("Name") = partsOfTemplate(1)
                    row("Thumbnail") = partsOfTemplate(2)
                    row("Active") = partsOfTemplate(3)
                    row("Category") = partsOfTemplate(4)
                    row("CreatedBy") = partsOfTemplate(5)
                    row("DateCreated") = partsOfTemplate(6)
                    row("FolderId") = partsOfTemplate(7)
                    row("ShareUrl") = partsOfTemplate(8)
                    row("Responsive") = partsOfTemplate(9)
                    MailChimpDataSet.Tables("tblTemplate").Rows.Add(row)
                Next

            End If

        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
        End Try

    End Sub

#End Region

#End Region


    ''' <summary>
    ''' Any content click, such as toggling a check box, refreshes the selection counter of this
    ''' contacts grid.
    ''' </summary>
    Private Sub dgvAldelixContactsList_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvAldelixContactsList.CellContentClick
        AggiornaContatoreSelezionati(dgvAldelixContactsList, lblContactSel)
    End Sub

End Class
