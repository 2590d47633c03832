''' <summary>
''' Recipients of the campaign selected in frmMain.dgvCampaigns (Cells(1) = ID), as GetCampaignRecipients lists them:
''' "Name&lt;&gt;Surname&lt;&gt;Email&lt;&gt;Open&lt;&gt;Status".
''' </summary>
Public Class frmCampaignMembers

    ''' <summary>
    ''' If the campaign grid has no current row, the first line throws and the Catch logs and shows
    ''' it before the member grid is cleared.
    ''' </summary>
    Private Sub frmCampaignMembers_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim sCampaignID As String = frmMain.dgvCampaigns.CurrentRow.Cells(1).Value.ToString()
            Dim lstRecipients As List(Of String)

            dgvMembers.Rows.Clear()
            lblCampaign.Text = frmMain.dgvCampaigns.CurrentRow.Cells("Title").Value.ToString()

            lstRecipients = GetCampaignRecipients(sCampaignID)
            If IsNothing(lstRecipients) Then Throw New ArgumentException("Impossibile recuperare i destinatari della Campagna.")

            For Each items In lstRecipients
                ' Each entry must split into at least five parts. A shorter one throws, ending the
                ' load with only the rows added before it.
                Dim parts() As String = Split(items, "<>")
                dgvMembers.Rows.Add(parts(0), parts(1), parts(2), parts(3), parts(4))
            Next
            lblCount.Text = dgvMembers.Rows.Count & " Destinatari"

        Catch ex As Exception
            GenerateErrorLog(ex, True, False)
        End Try
    End Sub

End Class
