''' <summary>
''' Edits the campaign selected in frmMain.dgvCampaigns (Cells(1) = ID): its settings through UpdateCampaign and its
''' delivery time through ScheduleCampaign / UnScheduleCampaign. Sets EditCampaignWithSuccess after a change.
''' </summary>
Public Class frmEditCampaign

    ''' <summary>
    ''' The ID is read once in Load and used by every call in btnOK_Click.
    ''' </summary>
    Dim sCampaignID As String = Nothing
    ''' <summary>
    ''' Records whether the campaign was scheduled when the form opened, so OK knows whether
    ''' clearing the box must cancel a schedule.
    ''' </summary>
    Dim bScheduled As Boolean = False

    Private Sub frmEditCampaign_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            With frmMain.dgvCampaigns.CurrentRow
                sCampaignID = .Cells(1).Value.ToString()
                txtTitle.Text = .Cells("Title").Value.ToString()
                txtFromName.Text = .Cells("FromName").Value.ToString()
                txtReplyTo.Text = .Cells("ReplyTo").Value.ToString()
                txtSubjectLine.Text = .Cells("SubjectLine").Value.ToString()
                txtPreviewText.Text = .Cells("PreviewText").Value.ToString()
                ' Scheduled is detected by comparing the grid's status text with the description
                ' of the Schedule status.
                bScheduled = (.Cells("Status").Value.ToString() = GetCampaignStatusDescriptionByID(Global.MailChimp.Net.Core.CampaignStatus.Schedule))
            End With

            chkSchedule.Checked = bScheduled
            ' Defaults to one hour ahead. It is replaced by the stored send time only for a
            ' campaign that is already scheduled.
            dtpSchedule.Value = Now.AddHours(1)
            If bScheduled Then dtpSchedule.Value = GetCampaignSchedule(sCampaignID)
            dtpSchedule.Enabled = chkSchedule.Checked

        Catch ex As Exception
            GenerateErrorLog(ex, True, False)
        End Try
    End Sub

    Private Sub chkSchedule_CheckedChanged(sender As Object, e As EventArgs) Handles chkSchedule.CheckedChanged
        dtpSchedule.Enabled = chkSchedule.Checked
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Try
            If IsNullOrWhiteSpaceOrEmpty(txtTitle.Text) Then Throw New ArgumentException("Inserire il titolo della Campagna.")

            Cursor.Current = Cursors.WaitCursor
            If Not UpdateCampaign(sCampaignID, txtTitle.Text, txtFromName.Text, txtReplyTo.Text, txtSubjectLine.Text, txtPreviewText.Text) Then
                Throw New ArgumentException("Si sono verificati errori nella modifica della campagna.")
            End If
            ' Set right after the settings update, before scheduling. If the schedule step then
            ' fails, the caller still reloads the list to show the saved settings.
            modMain.EditCampaignWithSuccess = True

            ' Checked schedules (or reschedules) at the chosen time. Unchecked cancels only a
            ' schedule that existed at load. Otherwise nothing is sent.
            If chkSchedule.Checked Then
                If Not ScheduleCampaign(sCampaignID, dtpSchedule.Value) Then Throw New ArgumentException("Si sono verificati errori nella programmazione della campagna.")
            ElseIf bScheduled Then
                If Not UnScheduleCampaign(sCampaignID) Then Throw New ArgumentException("Si sono verificati errori nell'annullamento della programmazione.")
            End If

            ' Reached only when every step succeeded. On any error the form stays open.
            Me.Close()

        Catch ex As Exception
            GenerateErrorLog(ex, True, False)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

End Class
