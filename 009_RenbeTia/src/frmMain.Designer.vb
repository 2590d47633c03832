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
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LabelVersion = New System.Windows.Forms.Label()
        Me.RenbeTiaNotifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.RenbeTiaMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripShouUI = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripChiudiApp = New System.Windows.Forms.ToolStripMenuItem()
        Me.RenbeTiaMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 60000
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
        Me.Label2.Text = "Copyright ® 2023 Zalradex S.r.l.  - Soluzioni Informatiche Avanzate"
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
        Me.Label3.Text = "https://www.reminder-suite.example"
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
        'RenbeTiaNotifyIcon
        '
        Me.RenbeTiaNotifyIcon.ContextMenuStrip = Me.RenbeTiaMenu
        Me.RenbeTiaNotifyIcon.Icon = CType(resources.GetObject("RenbeTiaNotifyIcon.Icon"), System.Drawing.Icon)
        Me.RenbeTiaNotifyIcon.Text = "Zalradex Reminder"
        Me.RenbeTiaNotifyIcon.Visible = True
        '
        'RenbeTiaMenu
        '
        Me.RenbeTiaMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripShouUI, Me.ToolStripChiudiApp})
        Me.RenbeTiaMenu.Name = "SydaRa"
        Me.RenbeTiaMenu.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.RenbeTiaMenu.Size = New System.Drawing.Size(215, 48)
        '
        'ToolStripShouUI
        '
        Me.ToolStripShouUI.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripShouUI.Name = "ToolStripShouUI"
        Me.ToolStripShouUI.Size = New System.Drawing.Size(214, 22)
        Me.ToolStripShouUI.Text = "Informazioni"
        '
        'ToolStripChiudiApp
        '
        Me.ToolStripChiudiApp.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripChiudiApp.Name = "ToolStripChiudiApp"
        Me.ToolStripChiudiApp.Size = New System.Drawing.Size(214, 22)
        Me.ToolStripChiudiApp.Text = "Chiudi Zalradex Reminder"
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
        Me.Text = "Zalradex Reminder"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.RenbeTiaMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Timer1 As Timer
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents cmdOK As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents LabelVersion As Label
    Friend WithEvents RenbeTiaNotifyIcon As NotifyIcon
    Friend WithEvents RenbeTiaMenu As ContextMenuStrip
    Friend WithEvents ToolStripShouUI As ToolStripMenuItem
    Friend WithEvents ToolStripChiudiApp As ToolStripMenuItem
End Class
