<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAccessi1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ImgFoto = New System.Windows.Forms.PictureBox()
        Me.ShpSemaforo = New System.Windows.Forms.TextBox()
        Me.LblCliente = New System.Windows.Forms.Label()
        Me.LblIngresso = New System.Windows.Forms.Label()
        CType(Me.ImgFoto, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ImgFoto
        '
        Me.ImgFoto.Location = New System.Drawing.Point(12, 12)
        Me.ImgFoto.Name = "ImgFoto"
        Me.ImgFoto.Size = New System.Drawing.Size(648, 531)
        Me.ImgFoto.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.ImgFoto.TabIndex = 5
        Me.ImgFoto.TabStop = False
        '
        'ShpSemaforo
        '
        Me.ShpSemaforo.BackColor = System.Drawing.Color.Red
        Me.ShpSemaforo.Enabled = False
        Me.ShpSemaforo.Font = New System.Drawing.Font("Microsoft Sans Serif", 36.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ShpSemaforo.Location = New System.Drawing.Point(12, 570)
        Me.ShpSemaforo.Name = "ShpSemaforo"
        Me.ShpSemaforo.ReadOnly = True
        Me.ShpSemaforo.Size = New System.Drawing.Size(648, 62)
        Me.ShpSemaforo.TabIndex = 6
        '
        'LblCliente
        '
        Me.LblCliente.Font = New System.Drawing.Font("Calibri", 26.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblCliente.ForeColor = System.Drawing.SystemColors.ControlLight
        Me.LblCliente.Location = New System.Drawing.Point(681, 226)
        Me.LblCliente.Name = "LblCliente"
        Me.LblCliente.Size = New System.Drawing.Size(553, 44)
        Me.LblCliente.TabIndex = 7
        Me.LblCliente.Text = "LblCliente"
        Me.LblCliente.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LblIngresso
        '
        Me.LblIngresso.Font = New System.Drawing.Font("Calibri", 26.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblIngresso.ForeColor = System.Drawing.SystemColors.ControlLight
        Me.LblIngresso.Location = New System.Drawing.Point(687, 343)
        Me.LblIngresso.Name = "LblIngresso"
        Me.LblIngresso.Size = New System.Drawing.Size(547, 43)
        Me.LblIngresso.TabIndex = 8
        Me.LblIngresso.Text = "LblIngresso"
        Me.LblIngresso.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmAccessi1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(1272, 659)
        Me.ControlBox = False
        Me.Controls.Add(Me.LblIngresso)
        Me.Controls.Add(Me.LblCliente)
        Me.Controls.Add(Me.ShpSemaforo)
        Me.Controls.Add(Me.ImgFoto)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAccessi1"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TO.M.M.YS Accessi"
        CType(Me.ImgFoto, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ImgFoto As PictureBox
    Friend WithEvents ShpSemaforo As TextBox
    Friend WithEvents LblCliente As Label
    Friend WithEvents LblIngresso As Label
End Class
