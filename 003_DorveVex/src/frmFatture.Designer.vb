<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFatture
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
        Dim ReportDataSource1 As Microsoft.Reporting.WinForms.ReportDataSource = New Microsoft.Reporting.WinForms.ReportDataSource()
        Me.ReportViewer1 = New Microsoft.Reporting.WinForms.ReportViewer()
        Me.DataSet1 = New DorveVex.DataSet1()
        Me.wTmp_Righe_FABindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.wTmp_Righe_FATableAdapter = New DorveVex.DataSet1TableAdapters.wTmp_Righe_FATableAdapter()
        CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.wTmp_Righe_FABindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ReportViewer1
        '
        ReportDataSource1.Name = "DataSet1"
        ReportDataSource1.Value = Me.wTmp_Righe_FABindingSource
        Me.ReportViewer1.LocalReport.DataSources.Add(ReportDataSource1)
        Me.ReportViewer1.LocalReport.ReportEmbeddedResource = "DorveVex.Fatture.rdlc"
        Me.ReportViewer1.Location = New System.Drawing.Point(13, 4)
        Me.ReportViewer1.Name = "ReportViewer1"
        Me.ReportViewer1.Size = New System.Drawing.Size(750, 338)
        Me.ReportViewer1.TabIndex = 0
        '
        'DataSet1
        '
        Me.DataSet1.DataSetName = "DataSet1"
        Me.DataSet1.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'wTmp_Righe_FABindingSource
        '
        Me.wTmp_Righe_FABindingSource.DataMember = "wTmp_Righe_FA"
        Me.wTmp_Righe_FABindingSource.DataSource = Me.DataSet1
        '
        'wTmp_Righe_FATableAdapter
        '
        Me.wTmp_Righe_FATableAdapter.ClearBeforeFill = True
        '
        'frmFatture
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(763, 343)
        Me.Controls.Add(Me.ReportViewer1)
        Me.Name = "frmFatture"
        Me.Text = "frmFatture"
        CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.wTmp_Righe_FABindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ReportViewer1 As Microsoft.Reporting.WinForms.ReportViewer
    Friend WithEvents wTmp_Righe_FABindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents DataSet1 As DorveVex.DataSet1
    Friend WithEvents wTmp_Righe_FATableAdapter As DorveVex.DataSet1TableAdapters.wTmp_Righe_FATableAdapter
End Class
