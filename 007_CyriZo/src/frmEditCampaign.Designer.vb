<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditCampaign
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.txtTitle = New System.Windows.Forms.TextBox()
        Me.lblFromName = New System.Windows.Forms.Label()
        Me.txtFromName = New System.Windows.Forms.TextBox()
        Me.lblReplyTo = New System.Windows.Forms.Label()
        Me.txtReplyTo = New System.Windows.Forms.TextBox()
        Me.lblSubjectLine = New System.Windows.Forms.Label()
        Me.txtSubjectLine = New System.Windows.Forms.TextBox()
        Me.lblPreviewText = New System.Windows.Forms.Label()
        Me.txtPreviewText = New System.Windows.Forms.TextBox()
        Me.chkSchedule = New System.Windows.Forms.CheckBox()
        Me.dtpSchedule = New System.Windows.Forms.DateTimePicker()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'labels and fields
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Location = New System.Drawing.Point(12, 15)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Text = "Titolo"
        Me.txtTitle.Location = New System.Drawing.Point(130, 12)
        Me.txtTitle.Name = "txtTitle"
        Me.txtTitle.Size = New System.Drawing.Size(340, 20)
        Me.txtTitle.TabIndex = 0
        Me.lblFromName.AutoSize = True
        Me.lblFromName.Location = New System.Drawing.Point(12, 45)
        Me.lblFromName.Name = "lblFromName"
        Me.lblFromName.Text = "Nome Mittente"
        Me.txtFromName.Location = New System.Drawing.Point(130, 42)
        Me.txtFromName.Name = "txtFromName"
        Me.txtFromName.Size = New System.Drawing.Size(340, 20)
        Me.txtFromName.TabIndex = 1
        Me.lblReplyTo.AutoSize = True
        Me.lblReplyTo.Location = New System.Drawing.Point(12, 75)
        Me.lblReplyTo.Name = "lblReplyTo"
        Me.lblReplyTo.Text = "Rispondi a"
        Me.txtReplyTo.Location = New System.Drawing.Point(130, 72)
        Me.txtReplyTo.Name = "txtReplyTo"
        Me.txtReplyTo.Size = New System.Drawing.Size(340, 20)
        Me.txtReplyTo.TabIndex = 2
        Me.lblSubjectLine.AutoSize = True
        Me.lblSubjectLine.Location = New System.Drawing.Point(12, 105)
        Me.lblSubjectLine.Name = "lblSubjectLine"
        Me.lblSubjectLine.Text = "Oggetto"
        Me.txtSubjectLine.Location = New System.Drawing.Point(130, 102)
        Me.txtSubjectLine.Name = "txtSubjectLine"
        Me.txtSubjectLine.Size = New System.Drawing.Size(340, 20)
        Me.txtSubjectLine.TabIndex = 3
        Me.lblPreviewText.AutoSize = True
        Me.lblPreviewText.Location = New System.Drawing.Point(12, 135)
        Me.lblPreviewText.Name = "lblPreviewText"
        Me.lblPreviewText.Text = "Anteprima"
        Me.txtPreviewText.Location = New System.Drawing.Point(130, 132)
        Me.txtPreviewText.Name = "txtPreviewText"
        Me.txtPreviewText.Size = New System.Drawing.Size(340, 20)
        Me.txtPreviewText.TabIndex = 4
        Me.chkSchedule.AutoSize = True
        Me.chkSchedule.Location = New System.Drawing.Point(12, 165)
        Me.chkSchedule.Name = "chkSchedule"
        Me.chkSchedule.TabIndex = 5
        Me.chkSchedule.Text = "Programma invio"
        Me.dtpSchedule.CustomFormat = "dd/MM/yyyy HH:mm"
        Me.dtpSchedule.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpSchedule.Location = New System.Drawing.Point(130, 162)
        Me.dtpSchedule.Name = "dtpSchedule"
        Me.dtpSchedule.Size = New System.Drawing.Size(200, 20)
        Me.dtpSchedule.TabIndex = 6
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(314, 195)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 10
        Me.btnOK.Text = "Salva"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(395, 195)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Annulla"
        '
        'frmEditCampaign
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(484, 230)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblTitle, Me.txtTitle, Me.lblFromName, Me.txtFromName, Me.lblReplyTo, Me.txtReplyTo, Me.lblSubjectLine, Me.txtSubjectLine, Me.lblPreviewText, Me.txtPreviewText, Me.chkSchedule, Me.dtpSchedule, Me.btnOK, Me.btnCancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEditCampaign"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ALDELIX - MailChimp> Modifica Campagna"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblTitle As Label
    Friend WithEvents txtTitle As TextBox
    Friend WithEvents lblFromName As Label
    Friend WithEvents txtFromName As TextBox
    Friend WithEvents lblReplyTo As Label
    Friend WithEvents txtReplyTo As TextBox
    Friend WithEvents lblSubjectLine As Label
    Friend WithEvents txtSubjectLine As TextBox
    Friend WithEvents lblPreviewText As Label
    Friend WithEvents txtPreviewText As TextBox
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents chkSchedule As CheckBox
    Friend WithEvents dtpSchedule As DateTimePicker
End Class
