<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.LettoriDataSet = New System.Data.DataSet()
        Me.tblLettori = New System.Data.DataTable()
        Me.Indirizzo = New System.Data.DataColumn()
        Me.Indirizzo_IP = New System.Data.DataColumn()
        Me.Trovato = New System.Data.DataColumn()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.MessaggiDataSet = New System.Data.DataSet()
        Me.DataTable1 = New System.Data.DataTable()
        Me.DataColumn1 = New System.Data.DataColumn()
        Me.DataColumn3 = New System.Data.DataColumn()
        Me.DataColumn2 = New System.Data.DataColumn()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LabelVersion = New System.Windows.Forms.Label()
        Me.BrineTecNotifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.BrineTecMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripShouUI = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripChiudiApp = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.LettoriDataSet, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tblLettori, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MessaggiDataSet, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataTable1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.BrineTecMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'LettoriDataSet
        '
        Me.LettoriDataSet.DataSetName = "LettoriDataSet"
        Me.LettoriDataSet.Tables.AddRange(New System.Data.DataTable() {Me.tblLettori})
        '
        'tblLettori
        '
        Me.tblLettori.Columns.AddRange(New System.Data.DataColumn() {Me.Indirizzo, Me.Indirizzo_IP, Me.Trovato})
        Me.tblLettori.TableName = "tblLettori"
        '
        'Indirizzo
        '
        Me.Indirizzo.AllowDBNull = False
        Me.Indirizzo.Caption = "Indirizzo"
        Me.Indirizzo.ColumnName = "Indirizzo"
        Me.Indirizzo.DataType = GetType(Short)
        Me.Indirizzo.DefaultValue = CType(0S, Short)
        '
        'Indirizzo_IP
        '
        Me.Indirizzo_IP.Caption = "Indirizzo_IP"
        Me.Indirizzo_IP.ColumnName = "Indirizzo_IP"
        '
        'Trovato
        '
        Me.Trovato.Caption = "Trovato"
        Me.Trovato.ColumnName = "Trovato"
        Me.Trovato.DataType = GetType(Short)
        Me.Trovato.DefaultValue = CType(0S, Short)
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'Timer2
        '
        Me.Timer2.Interval = 1000
        '
        'MessaggiDataSet
        '
        Me.MessaggiDataSet.DataSetName = "MessaggiDataSet"
        Me.MessaggiDataSet.Tables.AddRange(New System.Data.DataTable() {Me.DataTable1})
        '
        'DataTable1
        '
        Me.DataTable1.Columns.AddRange(New System.Data.DataColumn() {Me.DataColumn1, Me.DataColumn3, Me.DataColumn2})
        Me.DataTable1.Constraints.AddRange(New System.Data.Constraint() {New System.Data.UniqueConstraint("Constraint1", New String() {"ID"}, True)})
        Me.DataTable1.PrimaryKey = New System.Data.DataColumn() {Me.DataColumn2}
        Me.DataTable1.TableName = "tblMessaggi"
        '
        'DataColumn1
        '
        Me.DataColumn1.AllowDBNull = False
        Me.DataColumn1.Caption = "Indirizzo"
        Me.DataColumn1.ColumnName = "Indirizzo"
        Me.DataColumn1.DataType = GetType(Short)
        Me.DataColumn1.DefaultValue = CType(0S, Short)
        '
        'DataColumn3
        '
        Me.DataColumn3.Caption = "Messaggio"
        Me.DataColumn3.ColumnName = "Messaggio"
        '
        'DataColumn2
        '
        Me.DataColumn2.AllowDBNull = False
        Me.DataColumn2.AutoIncrement = True
        Me.DataColumn2.AutoIncrementSeed = 1
        Me.DataColumn2.Caption = "ID"
        Me.DataColumn2.ColumnName = "ID"
        Me.DataColumn2.DataType = GetType(Integer)
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Calibri", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(13, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(333, 18)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "ALDELIX - Total Managing and Monitoring System"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Calibri Light", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(13, 75)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(231, 53)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Copyright ® 2020 Zalradex S.r.l.  - Soluzioni Informatiche Avanzate"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(269, 82)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 38)
        Me.cmdOK.TabIndex = 5
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Calibri Light", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(13, 155)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(191, 18)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "https://www.product-site.example"
        '
        'LabelVersion
        '
        Me.LabelVersion.AutoSize = True
        Me.LabelVersion.Font = New System.Drawing.Font("Calibri Light", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelVersion.Location = New System.Drawing.Point(13, 192)
        Me.LabelVersion.Name = "LabelVersion"
        Me.LabelVersion.Size = New System.Drawing.Size(83, 18)
        Me.LabelVersion.TabIndex = 7
        Me.LabelVersion.Text = "LabelVersion"
        '
        'BrineTecNotifyIcon
        '
        Me.BrineTecNotifyIcon.ContextMenuStrip = Me.BrineTecMenu
        Me.BrineTecNotifyIcon.Icon = CType(resources.GetObject("BrineTecNotifyIcon.Icon"), System.Drawing.Icon)
        Me.BrineTecNotifyIcon.Text = "ALDELIX  Accessi "
        Me.BrineTecNotifyIcon.Visible = True
        '
        'BrineTecMenu
        '
        Me.BrineTecMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripShouUI, Me.ToolStripChiudiApp})
        Me.BrineTecMenu.Name = "LanviRaMenu"
        Me.BrineTecMenu.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.BrineTecMenu.Size = New System.Drawing.Size(197, 48)
        '
        'ToolStripShouUI
        '
        Me.ToolStripShouUI.Image = CType(resources.GetObject("ToolStripShouUI.Image"), System.Drawing.Image)
        Me.ToolStripShouUI.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripShouUI.Name = "ToolStripShouUI"
        Me.ToolStripShouUI.Size = New System.Drawing.Size(196, 22)
        Me.ToolStripShouUI.Text = "Informazioni"
        '
        'ToolStripChiudiApp
        '
        Me.ToolStripChiudiApp.Image = CType(resources.GetObject("ToolStripChiudiApp.Image"), System.Drawing.Image)
        Me.ToolStripChiudiApp.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripChiudiApp.Name = "ToolStripChiudiApp"
        Me.ToolStripChiudiApp.Size = New System.Drawing.Size(196, 22)
        Me.ToolStripChiudiApp.Text = "Chiudi BrineTec"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(358, 225)
        Me.Controls.Add(Me.LabelVersion)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.ShowInTaskbar = False
        Me.Text = "frmMain"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        CType(Me.LettoriDataSet, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tblLettori, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MessaggiDataSet, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataTable1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.BrineTecMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LettoriDataSet As DataSet
    Friend WithEvents tblLettori As DataTable
    Friend WithEvents Indirizzo As DataColumn
    Friend WithEvents Indirizzo_IP As DataColumn
    Friend WithEvents Timer1 As Timer
    Friend WithEvents Trovato As DataColumn
    Friend WithEvents Timer2 As Timer
    Friend WithEvents MessaggiDataSet As DataSet
    Friend WithEvents DataTable1 As DataTable
    Friend WithEvents DataColumn1 As DataColumn
    Friend WithEvents DataColumn3 As DataColumn
    Friend WithEvents DataColumn2 As DataColumn
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents LabelVersion As Label
    Friend WithEvents BrineTecNotifyIcon As NotifyIcon
    Friend WithEvents BrineTecMenu As ContextMenuStrip
    Friend WithEvents ToolStripShouUI As ToolStripMenuItem
    Friend WithEvents ToolStripChiudiApp As ToolStripMenuItem
End Class
