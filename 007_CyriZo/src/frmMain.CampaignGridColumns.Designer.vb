Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents DataGridViewTextBoxColumn10 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Title As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents IDDataGridViewTextBoxColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SubjectLine As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents PreviewText As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Status As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ListName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ListIsActive As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents CreateTime As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SendTime As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ArchiveUrl As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents LongArchiveUrl As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ListId As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FromName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ReplyTo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TemplateId As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents RecipientCount As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TemplateThumbnail As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SegmentID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SegmentText As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Clicks As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ClickRate As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Opens As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents OpenRate As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents btnCreateCampaign As System.Windows.Forms.Button
    Friend WithEvents lblSubscribers As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents lblCleaned As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents lblPending As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents lblArchived As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents lblUnsubscribed As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents tsGeneral As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents chkFilterHideClone As System.Windows.Forms.CheckBox
End Class
