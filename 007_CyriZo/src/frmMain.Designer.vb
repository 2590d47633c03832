Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle17 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.pbImport = New System.Windows.Forms.ProgressBar()
        Me.btnCreateCampaign = New System.Windows.Forms.Button()
        Me.btnImport = New System.Windows.Forms.Button()
        Me.btnSynMailing = New System.Windows.Forms.Button()
        Me.lblContactSel = New System.Windows.Forms.Label()
        Me.lblContactSelDesc = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblUnsubscribed = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.lblCleaned = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.lblPending = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.lblArchived = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.lblSubscribers = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbAudienceList = New System.Windows.Forms.ComboBox()
        Me.MailChimpDataSet = New System.Data.DataSet()
        Me.DataTable1 = New System.Data.DataTable()
        Me.DataColumn1 = New System.Data.DataColumn()
        Me.DataColumn2 = New System.Data.DataColumn()
        Me.DataTable2 = New System.Data.DataTable()
        Me.DataColumn3 = New System.Data.DataColumn()
        Me.DataColumn5 = New System.Data.DataColumn()
        Me.DataColumn6 = New System.Data.DataColumn()
        Me.DataColumn7 = New System.Data.DataColumn()
        Me.DataColumn8 = New System.Data.DataColumn()
        Me.DataColumn9 = New System.Data.DataColumn()
        Me.DataColumn10 = New System.Data.DataColumn()
        Me.DataColumn11 = New System.Data.DataColumn()
        Me.DataColumn12 = New System.Data.DataColumn()
        Me.DataColumn13 = New System.Data.DataColumn()
        Me.DataColumn14 = New System.Data.DataColumn()
        Me.DataColumn15 = New System.Data.DataColumn()
        Me.DataColumn16 = New System.Data.DataColumn()
        Me.DataColumn17 = New System.Data.DataColumn()
        Me.DataColumn18 = New System.Data.DataColumn()
        Me.DataColumn4 = New System.Data.DataColumn()
        Me.DataColumn29 = New System.Data.DataColumn()
        Me.DataColumn44 = New System.Data.DataColumn()
        Me.DataColumn45 = New System.Data.DataColumn()
        Me.DataColumn46 = New System.Data.DataColumn()
        Me.DataColumn47 = New System.Data.DataColumn()
        Me.DataColumn48 = New System.Data.DataColumn()
        Me.DataColumn49 = New System.Data.DataColumn()
        Me.DataTable3 = New System.Data.DataTable()
        Me.DataColumn19 = New System.Data.DataColumn()
        Me.DataColumn20 = New System.Data.DataColumn()
        Me.DataColumn21 = New System.Data.DataColumn()
        Me.DataColumn22 = New System.Data.DataColumn()
        Me.DataColumn23 = New System.Data.DataColumn()
        Me.DataColumn24 = New System.Data.DataColumn()
        Me.DataColumn25 = New System.Data.DataColumn()
        Me.DataColumn26 = New System.Data.DataColumn()
        Me.DataColumn27 = New System.Data.DataColumn()
        Me.DataColumn28 = New System.Data.DataColumn()
        Me.DataTable4 = New System.Data.DataTable()
        Me.DataColumn30 = New System.Data.DataColumn()
        Me.DataColumn31 = New System.Data.DataColumn()
        Me.DataColumn32 = New System.Data.DataColumn()
        Me.DataColumn33 = New System.Data.DataColumn()
        Me.DataColumn34 = New System.Data.DataColumn()
        Me.DataColumn35 = New System.Data.DataColumn()
        Me.DataColumn36 = New System.Data.DataColumn()
        Me.DataColumn37 = New System.Data.DataColumn()
        Me.DataColumn38 = New System.Data.DataColumn()
        Me.DataColumn39 = New System.Data.DataColumn()
        Me.DataColumn40 = New System.Data.DataColumn()
        Me.DataColumn41 = New System.Data.DataColumn()
        Me.DataColumn42 = New System.Data.DataColumn()
        Me.DataColumn43 = New System.Data.DataColumn()
        Me.DataColumn50 = New System.Data.DataColumn()
        Me.dgvAllTagsList = New System.Windows.Forms.DataGridView()
        Me.DataGridViewCheckBoxColumn3 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.DataGridViewTextBoxColumn12 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnDeselAldelixContact = New System.Windows.Forms.Button()
        Me.btnSelAldelixContact = New System.Windows.Forms.Button()
        Me.dgvAldelixContactsList = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn7 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewCheckBoxColumn2 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.CdCliente = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn8 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn9 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn10 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.tsGeneral = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.lblContactSel2 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.lblContacts = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.lblAudienceListName2 = New System.Windows.Forms.Label()
        Me.lblAudienceListID2 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.btnDeselFilterStatus = New System.Windows.Forms.Button()
        Me.btnSelFilterStatus = New System.Windows.Forms.Button()
        Me.chkFilterStatus = New System.Windows.Forms.CheckBox()
        Me.dgvAllStatusList = New System.Windows.Forms.DataGridView()
        Me.DataGridViewCheckBoxColumn5 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cmbAudienceList2 = New System.Windows.Forms.ComboBox()
        Me.btnViewSubscribers = New System.Windows.Forms.Button()
        Me.chkFilterTags = New System.Windows.Forms.CheckBox()
        Me.btnDeselFilterTag2 = New System.Windows.Forms.Button()
        Me.btnSelFilterTag2 = New System.Windows.Forms.Button()
        Me.dgvAllTagsList2 = New System.Windows.Forms.DataGridView()
        Me.DataGridViewCheckBoxColumn4 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnDeselContact = New System.Windows.Forms.Button()
        Me.btnSelContact = New System.Windows.Forms.Button()
        Me.btnAddContact = New System.Windows.Forms.Button()
        Me.btnRemoveContact = New System.Windows.Forms.Button()
        Me.dgvContactsList = New System.Windows.Forms.DataGridView()
        Me.IdDataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.chkData = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.NameDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SurnameDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.EmailAddressDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.EmailClientDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.EmailTypeDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ListIdDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.StatusDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.MemberRatingDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.StatusIfNewDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TagsCountDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.UnsubscribeReasonDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.WebIdDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TagList = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TagDetail = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.btnSynCampaign = New System.Windows.Forms.Button()
        Me.btnDeleteCampaign = New System.Windows.Forms.Button()
        Me.btnResetSearch = New System.Windows.Forms.Button()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.txtSearchCampaign = New System.Windows.Forms.TextBox()
        Me.lblOpens = New System.Windows.Forms.Label()
        Me.lblOpenRate = New System.Windows.Forms.Label()
        Me.btnCloneCampaign = New System.Windows.Forms.Button()
        Me.lblClicks = New System.Windows.Forms.Label()
        Me.btnSendCampaign = New System.Windows.Forms.Button()
        Me.lblClickRate = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.btnEditCampaign = New System.Windows.Forms.Button()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.chkFilterHideClone = New System.Windows.Forms.CheckBox()
        Me.cmbStatusViewList = New System.Windows.Forms.ComboBox()
        Me.chkFilterStatus2 = New System.Windows.Forms.CheckBox()
        Me.lbldtpAData = New System.Windows.Forms.Label()
        Me.lbldtpDaData = New System.Windows.Forms.Label()
        Me.cmbDateViewList = New System.Windows.Forms.ComboBox()
        Me.dtpDaData = New System.Windows.Forms.DateTimePicker()
        Me.dtpAData = New System.Windows.Forms.DateTimePicker()
        Me.chkFilterDate = New System.Windows.Forms.CheckBox()
        Me.chkFilterAudience = New System.Windows.Forms.CheckBox()
        Me.lblAudienceList3 = New System.Windows.Forms.Label()
        Me.btnViewAllCampaigns = New System.Windows.Forms.Button()
        Me.cmbAudienceList3 = New System.Windows.Forms.ComboBox()
        Me.lblTitleCampaigns = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.wbCampaign = New System.Windows.Forms.WebBrowser()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.pbShareTwitter = New System.Windows.Forms.PictureBox()
        Me.pbShareFacebook = New System.Windows.Forms.PictureBox()
        Me.lblDetailRecipientCount = New System.Windows.Forms.LinkLabel()
        Me.lblDetailTitle = New System.Windows.Forms.Label()
        Me.lblDetailCreateTime = New System.Windows.Forms.Label()
        Me.lblDetailAudience = New System.Windows.Forms.Label()
        Me.lblDetailArchiveUrl = New System.Windows.Forms.LinkLabel()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.pbCampaign = New System.Windows.Forms.PictureBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.dgvCampaigns = New System.Windows.Forms.DataGridView()
        Me.Title = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.IDDataGridViewTextBoxColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SubjectLine = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PreviewText = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Status = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ListName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ListIsActive = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.CreateTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SendTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ArchiveUrl = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.LongArchiveUrl = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ListId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FromName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ReplyTo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TemplateId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.RecipientCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TemplateThumbnail = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SegmentID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SegmentText = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Clicks = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ClickRate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Opens = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.OpenRate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.sbViewLog = New System.Windows.Forms.ToolStripSplitButton()
        Me.smPulisciLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.slToday = New System.Windows.Forms.ToolStripStatusLabel()
        Me.dgvAudienceMergeFieldsList = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewCheckBoxColumn1 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.DataGridViewTextBoxColumn6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.MFName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cmElimina = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsEliminaPerm = New System.Windows.Forms.ToolStripMenuItem()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.MailChimpDataSet, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataTable1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataTable2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataTable3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataTable4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvAllTagsList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvAldelixContactsList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tsGeneral.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.dgvAllStatusList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvAllTagsList2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvContactsList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.pbShareTwitter, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbShareFacebook, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbCampaign, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvCampaigns, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        CType(Me.dgvAudienceMergeFieldsList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmElimina.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Font = New System.Drawing.Font("Calibri Light", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabControl1.Location = New System.Drawing.Point(2, 123)
        Me.TabControl1.Multiline = True
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(1258, 533)
        Me.TabControl1.TabIndex = 13
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.pbImport)
        Me.TabPage1.Controls.Add(Me.btnCreateCampaign)
        Me.TabPage1.Controls.Add(Me.btnImport)
        Me.TabPage1.Controls.Add(Me.btnSynMailing)
        Me.TabPage1.Controls.Add(Me.lblContactSel)
        Me.TabPage1.Controls.Add(Me.lblContactSelDesc)
        Me.TabPage1.Controls.Add(Me.Label8)
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Controls.Add(Me.btnDeselAldelixContact)
        Me.TabPage1.Controls.Add(Me.btnSelAldelixContact)
        Me.TabPage1.Controls.Add(Me.dgvAldelixContactsList)
        Me.TabPage1.Location = New System.Drawing.Point(4, 23)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(1250, 506)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Importazione Contatti ALDELIX"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'pbImport
        '
        Me.pbImport.Location = New System.Drawing.Point(796, 454)
        Me.pbImport.Name = "pbImport"
        Me.pbImport.Size = New System.Drawing.Size(425, 35)
        Me.pbImport.TabIndex = 31
        '
        'btnCreateCampaign
        '
        Me.btnCreateCampaign.Enabled = False
        Me.btnCreateCampaign.Font = New System.Drawing.Font("Calibri Light", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCreateCampaign.Location = New System.Drawing.Point(1010, 399)
        Me.btnCreateCampaign.Name = "btnCreateCampaign"
        Me.btnCreateCampaign.Size = New System.Drawing.Size(211, 49)
        Me.btnCreateCampaign.TabIndex = 35
        Me.btnCreateCampaign.Text = "Crea Campagna..."
        Me.btnCreateCampaign.UseVisualStyleBackColor = True
        '
        'btnImport
        '
        Me.btnImport.Font = New System.Drawing.Font("Calibri Light", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnImport.Location = New System.Drawing.Point(796, 399)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.Size = New System.Drawing.Size(211, 49)
        Me.btnImport.TabIndex = 24
        Me.btnImport.Text = "Importa Contatti visualizzati"
        Me.btnImport.UseVisualStyleBackColor = True
        '
        'btnSynMailing
        '
        Me.btnSynMailing.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnSynMailing.Image = CType(resources.GetObject("btnSynMailing.Image"), System.Drawing.Image)
        Me.btnSynMailing.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnSynMailing.Location = New System.Drawing.Point(1029, 23)
        Me.btnSynMailing.Name = "btnSynMailing"
        Me.btnSynMailing.Size = New System.Drawing.Size(192, 30)
        Me.btnSynMailing.TabIndex = 33
        Me.btnSynMailing.Text = "  Sincronizza Lista da Aldelix"
        Me.btnSynMailing.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSynMailing.UseVisualStyleBackColor = True
        '
        'lblContactSel
        '
        Me.lblContactSel.Font = New System.Drawing.Font("Calibri Light", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblContactSel.Location = New System.Drawing.Point(735, 25)
        Me.lblContactSel.Name = "lblContactSel"
        Me.lblContactSel.Size = New System.Drawing.Size(52, 24)
        Me.lblContactSel.TabIndex = 32
        Me.lblContactSel.Text = "10000"
        Me.lblContactSel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblContactSelDesc
        '
        Me.lblContactSelDesc.Font = New System.Drawing.Font("Calibri Light", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblContactSelDesc.Location = New System.Drawing.Point(533, 25)
        Me.lblContactSelDesc.Name = "lblContactSelDesc"
        Me.lblContactSelDesc.Size = New System.Drawing.Size(202, 24)
        Me.lblContactSelDesc.TabIndex = 31
        Me.lblContactSelDesc.Text = "Contatti importabili:"
        Me.lblContactSelDesc.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Cooper Black", 21.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(30, 15)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(479, 41)
        Me.Label8.TabIndex = 30
        Me.Label8.Text = "Mailing List di Aldelix"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblUnsubscribed)
        Me.GroupBox1.Controls.Add(Me.Label24)
        Me.GroupBox1.Controls.Add(Me.lblCleaned)
        Me.GroupBox1.Controls.Add(Me.Label22)
        Me.GroupBox1.Controls.Add(Me.lblPending)
        Me.GroupBox1.Controls.Add(Me.Label20)
        Me.GroupBox1.Controls.Add(Me.lblArchived)
        Me.GroupBox1.Controls.Add(Me.Label12)
        Me.GroupBox1.Controls.Add(Me.lblSubscribers)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.cmbAudienceList)
        Me.GroupBox1.Controls.Add(Me.dgvAllTagsList)
        Me.GroupBox1.Location = New System.Drawing.Point(796, 65)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(425, 268)
        Me.GroupBox1.TabIndex = 25
        Me.GroupBox1.TabStop = False
        '
        'lblUnsubscribed
        '
        Me.lblUnsubscribed.Font = New System.Drawing.Font("Calibri", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUnsubscribed.Location = New System.Drawing.Point(262, 223)
        Me.lblUnsubscribed.Name = "lblUnsubscribed"
        Me.lblUnsubscribed.Size = New System.Drawing.Size(79, 33)
        Me.lblUnsubscribed.TabIndex = 67
        Me.lblUnsubscribed.Text = "0"
        Me.lblUnsubscribed.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label24
        '
        Me.Label24.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label24.Location = New System.Drawing.Point(34, 223)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(222, 33)
        Me.Label24.TabIndex = 66
        Me.Label24.Text = "Contatti DISISCRITTI:"
        Me.Label24.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblCleaned
        '
        Me.lblCleaned.Font = New System.Drawing.Font("Calibri", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCleaned.Location = New System.Drawing.Point(262, 190)
        Me.lblCleaned.Name = "lblCleaned"
        Me.lblCleaned.Size = New System.Drawing.Size(79, 33)
        Me.lblCleaned.TabIndex = 65
        Me.lblCleaned.Text = "0"
        Me.lblCleaned.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label22
        '
        Me.Label22.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label22.Location = New System.Drawing.Point(34, 190)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(222, 33)
        Me.Label22.TabIndex = 64
        Me.Label22.Text = "Contatti PULITI:"
        Me.Label22.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblPending
        '
        Me.lblPending.Font = New System.Drawing.Font("Calibri", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPending.Location = New System.Drawing.Point(262, 157)
        Me.lblPending.Name = "lblPending"
        Me.lblPending.Size = New System.Drawing.Size(79, 33)
        Me.lblPending.TabIndex = 63
        Me.lblPending.Text = "0"
        Me.lblPending.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label20
        '
        Me.Label20.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label20.Location = New System.Drawing.Point(34, 157)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(222, 33)
        Me.Label20.TabIndex = 62
        Me.Label20.Text = "Contatti IN ATTESA:"
        Me.Label20.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblArchived
        '
        Me.lblArchived.Font = New System.Drawing.Font("Calibri", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblArchived.Location = New System.Drawing.Point(262, 124)
        Me.lblArchived.Name = "lblArchived"
        Me.lblArchived.Size = New System.Drawing.Size(79, 33)
        Me.lblArchived.TabIndex = 61
        Me.lblArchived.Text = "0"
        Me.lblArchived.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label12
        '
        Me.Label12.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(34, 124)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(222, 33)
        Me.Label12.TabIndex = 60
        Me.Label12.Text = "Contatti ARCHIVIATI:"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblSubscribers
        '
        Me.lblSubscribers.Font = New System.Drawing.Font("Calibri", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSubscribers.Location = New System.Drawing.Point(262, 91)
        Me.lblSubscribers.Name = "lblSubscribers"
        Me.lblSubscribers.Size = New System.Drawing.Size(79, 33)
        Me.lblSubscribers.TabIndex = 58
        Me.lblSubscribers.Text = "0"
        Me.lblSubscribers.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label9
        '
        Me.Label9.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(34, 91)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(222, 33)
        Me.Label9.TabIndex = 57
        Me.Label9.Text = "Contatti ISCRITTI:"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Calibri Light", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(84, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(257, 20)
        Me.Label1.TabIndex = 27
        Me.Label1.Text = "Audience nella quale importare i contatti"
        '
        'cmbAudienceList
        '
        Me.cmbAudienceList.DataSource = Me.DataTable1
        Me.cmbAudienceList.DisplayMember = "Name"
        Me.cmbAudienceList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAudienceList.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbAudienceList.FormattingEnabled = True
        Me.cmbAudienceList.Location = New System.Drawing.Point(87, 42)
        Me.cmbAudienceList.Name = "cmbAudienceList"
        Me.cmbAudienceList.Size = New System.Drawing.Size(254, 23)
        Me.cmbAudienceList.TabIndex = 26
        '
        'MailChimpDataSet
        '
        Me.MailChimpDataSet.DataSetName = "MailChimpDataSet"
        Me.MailChimpDataSet.Tables.AddRange(New System.Data.DataTable() {Me.DataTable1, Me.DataTable2, Me.DataTable3, Me.DataTable4})
        '
        'DataTable1
        '
        Me.DataTable1.Columns.AddRange(New System.Data.DataColumn() {Me.DataColumn1, Me.DataColumn2})
        Me.DataTable1.TableName = "tblAudience"
        '
        'DataColumn1
        '
        Me.DataColumn1.ColumnName = "ID"
        '
        'DataColumn2
        '
        Me.DataColumn2.ColumnName = "Name"
        '
        'DataTable2
        '
        Me.DataTable2.Columns.AddRange(New System.Data.DataColumn() {Me.DataColumn3, Me.DataColumn5, Me.DataColumn6, Me.DataColumn7, Me.DataColumn8, Me.DataColumn9, Me.DataColumn10, Me.DataColumn11, Me.DataColumn12, Me.DataColumn13, Me.DataColumn14, Me.DataColumn15, Me.DataColumn16, Me.DataColumn17, Me.DataColumn18, Me.DataColumn4, Me.DataColumn29, Me.DataColumn44, Me.DataColumn45, Me.DataColumn46, Me.DataColumn47, Me.DataColumn48, Me.DataColumn49})
        Me.DataTable2.TableName = "tblCampaign"
        '
        'DataColumn3
        '
        Me.DataColumn3.ColumnName = "ID"
        '
        'DataColumn5
        '
        Me.DataColumn5.ColumnName = "Title"
        '
        'DataColumn6
        '
        Me.DataColumn6.ColumnName = "ArchiveUrl"
        '
        'DataColumn7
        '
        Me.DataColumn7.ColumnName = "LongArchiveUrl"
        '
        'DataColumn8
        '
        Me.DataColumn8.ColumnName = "CreateTime"
        Me.DataColumn8.DataType = GetType(Date)
        '
        'DataColumn9
        '
        Me.DataColumn9.ColumnName = "ListId"
        '
        'DataColumn10
        '
        Me.DataColumn10.ColumnName = "ListName"
        '
        'DataColumn11
        '
        Me.DataColumn11.ColumnName = "ListIsActive"
        Me.DataColumn11.DataType = GetType(Boolean)
        '
        'DataColumn12
        '
        Me.DataColumn12.ColumnName = "SendTime"
        Me.DataColumn12.DataType = GetType(Date)
        '
        'DataColumn13
        '
        Me.DataColumn13.ColumnName = "FromName"
        '
        'DataColumn14
        '
        Me.DataColumn14.ColumnName = "PreviewText"
        '
        'DataColumn15
        '
        Me.DataColumn15.ColumnName = "ReplyTo"
        '
        'DataColumn16
        '
        Me.DataColumn16.ColumnName = "SubjectLine"
        '
        'DataColumn17
        '
        Me.DataColumn17.ColumnName = "TemplateId"
        '
        'DataColumn18
        '
        Me.DataColumn18.ColumnName = "Status"
        '
        'DataColumn4
        '
        Me.DataColumn4.ColumnName = "RecipientCount"
        '
        'DataColumn29
        '
        Me.DataColumn29.Caption = "TemplateThumbnail"
        Me.DataColumn29.ColumnName = "TemplateThumbnail"
        '
        'DataColumn44
        '
        Me.DataColumn44.ColumnName = "SegmentID"
        '
        'DataColumn45
        '
        Me.DataColumn45.ColumnName = "SegmentText"
        '
        'DataColumn46
        '
        Me.DataColumn46.ColumnName = "Clicks"
        '
        'DataColumn47
        '
        Me.DataColumn47.ColumnName = "ClickRate"
        '
        'DataColumn48
        '
        Me.DataColumn48.ColumnName = "Opens"
        '
        'DataColumn49
        '
        Me.DataColumn49.ColumnName = "OpenRate"
        '
        'DataTable3
        '
        Me.DataTable3.Columns.AddRange(New System.Data.DataColumn() {Me.DataColumn19, Me.DataColumn20, Me.DataColumn21, Me.DataColumn22, Me.DataColumn23, Me.DataColumn24, Me.DataColumn25, Me.DataColumn26, Me.DataColumn27, Me.DataColumn28})
        Me.DataTable3.TableName = "tblTemplate"
        '
        'DataColumn19
        '
        Me.DataColumn19.ColumnName = "ID"
        '
        'DataColumn20
        '
        Me.DataColumn20.ColumnName = "Name"
        '
        'DataColumn21
        '
        Me.DataColumn21.ColumnName = "Thumbnail"
        '
        'DataColumn22
        '
        Me.DataColumn22.ColumnName = "Active"
        Me.DataColumn22.DataType = GetType(Boolean)
        '
        'DataColumn23
        '
        Me.DataColumn23.ColumnName = "Category"
        '
        'DataColumn24
        '
        Me.DataColumn24.ColumnName = "CreatedBy"
        '
        'DataColumn25
        '
        Me.DataColumn25.ColumnName = "DateCreated"
        '
        'DataColumn26
        '
        Me.DataColumn26.ColumnName = "FolderId"
        '
        'DataColumn27
        '
        Me.DataColumn27.ColumnName = "ShareUrl"
        '
        'DataColumn28
        '
        Me.DataColumn28.ColumnName = "Responsive"
        Me.DataColumn28.DataType = GetType(Boolean)
        '
        'DataTable4
        '
        Me.DataTable4.Columns.AddRange(New System.Data.DataColumn() {Me.DataColumn30, Me.DataColumn31, Me.DataColumn32, Me.DataColumn33, Me.DataColumn34, Me.DataColumn35, Me.DataColumn36, Me.DataColumn37, Me.DataColumn38, Me.DataColumn39, Me.DataColumn40, Me.DataColumn41, Me.DataColumn42, Me.DataColumn43, Me.DataColumn50})
        Me.DataTable4.TableName = "tblContact"
        '
        'DataColumn30
        '
        Me.DataColumn30.ColumnName = "Name"
        '
        'DataColumn31
        '
        Me.DataColumn31.ColumnName = "Surname"
        '
        'DataColumn32
        '
        Me.DataColumn32.ColumnName = "EmailAddress"
        '
        'DataColumn33
        '
        Me.DataColumn33.ColumnName = "EmailClient"
        '
        'DataColumn34
        '
        Me.DataColumn34.ColumnName = "EmailType"
        '
        'DataColumn35
        '
        Me.DataColumn35.ColumnName = "Id"
        '
        'DataColumn36
        '
        Me.DataColumn36.ColumnName = "ListId"
        '
        'DataColumn37
        '
        Me.DataColumn37.ColumnName = "Status"
        '
        'DataColumn38
        '
        Me.DataColumn38.ColumnName = "MemberRating"
        Me.DataColumn38.DataType = GetType(Integer)
        '
        'DataColumn39
        '
        Me.DataColumn39.ColumnName = "StatusIfNew"
        Me.DataColumn39.DataType = GetType(Integer)
        '
        'DataColumn40
        '
        Me.DataColumn40.ColumnName = "TagsCount"
        Me.DataColumn40.DataType = GetType(Integer)
        '
        'DataColumn41
        '
        Me.DataColumn41.ColumnName = "UnsubscribeReason"
        '
        'DataColumn42
        '
        Me.DataColumn42.ColumnName = "WebId"
        Me.DataColumn42.DataType = GetType(Integer)
        '
        'DataColumn43
        '
        Me.DataColumn43.ColumnName = "TagList"
        '
        'DataColumn50
        '
        Me.DataColumn50.ColumnName = "CDTOMMYS"
        '
        'dgvAllTagsList
        '
        Me.dgvAllTagsList.AllowUserToDeleteRows = False
        Me.dgvAllTagsList.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Calibri Light", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvAllTagsList.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvAllTagsList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvAllTagsList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewCheckBoxColumn3, Me.DataGridViewTextBoxColumn12})
        Me.dgvAllTagsList.Location = New System.Drawing.Point(363, 25)
        Me.dgvAllTagsList.MultiSelect = False
        Me.dgvAllTagsList.Name = "dgvAllTagsList"
        Me.dgvAllTagsList.RowHeadersVisible = False
        Me.dgvAllTagsList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvAllTagsList.Size = New System.Drawing.Size(42, 69)
        Me.dgvAllTagsList.TabIndex = 16
        Me.dgvAllTagsList.Visible = False
        '
        'DataGridViewCheckBoxColumn3
        '
        Me.DataGridViewCheckBoxColumn3.HeaderText = "Sel."
        Me.DataGridViewCheckBoxColumn3.Name = "DataGridViewCheckBoxColumn3"
        Me.DataGridViewCheckBoxColumn3.Width = 50
        '
        'DataGridViewTextBoxColumn12
        '
        Me.DataGridViewTextBoxColumn12.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        DataGridViewCellStyle2.NullValue = "(Nuovo Tag...)"
        Me.DataGridViewTextBoxColumn12.DefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridViewTextBoxColumn12.HeaderText = "Tag"
        Me.DataGridViewTextBoxColumn12.Name = "DataGridViewTextBoxColumn12"
        Me.DataGridViewTextBoxColumn12.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'btnDeselAldelixContact
        '
        Me.btnDeselAldelixContact.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnDeselAldelixContact.Font = New System.Drawing.Font("Calibri Light", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDeselAldelixContact.Location = New System.Drawing.Point(156, 432)
        Me.btnDeselAldelixContact.Name = "btnDeselAldelixContact"
        Me.btnDeselAldelixContact.Size = New System.Drawing.Size(100, 35)
        Me.btnDeselAldelixContact.TabIndex = 23
        Me.btnDeselAldelixContact.Text = "Deseleziona tutto"
        Me.btnDeselAldelixContact.UseVisualStyleBackColor = False
        Me.btnDeselAldelixContact.Visible = False
        '
        'btnSelAldelixContact
        '
        Me.btnSelAldelixContact.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnSelAldelixContact.Font = New System.Drawing.Font("Calibri Light", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSelAldelixContact.Location = New System.Drawing.Point(50, 432)
        Me.btnSelAldelixContact.Name = "btnSelAldelixContact"
        Me.btnSelAldelixContact.Size = New System.Drawing.Size(100, 35)
        Me.btnSelAldelixContact.TabIndex = 22
        Me.btnSelAldelixContact.Text = "Seleziona tutto"
        Me.btnSelAldelixContact.UseVisualStyleBackColor = False
        Me.btnSelAldelixContact.Visible = False
        '
        'dgvAldelixContactsList
        '
        Me.dgvAldelixContactsList.AllowUserToAddRows = False
        Me.dgvAldelixContactsList.AllowUserToDeleteRows = False
        Me.dgvAldelixContactsList.AllowUserToResizeRows = False
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Calibri Light", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvAldelixContactsList.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.dgvAldelixContactsList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvAldelixContactsList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn7, Me.DataGridViewCheckBoxColumn2, Me.CdCliente, Me.DataGridViewTextBoxColumn8, Me.DataGridViewTextBoxColumn9, Me.DataGridViewTextBoxColumn10})
        Me.dgvAldelixContactsList.ContextMenuStrip = Me.tsGeneral
        Me.dgvAldelixContactsList.Location = New System.Drawing.Point(37, 65)
        Me.dgvAldelixContactsList.Name = "dgvAldelixContactsList"
        Me.dgvAldelixContactsList.RowHeadersVisible = False
        Me.dgvAldelixContactsList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvAldelixContactsList.Size = New System.Drawing.Size(750, 424)
        Me.dgvAldelixContactsList.TabIndex = 15
        '
        'DataGridViewTextBoxColumn7
        '
        Me.DataGridViewTextBoxColumn7.HeaderText = "ID"
        Me.DataGridViewTextBoxColumn7.Name = "DataGridViewTextBoxColumn7"
        Me.DataGridViewTextBoxColumn7.Visible = False
        '
        'DataGridViewCheckBoxColumn2
        '
        Me.DataGridViewCheckBoxColumn2.HeaderText = "Sel."
        Me.DataGridViewCheckBoxColumn2.Name = "DataGridViewCheckBoxColumn2"
        Me.DataGridViewCheckBoxColumn2.Visible = False
        Me.DataGridViewCheckBoxColumn2.Width = 50
        '
        'CdCliente
        '
        Me.CdCliente.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.CdCliente.HeaderText = "Codice"
        Me.CdCliente.Name = "CdCliente"
        Me.CdCliente.ReadOnly = True
        Me.CdCliente.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'DataGridViewTextBoxColumn8
        '
        Me.DataGridViewTextBoxColumn8.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn8.HeaderText = "Nome"
        Me.DataGridViewTextBoxColumn8.Name = "DataGridViewTextBoxColumn8"
        Me.DataGridViewTextBoxColumn8.ReadOnly = True
        Me.DataGridViewTextBoxColumn8.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'DataGridViewTextBoxColumn9
        '
        Me.DataGridViewTextBoxColumn9.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn9.HeaderText = "Cognome"
        Me.DataGridViewTextBoxColumn9.Name = "DataGridViewTextBoxColumn9"
        Me.DataGridViewTextBoxColumn9.ReadOnly = True
        Me.DataGridViewTextBoxColumn9.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'DataGridViewTextBoxColumn10
        '
        Me.DataGridViewTextBoxColumn10.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn10.HeaderText = "Email"
        Me.DataGridViewTextBoxColumn10.Name = "DataGridViewTextBoxColumn10"
        Me.DataGridViewTextBoxColumn10.ReadOnly = True
        Me.DataGridViewTextBoxColumn10.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'tsGeneral
        '
        Me.tsGeneral.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1})
        Me.tsGeneral.Name = "tsGeneral"
        Me.tsGeneral.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.tsGeneral.Size = New System.Drawing.Size(197, 26)
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Image = CType(resources.GetObject("ToolStripMenuItem1.Image"), System.Drawing.Image)
        Me.ToolStripMenuItem1.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(196, 22)
        Me.ToolStripMenuItem1.Text = "Copia righe selezionate"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.lblContactSel2)
        Me.TabPage2.Controls.Add(Me.Label18)
        Me.TabPage2.Controls.Add(Me.Button1)
        Me.TabPage2.Controls.Add(Me.lblContacts)
        Me.TabPage2.Controls.Add(Me.GroupBox3)
        Me.TabPage2.Controls.Add(Me.btnDeselContact)
        Me.TabPage2.Controls.Add(Me.btnSelContact)
        Me.TabPage2.Controls.Add(Me.btnAddContact)
        Me.TabPage2.Controls.Add(Me.btnRemoveContact)
        Me.TabPage2.Controls.Add(Me.dgvContactsList)
        Me.TabPage2.Location = New System.Drawing.Point(4, 23)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(1250, 506)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Gestione Contatti"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'lblContactSel2
        '
        Me.lblContactSel2.Font = New System.Drawing.Font("Calibri Light", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblContactSel2.Location = New System.Drawing.Point(1131, 25)
        Me.lblContactSel2.Name = "lblContactSel2"
        Me.lblContactSel2.Size = New System.Drawing.Size(101, 24)
        Me.lblContactSel2.TabIndex = 39
        Me.lblContactSel2.Text = "0"
        Me.lblContactSel2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label18
        '
        Me.Label18.Font = New System.Drawing.Font("Calibri Light", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label18.Location = New System.Drawing.Point(972, 25)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(153, 24)
        Me.Label18.TabIndex = 38
        Me.Label18.Text = "Contatti selezionati:"
        Me.Label18.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Button1.Font = New System.Drawing.Font("Calibri Light", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.Image = CType(resources.GetObject("Button1.Image"), System.Drawing.Image)
        Me.Button1.Location = New System.Drawing.Point(1039, 469)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(20, 35)
        Me.Button1.TabIndex = 37
        Me.Button1.UseVisualStyleBackColor = False
        Me.Button1.Visible = False
        '
        'lblContacts
        '
        Me.lblContacts.Font = New System.Drawing.Font("Cooper Black", 21.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblContacts.Location = New System.Drawing.Point(30, 15)
        Me.lblContacts.Name = "lblContacts"
        Me.lblContacts.Size = New System.Drawing.Size(883, 41)
        Me.lblContacts.TabIndex = 33
        Me.lblContacts.Text = "Elenco Contatti"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.lblAudienceListName2)
        Me.GroupBox3.Controls.Add(Me.lblAudienceListID2)
        Me.GroupBox3.Controls.Add(Me.Label10)
        Me.GroupBox3.Controls.Add(Me.btnDeselFilterStatus)
        Me.GroupBox3.Controls.Add(Me.btnSelFilterStatus)
        Me.GroupBox3.Controls.Add(Me.chkFilterStatus)
        Me.GroupBox3.Controls.Add(Me.dgvAllStatusList)
        Me.GroupBox3.Controls.Add(Me.cmbAudienceList2)
        Me.GroupBox3.Controls.Add(Me.btnViewSubscribers)
        Me.GroupBox3.Controls.Add(Me.chkFilterTags)
        Me.GroupBox3.Controls.Add(Me.btnDeselFilterTag2)
        Me.GroupBox3.Controls.Add(Me.btnSelFilterTag2)
        Me.GroupBox3.Controls.Add(Me.dgvAllTagsList2)
        Me.GroupBox3.Location = New System.Drawing.Point(36, 65)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(441, 458)
        Me.GroupBox3.TabIndex = 31
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Opzioni di visualizzazione"
        '
        'lblAudienceListName2
        '
        Me.lblAudienceListName2.AutoSize = True
        Me.lblAudienceListName2.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblAudienceListName2.Font = New System.Drawing.Font("Calibri Light", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAudienceListName2.Location = New System.Drawing.Point(324, 18)
        Me.lblAudienceListName2.Name = "lblAudienceListName2"
        Me.lblAudienceListName2.Size = New System.Drawing.Size(100, 18)
        Me.lblAudienceListName2.TabIndex = 40
        Me.lblAudienceListName2.Text = "NomeAudience"
        Me.lblAudienceListName2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblAudienceListName2.Visible = False
        '
        'lblAudienceListID2
        '
        Me.lblAudienceListID2.AutoSize = True
        Me.lblAudienceListID2.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblAudienceListID2.Font = New System.Drawing.Font("Calibri Light", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAudienceListID2.Location = New System.Drawing.Point(243, 18)
        Me.lblAudienceListID2.Name = "lblAudienceListID2"
        Me.lblAudienceListID2.Size = New System.Drawing.Size(75, 18)
        Me.lblAudienceListID2.TabIndex = 39
        Me.lblAudienceListID2.Text = "IdAudience"
        Me.lblAudienceListID2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblAudienceListID2.Visible = False
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(121, 42)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(215, 14)
        Me.Label10.TabIndex = 38
        Me.Label10.Text = "Audience dalla quale visualizzare i contatti"
        '
        'btnDeselFilterStatus
        '
        Me.btnDeselFilterStatus.Enabled = False
        Me.btnDeselFilterStatus.Font = New System.Drawing.Font("Calibri Light", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDeselFilterStatus.Location = New System.Drawing.Point(327, 404)
        Me.btnDeselFilterStatus.Name = "btnDeselFilterStatus"
        Me.btnDeselFilterStatus.Size = New System.Drawing.Size(100, 35)
        Me.btnDeselFilterStatus.TabIndex = 37
        Me.btnDeselFilterStatus.Text = "Deseleziona tutto"
        Me.btnDeselFilterStatus.UseVisualStyleBackColor = True
        '
        'btnSelFilterStatus
        '
        Me.btnSelFilterStatus.Enabled = False
        Me.btnSelFilterStatus.Font = New System.Drawing.Font("Calibri Light", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSelFilterStatus.Location = New System.Drawing.Point(227, 404)
        Me.btnSelFilterStatus.Name = "btnSelFilterStatus"
        Me.btnSelFilterStatus.Size = New System.Drawing.Size(100, 35)
        Me.btnSelFilterStatus.TabIndex = 36
        Me.btnSelFilterStatus.Text = "Seleziona tutto"
        Me.btnSelFilterStatus.UseVisualStyleBackColor = True
        '
        'chkFilterStatus
        '
        Me.chkFilterStatus.AutoSize = True
        Me.chkFilterStatus.Location = New System.Drawing.Point(227, 127)
        Me.chkFilterStatus.Name = "chkFilterStatus"
        Me.chkFilterStatus.Size = New System.Drawing.Size(85, 18)
        Me.chkFilterStatus.TabIndex = 35
        Me.chkFilterStatus.Text = "Filtro STATO"
        Me.chkFilterStatus.UseVisualStyleBackColor = True
        '
        'dgvAllStatusList
        '
        Me.dgvAllStatusList.AllowUserToAddRows = False
        Me.dgvAllStatusList.AllowUserToDeleteRows = False
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Calibri Light", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvAllStatusList.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.dgvAllStatusList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvAllStatusList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewCheckBoxColumn5, Me.DataGridViewTextBoxColumn1})
        Me.dgvAllStatusList.Enabled = False
        Me.dgvAllStatusList.Location = New System.Drawing.Point(227, 151)
        Me.dgvAllStatusList.MultiSelect = False
        Me.dgvAllStatusList.Name = "dgvAllStatusList"
        Me.dgvAllStatusList.RowHeadersVisible = False
        Me.dgvAllStatusList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvAllStatusList.Size = New System.Drawing.Size(200, 245)
        Me.dgvAllStatusList.TabIndex = 34
        '
        'DataGridViewCheckBoxColumn5
        '
        Me.DataGridViewCheckBoxColumn5.HeaderText = "Sel."
        Me.DataGridViewCheckBoxColumn5.Name = "DataGridViewCheckBoxColumn5"
        Me.DataGridViewCheckBoxColumn5.Width = 50
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        DataGridViewCellStyle5.NullValue = "(New Tag...)"
        Me.DataGridViewTextBoxColumn1.DefaultCellStyle = DataGridViewCellStyle5
        Me.DataGridViewTextBoxColumn1.HeaderText = "Stato"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'cmbAudienceList2
        '
        Me.cmbAudienceList2.DataSource = Me.DataTable1
        Me.cmbAudienceList2.DisplayMember = "Name"
        Me.cmbAudienceList2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAudienceList2.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbAudienceList2.FormattingEnabled = True
        Me.cmbAudienceList2.Location = New System.Drawing.Point(66, 59)
        Me.cmbAudienceList2.Name = "cmbAudienceList2"
        Me.cmbAudienceList2.Size = New System.Drawing.Size(303, 23)
        Me.cmbAudienceList2.TabIndex = 33
        '
        'btnViewSubscribers
        '
        Me.btnViewSubscribers.Font = New System.Drawing.Font("Calibri Light", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnViewSubscribers.Location = New System.Drawing.Point(23, 356)
        Me.btnViewSubscribers.Name = "btnViewSubscribers"
        Me.btnViewSubscribers.Size = New System.Drawing.Size(412, 40)
        Me.btnViewSubscribers.TabIndex = 32
        Me.btnViewSubscribers.Text = "Visualizza/Filtra Contatti "
        Me.btnViewSubscribers.UseVisualStyleBackColor = True
        '
        'chkFilterTags
        '
        Me.chkFilterTags.AutoSize = True
        Me.chkFilterTags.Location = New System.Drawing.Point(15, 127)
        Me.chkFilterTags.Name = "chkFilterTags"
        Me.chkFilterTags.Size = New System.Drawing.Size(75, 18)
        Me.chkFilterTags.TabIndex = 31
        Me.chkFilterTags.Text = "Filtro TAG"
        Me.chkFilterTags.UseVisualStyleBackColor = True
        '
        'btnDeselFilterTag2
        '
        Me.btnDeselFilterTag2.Enabled = False
        Me.btnDeselFilterTag2.Font = New System.Drawing.Font("Calibri Light", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDeselFilterTag2.Location = New System.Drawing.Point(115, 404)
        Me.btnDeselFilterTag2.Name = "btnDeselFilterTag2"
        Me.btnDeselFilterTag2.Size = New System.Drawing.Size(100, 35)
        Me.btnDeselFilterTag2.TabIndex = 30
        Me.btnDeselFilterTag2.Text = "Deseleziona tutto"
        Me.btnDeselFilterTag2.UseVisualStyleBackColor = True
        '
        'btnSelFilterTag2
        '
        Me.btnSelFilterTag2.Enabled = False
        Me.btnSelFilterTag2.Font = New System.Drawing.Font("Calibri Light", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSelFilterTag2.Location = New System.Drawing.Point(15, 404)
        Me.btnSelFilterTag2.Name = "btnSelFilterTag2"
        Me.btnSelFilterTag2.Size = New System.Drawing.Size(100, 35)
        Me.btnSelFilterTag2.TabIndex = 29
        Me.btnSelFilterTag2.Text = "Seleziona tutto"
        Me.btnSelFilterTag2.UseVisualStyleBackColor = True
        '
        'dgvAllTagsList2
        '
        Me.dgvAllTagsList2.AllowUserToAddRows = False
        Me.dgvAllTagsList2.AllowUserToDeleteRows = False
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Calibri Light", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvAllTagsList2.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.dgvAllTagsList2.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvAllTagsList2.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewCheckBoxColumn4, Me.DataGridViewTextBoxColumn2})
        Me.dgvAllTagsList2.Enabled = False
        Me.dgvAllTagsList2.Location = New System.Drawing.Point(15, 151)
        Me.dgvAllTagsList2.MultiSelect = False
        Me.dgvAllTagsList2.Name = "dgvAllTagsList2"
        Me.dgvAllTagsList2.RowHeadersVisible = False
        Me.dgvAllTagsList2.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvAllTagsList2.Size = New System.Drawing.Size(200, 245)
        Me.dgvAllTagsList2.TabIndex = 28
        '
        'DataGridViewCheckBoxColumn4
        '
        Me.DataGridViewCheckBoxColumn4.HeaderText = "Sel."
        Me.DataGridViewCheckBoxColumn4.Name = "DataGridViewCheckBoxColumn4"
        Me.DataGridViewCheckBoxColumn4.Width = 50
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        DataGridViewCellStyle7.NullValue = "(New Tag...)"
        Me.DataGridViewTextBoxColumn2.DefaultCellStyle = DataGridViewCellStyle7
        Me.DataGridViewTextBoxColumn2.HeaderText = "Tag"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'btnDeselContact
        '
        Me.btnDeselContact.Font = New System.Drawing.Font("Calibri Light", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDeselContact.Location = New System.Drawing.Point(616, 469)
        Me.btnDeselContact.Name = "btnDeselContact"
        Me.btnDeselContact.Size = New System.Drawing.Size(100, 35)
        Me.btnDeselContact.TabIndex = 21
        Me.btnDeselContact.Text = "Deseleziona tutto"
        Me.btnDeselContact.UseVisualStyleBackColor = True
        '
        'btnSelContact
        '
        Me.btnSelContact.Font = New System.Drawing.Font("Calibri Light", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSelContact.Location = New System.Drawing.Point(510, 469)
        Me.btnSelContact.Name = "btnSelContact"
        Me.btnSelContact.Size = New System.Drawing.Size(100, 35)
        Me.btnSelContact.TabIndex = 20
        Me.btnSelContact.Text = "Seleziona tutto"
        Me.btnSelContact.UseVisualStyleBackColor = True
        '
        'btnAddContact
        '
        Me.btnAddContact.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnAddContact.Font = New System.Drawing.Font("Calibri Light", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAddContact.Location = New System.Drawing.Point(768, 469)
        Me.btnAddContact.Name = "btnAddContact"
        Me.btnAddContact.Size = New System.Drawing.Size(133, 35)
        Me.btnAddContact.TabIndex = 18
        Me.btnAddContact.Text = "Crea nuovo Contatto..."
        Me.btnAddContact.UseVisualStyleBackColor = False
        Me.btnAddContact.Visible = False
        '
        'btnRemoveContact
        '
        Me.btnRemoveContact.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnRemoveContact.Font = New System.Drawing.Font("Calibri Light", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRemoveContact.Location = New System.Drawing.Point(907, 469)
        Me.btnRemoveContact.Name = "btnRemoveContact"
        Me.btnRemoveContact.Size = New System.Drawing.Size(133, 35)
        Me.btnRemoveContact.TabIndex = 16
        Me.btnRemoveContact.Text = "Elimina Contatti"
        Me.btnRemoveContact.UseVisualStyleBackColor = False
        Me.btnRemoveContact.Visible = False
        '
        'dgvContactsList
        '
        Me.dgvContactsList.AllowUserToAddRows = False
        Me.dgvContactsList.AllowUserToDeleteRows = False
        Me.dgvContactsList.AutoGenerateColumns = False
        Me.dgvContactsList.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Calibri Light", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvContactsList.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle8
        Me.dgvContactsList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvContactsList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.IdDataGridViewTextBoxColumn1, Me.chkData, Me.NameDataGridViewTextBoxColumn, Me.SurnameDataGridViewTextBoxColumn, Me.EmailAddressDataGridViewTextBoxColumn, Me.EmailClientDataGridViewTextBoxColumn, Me.EmailTypeDataGridViewTextBoxColumn, Me.ListIdDataGridViewTextBoxColumn, Me.StatusDataGridViewTextBoxColumn, Me.MemberRatingDataGridViewTextBoxColumn, Me.StatusIfNewDataGridViewTextBoxColumn, Me.TagsCountDataGridViewTextBoxColumn, Me.UnsubscribeReasonDataGridViewTextBoxColumn, Me.WebIdDataGridViewTextBoxColumn, Me.TagList, Me.TagDetail})
        Me.dgvContactsList.DataMember = "tblContact"
        Me.dgvContactsList.DataSource = Me.MailChimpDataSet
        Me.dgvContactsList.Location = New System.Drawing.Point(493, 65)
        Me.dgvContactsList.MultiSelect = False
        Me.dgvContactsList.Name = "dgvContactsList"
        Me.dgvContactsList.RowHeadersVisible = False
        Me.dgvContactsList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvContactsList.Size = New System.Drawing.Size(739, 458)
        Me.dgvContactsList.TabIndex = 14
        '
        'IdDataGridViewTextBoxColumn1
        '
        Me.IdDataGridViewTextBoxColumn1.DataPropertyName = "Id"
        Me.IdDataGridViewTextBoxColumn1.HeaderText = "Id"
        Me.IdDataGridViewTextBoxColumn1.Name = "IdDataGridViewTextBoxColumn1"
        Me.IdDataGridViewTextBoxColumn1.Visible = False
        '
        'chkData
        '
        Me.chkData.HeaderText = "Sel."
        Me.chkData.Name = "chkData"
        '
        'NameDataGridViewTextBoxColumn
        '
        Me.NameDataGridViewTextBoxColumn.DataPropertyName = "Name"
        Me.NameDataGridViewTextBoxColumn.HeaderText = "Nome"
        Me.NameDataGridViewTextBoxColumn.Name = "NameDataGridViewTextBoxColumn"
        Me.NameDataGridViewTextBoxColumn.ReadOnly = True
        '
        'SurnameDataGridViewTextBoxColumn
        '
        Me.SurnameDataGridViewTextBoxColumn.DataPropertyName = "Surname"
        Me.SurnameDataGridViewTextBoxColumn.HeaderText = "Cognome"
        Me.SurnameDataGridViewTextBoxColumn.Name = "SurnameDataGridViewTextBoxColumn"
        Me.SurnameDataGridViewTextBoxColumn.ReadOnly = True
        '
        'EmailAddressDataGridViewTextBoxColumn
        '
        Me.EmailAddressDataGridViewTextBoxColumn.DataPropertyName = "EmailAddress"
        Me.EmailAddressDataGridViewTextBoxColumn.HeaderText = "Email"
        Me.EmailAddressDataGridViewTextBoxColumn.Name = "EmailAddressDataGridViewTextBoxColumn"
        Me.EmailAddressDataGridViewTextBoxColumn.ReadOnly = True
        '
        'EmailClientDataGridViewTextBoxColumn
        '
        Me.EmailClientDataGridViewTextBoxColumn.DataPropertyName = "EmailClient"
        Me.EmailClientDataGridViewTextBoxColumn.HeaderText = "EmailClient"
        Me.EmailClientDataGridViewTextBoxColumn.Name = "EmailClientDataGridViewTextBoxColumn"
        Me.EmailClientDataGridViewTextBoxColumn.Visible = False
        '
        'EmailTypeDataGridViewTextBoxColumn
        '
        Me.EmailTypeDataGridViewTextBoxColumn.DataPropertyName = "EmailType"
        Me.EmailTypeDataGridViewTextBoxColumn.HeaderText = "EmailType"
        Me.EmailTypeDataGridViewTextBoxColumn.Name = "EmailTypeDataGridViewTextBoxColumn"
        Me.EmailTypeDataGridViewTextBoxColumn.Visible = False
        '
        'ListIdDataGridViewTextBoxColumn
        '
        Me.ListIdDataGridViewTextBoxColumn.DataPropertyName = "ListId"
        Me.ListIdDataGridViewTextBoxColumn.HeaderText = "ListId"
        Me.ListIdDataGridViewTextBoxColumn.Name = "ListIdDataGridViewTextBoxColumn"
        Me.ListIdDataGridViewTextBoxColumn.Visible = False
        '
        'StatusDataGridViewTextBoxColumn
        '
        Me.StatusDataGridViewTextBoxColumn.DataPropertyName = "Status"
        Me.StatusDataGridViewTextBoxColumn.HeaderText = "Stato"
        Me.StatusDataGridViewTextBoxColumn.Name = "StatusDataGridViewTextBoxColumn"
        Me.StatusDataGridViewTextBoxColumn.ReadOnly = True
        '
        'MemberRatingDataGridViewTextBoxColumn
        '
        Me.MemberRatingDataGridViewTextBoxColumn.DataPropertyName = "MemberRating"
        Me.MemberRatingDataGridViewTextBoxColumn.HeaderText = "MemberRating"
        Me.MemberRatingDataGridViewTextBoxColumn.Name = "MemberRatingDataGridViewTextBoxColumn"
        Me.MemberRatingDataGridViewTextBoxColumn.Visible = False
        '
        'StatusIfNewDataGridViewTextBoxColumn
        '
        Me.StatusIfNewDataGridViewTextBoxColumn.DataPropertyName = "StatusIfNew"
        Me.StatusIfNewDataGridViewTextBoxColumn.HeaderText = "StatusIfNew"
        Me.StatusIfNewDataGridViewTextBoxColumn.Name = "StatusIfNewDataGridViewTextBoxColumn"
        Me.StatusIfNewDataGridViewTextBoxColumn.Visible = False
        '
        'TagsCountDataGridViewTextBoxColumn
        '
        Me.TagsCountDataGridViewTextBoxColumn.DataPropertyName = "TagsCount"
        Me.TagsCountDataGridViewTextBoxColumn.HeaderText = "TagsCount"
        Me.TagsCountDataGridViewTextBoxColumn.Name = "TagsCountDataGridViewTextBoxColumn"
        Me.TagsCountDataGridViewTextBoxColumn.Visible = False
        '
        'UnsubscribeReasonDataGridViewTextBoxColumn
        '
        Me.UnsubscribeReasonDataGridViewTextBoxColumn.DataPropertyName = "UnsubscribeReason"
        Me.UnsubscribeReasonDataGridViewTextBoxColumn.HeaderText = "UnsubscribeReason"
        Me.UnsubscribeReasonDataGridViewTextBoxColumn.Name = "UnsubscribeReasonDataGridViewTextBoxColumn"
        Me.UnsubscribeReasonDataGridViewTextBoxColumn.Visible = False
        '
        'WebIdDataGridViewTextBoxColumn
        '
        Me.WebIdDataGridViewTextBoxColumn.DataPropertyName = "WebId"
        Me.WebIdDataGridViewTextBoxColumn.HeaderText = "WebId"
        Me.WebIdDataGridViewTextBoxColumn.Name = "WebIdDataGridViewTextBoxColumn"
        Me.WebIdDataGridViewTextBoxColumn.Visible = False
        '
        'TagList
        '
        Me.TagList.DataPropertyName = "TagList"
        Me.TagList.HeaderText = "Tag"
        Me.TagList.Name = "TagList"
        Me.TagList.ReadOnly = True
        '
        'TagDetail
        '
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Calibri Light", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.Color.Black
        Me.TagDetail.DefaultCellStyle = DataGridViewCellStyle9
        Me.TagDetail.HeaderText = "Gestisci Tag"
        Me.TagDetail.Name = "TagDetail"
        Me.TagDetail.Text = "..."
        Me.TagDetail.UseColumnTextForButtonValue = True
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.btnSynCampaign)
        Me.TabPage3.Controls.Add(Me.btnDeleteCampaign)
        Me.TabPage3.Controls.Add(Me.btnResetSearch)
        Me.TabPage3.Controls.Add(Me.Label17)
        Me.TabPage3.Controls.Add(Me.txtSearchCampaign)
        Me.TabPage3.Controls.Add(Me.lblOpens)
        Me.TabPage3.Controls.Add(Me.lblOpenRate)
        Me.TabPage3.Controls.Add(Me.btnCloneCampaign)
        Me.TabPage3.Controls.Add(Me.lblClicks)
        Me.TabPage3.Controls.Add(Me.btnSendCampaign)
        Me.TabPage3.Controls.Add(Me.lblClickRate)
        Me.TabPage3.Controls.Add(Me.Label15)
        Me.TabPage3.Controls.Add(Me.Label16)
        Me.TabPage3.Controls.Add(Me.btnEditCampaign)
        Me.TabPage3.Controls.Add(Me.Label14)
        Me.TabPage3.Controls.Add(Me.Label13)
        Me.TabPage3.Controls.Add(Me.GroupBox4)
        Me.TabPage3.Controls.Add(Me.lblTitleCampaigns)
        Me.TabPage3.Controls.Add(Me.GroupBox2)
        Me.TabPage3.Controls.Add(Me.dgvCampaigns)
        Me.TabPage3.Location = New System.Drawing.Point(4, 23)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(1250, 506)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Gestione Campagne"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'btnSynCampaign
        '
        Me.btnSynCampaign.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnSynCampaign.Image = CType(resources.GetObject("btnSynCampaign.Image"), System.Drawing.Image)
        Me.btnSynCampaign.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnSynCampaign.Location = New System.Drawing.Point(1029, 23)
        Me.btnSynCampaign.Name = "btnSynCampaign"
        Me.btnSynCampaign.Size = New System.Drawing.Size(192, 30)
        Me.btnSynCampaign.TabIndex = 51
        Me.btnSynCampaign.Text = "Sincronizza Lista da MailChimp"
        Me.btnSynCampaign.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSynCampaign.UseVisualStyleBackColor = True
        '
        'btnDeleteCampaign
        '
        Me.btnDeleteCampaign.Font = New System.Drawing.Font("Calibri Light", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDeleteCampaign.Location = New System.Drawing.Point(798, 452)
        Me.btnDeleteCampaign.Name = "btnDeleteCampaign"
        Me.btnDeleteCampaign.Size = New System.Drawing.Size(176, 25)
        Me.btnDeleteCampaign.TabIndex = 35
        Me.btnDeleteCampaign.Text = "Elimina Campagna"
        Me.btnDeleteCampaign.UseVisualStyleBackColor = True
        '
        'btnResetSearch
        '
        Me.btnResetSearch.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnResetSearch.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnResetSearch.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnResetSearch.Image = CType(resources.GetObject("btnResetSearch.Image"), System.Drawing.Image)
        Me.btnResetSearch.Location = New System.Drawing.Point(950, 69)
        Me.btnResetSearch.Margin = New System.Windows.Forms.Padding(0)
        Me.btnResetSearch.Name = "btnResetSearch"
        Me.btnResetSearch.Size = New System.Drawing.Size(24, 24)
        Me.btnResetSearch.TabIndex = 50
        Me.btnResetSearch.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnResetSearch.UseVisualStyleBackColor = True
        '
        'Label17
        '
        Me.Label17.Font = New System.Drawing.Font("Calibri Light", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label17.Location = New System.Drawing.Point(421, 71)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(184, 22)
        Me.Label17.TabIndex = 49
        Me.Label17.Text = "Cerca Campagna  per nome:"
        Me.Label17.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtSearchCampaign
        '
        Me.txtSearchCampaign.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtSearchCampaign.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.RecentlyUsedList
        Me.txtSearchCampaign.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSearchCampaign.Font = New System.Drawing.Font("Calibri Light", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSearchCampaign.Location = New System.Drawing.Point(609, 69)
        Me.txtSearchCampaign.Margin = New System.Windows.Forms.Padding(1)
        Me.txtSearchCampaign.Name = "txtSearchCampaign"
        Me.txtSearchCampaign.Size = New System.Drawing.Size(342, 24)
        Me.txtSearchCampaign.TabIndex = 48
        '
        'lblOpens
        '
        Me.lblOpens.Font = New System.Drawing.Font("Calibri", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOpens.Location = New System.Drawing.Point(336, 416)
        Me.lblOpens.Name = "lblOpens"
        Me.lblOpens.Size = New System.Drawing.Size(79, 33)
        Me.lblOpens.TabIndex = 47
        Me.lblOpens.Text = "0"
        Me.lblOpens.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblOpenRate
        '
        Me.lblOpenRate.Font = New System.Drawing.Font("Calibri", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOpenRate.Location = New System.Drawing.Point(506, 416)
        Me.lblOpenRate.Name = "lblOpenRate"
        Me.lblOpenRate.Size = New System.Drawing.Size(79, 33)
        Me.lblOpenRate.TabIndex = 46
        Me.lblOpenRate.Text = "0"
        Me.lblOpenRate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnCloneCampaign
        '
        Me.btnCloneCampaign.Font = New System.Drawing.Font("Calibri Light", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCloneCampaign.Location = New System.Drawing.Point(616, 452)
        Me.btnCloneCampaign.Name = "btnCloneCampaign"
        Me.btnCloneCampaign.Size = New System.Drawing.Size(176, 25)
        Me.btnCloneCampaign.TabIndex = 30
        Me.btnCloneCampaign.Text = "Clona Campagna"
        Me.btnCloneCampaign.UseVisualStyleBackColor = True
        '
        'lblClicks
        '
        Me.lblClicks.Font = New System.Drawing.Font("Calibri", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClicks.Location = New System.Drawing.Point(724, 416)
        Me.lblClicks.Name = "lblClicks"
        Me.lblClicks.Size = New System.Drawing.Size(79, 33)
        Me.lblClicks.TabIndex = 45
        Me.lblClicks.Text = "0"
        Me.lblClicks.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnSendCampaign
        '
        Me.btnSendCampaign.Font = New System.Drawing.Font("Calibri Light", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSendCampaign.Location = New System.Drawing.Point(434, 452)
        Me.btnSendCampaign.Name = "btnSendCampaign"
        Me.btnSendCampaign.Size = New System.Drawing.Size(176, 25)
        Me.btnSendCampaign.TabIndex = 31
        Me.btnSendCampaign.Text = "Invia Campagna"
        Me.btnSendCampaign.UseVisualStyleBackColor = True
        '
        'lblClickRate
        '
        Me.lblClickRate.Font = New System.Drawing.Font("Calibri", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClickRate.Location = New System.Drawing.Point(894, 416)
        Me.lblClickRate.Name = "lblClickRate"
        Me.lblClickRate.Size = New System.Drawing.Size(79, 33)
        Me.lblClickRate.TabIndex = 44
        Me.lblClickRate.Text = "0"
        Me.lblClickRate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(809, 416)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(79, 33)
        Me.Label15.TabIndex = 43
        Me.Label15.Text = "% Clicks"
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label16
        '
        Me.Label16.Location = New System.Drawing.Point(639, 416)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(79, 33)
        Me.Label16.TabIndex = 42
        Me.Label16.Text = "Clicks"
        Me.Label16.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnEditCampaign
        '
        Me.btnEditCampaign.Font = New System.Drawing.Font("Calibri Light", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnEditCampaign.Location = New System.Drawing.Point(252, 452)
        Me.btnEditCampaign.Name = "btnEditCampaign"
        Me.btnEditCampaign.Size = New System.Drawing.Size(176, 25)
        Me.btnEditCampaign.TabIndex = 29
        Me.btnEditCampaign.Text = "Modifica Campagna..."
        Me.btnEditCampaign.UseVisualStyleBackColor = True
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(421, 416)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(79, 33)
        Me.Label14.TabIndex = 41
        Me.Label14.Text = "% Aperture"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(251, 416)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(79, 33)
        Me.Label13.TabIndex = 40
        Me.Label13.Text = "Aperture"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chkFilterHideClone)
        Me.GroupBox4.Controls.Add(Me.cmbStatusViewList)
        Me.GroupBox4.Controls.Add(Me.chkFilterStatus2)
        Me.GroupBox4.Controls.Add(Me.lbldtpAData)
        Me.GroupBox4.Controls.Add(Me.lbldtpDaData)
        Me.GroupBox4.Controls.Add(Me.cmbDateViewList)
        Me.GroupBox4.Controls.Add(Me.dtpDaData)
        Me.GroupBox4.Controls.Add(Me.dtpAData)
        Me.GroupBox4.Controls.Add(Me.chkFilterDate)
        Me.GroupBox4.Controls.Add(Me.chkFilterAudience)
        Me.GroupBox4.Controls.Add(Me.lblAudienceList3)
        Me.GroupBox4.Controls.Add(Me.btnViewAllCampaigns)
        Me.GroupBox4.Controls.Add(Me.cmbAudienceList3)
        Me.GroupBox4.Location = New System.Drawing.Point(16, 65)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(230, 421)
        Me.GroupBox4.TabIndex = 32
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Opzioni di visualizzazione"
        '
        'chkFilterHideClone
        '
        Me.chkFilterHideClone.Checked = True
        Me.chkFilterHideClone.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFilterHideClone.Location = New System.Drawing.Point(20, 330)
        Me.chkFilterHideClone.Name = "chkFilterHideClone"
        Me.chkFilterHideClone.Size = New System.Drawing.Size(187, 36)
        Me.chkFilterHideClone.TabIndex = 49
        Me.chkFilterHideClone.Text = "Nascondi Campagne clonate dal sistema"
        Me.chkFilterHideClone.UseVisualStyleBackColor = True
        '
        'cmbStatusViewList
        '
        Me.cmbStatusViewList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbStatusViewList.Enabled = False
        Me.cmbStatusViewList.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbStatusViewList.FormattingEnabled = True
        Me.cmbStatusViewList.Location = New System.Drawing.Point(20, 301)
        Me.cmbStatusViewList.Name = "cmbStatusViewList"
        Me.cmbStatusViewList.Size = New System.Drawing.Size(187, 23)
        Me.cmbStatusViewList.TabIndex = 48
        '
        'chkFilterStatus2
        '
        Me.chkFilterStatus2.Location = New System.Drawing.Point(20, 277)
        Me.chkFilterStatus2.Name = "chkFilterStatus2"
        Me.chkFilterStatus2.Size = New System.Drawing.Size(187, 18)
        Me.chkFilterStatus2.TabIndex = 47
        Me.chkFilterStatus2.Text = "Filtro Stato"
        Me.chkFilterStatus2.UseVisualStyleBackColor = True
        '
        'lbldtpAData
        '
        Me.lbldtpAData.Enabled = False
        Me.lbldtpAData.Location = New System.Drawing.Point(17, 221)
        Me.lbldtpAData.Name = "lbldtpAData"
        Me.lbldtpAData.Size = New System.Drawing.Size(190, 17)
        Me.lbldtpAData.TabIndex = 46
        Me.lbldtpAData.Text = "A Data:"
        Me.lbldtpAData.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbldtpDaData
        '
        Me.lbldtpDaData.Enabled = False
        Me.lbldtpDaData.Location = New System.Drawing.Point(17, 175)
        Me.lbldtpDaData.Name = "lbldtpDaData"
        Me.lbldtpDaData.Size = New System.Drawing.Size(190, 18)
        Me.lbldtpDaData.TabIndex = 45
        Me.lbldtpDaData.Text = "Da Data:"
        Me.lbldtpDaData.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmbDateViewList
        '
        Me.cmbDateViewList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDateViewList.Enabled = False
        Me.cmbDateViewList.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbDateViewList.FormattingEnabled = True
        Me.cmbDateViewList.Location = New System.Drawing.Point(20, 149)
        Me.cmbDateViewList.Name = "cmbDateViewList"
        Me.cmbDateViewList.Size = New System.Drawing.Size(187, 23)
        Me.cmbDateViewList.TabIndex = 44
        '
        'dtpDaData
        '
        Me.dtpDaData.Enabled = False
        Me.dtpDaData.Location = New System.Drawing.Point(20, 196)
        Me.dtpDaData.Name = "dtpDaData"
        Me.dtpDaData.Size = New System.Drawing.Size(187, 22)
        Me.dtpDaData.TabIndex = 43
        '
        'dtpAData
        '
        Me.dtpAData.Enabled = False
        Me.dtpAData.Location = New System.Drawing.Point(20, 241)
        Me.dtpAData.Name = "dtpAData"
        Me.dtpAData.Size = New System.Drawing.Size(187, 22)
        Me.dtpAData.TabIndex = 42
        '
        'chkFilterDate
        '
        Me.chkFilterDate.Location = New System.Drawing.Point(20, 125)
        Me.chkFilterDate.Name = "chkFilterDate"
        Me.chkFilterDate.Size = New System.Drawing.Size(187, 18)
        Me.chkFilterDate.TabIndex = 41
        Me.chkFilterDate.Text = "Filtro Date"
        Me.chkFilterDate.UseVisualStyleBackColor = True
        '
        'chkFilterAudience
        '
        Me.chkFilterAudience.Location = New System.Drawing.Point(20, 35)
        Me.chkFilterAudience.Name = "chkFilterAudience"
        Me.chkFilterAudience.Size = New System.Drawing.Size(187, 18)
        Me.chkFilterAudience.TabIndex = 40
        Me.chkFilterAudience.Text = "Filtro Audience"
        Me.chkFilterAudience.UseVisualStyleBackColor = True
        '
        'lblAudienceList3
        '
        Me.lblAudienceList3.Enabled = False
        Me.lblAudienceList3.Location = New System.Drawing.Point(17, 56)
        Me.lblAudienceList3.Name = "lblAudienceList3"
        Me.lblAudienceList3.Size = New System.Drawing.Size(190, 33)
        Me.lblAudienceList3.TabIndex = 39
        Me.lblAudienceList3.Text = "Visualizza Campagne i cui contatti sono presenti nell'Audience:"
        Me.lblAudienceList3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnViewAllCampaigns
        '
        Me.btnViewAllCampaigns.Font = New System.Drawing.Font("Calibri Light", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnViewAllCampaigns.Location = New System.Drawing.Point(20, 372)
        Me.btnViewAllCampaigns.Name = "btnViewAllCampaigns"
        Me.btnViewAllCampaigns.Size = New System.Drawing.Size(187, 40)
        Me.btnViewAllCampaigns.TabIndex = 28
        Me.btnViewAllCampaigns.Text = "Visualizza/Filtra Campagne"
        Me.btnViewAllCampaigns.UseVisualStyleBackColor = True
        '
        'cmbAudienceList3
        '
        Me.cmbAudienceList3.DataSource = Me.DataTable1
        Me.cmbAudienceList3.DisplayMember = "Name"
        Me.cmbAudienceList3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAudienceList3.Enabled = False
        Me.cmbAudienceList3.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbAudienceList3.FormattingEnabled = True
        Me.cmbAudienceList3.Location = New System.Drawing.Point(20, 92)
        Me.cmbAudienceList3.Name = "cmbAudienceList3"
        Me.cmbAudienceList3.Size = New System.Drawing.Size(187, 23)
        Me.cmbAudienceList3.TabIndex = 34
        '
        'lblTitleCampaigns
        '
        Me.lblTitleCampaigns.Font = New System.Drawing.Font("Cooper Black", 21.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitleCampaigns.Location = New System.Drawing.Point(30, 15)
        Me.lblTitleCampaigns.Name = "lblTitleCampaigns"
        Me.lblTitleCampaigns.Size = New System.Drawing.Size(1023, 41)
        Me.lblTitleCampaigns.TabIndex = 29
        Me.lblTitleCampaigns.Text = "Elenco Campagne"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.wbCampaign)
        Me.GroupBox2.Controls.Add(Me.Label11)
        Me.GroupBox2.Controls.Add(Me.pbShareTwitter)
        Me.GroupBox2.Controls.Add(Me.pbShareFacebook)
        Me.GroupBox2.Controls.Add(Me.lblDetailRecipientCount)
        Me.GroupBox2.Controls.Add(Me.lblDetailTitle)
        Me.GroupBox2.Controls.Add(Me.lblDetailCreateTime)
        Me.GroupBox2.Controls.Add(Me.lblDetailAudience)
        Me.GroupBox2.Controls.Add(Me.lblDetailArchiveUrl)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.pbCampaign)
        Me.GroupBox2.Controls.Add(Me.Panel1)
        Me.GroupBox2.Location = New System.Drawing.Point(980, 65)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(260, 421)
        Me.GroupBox2.TabIndex = 5
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Dettagli Campagna"
        '
        'wbCampaign
        '
        Me.wbCampaign.AllowWebBrowserDrop = False
        Me.wbCampaign.IsWebBrowserContextMenuEnabled = False
        Me.wbCampaign.Location = New System.Drawing.Point(6, 164)
        Me.wbCampaign.MinimumSize = New System.Drawing.Size(20, 20)
        Me.wbCampaign.Name = "wbCampaign"
        Me.wbCampaign.ScrollBarsEnabled = False
        Me.wbCampaign.Size = New System.Drawing.Size(248, 184)
        Me.wbCampaign.TabIndex = 36
        Me.wbCampaign.WebBrowserShortcutsEnabled = False
        '
        'Label11
        '
        Me.Label11.Font = New System.Drawing.Font("Calibri Light", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(12, 388)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(127, 17)
        Me.Label11.TabIndex = 34
        Me.Label11.Text = "Condividi Campagna:"
        '
        'pbShareTwitter
        '
        Me.pbShareTwitter.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pbShareTwitter.Image = CType(resources.GetObject("pbShareTwitter.Image"), System.Drawing.Image)
        Me.pbShareTwitter.Location = New System.Drawing.Point(199, 380)
        Me.pbShareTwitter.Name = "pbShareTwitter"
        Me.pbShareTwitter.Size = New System.Drawing.Size(32, 32)
        Me.pbShareTwitter.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbShareTwitter.TabIndex = 33
        Me.pbShareTwitter.TabStop = False
        '
        'pbShareFacebook
        '
        Me.pbShareFacebook.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pbShareFacebook.Image = CType(resources.GetObject("pbShareFacebook.Image"), System.Drawing.Image)
        Me.pbShareFacebook.Location = New System.Drawing.Point(148, 380)
        Me.pbShareFacebook.Name = "pbShareFacebook"
        Me.pbShareFacebook.Size = New System.Drawing.Size(32, 32)
        Me.pbShareFacebook.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbShareFacebook.TabIndex = 32
        Me.pbShareFacebook.TabStop = False
        '
        'lblDetailRecipientCount
        '
        Me.lblDetailRecipientCount.Location = New System.Drawing.Point(103, 94)
        Me.lblDetailRecipientCount.Name = "lblDetailRecipientCount"
        Me.lblDetailRecipientCount.Size = New System.Drawing.Size(150, 14)
        Me.lblDetailRecipientCount.TabIndex = 15
        Me.lblDetailRecipientCount.TabStop = True
        Me.lblDetailRecipientCount.Text = "LinkLabel1"
        '
        'lblDetailTitle
        '
        Me.lblDetailTitle.Font = New System.Drawing.Font("Calibri", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDetailTitle.Location = New System.Drawing.Point(6, 25)
        Me.lblDetailTitle.Name = "lblDetailTitle"
        Me.lblDetailTitle.Size = New System.Drawing.Size(248, 25)
        Me.lblDetailTitle.TabIndex = 14
        Me.lblDetailTitle.Text = "Title"
        Me.lblDetailTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblDetailCreateTime
        '
        Me.lblDetailCreateTime.Location = New System.Drawing.Point(103, 75)
        Me.lblDetailCreateTime.Name = "lblDetailCreateTime"
        Me.lblDetailCreateTime.Size = New System.Drawing.Size(150, 14)
        Me.lblDetailCreateTime.TabIndex = 12
        Me.lblDetailCreateTime.Text = "Audience:"
        '
        'lblDetailAudience
        '
        Me.lblDetailAudience.Location = New System.Drawing.Point(103, 53)
        Me.lblDetailAudience.Name = "lblDetailAudience"
        Me.lblDetailAudience.Size = New System.Drawing.Size(150, 18)
        Me.lblDetailAudience.TabIndex = 11
        Me.lblDetailAudience.Text = "Audience:"
        '
        'lblDetailArchiveUrl
        '
        Me.lblDetailArchiveUrl.Location = New System.Drawing.Point(103, 113)
        Me.lblDetailArchiveUrl.Name = "lblDetailArchiveUrl"
        Me.lblDetailArchiveUrl.Size = New System.Drawing.Size(150, 18)
        Me.lblDetailArchiveUrl.TabIndex = 10
        Me.lblDetailArchiveUrl.TabStop = True
        Me.lblDetailArchiveUrl.Text = "LinkLabel1"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(7, 113)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(90, 14)
        Me.Label7.TabIndex = 9
        Me.Label7.Text = "Visualizza Email:"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(6, 142)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(247, 18)
        Me.Label6.TabIndex = 8
        Me.Label6.Text = "Anteprima della mail della Campagna:"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(7, 94)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(90, 14)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Destinatari:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(7, 75)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(90, 14)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Data Creazione:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(7, 54)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(90, 14)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Audience:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'pbCampaign
        '
        Me.pbCampaign.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbCampaign.ErrorImage = Nothing
        Me.pbCampaign.ImageLocation = ""
        Me.pbCampaign.Location = New System.Drawing.Point(13, 16)
        Me.pbCampaign.Name = "pbCampaign"
        Me.pbCampaign.Size = New System.Drawing.Size(216, 10)
        Me.pbCampaign.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pbCampaign.TabIndex = 4
        Me.pbCampaign.TabStop = False
        Me.pbCampaign.Visible = False
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Location = New System.Drawing.Point(5, 163)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(250, 186)
        Me.Panel1.TabIndex = 65
        '
        'dgvCampaigns
        '
        Me.dgvCampaigns.AllowUserToAddRows = False
        Me.dgvCampaigns.AllowUserToDeleteRows = False
        Me.dgvCampaigns.AllowUserToResizeRows = False
        Me.dgvCampaigns.AutoGenerateColumns = False
        Me.dgvCampaigns.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle10.Font = New System.Drawing.Font("Calibri Light", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle10.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle10.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvCampaigns.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle10
        Me.dgvCampaigns.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvCampaigns.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Title, Me.IDDataGridViewTextBoxColumn, Me.SubjectLine, Me.PreviewText, Me.Status, Me.ListName, Me.ListIsActive, Me.CreateTime, Me.SendTime, Me.ArchiveUrl, Me.LongArchiveUrl, Me.ListId, Me.FromName, Me.ReplyTo, Me.TemplateId, Me.RecipientCount, Me.TemplateThumbnail, Me.SegmentID, Me.SegmentText, Me.Clicks, Me.ClickRate, Me.Opens, Me.OpenRate})
        Me.dgvCampaigns.ContextMenuStrip = Me.tsGeneral
        Me.dgvCampaigns.DataMember = ""
        Me.dgvCampaigns.DataSource = Me.DataTable2
        Me.dgvCampaigns.Location = New System.Drawing.Point(252, 97)
        Me.dgvCampaigns.MultiSelect = False
        Me.dgvCampaigns.Name = "dgvCampaigns"
        Me.dgvCampaigns.ReadOnly = True
        Me.dgvCampaigns.RowHeadersVisible = False
        Me.dgvCampaigns.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvCampaigns.Size = New System.Drawing.Size(722, 316)
        Me.dgvCampaigns.TabIndex = 3
        '
        'Title
        '
        Me.Title.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Title.DataPropertyName = "Title"
        Me.Title.HeaderText = "Titolo"
        Me.Title.Name = "Title"
        Me.Title.ReadOnly = True
        Me.Title.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'IDDataGridViewTextBoxColumn
        '
        Me.IDDataGridViewTextBoxColumn.DataPropertyName = "ID"
        Me.IDDataGridViewTextBoxColumn.HeaderText = "ID"
        Me.IDDataGridViewTextBoxColumn.Name = "IDDataGridViewTextBoxColumn"
        Me.IDDataGridViewTextBoxColumn.ReadOnly = True
        Me.IDDataGridViewTextBoxColumn.Visible = False
        '
        'SubjectLine
        '
        Me.SubjectLine.DataPropertyName = "SubjectLine"
        Me.SubjectLine.HeaderText = "SubjectLine"
        Me.SubjectLine.Name = "SubjectLine"
        Me.SubjectLine.ReadOnly = True
        Me.SubjectLine.Visible = False
        '
        'PreviewText
        '
        Me.PreviewText.DataPropertyName = "PreviewText"
        Me.PreviewText.HeaderText = "PreviewText"
        Me.PreviewText.Name = "PreviewText"
        Me.PreviewText.ReadOnly = True
        Me.PreviewText.Visible = False
        '
        'Status
        '
        Me.Status.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Status.DataPropertyName = "Status"
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Status.DefaultCellStyle = DataGridViewCellStyle11
        Me.Status.HeaderText = "Stato"
        Me.Status.Name = "Status"
        Me.Status.ReadOnly = True
        Me.Status.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'ListName
        '
        Me.ListName.DataPropertyName = "ListName"
        Me.ListName.HeaderText = "ListName"
        Me.ListName.Name = "ListName"
        Me.ListName.ReadOnly = True
        Me.ListName.Visible = False
        '
        'ListIsActive
        '
        Me.ListIsActive.DataPropertyName = "ListIsActive"
        Me.ListIsActive.HeaderText = "ListIsActive"
        Me.ListIsActive.Name = "ListIsActive"
        Me.ListIsActive.ReadOnly = True
        Me.ListIsActive.Visible = False
        '
        'CreateTime
        '
        Me.CreateTime.DataPropertyName = "CreateTime"
        Me.CreateTime.HeaderText = "CreateTime"
        Me.CreateTime.Name = "CreateTime"
        Me.CreateTime.ReadOnly = True
        Me.CreateTime.Visible = False
        '
        'SendTime
        '
        Me.SendTime.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.SendTime.DataPropertyName = "SendTime"
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.SendTime.DefaultCellStyle = DataGridViewCellStyle12
        Me.SendTime.HeaderText = "Data Invio"
        Me.SendTime.Name = "SendTime"
        Me.SendTime.ReadOnly = True
        Me.SendTime.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'ArchiveUrl
        '
        Me.ArchiveUrl.DataPropertyName = "ArchiveUrl"
        Me.ArchiveUrl.HeaderText = "ArchiveUrl"
        Me.ArchiveUrl.Name = "ArchiveUrl"
        Me.ArchiveUrl.ReadOnly = True
        Me.ArchiveUrl.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.ArchiveUrl.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.ArchiveUrl.Visible = False
        '
        'LongArchiveUrl
        '
        Me.LongArchiveUrl.DataPropertyName = "LongArchiveUrl"
        Me.LongArchiveUrl.HeaderText = "LongArchiveUrl"
        Me.LongArchiveUrl.Name = "LongArchiveUrl"
        Me.LongArchiveUrl.ReadOnly = True
        Me.LongArchiveUrl.Visible = False
        '
        'ListId
        '
        Me.ListId.DataPropertyName = "ListId"
        Me.ListId.HeaderText = "ListId"
        Me.ListId.Name = "ListId"
        Me.ListId.ReadOnly = True
        Me.ListId.Visible = False
        '
        'FromName
        '
        Me.FromName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.FromName.DataPropertyName = "FromName"
        Me.FromName.HeaderText = "Nome Mittente"
        Me.FromName.Name = "FromName"
        Me.FromName.ReadOnly = True
        Me.FromName.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'ReplyTo
        '
        Me.ReplyTo.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ReplyTo.DataPropertyName = "ReplyTo"
        Me.ReplyTo.HeaderText = "Email Mittente"
        Me.ReplyTo.Name = "ReplyTo"
        Me.ReplyTo.ReadOnly = True
        Me.ReplyTo.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'TemplateId
        '
        Me.TemplateId.DataPropertyName = "TemplateId"
        Me.TemplateId.HeaderText = "TemplateId"
        Me.TemplateId.Name = "TemplateId"
        Me.TemplateId.ReadOnly = True
        Me.TemplateId.Visible = False
        '
        'RecipientCount
        '
        Me.RecipientCount.DataPropertyName = "RecipientCount"
        Me.RecipientCount.HeaderText = "RecipientCount"
        Me.RecipientCount.Name = "RecipientCount"
        Me.RecipientCount.ReadOnly = True
        Me.RecipientCount.Visible = False
        '
        'TemplateThumbnail
        '
        Me.TemplateThumbnail.DataPropertyName = "TemplateThumbnail"
        Me.TemplateThumbnail.HeaderText = "TemplateThumbnail"
        Me.TemplateThumbnail.Name = "TemplateThumbnail"
        Me.TemplateThumbnail.ReadOnly = True
        Me.TemplateThumbnail.Visible = False
        '
        'SegmentID
        '
        Me.SegmentID.DataPropertyName = "SegmentID"
        Me.SegmentID.HeaderText = "SegmentID"
        Me.SegmentID.Name = "SegmentID"
        Me.SegmentID.ReadOnly = True
        Me.SegmentID.Visible = False
        '
        'SegmentText
        '
        Me.SegmentText.DataPropertyName = "SegmentText"
        Me.SegmentText.HeaderText = "SegmentText"
        Me.SegmentText.Name = "SegmentText"
        Me.SegmentText.ReadOnly = True
        Me.SegmentText.Visible = False
        '
        'Clicks
        '
        Me.Clicks.DataPropertyName = "Clicks"
        DataGridViewCellStyle13.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Clicks.DefaultCellStyle = DataGridViewCellStyle13
        Me.Clicks.HeaderText = "Clicks"
        Me.Clicks.Name = "Clicks"
        Me.Clicks.ReadOnly = True
        Me.Clicks.Visible = False
        '
        'ClickRate
        '
        Me.ClickRate.DataPropertyName = "ClickRate"
        DataGridViewCellStyle14.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.ClickRate.DefaultCellStyle = DataGridViewCellStyle14
        Me.ClickRate.HeaderText = "Perc.Click"
        Me.ClickRate.Name = "ClickRate"
        Me.ClickRate.ReadOnly = True
        Me.ClickRate.Visible = False
        '
        'Opens
        '
        Me.Opens.DataPropertyName = "Opens"
        DataGridViewCellStyle15.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.Opens.DefaultCellStyle = DataGridViewCellStyle15
        Me.Opens.HeaderText = "Aperture"
        Me.Opens.Name = "Opens"
        Me.Opens.ReadOnly = True
        Me.Opens.Visible = False
        '
        'OpenRate
        '
        Me.OpenRate.DataPropertyName = "OpenRate"
        DataGridViewCellStyle16.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.OpenRate.DefaultCellStyle = DataGridViewCellStyle16
        Me.OpenRate.HeaderText = "Perc.Aperture"
        Me.OpenRate.Name = "OpenRate"
        Me.OpenRate.ReadOnly = True
        Me.OpenRate.Visible = False
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sbViewLog, Me.slToday})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 660)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.StatusStrip1.Size = New System.Drawing.Size(1264, 24)
        Me.StatusStrip1.SizingGrip = False
        Me.StatusStrip1.TabIndex = 34
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'sbViewLog
        '
        Me.sbViewLog.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.smPulisciLog})
        Me.sbViewLog.Font = New System.Drawing.Font("Calibri Light", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.sbViewLog.Image = CType(resources.GetObject("sbViewLog.Image"), System.Drawing.Image)
        Me.sbViewLog.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.sbViewLog.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.sbViewLog.Name = "sbViewLog"
        Me.sbViewLog.Size = New System.Drawing.Size(133, 22)
        Me.sbViewLog.Text = "Visualizza Log..."
        '
        'smPulisciLog
        '
        Me.smPulisciLog.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.smPulisciLog.Name = "smPulisciLog"
        Me.smPulisciLog.Size = New System.Drawing.Size(137, 22)
        Me.smPulisciLog.Text = "Pulisci Log"
        '
        'slToday
        '
        Me.slToday.BorderStyle = System.Windows.Forms.Border3DStyle.RaisedOuter
        Me.slToday.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.slToday.Font = New System.Drawing.Font("Calibri Light", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.slToday.Name = "slToday"
        Me.slToday.Size = New System.Drawing.Size(1116, 19)
        Me.slToday.Spring = True
        Me.slToday.Text = "ToolStripStatusLabel1"
        Me.slToday.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'dgvAudienceMergeFieldsList
        '
        Me.dgvAudienceMergeFieldsList.AllowUserToAddRows = False
        Me.dgvAudienceMergeFieldsList.AllowUserToDeleteRows = False
        DataGridViewCellStyle17.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle17.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle17.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle17.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle17.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle17.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle17.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvAudienceMergeFieldsList.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle17
        Me.dgvAudienceMergeFieldsList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvAudienceMergeFieldsList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn5, Me.DataGridViewCheckBoxColumn1, Me.DataGridViewTextBoxColumn6, Me.MFName})
        Me.dgvAudienceMergeFieldsList.Location = New System.Drawing.Point(448, 12)
        Me.dgvAudienceMergeFieldsList.MultiSelect = False
        Me.dgvAudienceMergeFieldsList.Name = "dgvAudienceMergeFieldsList"
        Me.dgvAudienceMergeFieldsList.RowHeadersVisible = False
        Me.dgvAudienceMergeFieldsList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvAudienceMergeFieldsList.Size = New System.Drawing.Size(156, 53)
        Me.dgvAudienceMergeFieldsList.TabIndex = 25
        Me.dgvAudienceMergeFieldsList.Visible = False
        '
        'DataGridViewTextBoxColumn5
        '
        Me.DataGridViewTextBoxColumn5.HeaderText = "ID"
        Me.DataGridViewTextBoxColumn5.Name = "DataGridViewTextBoxColumn5"
        Me.DataGridViewTextBoxColumn5.Visible = False
        '
        'DataGridViewCheckBoxColumn1
        '
        Me.DataGridViewCheckBoxColumn1.HeaderText = "Sel."
        Me.DataGridViewCheckBoxColumn1.Name = "DataGridViewCheckBoxColumn1"
        Me.DataGridViewCheckBoxColumn1.Width = 50
        '
        'DataGridViewTextBoxColumn6
        '
        Me.DataGridViewTextBoxColumn6.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn6.HeaderText = "Tag"
        Me.DataGridViewTextBoxColumn6.Name = "DataGridViewTextBoxColumn6"
        Me.DataGridViewTextBoxColumn6.ReadOnly = True
        Me.DataGridViewTextBoxColumn6.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'MFName
        '
        Me.MFName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.MFName.HeaderText = "Name"
        Me.MFName.Name = "MFName"
        Me.MFName.ReadOnly = True
        Me.MFName.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'cmElimina
        '
        Me.cmElimina.Font = New System.Drawing.Font("Calibri Light", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmElimina.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsEliminaPerm})
        Me.cmElimina.Name = "cmElimina"
        Me.cmElimina.ShowImageMargin = False
        Me.cmElimina.Size = New System.Drawing.Size(177, 26)
        '
        'tsEliminaPerm
        '
        Me.tsEliminaPerm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsEliminaPerm.Font = New System.Drawing.Font("Calibri Light", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsEliminaPerm.Name = "tsEliminaPerm"
        Me.tsEliminaPerm.Size = New System.Drawing.Size(176, 22)
        Me.tsEliminaPerm.Text = "Elimina in modo permanente"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(1, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(1261, 118)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 26
        Me.PictureBox1.TabStop = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(1264, 684)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.dgvAudienceMergeFieldsList)
        Me.Controls.Add(Me.TabControl1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Form1"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.MailChimpDataSet, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataTable1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataTable2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataTable3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataTable4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvAllTagsList, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvAldelixContactsList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tsGeneral.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.dgvAllStatusList, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvAllTagsList2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvContactsList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        CType(Me.pbShareTwitter, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbShareFacebook, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbCampaign, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvCampaigns, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        CType(Me.dgvAudienceMergeFieldsList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmElimina.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
