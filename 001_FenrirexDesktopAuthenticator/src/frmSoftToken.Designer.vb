<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSoftToken
    Inherits AlphaForms.AlphaForm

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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSoftToken))
        Me.prgCounter = New System.Windows.Forms.ProgressBar
        Me.cmbActiveProfile = New System.Windows.Forms.ComboBox
        Me.stsStrip = New System.Windows.Forms.StatusStrip
        Me.tslTransaction = New System.Windows.Forms.ToolStripStatusLabel
        Me.tslOptions = New System.Windows.Forms.ToolStripStatusLabel
        Me.tslVerifying = New System.Windows.Forms.ToolStripStatusLabel
        Me.chkAlwaysOnTop = New System.Windows.Forms.CheckBox
        Me.cmdEdit = New System.Windows.Forms.Button
        Me.timTimer = New System.Windows.Forms.Timer(Me.components)
        Me.panControls = New System.Windows.Forms.Panel
        Me.txtHardwareID = New System.Windows.Forms.TextBox
        Me.lblHardwareID = New System.Windows.Forms.Label
        Me.grbTheme = New System.Windows.Forms.GroupBox
        Me.cmbBackground = New System.Windows.Forms.ComboBox
        Me.grbProfile = New System.Windows.Forms.GroupBox
        Me.picMatrix = New System.Windows.Forms.PictureBox
        Me.tipForm = New System.Windows.Forms.ToolTip(Me.components)
        Me.stsStrip.SuspendLayout()
        Me.panControls.SuspendLayout()
        Me.grbTheme.SuspendLayout()
        Me.grbProfile.SuspendLayout()
        CType(Me.picMatrix, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'prgCounter
        '
        Me.prgCounter.Location = New System.Drawing.Point(8, 0)
        Me.prgCounter.MarqueeAnimationSpeed = 1000
        Me.prgCounter.Maximum = 59
        Me.prgCounter.Name = "prgCounter"
        Me.prgCounter.Size = New System.Drawing.Size(185, 23)
        Me.prgCounter.Step = 1
        Me.prgCounter.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.prgCounter.TabIndex = 0
        '
        'cmbActiveProfile
        '
        Me.cmbActiveProfile.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbActiveProfile.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmbActiveProfile.FormattingEnabled = True
        Me.cmbActiveProfile.Location = New System.Drawing.Point(8, 18)
        Me.cmbActiveProfile.MaxDropDownItems = 20
        Me.cmbActiveProfile.Name = "cmbActiveProfile"
        Me.cmbActiveProfile.Size = New System.Drawing.Size(170, 21)
        Me.cmbActiveProfile.TabIndex = 31
        '
        'stsStrip
        '
        Me.stsStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tslTransaction, Me.tslOptions, Me.tslVerifying})
        Me.stsStrip.Location = New System.Drawing.Point(0, 439)
        Me.stsStrip.Name = "stsStrip"
        Me.stsStrip.Size = New System.Drawing.Size(204, 24)
        Me.stsStrip.TabIndex = 9
        Me.stsStrip.Text = "StatusStrip1"
        '
        'tslTransaction
        '
        Me.tslTransaction.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tslTransaction.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tslTransaction.Name = "tslTransaction"
        Me.tslTransaction.Size = New System.Drawing.Size(94, 19)
        Me.tslTransaction.Spring = True
        Me.tslTransaction.Text = "Transaction"
        '
        'tslOptions
        '
        Me.tslOptions.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tslOptions.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tslOptions.Name = "tslOptions"
        Me.tslOptions.Size = New System.Drawing.Size(94, 19)
        Me.tslOptions.Spring = True
        Me.tslOptions.Text = "Show Options"
        '
        'tslVerifying
        '
        Me.tslVerifying.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.tslVerifying.ForeColor = System.Drawing.Color.Red
        Me.tslVerifying.Name = "tslVerifying"
        Me.tslVerifying.Size = New System.Drawing.Size(132, 15)
        Me.tslVerifying.Spring = True
        Me.tslVerifying.Text = "Verifying Transaction..."
        Me.tslVerifying.Visible = False
        '
        'chkAlwaysOnTop
        '
        Me.chkAlwaysOnTop.AutoSize = True
        Me.chkAlwaysOnTop.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkAlwaysOnTop.Location = New System.Drawing.Point(15, 36)
        Me.chkAlwaysOnTop.Name = "chkAlwaysOnTop"
        Me.chkAlwaysOnTop.Size = New System.Drawing.Size(98, 18)
        Me.chkAlwaysOnTop.TabIndex = 22
        Me.chkAlwaysOnTop.Text = "Always on top"
        Me.chkAlwaysOnTop.UseVisualStyleBackColor = True
        '
        'cmdEdit
        '
        Me.cmdEdit.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdEdit.Location = New System.Drawing.Point(7, 47)
        Me.cmdEdit.Name = "cmdEdit"
        Me.cmdEdit.Size = New System.Drawing.Size(60, 23)
        Me.cmdEdit.TabIndex = 32
        Me.cmdEdit.Text = "&Edit"
        Me.cmdEdit.UseVisualStyleBackColor = True
        '
        'timTimer
        '
        Me.timTimer.Interval = 1000
        '
        'panControls
        '
        Me.panControls.Controls.Add(Me.txtHardwareID)
        Me.panControls.Controls.Add(Me.chkAlwaysOnTop)
        Me.panControls.Controls.Add(Me.lblHardwareID)
        Me.panControls.Controls.Add(Me.grbTheme)
        Me.panControls.Controls.Add(Me.grbProfile)
        Me.panControls.Controls.Add(Me.prgCounter)
        Me.panControls.Location = New System.Drawing.Point(0, 221)
        Me.panControls.Name = "panControls"
        Me.panControls.Size = New System.Drawing.Size(200, 220)
        Me.panControls.TabIndex = 12
        '
        'txtHardwareID
        '
        Me.txtHardwareID.BackColor = System.Drawing.SystemColors.Control
        Me.txtHardwareID.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtHardwareID.Font = New System.Drawing.Font("Courier New", 11.0!)
        Me.txtHardwareID.Location = New System.Drawing.Point(77, 198)
        Me.txtHardwareID.MaxLength = 20
        Me.txtHardwareID.Name = "txtHardwareID"
        Me.txtHardwareID.ReadOnly = True
        Me.txtHardwareID.Size = New System.Drawing.Size(200, 17)
        Me.txtHardwareID.TabIndex = 31
        Me.txtHardwareID.TabStop = False
        '
        'lblHardwareID
        '
        Me.lblHardwareID.AutoSize = True
        Me.lblHardwareID.Location = New System.Drawing.Point(7, 200)
        Me.lblHardwareID.Name = "lblHardwareID"
        Me.lblHardwareID.Size = New System.Drawing.Size(70, 13)
        Me.lblHardwareID.TabIndex = 32
        Me.lblHardwareID.Text = "Hardware ID:"
        '
        'grbTheme
        '
        Me.grbTheme.Controls.Add(Me.cmbBackground)
        Me.grbTheme.Location = New System.Drawing.Point(7, 62)
        Me.grbTheme.Name = "grbTheme"
        Me.grbTheme.Size = New System.Drawing.Size(186, 45)
        Me.grbTheme.TabIndex = 20
        Me.grbTheme.TabStop = False
        Me.grbTheme.Text = "Background:"
        '
        'cmbBackground
        '
        Me.cmbBackground.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBackground.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmbBackground.FormattingEnabled = True
        Me.cmbBackground.Items.AddRange(New Object() {"White", "Transparent", "Black"})
        Me.cmbBackground.Location = New System.Drawing.Point(8, 18)
        Me.cmbBackground.MaxDropDownItems = 20
        Me.cmbBackground.Name = "cmbBackground"
        Me.cmbBackground.Size = New System.Drawing.Size(170, 21)
        Me.cmbBackground.TabIndex = 21
        '
        'grbProfile
        '
        Me.grbProfile.Controls.Add(Me.cmbActiveProfile)
        Me.grbProfile.Controls.Add(Me.cmdEdit)
        Me.grbProfile.Location = New System.Drawing.Point(7, 114)
        Me.grbProfile.Name = "grbProfile"
        Me.grbProfile.Size = New System.Drawing.Size(186, 78)
        Me.grbProfile.TabIndex = 30
        Me.grbProfile.TabStop = False
        Me.grbProfile.Text = "Profile:"
        '
        'picMatrix
        '
        Me.picMatrix.BackColor = System.Drawing.Color.White
        Me.picMatrix.ErrorImage = Nothing
        Me.picMatrix.InitialImage = Nothing
        Me.picMatrix.Location = New System.Drawing.Point(0, 0)
        Me.picMatrix.Name = "picMatrix"
        Me.picMatrix.Size = New System.Drawing.Size(100, 100)
        Me.picMatrix.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picMatrix.TabIndex = 13
        Me.picMatrix.TabStop = False
        Me.picMatrix.Visible = False
        '
        'tipForm
        '
        Me.tipForm.AutoPopDelay = 3000
        Me.tipForm.InitialDelay = 1200
        Me.tipForm.IsBalloon = True
        Me.tipForm.ReshowDelay = 1200
        '
        'frmSoftToken
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(204, 463)
        Me.Controls.Add(Me.picMatrix)
        Me.Controls.Add(Me.stsStrip)
        Me.Controls.Add(Me.panControls)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(950, 1200)
        Me.MinimumSize = New System.Drawing.Size(220, 260)
        Me.Name = "frmSoftToken"
        Me.tipForm.SetToolTip(Me, "Double click to see through me")
        Me.TransparencyKey = System.Drawing.Color.MidnightBlue
        Me.stsStrip.ResumeLayout(False)
        Me.stsStrip.PerformLayout()
        Me.panControls.ResumeLayout(False)
        Me.panControls.PerformLayout()
        Me.grbTheme.ResumeLayout(False)
        Me.grbProfile.ResumeLayout(False)
        CType(Me.picMatrix, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents prgCounter As System.Windows.Forms.ProgressBar
    Friend WithEvents cmbActiveProfile As System.Windows.Forms.ComboBox
    Friend WithEvents stsStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents tslOptions As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents chkAlwaysOnTop As System.Windows.Forms.CheckBox
    Friend WithEvents cmdEdit As System.Windows.Forms.Button
    Friend WithEvents timTimer As System.Windows.Forms.Timer
    Friend WithEvents panControls As System.Windows.Forms.Panel
    Friend WithEvents picMatrix As System.Windows.Forms.PictureBox
    Friend WithEvents tipForm As System.Windows.Forms.ToolTip
    Friend WithEvents cmbBackground As System.Windows.Forms.ComboBox
    Friend WithEvents grbProfile As System.Windows.Forms.GroupBox
    Friend WithEvents grbTheme As System.Windows.Forms.GroupBox
    Friend WithEvents tslTransaction As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tslVerifying As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblHardwareID As System.Windows.Forms.Label
    Friend WithEvents txtHardwareID As System.Windows.Forms.TextBox

End Class
