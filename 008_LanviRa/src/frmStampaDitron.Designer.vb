<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmStampaDitron
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmStampaDitron))
        Me.CoEcrCom1 = New AxCOECRCOMLib.AxCoEcrCom()
        CType(Me.CoEcrCom1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CoEcrCom1
        '
        Me.CoEcrCom1.Enabled = True
        Me.CoEcrCom1.Location = New System.Drawing.Point(0, 0)
        Me.CoEcrCom1.Name = "CoEcrCom1"
        Me.CoEcrCom1.OcxState = CType(resources.GetObject("CoEcrCom1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.CoEcrCom1.Size = New System.Drawing.Size(32, 32)
        Me.CoEcrCom1.TabIndex = 0
        '
        'frmStampaDitron
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 261)
        Me.Controls.Add(Me.CoEcrCom1)
        Me.Name = "frmStampaDitron"
        Me.ShowInTaskbar = False
        Me.Text = "Form1"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        CType(Me.CoEcrCom1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents CoEcrCom1 As AxCOECRCOMLib.AxCoEcrCom

End Class
