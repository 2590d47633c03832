' Lists the tags of the contact selected on frmMain in a checkable grid, and removes the checked
' ones. ShowTagList takes the audience from frmMain's second audience combo and the contact from
' column 4 of frmMain's current contacts row, then fills dgvContactTagsList. The select and
' deselect buttons set every check cell. The remove button sends one removal per checked row, then
' calls ShowTagList again. The list is first filled on load, so frmMain must already hold a
' selected contact.
Imports MailChimp.Net.Models

Public Class frmTagsDetail

    Private Sub ShowTagList()

        Dim lstTag As List(Of String) = Nothing
        Dim strTmp() As String = Nothing
        Dim myRow As DataRowView

        Try

            myRow = CType(frmMain.cmbAudienceList2.SelectedItem, DataRowView)

            ' The grid is cleared first, so it stays empty on any error. Errors are logged and
            ' shown to the user.
            dgvContactTagsList.Rows.Clear()

            '------------------------------------------------------------------------
            If frmMain.dgvContactsList.Rows.Count = 0 Then
                '.. Show Error Message..
                Throw New ArgumentException("Nessun Contatto trovato. Impossibile procedere.")
            Else
                lstTag = GetTags(myRow.Item("ID").ToString, frmMain.dgvContactsList.CurrentRow.Cells(4).Value.ToString, False)
            End If
            '------------------------------------------------------------------------

            If lstTag.Count > 0 Then
                For Each item As String In lstTag
                    ' Each item from GetTags must hold two parts joined by "<>". For "A<>B" the
                    ' row gets A in column 0, an unchecked 0 in column 1, and B in column 2, which
                    ' is the value later sent for removal.
                    strTmp = Split(item, "<>")
                    dgvContactTagsList.Rows.Add(strTmp(0), 0, strTmp(1))
                Next
            End If


        Catch ex As Exception
            GenerateErrorLog(ex, True)
        End Try

    End Sub

    Private Sub btnRemoveTag_Click(sender As Object, e As EventArgs) Handles btnRemoveTag.Click

        Try
            Dim pAudListID As String = ""

            pAudListID = frmMain.lblAudienceListID2.Text

            For Each lista_selezione In dgvContactTagsList.Rows
                ' Column 1 is the check state, and rows added with 0 compare as unchecked. Removal
                ' takes the audience ID from frmMain's label, not from the combo row that
                ' ShowTagList reads.
                If dgvContactTagsList.Rows(lista_selezione.index).Cells(1).Value = True Then
                    'Rimuove il Tag
                    RemoveSubscriberTag(pAudListID, frmMain.dgvContactsList.CurrentRow.Cells(4).Value.ToString, dgvContactTagsList.Rows(lista_selezione.index).Cells(2).Value.ToString)
                End If
            Next

            ' The pause holds the form for one second before the grid is rebuilt from a fresh read
            ' of the tags.
            Threading.Thread.Sleep(1000)

            ' .. Load Tags for subscriber ..
            ShowTagList()

        Catch ex As Exception
            ' A failed removal stops the remaining removals; the user is told and the list is reloaded.
            GenerateErrorLog(ex, True, False)
            ShowTagList()
        End Try

    End Sub

    Private Sub btnSelTag_Click(sender As Object, e As EventArgs) Handles btnSelTag.Click
        For Each lista_selezione In dgvContactTagsList.Rows
            dgvContactTagsList.Rows(lista_selezione.index).Cells(1).Value = True
        Next
    End Sub

    Private Sub btnDeselTag_Click(sender As Object, e As EventArgs) Handles btnDeselTag.Click
        For Each lista_selezione In dgvContactTagsList.Rows
            dgvContactTagsList.Rows(lista_selezione.index).Cells(1).Value = False
        Next
    End Sub

    Private Sub frmTagsDetail_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Me.Text = "Contoso - MailChimp> Gestione Tag"

        ShowTagList()

    End Sub

End Class
