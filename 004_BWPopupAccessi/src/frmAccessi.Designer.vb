<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAccessi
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ImgFoto = New System.Windows.Forms.PictureBox()
        Me.ShpSemaforo = New System.Windows.Forms.TextBox()
        Me.LblCliente = New System.Windows.Forms.Label()
        Me.LblAbbonamento = New System.Windows.Forms.Label()
        Me.LblIngresso = New System.Windows.Forms.Label()
        Me.LblTesto = New System.Windows.Forms.Label()
        Me.LblConsulente = New System.Windows.Forms.Label()
        CType(Me.ImgFoto, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ImgFoto
        '
        Me.ImgFoto.Location = New System.Drawing.Point(12, 12)
        Me.ImgFoto.Name = "ImgFoto"
        Me.ImgFoto.Size = New System.Drawing.Size(300, 300)
        Me.ImgFoto.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.ImgFoto.TabIndex = 0
        Me.ImgFoto.TabStop = False
        '
        'ShpSemaforo
        '
        Me.ShpSemaforo.BackColor = System.Drawing.Color.Red
        Me.ShpSemaforo.Enabled = False
        Me.ShpSemaforo.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ShpSemaforo.Location = New System.Drawing.Point(12, 324)
        Me.ShpSemaforo.Name = "ShpSemaforo"
        Me.ShpSemaforo.ReadOnly = True
        Me.ShpSemaforo.Size = New System.Drawing.Size(776, 44)
        Me.ShpSemaforo.TabIndex = 1
        '
        'LblCliente
        '
        Me.LblCliente.Font = New System.Drawing.Font("Calibri", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblCliente.ForeColor = System.Drawing.SystemColors.ControlLight
        Me.LblCliente.Location = New System.Drawing.Point(324, 12)
        Me.LblCliente.Name = "LblCliente"
        Me.LblCliente.Size = New System.Drawing.Size(464, 40)
        Me.LblCliente.TabIndex = 2
        Me.LblCliente.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LblAbbonamento
        '
        Me.LblAbbonamento.Font = New System.Drawing.Font("Calibri", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblAbbonamento.ForeColor = System.Drawing.SystemColors.ControlLight
        Me.LblAbbonamento.Location = New System.Drawing.Point(324, 64)
        Me.LblAbbonamento.Name = "LblAbbonamento"
        Me.LblAbbonamento.Size = New System.Drawing.Size(464, 60)
        Me.LblAbbonamento.TabIndex = 3
        Me.LblAbbonamento.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LblIngresso
        '
        Me.LblIngresso.Font = New System.Drawing.Font("Calibri", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblIngresso.ForeColor = System.Drawing.SystemColors.ControlLight
        Me.LblIngresso.Location = New System.Drawing.Point(324, 136)
        Me.LblIngresso.Name = "LblIngresso"
        Me.LblIngresso.Size = New System.Drawing.Size(464, 40)
        Me.LblIngresso.TabIndex = 4
        Me.LblIngresso.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LblTesto
        '
        Me.LblTesto.Font = New System.Drawing.Font("Calibri", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblTesto.ForeColor = System.Drawing.Color.Yellow
        Me.LblTesto.Location = New System.Drawing.Point(324, 188)
        Me.LblTesto.Name = "LblTesto"
        Me.LblTesto.Size = New System.Drawing.Size(464, 76)
        Me.LblTesto.TabIndex = 5
        Me.LblTesto.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LblConsulente
        '
        Me.LblConsulente.Font = New System.Drawing.Font("Calibri", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblConsulente.ForeColor = System.Drawing.SystemColors.ControlLight
        Me.LblConsulente.Location = New System.Drawing.Point(324, 276)
        Me.LblConsulente.Name = "LblConsulente"
        Me.LblConsulente.Size = New System.Drawing.Size(464, 36)
        Me.LblConsulente.TabIndex = 6
        Me.LblConsulente.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmAccessi
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(800, 380)
        Me.ControlBox = False
        Me.Controls.Add(Me.LblConsulente)
        Me.Controls.Add(Me.LblTesto)
        Me.Controls.Add(Me.LblIngresso)
        Me.Controls.Add(Me.LblAbbonamento)
        Me.Controls.Add(Me.LblCliente)
        Me.Controls.Add(Me.ShpSemaforo)
        Me.Controls.Add(Me.ImgFoto)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAccessi"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TO.M.M.YS Accessi"
        Me.TopMost = True
        CType(Me.ImgFoto, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ImgFoto As PictureBox
    Friend WithEvents ShpSemaforo As TextBox
    Friend WithEvents LblCliente As Label
    Friend WithEvents LblAbbonamento As Label
    Friend WithEvents LblIngresso As Label
    Friend WithEvents LblTesto As Label
    Friend WithEvents LblConsulente As Label
End Class
