''' <summary>
''' Creates a regular campaign on the audience of frmMain.cmbAudienceList for the rows of frmMain.dgvAldelixContactsList
''' that imported well (Cells(1) = False, Cells(5) = address), as the unattended send does: a static segment of those
''' addresses (NewSegment), then the campaign on it with the chosen template of tblTemplate (NewCampaign).
''' Sets CreateCampaignWithSuccess when the campaign exists.
''' </summary>
Public Class frmCreateCampaign

    ''' <summary>
    ''' Both fields are filled in Load and read by btnOK_Click. If Load fails, pIdAudience stays
    ''' Nothing and the recipient list stays empty, so OK stops on the empty-list check.
    ''' </summary>
    Dim pIdAudience As String = Nothing
    Dim listRecipients As New List(Of String)

    Private Sub frmCreateCampaign_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            pIdAudience = frmMain.cmbAudienceList.SelectedItem("ID").ToString

            listRecipients.Clear()
            For Each row In frmMain.dgvAldelixContactsList.Rows
                ' The comparison is late-bound. A cell holding Nothing also equals False, so its
                ' row is included too.
                If row.Cells(1).Value = False Then listRecipients.Add(row.Cells(5).Value)
            Next
            lblRecipients.Text = "Destinatari: " & listRecipients.Count & " (Audience <" & frmMain.cmbAudienceList.SelectedItem("Name").ToString & ">)"

            cmbTemplate.DataSource = frmMain.MailChimpDataSet.Tables("tblTemplate")
            cmbTemplate.DisplayMember = "Name"
            cmbTemplate.ValueMember = "ID"

            ' Appending "" turns a Nothing result into an empty string for the text box.
            txtFromName.Text = DLookUp("EMail_Nome_Mittente", "Impostazioni_Funzionamento", "(1=1)") & ""
            txtReplyTo.Text = DLookUp("EMail_Indirizzo_Mittente", "Impostazioni_Funzionamento", "(1=1)") & ""

        Catch ex As Exception
            GenerateErrorLog(ex, True, False)
        End Try
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Try
            ' The checks run in this order. The first one that fails throws, the message is shown,
            ' and the form stays open for correction.
            If IsNullOrWhiteSpaceOrEmpty(txtTitle.Text) Then Throw New ArgumentException("Inserire il titolo della Campagna.")
            If IsNullOrWhiteSpaceOrEmpty(txtSubjectLine.Text) Then Throw New ArgumentException("Inserire l'oggetto della Campagna.")
            If IsNothing(cmbTemplate.SelectedValue) Then Throw New ArgumentException("Nessun Modello di email selezionato.")
            If listRecipients.Count = 0 Then Throw New ArgumentException("Nessun destinatario per la Campagna.")

            Cursor.Current = Cursors.WaitCursor

            ' The name is the title, then "_SEGM", then a yyMMddhhmmss stamp. hh is the 12-hour
            ' clock, so 14:05:09 and 02:05:09 give the same 020509.
            Dim idSegmento As Integer = NewSegment(pIdAudience, txtTitle.Text & "_SEGM" & Format(Now, "yyMMddhhmmss"), listRecipients)
            ' A returned segment ID of 0 is treated as a failed segment.
            If idSegmento = 0 Then Throw New ArgumentException("Errore nella creazione del segmento per la Campagna <" & txtTitle.Text & ">. Impossibile procedere.")

            Dim idCampagna As String = NewCampaign(pIdAudience, txtTitle.Text, txtFromName.Text, txtReplyTo.Text, txtSubjectLine.Text, txtPreviewText.Text, CInt(cmbTemplate.SelectedValue), idSegmento)
            ' If this fails, the segment created above is not removed here.
            If IsNullOrWhiteSpaceOrEmpty(idCampagna) Then Throw New ArgumentException("Errore nella creazione della nuova Campagna. Impossibile procedere.")

            ' The caller reads this flag after the dialog closes. The form closes only on success.
            CreateCampaignWithSuccess = True
            Me.Close()

        Catch ex As Exception
            GenerateErrorLog(ex, True, False)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

End Class
