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
        Me.staMain = New System.Windows.Forms.StatusStrip()
        Me.prgStatus = New System.Windows.Forms.ToolStripProgressBar()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.picMain = New System.Windows.Forms.PictureBox()
        Me.lblMain = New System.Windows.Forms.Label()
        Me.staMain.SuspendLayout()
        CType(Me.picMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'staMain
        '
        Me.staMain.AutoSize = False
        Me.staMain.BackColor = System.Drawing.Color.Transparent
        Me.staMain.Dock = System.Windows.Forms.DockStyle.None
        Me.staMain.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.staMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.prgStatus, Me.lblStatus})
        Me.staMain.Location = New System.Drawing.Point(12, 83)
        Me.staMain.Name = "staMain"
        Me.staMain.Size = New System.Drawing.Size(343, 21)
        Me.staMain.SizingGrip = False
        Me.staMain.TabIndex = 0
        Me.staMain.Visible = False
        '
        'prgStatus
        '
        Me.prgStatus.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.prgStatus.Name = "prgStatus"
        Me.prgStatus.Size = New System.Drawing.Size(270, 15)
        Me.prgStatus.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = False
        Me.lblStatus.BackColor = System.Drawing.Color.Transparent
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(70, 16)
        Me.lblStatus.Text = "X %"
        '
        'picMain
        '
        Me.picMain.BackgroundImage = My.Resources.Resources.L9_base_32
        Me.picMain.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picMain.Location = New System.Drawing.Point(12, 18)
        Me.picMain.Name = "picMain"
        Me.picMain.Size = New System.Drawing.Size(32, 32)
        Me.picMain.TabIndex = 1
        Me.picMain.TabStop = False
        '
        'lblMain
        '
        Me.lblMain.Location = New System.Drawing.Point(60, 18)
        Me.lblMain.Name = "lblMain"
        Me.lblMain.Size = New System.Drawing.Size(280, 32)
        Me.lblMain.TabIndex = 2
        Me.lblMain.Text = "x"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(378, 119)
        Me.Controls.Add(Me.lblMain)
        Me.Controls.Add(Me.picMain)
        Me.Controls.Add(Me.staMain)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "x"
        Me.staMain.ResumeLayout(False)
        Me.staMain.PerformLayout()
        CType(Me.picMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents staMain As System.Windows.Forms.StatusStrip
    Friend WithEvents prgStatus As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents picMain As System.Windows.Forms.PictureBox
    Friend WithEvents lblMain As System.Windows.Forms.Label

End Class
