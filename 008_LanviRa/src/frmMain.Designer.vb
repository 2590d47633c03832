<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    'Può essere modificata usando Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LabelVersion = New System.Windows.Forms.Label()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.LanviRaNotifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.LanviRaMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripShouUI = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripChiudiApp = New System.Windows.Forms.ToolStripMenuItem()
        Me.LanviRaMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Calibri", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(333, 18)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "ALDELIX - Total Managing and Monitoring System"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Calibri Light", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(36, 64)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(231, 53)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Copyright ® 2020 Zalradex S.r.l.  - Soluzioni Informatiche Avanzate"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Calibri Light", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(47, 132)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(186, 18)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "http://www.zalradexnet.com"
        '
        'LabelVersion
        '
        Me.LabelVersion.AutoSize = True
        Me.LabelVersion.Font = New System.Drawing.Font("Calibri Light", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelVersion.Location = New System.Drawing.Point(12, 168)
        Me.LabelVersion.Name = "LabelVersion"
        Me.LabelVersion.Size = New System.Drawing.Size(83, 18)
        Me.LabelVersion.TabIndex = 3
        Me.LabelVersion.Text = "LabelVersion"
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(270, 79)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 38)
        Me.cmdOK.TabIndex = 4
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        '
        'LanviRaNotifyIcon
        '
        Me.LanviRaNotifyIcon.ContextMenuStrip = Me.LanviRaMenu
        Me.LanviRaNotifyIcon.Icon = CType(resources.GetObject("LanviRaNotifyIcon.Icon"), System.Drawing.Icon)
        Me.LanviRaNotifyIcon.Text = "ALDELIX Print Manager"
        Me.LanviRaNotifyIcon.Visible = True
        '
        'LanviRaMenu
        '
        Me.LanviRaMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripShouUI, Me.ToolStripChiudiApp})
        Me.LanviRaMenu.Name = "LanviRaMenu"
        Me.LanviRaMenu.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.LanviRaMenu.Size = New System.Drawing.Size(156, 48)
        '
        'ToolStripShouUI
        '
        Me.ToolStripShouUI.Image = CType(resources.GetObject("ToolStripShouUI.Image"), System.Drawing.Image)
        Me.ToolStripShouUI.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripShouUI.Name = "ToolStripShouUI"
        Me.ToolStripShouUI.Size = New System.Drawing.Size(155, 22)
        Me.ToolStripShouUI.Text = "Informazioni"
        '
        'ToolStripChiudiApp
        '
        Me.ToolStripChiudiApp.Image = CType(resources.GetObject("ToolStripChiudiApp.Image"), System.Drawing.Image)
        Me.ToolStripChiudiApp.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripChiudiApp.Name = "ToolStripChiudiApp"
        Me.ToolStripChiudiApp.Size = New System.Drawing.Size(155, 22)
        Me.ToolStripChiudiApp.Text = "Chiudi LanviRa"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(360, 198)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.LabelVersion)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.ShowInTaskbar = False
        Me.Text = "frmMain"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.LanviRaMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents LabelVersion As System.Windows.Forms.Label
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents LanviRaNotifyIcon As NotifyIcon
    Friend WithEvents LanviRaMenu As ContextMenuStrip
    Friend WithEvents ToolStripChiudiApp As ToolStripMenuItem
    Friend WithEvents ToolStripShouUI As ToolStripMenuItem
End Class
