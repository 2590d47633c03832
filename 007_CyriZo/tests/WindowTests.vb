' The interactive jobs, through CyriZo's own window run in this process (see Window.vb): each test starts the program on
' a fresh database and store, works the window as a user, and checks the window, the database and the store.

Public Class WindowTests

    ''' <summary>
    ''' C003 repeats Anna's address and C009 is unconfirmed, so the grid is expected to list only
    ''' C001 and C002.
    ''' </summary>
    Private Shared Function MailingDb() As String
        Dim db = NewMailingDb()
        AddMailing(db, "C001|Mario|Rossi|mario@rossi.it", conferma:=1)
        AddMailing(db, "C002|Anna|Bianchi|anna@bianchi.it", conferma:=1)
        AddMailing(db, "C003|Doppio|Indirizzo|anna@bianchi.it", conferma:=1)
        AddMailing(db, "C009|Non|Confermato|altro@task.it")
        Return db
    End Function

    ''' <summary>
    ''' Two user campaigns plus an automatic one dated nine days back, which start-up is expected to
    ''' remove from the store.
    ''' </summary>
    Private Shared Function Campaigns() As JArray
        Return New JArray(Campaign("sent000001", "Promo A", "sent", {"mario@rossi.it", "anna@bianchi.it"}),
                          Campaign("save000001", "Bozza B", "save"),
                          Campaign("old0000001", "CAMPTMP_" & Format(Today.AddDays(-9), "yyMMdd") & "101010_AUTOCOM", "sent"))
    End Function

    ''' <summary>
    ''' Rows are read on the window's thread as "Title:Status" and sorted, so asserts don't depend
    ''' on grid order. Status shows as an Italian label such as Inviata or Salvata.
    ''' </summary>
    Private Shared Function Titles(w As Window) As List(Of String)
        Dim t As New List(Of String)
        w.Do(Sub()
                 For Each r As DataGridViewRow In w.Form.dgvCampaigns.Rows
                     t.Add(r.Cells("Title").Value.ToString() & ":" & r.Cells("Status").Value.ToString())
                 Next
             End Sub)
        t.Sort()
        Return t
    End Function

    <Fact>
    Public Sub StartUp_LoadsMailingListAudienceCountersAndCampaigns_AndRemovesOldSystemCampaigns()
        Dim db = MailingDb()
        ' One Subscribed, one Archived and one Unsubscribed member give 1|1|0|0|1, read as
        ' subscribers, archived, cleaned, pending and unsubscribed.
        Dim p = NewStore({"mario@rossi.it|Subscribed|C001", "x@y.it|Archived|C7", "z@y.it|Unsubscribed|C8"}, Campaigns())
        Using w As New Window(db)
            ' Every row's flag column reads False at start-up.
            Assert.Equal({"C001|Mario|Rossi|mario@rossi.it|False", "C002|Anna|Bianchi|anna@bianchi.it|False"}, w.MailingRows())
            w.Do(Sub()
                     Assert.Equal("2", w.Form.lblContactSel.Text)
                     Assert.Equal("Clienti", w.Form.cmbAudienceList.Text)
                     Assert.Equal("1|1|0|0|1", String.Join("|", w.Form.lblSubscribers.Text, w.Form.lblArchived.Text, w.Form.lblCleaned.Text, w.Form.lblPending.Text, w.Form.lblUnsubscribed.Text))
                     ' The count is two, not three, because the nine-day-old automatic campaign is
                     ' not loaded.
                     Assert.Equal(2, w.Form.MailChimpDataSet.Tables("tblCampaign").Rows.Count)
                     Assert.False(w.Form.TabControl1.TabPages.Contains(w.Form.TabPage2))
                 End Sub)
        End Using
        ' Read after the window closes: the store keeps only the two user campaigns.
        Assert.Equal({"save000001", "sent000001"}, Store(p)("Campaigns").Select(Function(c) c("Campaign")("Id").ToString()).OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub ReloadAndCopy_ShowsNewRowsAndTheirCount()
        Dim db = MailingDb()
        NewStore({})
        Using w As New Window(db)
            ' The row is added after the window loaded, so only the reload button can bring it in,
            ' and the count label must follow to 3.
            AddMailing(db, "C005|Nuovo|Cliente|nuovo@cliente.it", conferma:=1)
            w.Do(Sub() w.Form.btnSynMailing.PerformClick())
            Assert.Equal(3, w.MailingRows().Count)
            w.Do(Sub() Assert.Equal("3", w.Form.lblContactSel.Text))
            w.Do(Sub()
                     ' The email cell of the new row is selected, and the context menu's copy item
                     ' puts its value on the clipboard. This runs on the window's STA thread,
                     ' which clipboard access needs.
                     w.Form.dgvAldelixContactsList.Rows(2).Cells(5).Selected = True
                     w.Form.ToolStripMenuItem1.PerformClick()
                     Assert.Contains("nuovo@cliente.it", Clipboard.GetText())
                 End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub NewAudience_IsMadeFromTheFirstAndChosen()
        Dim db = MailingDb()
        Dim p = NewStore({})
        Using w As New Window(db)
            ' InputText has to be set before the selection, since the watcher fills an input
            ' dialog only while InputText is set. Choosing the combo's second item is expected to
            ' open that dialog.
            w.InputText = "Nuovi Clienti"
            w.Do(Sub() w.Form.cmbAudienceList.SelectedIndex = 1)
            w.Do(Sub() Assert.Contains("Nuovi Clienti", w.Form.MailChimpDataSet.Tables("tblAudience").Rows.Cast(Of DataRow)().Select(Function(r) r("Name").ToString())))
        End Using
        Dim made = Store(p)("Lists").Single(Function(l) l("Name").ToString() = "Nuovi Clienti")
        ' The new audience gets exactly these five merge fields in this order, so it has no
        ' CDTOMMYS field.
        Assert.Equal({"FNAME", "LNAME", "ADDRESS", "PHONE", "BIRTHDAY"}, made("MergeFields").Select(Function(f) f("Tag").ToString()))
    End Sub

    <Fact>
    Public Sub ImportAfterReload_ThenCreateCampaign_OnTheImportedRows()
        Dim db = MailingDb()
        ' As in the unattended test, Anna is Archived and the audience has no CDTOMMYS field, so
        ' the import must add the field and resubscribe her.
        Dim p = NewStore({"anna@bianchi.it|Archived|C002"}, codeField:=False)
        Using w As New Window(db)
            AddMailing(db, "C005|Nuovo|Cliente|nuovo@cliente.it", conferma:=1)
            AddMailing(db, "C006|Altro|Cliente|altro@cliente.it", conferma:=1)
            ' The reload comes first so that the two rows added after start-up are part of the
            ' import.
            w.Do(Sub() w.Form.btnSynMailing.PerformClick())
            w.Do(Sub() w.Form.btnImport.PerformClick())
            Assert.Contains(w.Messages, Function(m) m.StartsWith("Operazione completata con successo."))
            ' After a successful import every grid row shows False in the flag column.
            Assert.All(w.MailingRows(), Sub(r) Assert.EndsWith("|False", r))
            Dim s = Store(p)
            ' The four members are Mario, Anna and the two new rows. C003 is not imported, since
            ' its address repeats Anna's.
            For Each e In {"mario@rossi.it", "anna@bianchi.it", "nuovo@cliente.it", "altro@cliente.it"}
                Assert.Equal("Subscribed", Member(s, e)("Status").ToString())
            Next
            Assert.Equal("C005", Member(s, "nuovo@cliente.it")("MergeFields")("CDTOMMYS").ToString())

            ' The create dialog is modal, so WithDialog opens it through BeginInvoke and fills it
            ' on the window's thread. Template 11 is the store's user template.
            w.WithDialog(Of frmCreateCampaign)(Sub() w.Form.btnCreateCampaign.PerformClick(),
                Sub(d)
                    d.txtTitle.Text = "Natale"
                    d.txtSubjectLine.Text = "Auguri"
                    d.cmbTemplate.SelectedValue = "11"
                    d.btnOK.PerformClick()
                End Sub)
            w.Do(Sub() Assert.Contains("Natale", w.Form.MailChimpDataSet.Tables("tblCampaign").Rows.Cast(Of DataRow)().Select(Function(r) r("Title").ToString())))
        End Using
        Dim st = Store(p)
        Dim c = st("Campaigns").Single()("Campaign")
        ' A created campaign is saved, not sent. Its sender name and reply-to come from the
        ' settings row that NewMailingDb writes.
        Assert.Equal("save|Auguri|Palestra Aldelix|news@palestra.it|11", String.Join("|", c("Status"), c("Settings")("SubjectLine"), c("Settings")("FromName"), c("Settings")("ReplyTo"), c("Settings")("TemplateId")))
        ' The store holds a single segment: the campaign's saved segment, with the four imported
        ' members.
        Dim seg = st("Lists")(0)("Segments").Single()
        Assert.Equal(c("Recipients")("SegmentOptions")("SavedSegmentId").ToString(), seg("Id").ToString())
        Assert.Equal(4, seg("Members").Count())
    End Sub

    <Fact>
    Public Sub CampaignList_FiltersBySearchStatusAndDate_AndSyncShowsNewCampaigns()
        Dim db = MailingDb()
        Dim p = NewStore({"mario@rossi.it|Subscribed|C001"}, Campaigns())
        Using w As New Window(db)
            w.ShowCampaigns()
            ' "Visualizza" lists only the two user campaigns, because the old automatic one is
            ' gone.
            Assert.Equal({"Bozza B:Salvata", "Promo A:Inviata"}, Titles(w))
            w.Do(Sub() w.Form.txtSearchCampaign.Text = "Promo")
            ' Typing in the search box is expected to filter at once, without a button click.
            Assert.Equal({"Promo A:Inviata"}, Titles(w))
            w.Do(Sub()
                     w.Form.txtSearchCampaign.Text = ""
                     ' The search is cleared first, otherwise it would still narrow the status
                     ' filter's result to Promo campaigns.
                     w.Form.chkFilterStatus2.Checked = True
                     w.Form.btnViewAllCampaigns.PerformClick()
                 End Sub)
            Assert.Equal({"Bozza B:Salvata"}, Titles(w))
            w.Do(Sub()
                     w.Form.chkFilterStatus2.Checked = False
                     ' The status filter is turned off so that the date filter alone decides what
                     ' is listed.
                     w.Form.chkFilterDate.Checked = True
                     w.Form.btnViewAllCampaigns.PerformClick()
                 End Sub)
            Assert.Equal({"Promo A:Inviata"}, Titles(w))

            Dim s = Store(p)
            ' A campaign written straight into the store file stands for one made elsewhere, which
            ' sync must pick up.
            CType(s("Campaigns"), JArray).Add(Campaign("sent000002", "Promo C", "sent", {"mario@rossi.it"}))
            File.WriteAllText(p, s.ToString())
            w.Do(Sub() w.Form.btnSynCampaign.PerformClick())
            ' The date filter is still checked, so Bozza B stays hidden while the new sent
            ' campaign joins Promo A.
            Assert.Equal({"Promo A:Inviata", "Promo C:Inviata"}, Titles(w))
        End Using
    End Sub

    <Fact>
    Public Sub CampaignDetailAndRecipients_ShowTheSentCampaign()
        Dim db = MailingDb()
        NewStore({"mario@rossi.it|Subscribed|C001"}, Campaigns())
        Using w As New Window(db)
            w.ShowCampaigns()
            w.SelectCampaign("Promo A")
            w.Do(Sub()
                     ' Both recipients of Promo A have an Open activity, so 2 opens of 2
                     ' recipients gives 100 %. A sent campaign can be cloned but not sent again.
                     Assert.Equal("Clienti|2 Destinatari|2|100 %|False|True", String.Join("|", w.Form.lblDetailAudience.Text, w.Form.lblDetailRecipientCount.Text, w.Form.lblOpens.Text, w.Form.lblOpenRate.Text, w.Form.btnSendCampaign.Enabled, w.Form.btnCloneCampaign.Enabled))
                     Assert.StartsWith("file:", w.Form.lblDetailArchiveUrl.Text)
                 End Sub)
            ' The link handler is private, so it is called through reflection with null sender and
            ' arguments, and it opens the modal members dialog.
            w.WithDialog(Of frmCampaignMembers)(
                Sub() GetType(frmMain).GetMethod("lblDetailRecipientCount_LinkClicked", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(w.Form, {Nothing, Nothing}),
                Sub(d)
                    ' Cells 2 and 4 hold the address and its activity, and an open shows as
                    ' Aperta.
                    Dim rows = d.dgvMembers.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells(2).Value & ":" & r.Cells(4).Value).OrderBy(Function(x) x).ToList()
                    Assert.Equal({"anna@bianchi.it:Aperta", "mario@rossi.it:Aperta"}, rows)
                    d.Close()
                End Sub)
            w.SelectCampaign("Bozza B")
            ' Bozza B counts the audience's single subscribed member as its recipient. It has no
            ' opens and, being saved, can be sent.
            w.Do(Sub() Assert.Equal("1 Destinatari|0|True", w.Form.lblDetailRecipientCount.Text & "|" & w.Form.lblOpens.Text & "|" & w.Form.btnSendCampaign.Enabled))
        End Using
    End Sub

    <Fact>
    Public Sub SendCampaign_SendsToTheSubscribedMembers()
        Dim db = MailingDb()
        Dim p = NewStore({"mario@rossi.it|Subscribed|C001", "x@y.it|Archived|C7"}, Campaigns())
        Using w As New Window(db)
            w.ShowCampaigns()
            w.SelectCampaign("Bozza B")
            w.Do(Sub() w.Form.btnSendCampaign.PerformClick())
            Assert.Equal({"Bozza B:Inviata", "Promo A:Inviata"}, Titles(w))
        End Using
        Dim c = Store(p)("Campaigns").Single(Function(x) x("Campaign")("Id").ToString() = "save000001")
        Assert.Equal("sent", c("Campaign")("Status").ToString())
        Assert.Equal({"mario@rossi.it"}, c("SentTo").Select(Function(x) x.ToString()))
    End Sub

    <Fact>
    Public Sub CloneCampaign_AddsACopyToSave()
        Dim db = MailingDb()
        Dim p = NewStore({"mario@rossi.it|Subscribed|C001"}, Campaigns())
        Using w As New Window(db)
            w.ShowCampaigns()
            w.SelectCampaign("Promo A")
            ' The copy appears as a saved campaign with the same title. The store goes from two
            ' campaigns, after start-up removed the old automatic one, to three.
            w.Do(Sub() w.Form.btnCloneCampaign.PerformClick())
            Assert.Equal({"Bozza B:Salvata", "Promo A:Inviata", "Promo A:Salvata"}, Titles(w))
        End Using
        Assert.Equal(3, Store(p)("Campaigns").Count())
    End Sub

    <Fact>
    Public Sub DeleteCampaign_RemovesIt()
        Dim db = MailingDb()
        Dim p = NewStore({"mario@rossi.it|Subscribed|C001"}, Campaigns())
        Using w As New Window(db)
            w.ShowCampaigns()
            w.SelectCampaign("Promo A")
            w.Do(Sub() w.Form.btnDeleteCampaign.PerformClick())
            Assert.Equal({"Bozza B:Salvata"}, Titles(w))
        End Using
        ' Only the saved campaign remains. The automatic one was already removed at start-up.
        Assert.Equal({"save000001"}, Store(p)("Campaigns").Select(Function(c) c("Campaign")("Id").ToString()))
    End Sub

    <Fact>
    Public Sub EditCampaign_ChangesSettingsAndSchedulesIt()
        Dim db = MailingDb()
        Dim p = NewStore({"mario@rossi.it|Subscribed|C001"}, Campaigns())
        ' The schedule is three days ahead at 9:00, so it lies in the future.
        Dim at = Today.AddDays(3).AddHours(9)
        Using w As New Window(db)
            w.ShowCampaigns()
            w.SelectCampaign("Bozza B")
            w.WithDialog(Of frmEditCampaign)(Sub() w.Form.btnEditCampaign.PerformClick(),
                Sub(d)
                    ' The dialog opens with the current subject line, which the Campaign helper
                    ' built as "Oggetto " plus the title.
                    Assert.Equal("Oggetto Bozza B", d.txtSubjectLine.Text)
                    d.txtTitle.Text = "Bozza Natale"
                    d.txtSubjectLine.Text = "Auguri"
                    d.chkSchedule.Checked = True
                    d.dtpSchedule.Value = at
                    d.btnOK.PerformClick()
                End Sub)
            ' Scheduling shows the campaign as Programmata, and the store must keep "schedule"
            ' with SendTime equal to the chosen moment.
            Assert.Equal({"Bozza Natale:Programmata", "Promo A:Inviata"}, Titles(w))
        End Using
        Dim c = Store(p)("Campaigns").Single(Function(x) x("Campaign")("Id").ToString() = "save000001")("Campaign")
        Assert.Equal("schedule|Bozza Natale|Auguri", String.Join("|", c("Status"), c("Settings")("Title"), c("Settings")("SubjectLine")))
        Assert.Equal(at, CDate(c("SendTime")))
    End Sub

    <Fact>
    Public Sub ViewLog_OpensTheLogWithTheDesktopOpener()
        Dim db = MailingDb()
        NewStore({})
        ' The log file is expected next to the program's assembly.
        Dim log = Path.Combine(Path.GetDirectoryName(GetType(frmMain).Assembly.Location), "CyriZo.log")
        ' The desktop's opener, as a script on PATH that notes the file it was handed.
        Dim bin = Path.Combine(Path.GetTempPath(), "opener_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(bin)
        ' The script writes its first argument into "opened" inside its own folder.
        File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > """ & bin & "/opened""" & vbLf)
        Process.Start("chmod", "+x """ & Path.Combine(bin, "xdg-open") & """").WaitForExit()
        Dim oldPath = Environment.GetEnvironmentVariable("PATH")
        ' The folder is put first on PATH so that this script is found before any other xdg-open.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & oldPath)
        Try
            ' The log is removed beforehand, so its presence afterwards shows the program made it.
            If File.Exists(log) Then File.Delete(log)
            Using w As New Window(db)
                w.Do(Sub() w.Form.sbViewLog.PerformButtonClick())
            End Using
            Dim opened = Path.Combine(bin, "opened")
            ' The opener runs as a separate process, so the test polls up to 50 × 100 ms, that is
            ' 5 s, for its note.
            For i = 1 To 50
                If File.Exists(opened) AndAlso File.ReadAllText(opened) <> "" Then Exit For
                Thread.Sleep(100)
            Next
            Assert.Equal(Path.GetFullPath(log), Path.GetFullPath(File.ReadAllText(opened).Trim()))
            Assert.True(File.Exists(log))
        Finally
            ' PATH is restored even when an assert fails, since the tests share one process
            ' environment.
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
    End Sub

    <Fact>
    Public Sub ClearLog_DeletesTheLogFile()
        Dim db = MailingDb()
        NewStore({})
        Dim log = Path.Combine(Path.GetDirectoryName(GetType(frmMain).Assembly.Location), "CyriZo.log")
        Using w As New Window(db)
            ' The line is written while the window is open, so there is a file to delete.
            File.AppendAllText(log, "riga" & vbCrLf)
            w.Do(Sub() w.Form.smPulisciLog.PerformClick())
            ' The watcher answers this confirmation with Yes, the default Answer, so the deletion
            ' goes ahead.
            Assert.Contains(w.Messages, Function(m) m.StartsWith("Cancellare tutto il contenuto"))
            Assert.False(File.Exists(log))
        End Using
    End Sub

End Class
