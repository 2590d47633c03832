' Drives a form that works against MailChimp through one shared database connection and a
' mailChimp client, in one of two modes chosen by IsAutomaticSend. In manual mode the load handler
' opens the connection, reads and decrypts the API key, then fills the local mailing grid, the
' audience table, the status counters and the campaign lists; the contact tab handlers then
' filter, select or remove audience members. In automatic mode the same setup is followed by
' checks on the send settings, an import of the local contacts, a per-contact check that marks or
' unmarks each one, and the creation and sending of a segmented campaign. The form then closes
' itself with exit code 2 on success or 1 on any failure. MailChimpDataSet's tblAudience and
' tblContact, the grid dgvAldelixContactsList and labels such as lblAudienceListID2 carry state
' between these methods, so the loaders must run before the code that reads them.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private _resizer As New Resizer
    Dim FormCanclose As Boolean = True

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Me.Text = "ALDELIX - MailChimp (" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision & "." & My.Application.Info.Version.Build & ")"

        Dim CurrentConnString As String = Nothing
        ' Captured once and passed to GenerateErrorLog in the general catch, so manual and
        ' automatic runs report errors differently.
        Dim IsManual As Boolean = Not (IsAutomaticSend)
        Dim res As Object = Nothing

        Try

            ' TabPage2 leaves the tab control before anything else runs, so it is never shown in
            ' either mode.
            TabControl1.TabPages.Remove(Me.TabPage2)

            If Not (IsAutomaticSend) Then
                ' Only manual runs register controls with the resizer, because automatic runs
                ' close the form before it is ever used.
                _resizer.FindAllControls(Me)
            End If

            '------------------------------------------------------------------------------
            'OPEN CONNECTION
            '------------------------------------------------------------------------------
            CurrentConnString = MainConnString
            ' An empty string throws here; in the catch, VB treats "" as equal to Nothing, so the
            ' unmarking step is skipped because no connection was attempted.
            If CurrentConnString = "" Then Throw New ArgumentException("Impossibile stabilire una connessione all'archivio dati." & vbCrLf & "L'applicazione verrà chiusa.")
            ' InStr returns 0 when the option is absent, so MARS is added only once; it lets a
            ' query run on the single shared connection while another reader is still open.
            If InStr(CurrentConnString, "MultipleActiveResultSets=") = 0 Then CurrentConnString &= ";MultipleActiveResultSets=true"
            dbConnection.ConnectionString = CurrentConnString
            dbConnection.Open()

            res = DLookUp("MailChimpAPIKey", "Impostazioni_Funzionamento", "(1=1)")
            ' A missing or blank stored key stops the run before any MailChimp call is made.
            If IsNothing(res) OrElse IsNullOrWhiteSpaceOrEmpty(res.ToString) Then Throw New ArgumentException("Impossibile stabilire una connessione all'archivio dati di MailChimp, verificare la correttezza della chiave." & vbCrLf & "L'applicazione verrà chiusa.")
            ' The decrypted key goes into the global MAILCHIMPAPIKEY before Inizializza_MailChimp
            ' runs, so the client can be set up with it.
            MAILCHIMPAPIKEY = DecryptString_ACCESS(10, res.ToString)

            Inizializza_MailChimp()

            If Not (IsAutomaticSend) Then

                ' The bar is sized for four steps, one for each UpdateLoadingBar call that
                ' follows.
                ShowLoadingBar(0, 4)
                UpdateLoadingBar("Caricamento Mailing List di Aldelix in corso...", 1)
                ShowAldelixContactList()

                UpdateLoadingBar("Caricamento Audience in corso...", 2)
                LoadAudienceListTable()
                ' The audience combos show the first audience once the table is filled.
                If cmbAudienceList.Items.Count > 0 Then cmbAudienceList.SelectedIndex = 0 : cmbAudienceList2.SelectedIndex = 0 : cmbAudienceList3.SelectedIndex = 0

                UpdateLoadingBar("Caricamento Contatori Contatti in corso...", 3)
                ' Reads the audience selected in cmbAudienceList, so it must run after the
                ' SelectedIndex assignment above; with no audiences the selection is empty and the
                ' resulting error is logged inside ShowAllCounterContacts.
                ShowAllCounterContacts(lblArchived, lblCleaned, lblPending, lblSubscribers, lblUnsubscribed, cmbAudienceList)

                UpdateLoadingBar("Caricamento Campagne in corso...", 4)
                ' System campaigns are removed before the campaign table loads, so they are not
                ' listed.
                RemoveSystemCampaign()
                LoadCampaignListTable()
                CloseLoadingBar()

                LoadFilterCampaignDate()
                LoadFilterCampaignStatus()
                Me.chkFilterAudience.Checked = False
                Me.txtSearchCampaign.Text = Nothing
                ' The grid is unbound before ShowDetailCampaign runs, so no earlier campaign data
                ' is left on screen.
                Me.dgvCampaigns.DataSource = Nothing
                ShowDetailCampaign()

                slToday.Text = FormatDateTime(Today, DateFormat.LongDate)

                ' Shows the total number of loaded local contacts, converted implicitly from the
                ' row count.
                lblContactSel.Text = dgvAldelixContactsList.Rows.Count

            Else

                'Rimuove le campagne di sistema
                RemoveSystemCampaign()

                ShowAldelixContactList()

                ' ShowAldelixContactList logs its own errors, so a failed load also ends here as
                ' "no contacts".
                If dgvAldelixContactsList.Rows.Count = 0 Then Throw New ArgumentException("Nessun Contatto trovato." & vbCrLf & "L'applicazione verrà chiusa.")

                ' The checks from here run in a fixed order and each failure throws into the
                ' general catch, which sets exit code 1 and closes the form.
                If IsNothing(MainIdAudience) OrElse IsNullOrWhiteSpaceOrEmpty(MainIdAudience.ToString) Then Throw New ArgumentException("Identificativo dell'Audience non corretto." & vbCrLf & "L'applicazione verrà chiusa.")
                If IsNothing(MainSubject) Or IsNullOrWhiteSpaceOrEmpty(MainSubject) Then Throw New ArgumentException("Nessun Oggetto nella mail." & vbCrLf & "L'applicazione verrà chiusa.")
                If MainTemplateID = 0 Then Throw New ArgumentException("Nessun Modello di email selezionato." & vbCrLf & "L'applicazione verrà chiusa.")

                'Recupera il mittente
                MainFromEmail = DLookUp("EMail_Indirizzo_Mittente", "Impostazioni_Funzionamento", "(1=1)")
                If IsNothing(MainFromEmail) OrElse IsNullOrWhiteSpaceOrEmpty(MainFromEmail.ToString) Then Throw New ArgumentException("Indirizzo email del mittente non corretto." & vbCrLf & "L'applicazione verrà chiusa.")

                'Recupera il nome del mittente
                MainFromName = DLookUp("EMail_Nome_Mittente", "Impostazioni_Funzionamento", "(1=1)")
                If IsNothing(MainFromName) OrElse IsNullOrWhiteSpaceOrEmpty(MainFromName.ToString) Then Throw New ArgumentException("Nome del mittente non corretto." & vbCrLf & "L'applicazione verrà chiusa.")

                LoadAudienceListTable()
                ' LoadAudienceListTable logs its own errors, so an empty table is the only sign
                ' that loading audiences failed; a successful load with audiences always adds at
                ' least the extra new-audience row.
                If MailChimpDataSet.Tables("tblAudience").Rows.Count = 0 Then Throw New ArgumentException("Errore durante il caricamento delle Audience. Impossibile procedere.")

                'Recupera la lista di MailChimp
                MainAudienceName = GetListNameById(MainIdAudience)
                ' The configured audience ID must match an audience that MailChimp actually
                ' returns.
                If IsNullOrWhiteSpaceOrEmpty(MainAudienceName) Then Throw New ArgumentException("Audience <" & MainAudienceName & "> non trovata. Impossibile procedere.")

                SetDataSourceAudience(cmbAudienceList, MainIdAudience)

                lblContactSel.Text = dgvAldelixContactsList.Rows.Count

                ' Contacts must be imported before the subscriber checks below, because each check
                ' looks the contact up in the audience.
                If Not (ImportContactsInMailchimp()) Then Throw New ArgumentException("Errore durante l'importazione dei contatti. Impossibile procedere.")

                'Creazione Segmentazione
                Dim conta As Integer = Nothing
                Dim idMailinListCustomer As String = Nothing
                Dim listContactSegmentation As New List(Of String)
                listContactSegmentation.Clear()

                ' Every contact is marked first and then unmarked unless it is found exactly once
                ' in the audience. For example, conta = 1 adds the ID to the segment, while conta
                ' = 2 or a missing subscriber unmarks it.
                For Each c As Object In dgvAldelixContactsList.Rows

                    ' Cell 5 holds the fifth field of the mailing string, placed there by
                    ' ShowAldelixContactList.
                    idMailinListCustomer = c.Cells(5).Value

                    MarkMailingCustomers(idMailinListCustomer, True)

                    ' Column 1 is filled with 0 by ShowAldelixContactList, and 0 compares equal to
                    ' False. On a freshly loaded grid every row therefore goes through the
                    ' subscriber check.
                    If c.Cells(1).Value = False Then
                        ' Reset for each row before being handed to ExistSubscriber, then read
                        ' back as the match count.
                        conta = 0
                        If ExistSubscriber(MainIdAudience, idMailinListCustomer, conta) Then
                            If Not (conta = 1) Then
                                'ATTENZIONE: NEL CASO ESISTA UN CONTATTO DUPLICATO NON INVIO L'EMAIL
                                'UNMARCO I CLIENTI GIA' MARKED
                                MarkMailingCustomers(idMailinListCustomer, False)
                            Else
                                listContactSegmentation.Add(idMailinListCustomer)
                            End If
                        Else
                            'Se il soggetto non è presente in MailChimp non lo invio
                            'UNMARCO I CLIENTI GIA' MARKED
                            MarkMailingCustomers(idMailinListCustomer, False)
                        End If
                    Else
                        'Contatto non importato: UNMARCO IL CLIENTE GIA' MARKED
                        MarkMailingCustomers(idMailinListCustomer, False)
                    End If
                Next

                'Creazione Template
                Dim idTemplate As Integer = MainTemplateID
                ' MainTemplateID was already required to be non-zero above, so this only repeats
                ' that guard on the local copy.
                If idTemplate = 0 Then Throw New ArgumentException("Errore nel recupero del Template da utilizzare. Impossibile procedere.")

                'Creazione Segmento
                Dim idSegmento As Integer = 0
                Dim nomeCampagna As String = "CAMPTMP"
                ' The segment name uses the bare prefix and a 12-digit timestamp running from the
                ' two-digit year to the seconds; the campaign name is only extended afterwards
                ' with its own timestamp and AUTOCOMCAMPAIGNSUFFIX.
                Dim nomeSegmentazione As String = nomeCampagna & "_SEGM" & Format(Now, "yyMMddHHmmss")
                nomeCampagna &= "_" & Format(Now, "yyMMddHHmmss") & AUTOCOMCAMPAIGNSUFFIX

                ' With no eligible contacts, no segment or campaign is created; every mark is
                ' cleared and the run still ends as a success with exit code 2.
                If listContactSegmentation.Count > 0 Then

                    idSegmento = NewSegment(MainIdAudience, nomeSegmentazione, listContactSegmentation)
                    If idSegmento = 0 Then Throw New ArgumentException("Errore nella creazione del segmento per la Campagna <" & nomeCampagna & ">. Impossibile procedere.")

                    'Creazione Nuova Campagna
                    Dim idCampagna As String = NewCampaign(MainIdAudience, nomeCampagna, MainFromName, MainFromEmail, MainSubject, Nothing, idTemplate, idSegmento)
                    If IsNullOrWhiteSpaceOrEmpty(idCampagna) Then Throw New ArgumentException("Errore nella creazione della nuova Campagna. Impossibile procedere.")

                    'Invio Campagna
                    Dim res2 As Boolean = SendCampaign(idCampagna)
                    ' A failed send still leaves the created campaign in MailChimp, and the catch
                    ' clears all marks.
                    If Not (res2) Then Throw New ArgumentException("Si sono verificati errori nell'invio della campagna. La Campagna è stata comunque creata con successo.")
                Else
                    'UNMARCO I CLIENTI GIA' MARKED
                    MarkMailingCustomers(Nothing, False)
                End If

                ' Exit code 2 means the automatic send succeeded; both catch blocks set 1 instead.
                System.Environment.ExitCode = 2
                WriteLog("Invio email completato con successo.")

                ' Closing from inside Load ends the automatic run without the form ever being used
                ' interactively.
                Me.Close()

            End If

        Catch sql As SqlClient.SqlException
            ' Marks are cleared only for automatic runs that got as far as having a connection
            ' string, and this happens before the connection is closed and disposed.
            If (IsAutomaticSend) Then
                If Not (CurrentConnString = Nothing) Then
                    'UNMARCO I CLIENTI GIA' MARKED
                    MarkMailingCustomers(Nothing, False)
                End If
            End If
            GenerateErrorLog(sql, False, False)
            ' Only the SQL failure path closes and disposes the shared connection; the general
            ' catch leaves it as it is.
            dbConnection.Close()
            dbConnection.Dispose()
            System.Environment.ExitCode = 1
            Me.Close()
        Catch ex As Exception
            If (IsAutomaticSend) Then
                If Not (CurrentConnString = Nothing) Then
                    'UNMARCO I CLIENTI GIA' MARKED
                    MarkMailingCustomers(Nothing, False)
                End If
            End If
            System.Environment.ExitCode = 1
            GenerateErrorLog(ex, IsManual, False)
            Me.Close()
        End Try

    End Sub

#Region "GESTIONE CONTATTI"

#Region "ALDELIX LIST"

    Private Sub btnRemoveContact_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveContact.Click

        Dim MyMsgTitle As String = My.Application.Info.Title.ToString
        Dim EleCanc As Boolean = False

        Try

            ' An empty grid and a grid with nothing checked both throw into the catch, which only
            ' logs them.
            If dgvContactsList.Rows.Count = 0 Then Throw New ArgumentException("Nessun Contatto visualizzato!")

            'Recupera l'id della lista da eliminare
            Dim miaLista As String = lblAudienceListID2.Text

            'Verifica se ci sono contatti selezionati
            For Each r As Object In dgvContactsList.Rows
                With r
                    ' Column 1 is the selection checkbox; one checked row is enough to continue to
                    ' the confirmation.
                    If dgvContactsList.Rows(.index).Cells(1).Value = True Then
                        EleCanc = True
                    End If
                End With
            Next

            If Not (EleCanc) Then Throw New ArgumentException("Nessun Contatto selezionato!")

            'Verifica se si vuole procedere con la cancellazione
            If MsgBox("Eliminare tutti i contatti selezionati dall'Audience corrente?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, MyMsgTitle) = vbNo Then Exit Sub

            For Each r As Object In dgvContactsList.Rows
                With r
                    If dgvContactsList.Rows(.index).Cells(1).Value = True Then
                        ' Cell 4 is passed as the member identifier; each checked row is removed
                        ' with a separate call.
                        RemoveSubscriber(miaLista, dgvContactsList.Rows(.index).Cells(4).Value.ToString, False)
                    End If
                End With
            Next

            'Aspetto un secondo
            Threading.Thread.Sleep(1000)

            'Aggiorno il datagrid
            ShowContactList(cmbAudienceList2, dgvAllTagsList2, chkFilterTags.Checked, dgvAllStatusList, chkFilterStatus.Checked)

        Catch ex As Exception
            GenerateErrorLog(ex, True, False)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds tblAudience from GetLists, where each string holds an ID and a name joined by
    ''' "&lt;&gt;". For example, two audiences give three rows, or four when AddColumnShowAll is
    ''' True, because the new-audience row and the optional show-all row are added after them. A
    ''' null or empty result leaves the table empty. A string without "&lt;&gt;" makes splitLista(1)
    ''' fail, the error is logged and the rows added so far are kept.
    ''' </summary>
    Private Sub LoadAudienceListTable(Optional ByVal AddColumnShowAll As Boolean = False)

        Try

            Dim listLists As List(Of String) = Nothing
            Dim splitLista As String() = Nothing
            Dim r As DataRow

            'Pulisce la tabella
            MailChimpDataSet.Tables("tblAudience").Clear()

            'Carica le audience
            listLists = GetLists()

            'Carica gli elementi nella tabella
            If Not (IsNothing(listLists)) Then
                If listLists.Count > 0 Then

                    For Each e In listLists
                        splitLista = Split(e, "<>")
                        r = MailChimpDataSet.Tables("tblAudience").NewRow
                        r("ID") = splitLista(0)
                        r("Name") = splitLista(1)
                        MailChimpDataSet.Tables("tblAudience").Rows.Add(r)
                    Next

                    'Aggiunge riga costruzione audience
                    r = MailChimpDataSet.Tables("tblAudience").NewRow
                    r("ID") = MAILCHIMPNEWAUDIENCEID
                    r("Name") = MAILCHIMPNEWAUDIENCETEXT
                    MailChimpDataSet.Tables("tblAudience").Rows.Add(r)

                    If (AddColumnShowAll) Then
                        'Aggiunge riga di tutte le audience
                        r = MailChimpDataSet.Tables("tblAudience").NewRow
                        r("ID") = MAILCHIMPSHOWALLAUDIENCEID
                        r("Name") = MAILCHIMPSHOWALLAUDIENCETEXT
                        MailChimpDataSet.Tables("tblAudience").Rows.Add(r)
                    End If

                End If
            End If

        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
        End Try

    End Sub

    Dim mblHasSetZoom As Boolean = False
    ''' <summary>
    ''' Loads the members of the audience selected in ctrlAudienceList into tblContact and binds
    ''' them, sorted by surname, to dgvContactsList through a DataView row filter. Checked tags are
    ''' ORed into LIKE tests, and checked statuses are ORed into equality tests. When both filters
    ''' are active they are joined by AND; for example, tags VIP and Club's with status subscribed
    ''' give "(TagList LIKE '%VIP%' OR TagList LIKE '%Club''s%') AND (Status = 'subscribed')". On
    ''' error the grid and the audience labels are cleared.
    ''' </summary>
    Private Sub ShowContactList(ByRef ctrlAudienceList As ComboBox,
                                ByVal ctrlTags As DataGridView, ByVal FilterTagOn As Boolean,
                                ByVal ctrlStatus As DataGridView, ByVal FilterStatusOn As Boolean)

        Try

            Dim rowView As DataRowView = CType(ctrlAudienceList.SelectedItem, DataRowView)
            Dim filterTagLogic As String = Nothing
            Dim filterStatusLogic As String = Nothing
            Dim filterGlobalLogic As String = Nothing
            Dim hasSetTagFilter As Boolean = False
            Dim hasSetStatusFilter As Boolean = False

            ' With no audience selected, the method returns and leaves the grid and labels
            ' unchanged.
            If (IsNothing(rowView)) Then Exit Sub

            ' Unbinding before LoadContactListTable refills tblContact keeps the grid from showing
            ' the table while it is cleared and reloaded.
            dgvContactsList.DataSource = Nothing

            'Carica la lista dei Contatti
            LoadContactListTable(rowView("ID").ToString)

            'CONTROLLO FILTRO TAGS SE ATTIVO
            If FilterTagOn AndAlso ctrlTags.Rows.Count > 0 Then

                For Each c As Object In ctrlTags.Rows
                    If ctrlTags.Rows(c.index).Cells(0).Value = True Then
                        hasSetTagFilter = True
                        ' Single quotes are doubled so a tag containing an apostrophe stays a
                        ' valid filter literal.
                        filterTagLogic &= "TagList LIKE '%" & ctrlTags.Rows(c.index).Cells(1).Value.ToString.Replace("'", "''") & "%' OR "
                    End If
                Next

                ' Strips the trailing " OR " left by the loop.
                If Strings.Right(filterTagLogic, 4) = " OR " Then filterTagLogic = Strings.Left(filterTagLogic, Len(filterTagLogic) - 4)

                'NESSUN RECORD
                If IsNullOrWhiteSpaceOrEmpty(filterTagLogic) Then
                    hasSetTagFilter = True
                    ' An active filter with no tag checked shows only the contacts that have no
                    ' tags.
                    filterTagLogic = "ISNULL(TagList,'')=''"
                End If

            End If

            'CONTROLLO FILTRO STATUS SE ATTIVO
            If FilterStatusOn Then

                ' Unlike the tag filter, an active status filter with an empty status grid is an
                ' error.
                If ctrlStatus.Rows.Count = 0 Then Throw New ArgumentException("Nessuno STATO trovato. Errore imprevisto.")

                For Each c As Object In ctrlStatus.Rows
                    If ctrlStatus.Rows(c.index).Cells(0).Value = True Then
                        hasSetStatusFilter = True
                        filterStatusLogic &= "Status = '" & ctrlStatus.Rows(c.index).Cells(1).Value.ToString.Replace("'", "''") & "' OR "
                    End If
                Next

                If Strings.Right(filterStatusLogic, 4) = " OR " Then filterStatusLogic = Strings.Left(filterStatusLogic, Len(filterStatusLogic) - 4)

                'NESSUN RECORD
                If IsNullOrWhiteSpaceOrEmpty(filterStatusLogic) Then
                    hasSetStatusFilter = True
                    ' An active filter with no status checked shows only the contacts that have no
                    ' status.
                    filterStatusLogic = "ISNULL(Status,'')=''"
                End If

            End If

            'CONTROLLO ENTRAMBI I FILTRI
            Select Case True

                Case (hasSetTagFilter And hasSetStatusFilter)
                    filterGlobalLogic = "(" & filterTagLogic & ") AND (" & filterStatusLogic & ")"
                Case (hasSetTagFilter And Not (hasSetStatusFilter))
                    filterGlobalLogic = filterTagLogic
                Case (Not (hasSetTagFilter) And hasSetStatusFilter)
                    filterGlobalLogic = filterStatusLogic
                Case (Not (hasSetTagFilter) And Not (hasSetStatusFilter))
                    ' Nothing as the row filter makes the DataView show every row.
                    filterGlobalLogic = Nothing
            End Select


            Dim filtEmail As DataView = New DataView(MailChimpDataSet.Tables("tblContact"), filterGlobalLogic, "Surname Asc", DataViewRowState.CurrentRows)
            dgvContactsList.DataSource = filtEmail

            ' Column 0 is kept in the data but hidden from the user.
            dgvContactsList.Columns(0).Visible = False
            ' btnRemoveContact later reads this label as the audience to remove members from.
            lblAudienceListID2.Text = rowView("ID").ToString
            lblAudienceListName2.Text = rowView("Name").ToString

            lblContacts.Text = "Elenco Contatti in " & lblAudienceListName2.Text.ToUpper

        Catch ex As Exception
            lblAudienceListID2.Text = Nothing
            lblAudienceListName2.Text = Nothing
            dgvContactsList.DataSource = Nothing
            GenerateErrorLog(ex, True, False)
        End Try

    End Sub

    Private Sub btnSelContact_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelContact.Click

        ' Checks column 1 on every row, then refreshes the selected-count label.
        For Each r As Object In dgvContactsList.Rows
            With r
                dgvContactsList.Rows(.index).Cells(1).Value = True
            End With
        Next

        AggiornaContatoreSelezionati(Me.dgvContactsList, Me.lblContactSel2)

    End Sub

    Private Sub btnDeselContact_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeselContact.Click

        For Each r As Object In dgvContactsList.Rows
            With r
                dgvContactsList.Rows(.index).Cells(1).Value = False
            End With
        Next

        AggiornaContatoreSelezionati(Me.dgvContactsList, Me.lblContactSel2)

    End Sub

#End Region

    ''' <summary>
    ''' Picks the page by its caption and refreshes the status counters only for TabPage1; the other
    ''' cases do nothing.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabControl1.SelectedIndexChanged

        Try

            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            Select Case TabControl1.SelectedTab.Text

                Case TabPage1.Text

                    ShowAllCounterContacts(Me.lblArchived, Me.lblCleaned, Me.lblPending, Me.lblSubscribers, Me.lblUnsubscribed, Me.cmbAudienceList)

                Case TabPage2.Text

                Case TabPage3.Text

            End Select

        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
        Finally
            ' Runs after both success and failure, so the wait cursor is always reset.
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try

    End Sub

#End Region

#Region "COMMON CONTACT FUNCTIONS"

    ''' <summary>
    ''' Refills dgvAldelixContactsList from GetMailingCustomers. Each "&lt;&gt;"-separated string
    ''' becomes a row with a 0 inserted as column 1, so the fields land in cells 0, 2, 3, 4 and 5. A
    ''' null result fails on .Count and is only logged, which leaves the grid empty.
    ''' </summary>
    Private Sub ShowAldelixContactList()

        Try

            Dim listaClientiAldelix As List(Of String) = Nothing
            Dim datiCliente As String() = Nothing

            'Svuota il grid
            dgvAldelixContactsList.Rows.Clear()

            'Recupera tutti i clienti di Aldelix da inviare in Mailchimp
            listaClientiAldelix = AldelixMailing.GetMailingCustomers

            If listaClientiAldelix.Count > 0 Then
                For Each contatto As String In listaClientiAldelix
                    datiCliente = Split(contatto, "<>")
                    dgvAldelixContactsList.Rows.Add(datiCliente(0), 0,
                                       datiCliente(1), datiCliente(2), datiCliente(3), datiCliente(4))
                Next
            End If

            ' Automatic runs skip the counter label, which is only set later by the load handler.
            If Not (IsAutomaticSend) Then
                'Aggiorna contatore selezionati
                AggiornaContatoreSelezionati(dgvAldelixContactsList, lblContactSel)
            End If

        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the five labels with member counts per status for the selected audience. Each .Result
    ''' blocks the UI thread until its task finishes, and a failure arrives as an AggregateException
    ''' that is logged here. An empty selection also ends up in the catch.
    ''' </summary>
    Private Sub ShowAllCounterContacts(ByRef ctlArchived As Label, ByRef ctlCleaned As Label, ByRef ctlPending As Label, ByRef ctlSubscribers As Label, ByRef ctlUnsubscribed As Label, ByRef ctrlAudienceList As ComboBox)

        Try

            'Se è un invio automatico esce
            If IsAutomaticSend Then Exit Sub

            Dim rowView As DataRowView = CType(ctrlAudienceList.SelectedItem, DataRowView)
            Dim IdAudience As String = rowView("ID").ToString

            ctlArchived.Text = mailChimp.Members.GetTotalItems(IdAudience, Global.MailChimp.Net.Models.Status.Archived).Result
            ctlCleaned.Text = mailChimp.Members.GetTotalItems(IdAudience, Global.MailChimp.Net.Models.Status.Cleaned).Result
            ctlPending.Text = mailChimp.Members.GetTotalItems(IdAudience, Global.MailChimp.Net.Models.Status.Pending).Result
            ctlSubscribers.Text = mailChimp.Members.GetTotalItems(IdAudience, Global.MailChimp.Net.Models.Status.Subscribed).Result
            ctlUnsubscribed.Text = mailChimp.Members.GetTotalItems(IdAudience, Global.MailChimp.Net.Models.Status.Unsubscribed).Result

        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
        End Try

    End Sub

#End Region

#Region "TAG LIST"

    ''' <summary>
    ''' On the new-row placeholder, the tag text is blanked, the checkbox is locked and editing
    ''' starts, so a tag must be typed before it can be checked; existing rows get their checkbox
    ''' unlocked again.
    ''' </summary>
    Private Sub dgvAllTagsList_CellEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvAllTagsList.CellEnter

        If dgvAllTagsList.Rows(e.RowIndex).IsNewRow Then
            dgvAllTagsList.Rows(e.RowIndex).Cells(1).Value = ""
            dgvAllTagsList.Rows(e.RowIndex).Cells(0).ReadOnly = True
            dgvAllTagsList.BeginEdit(True)
        Else
            dgvAllTagsList.Rows(e.RowIndex).Cells(0).ReadOnly = False
        End If

    End Sub

#End Region

End Class
