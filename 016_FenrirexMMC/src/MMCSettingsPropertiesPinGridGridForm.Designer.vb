<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCSettingsPropertiesPinGridGridForm
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.grbGridSettings = New System.Windows.Forms.GroupBox()
        Me.cmbGridTheme = New System.Windows.Forms.ComboBox()
        Me.lblTheme = New System.Windows.Forms.Label()
        Me.chkEmailHTMLgrid = New System.Windows.Forms.CheckBox()
        Me.lblPixels = New System.Windows.Forms.Label()
        Me.nudGridSize = New System.Windows.Forms.NumericUpDown()
        Me.rbt8x8 = New System.Windows.Forms.RadioButton()
        Me.rbt6x6 = New System.Windows.Forms.RadioButton()
        Me.lblMinimumMatrixSize = New System.Windows.Forms.Label()
        Me.lblGridBitmapPixels = New System.Windows.Forms.Label()
        Me.picPinGrid = New System.Windows.Forms.PictureBox()
        Me.colPicker = New System.Windows.Forms.ColorDialog()
        Me.panColour1 = New System.Windows.Forms.Panel()
        Me.panColour2 = New System.Windows.Forms.Panel()
        Me.panColour3 = New System.Windows.Forms.Panel()
        Me.panColour4 = New System.Windows.Forms.Panel()
        Me.grpGridColours = New System.Windows.Forms.GroupBox()
        Me.lblInstructions = New System.Windows.Forms.Label()
        Me.panBackground = New System.Windows.Forms.Panel()
        Me.cmdLoadThemeDefaults = New System.Windows.Forms.Button()
        Me.grbGridSettings.SuspendLayout()
        CType(Me.nudGridSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPinGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpGridColours.SuspendLayout()
        Me.panBackground.SuspendLayout()
        Me.SuspendLayout()
        '
        'grbGridSettings
        '
        Me.grbGridSettings.Controls.Add(Me.cmbGridTheme)
        Me.grbGridSettings.Controls.Add(Me.lblTheme)
        Me.grbGridSettings.Controls.Add(Me.chkEmailHTMLgrid)
        Me.grbGridSettings.Controls.Add(Me.lblPixels)
        Me.grbGridSettings.Controls.Add(Me.nudGridSize)
        Me.grbGridSettings.Controls.Add(Me.rbt8x8)
        Me.grbGridSettings.Controls.Add(Me.rbt6x6)
        Me.grbGridSettings.Controls.Add(Me.lblMinimumMatrixSize)
        Me.grbGridSettings.Controls.Add(Me.lblGridBitmapPixels)
        Me.grbGridSettings.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grbGridSettings.Location = New System.Drawing.Point(12, 15)
        Me.grbGridSettings.Name = "grbGridSettings"
        Me.grbGridSettings.Size = New System.Drawing.Size(354, 150)
        Me.grbGridSettings.TabIndex = 10
        Me.grbGridSettings.TabStop = False
        Me.grbGridSettings.Text = "Grid Settings"
        '
        'cmbGridTheme
        '
        Me.cmbGridTheme.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmbGridTheme.FormattingEnabled = True
        Me.cmbGridTheme.Items.AddRange(New Object() {"White", "Transparent", "Black"})
        Me.cmbGridTheme.Location = New System.Drawing.Point(130, 86)
        Me.cmbGridTheme.Name = "cmbGridTheme"
        Me.cmbGridTheme.Size = New System.Drawing.Size(205, 21)
        Me.cmbGridTheme.TabIndex = 14
        '
        'lblTheme
        '
        Me.lblTheme.AutoSize = True
        Me.lblTheme.Location = New System.Drawing.Point(15, 89)
        Me.lblTheme.Name = "lblTheme"
        Me.lblTheme.Size = New System.Drawing.Size(101, 13)
        Me.lblTheme.TabIndex = 34
        Me.lblTheme.Text = "Background Colour:"
        '
        'chkEmailHTMLgrid
        '
        Me.chkEmailHTMLgrid.AutoSize = True
        Me.chkEmailHTMLgrid.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkEmailHTMLgrid.Location = New System.Drawing.Point(18, 118)
        Me.chkEmailHTMLgrid.Name = "chkEmailHTMLgrid"
        Me.chkEmailHTMLgrid.Size = New System.Drawing.Size(217, 18)
        Me.chkEmailHTMLgrid.TabIndex = 15
        Me.chkEmailHTMLgrid.Text = "Send challenge grid via email as HTML"
        Me.chkEmailHTMLgrid.UseVisualStyleBackColor = True
        '
        'lblPixels
        '
        Me.lblPixels.AutoSize = True
        Me.lblPixels.Location = New System.Drawing.Point(187, 58)
        Me.lblPixels.Name = "lblPixels"
        Me.lblPixels.Size = New System.Drawing.Size(90, 13)
        Me.lblPixels.TabIndex = 32
        Me.lblPixels.Text = "pixels wide && high"
        '
        'nudGridSize
        '
        Me.nudGridSize.Location = New System.Drawing.Point(130, 56)
        Me.nudGridSize.Name = "nudGridSize"
        Me.nudGridSize.Size = New System.Drawing.Size(56, 20)
        Me.nudGridSize.TabIndex = 13
        '
        'rbt8x8
        '
        Me.rbt8x8.AutoSize = True
        Me.rbt8x8.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbt8x8.Location = New System.Drawing.Point(230, 25)
        Me.rbt8x8.Name = "rbt8x8"
        Me.rbt8x8.Size = New System.Drawing.Size(96, 18)
        Me.rbt8x8.TabIndex = 12
        Me.rbt8x8.TabStop = True
        Me.rbt8x8.Text = "8 X 8 squares"
        Me.rbt8x8.UseVisualStyleBackColor = True
        '
        'rbt6x6
        '
        Me.rbt6x6.AutoSize = True
        Me.rbt6x6.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbt6x6.Location = New System.Drawing.Point(129, 25)
        Me.rbt6x6.Name = "rbt6x6"
        Me.rbt6x6.Size = New System.Drawing.Size(96, 18)
        Me.rbt6x6.TabIndex = 11
        Me.rbt6x6.TabStop = True
        Me.rbt6x6.Text = "6 X 6 squares"
        Me.rbt6x6.UseVisualStyleBackColor = True
        '
        'lblMinimumMatrixSize
        '
        Me.lblMinimumMatrixSize.AutoSize = True
        Me.lblMinimumMatrixSize.Location = New System.Drawing.Point(15, 27)
        Me.lblMinimumMatrixSize.Name = "lblMinimumMatrixSize"
        Me.lblMinimumMatrixSize.Size = New System.Drawing.Size(92, 13)
        Me.lblMinimumMatrixSize.TabIndex = 27
        Me.lblMinimumMatrixSize.Text = "Minimum grid size:"
        '
        'lblGridBitmapPixels
        '
        Me.lblGridBitmapPixels.AutoSize = True
        Me.lblGridBitmapPixels.Location = New System.Drawing.Point(15, 58)
        Me.lblGridBitmapPixels.Name = "lblGridBitmapPixels"
        Me.lblGridBitmapPixels.Size = New System.Drawing.Size(84, 13)
        Me.lblGridBitmapPixels.TabIndex = 2
        Me.lblGridBitmapPixels.Text = "Grid bitmap size:"
        '
        'picPinGrid
        '
        Me.picPinGrid.BackColor = System.Drawing.SystemColors.Control
        Me.picPinGrid.ErrorImage = Nothing
        Me.picPinGrid.Image = My.Resources.Resources.PINgrid48x48
        Me.picPinGrid.InitialImage = Nothing
        Me.picPinGrid.Location = New System.Drawing.Point(18, 109)
        Me.picPinGrid.Name = "picPinGrid"
        Me.picPinGrid.Size = New System.Drawing.Size(48, 48)
        Me.picPinGrid.TabIndex = 25
        Me.picPinGrid.TabStop = False
        '
        'colPicker
        '
        Me.colPicker.AnyColor = True
        Me.colPicker.FullOpen = True
        Me.colPicker.SolidColorOnly = True
        '
        'panColour1
        '
        Me.panColour1.Location = New System.Drawing.Point(1, 1)
        Me.panColour1.Name = "panColour1"
        Me.panColour1.Size = New System.Drawing.Size(60, 60)
        Me.panColour1.TabIndex = 22
        '
        'panColour2
        '
        Me.panColour2.Location = New System.Drawing.Point(61, 1)
        Me.panColour2.Name = "panColour2"
        Me.panColour2.Size = New System.Drawing.Size(60, 60)
        Me.panColour2.TabIndex = 23
        '
        'panColour3
        '
        Me.panColour3.Location = New System.Drawing.Point(1, 61)
        Me.panColour3.Name = "panColour3"
        Me.panColour3.Size = New System.Drawing.Size(60, 60)
        Me.panColour3.TabIndex = 24
        '
        'panColour4
        '
        Me.panColour4.Location = New System.Drawing.Point(61, 61)
        Me.panColour4.Name = "panColour4"
        Me.panColour4.Size = New System.Drawing.Size(60, 60)
        Me.panColour4.TabIndex = 25
        '
        'grpGridColours
        '
        Me.grpGridColours.Controls.Add(Me.lblInstructions)
        Me.grpGridColours.Controls.Add(Me.panBackground)
        Me.grpGridColours.Controls.Add(Me.cmdLoadThemeDefaults)
        Me.grpGridColours.Controls.Add(Me.picPinGrid)
        Me.grpGridColours.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grpGridColours.Location = New System.Drawing.Point(12, 171)
        Me.grpGridColours.Name = "grpGridColours"
        Me.grpGridColours.Size = New System.Drawing.Size(354, 170)
        Me.grpGridColours.TabIndex = 20
        Me.grpGridColours.TabStop = False
        Me.grpGridColours.Text = "Grid Quadrant Colours"
        '
        'lblInstructions
        '
        Me.lblInstructions.Location = New System.Drawing.Point(15, 26)
        Me.lblInstructions.Name = "lblInstructions"
        Me.lblInstructions.Size = New System.Drawing.Size(189, 62)
        Me.lblInstructions.TabIndex = 39
        Me.lblInstructions.Text = "Click a quadrant to change the colour which will be used to draw the quadrant bac" & _
    "kground for server generated challenge grids."
        '
        'panBackground
        '
        Me.panBackground.BackColor = System.Drawing.Color.White
        Me.panBackground.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panBackground.Controls.Add(Me.panColour1)
        Me.panBackground.Controls.Add(Me.panColour2)
        Me.panBackground.Controls.Add(Me.panColour4)
        Me.panBackground.Controls.Add(Me.panColour3)
        Me.panBackground.Location = New System.Drawing.Point(211, 26)
        Me.panBackground.Name = "panBackground"
        Me.panBackground.Size = New System.Drawing.Size(124, 124)
        Me.panBackground.TabIndex = 21
        '
        'cmdLoadThemeDefaults
        '
        Me.cmdLoadThemeDefaults.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdLoadThemeDefaults.Location = New System.Drawing.Point(86, 127)
        Me.cmdLoadThemeDefaults.Name = "cmdLoadThemeDefaults"
        Me.cmdLoadThemeDefaults.Size = New System.Drawing.Size(100, 23)
        Me.cmdLoadThemeDefaults.TabIndex = 21
        Me.cmdLoadThemeDefaults.Text = "Set &Defaults"
        Me.cmdLoadThemeDefaults.UseVisualStyleBackColor = True
        '
        'MMCSettingsPropertiesPinGridGridForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpGridColours)
        Me.Controls.Add(Me.grbGridSettings)
        Me.Name = "MMCSettingsPropertiesPinGridGridForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.grbGridSettings.ResumeLayout(False)
        Me.grbGridSettings.PerformLayout()
        CType(Me.nudGridSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPinGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpGridColours.ResumeLayout(False)
        Me.panBackground.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grbGridSettings As System.Windows.Forms.GroupBox
    Friend WithEvents lblGridBitmapPixels As System.Windows.Forms.Label
    Friend WithEvents picPinGrid As System.Windows.Forms.PictureBox
    Friend WithEvents colPicker As System.Windows.Forms.ColorDialog
    Friend WithEvents rbt8x8 As RadioButton
    Friend WithEvents rbt6x6 As RadioButton
    Friend WithEvents lblMinimumMatrixSize As Label
    Friend WithEvents lblPixels As Label
    Friend WithEvents nudGridSize As NumericUpDown
    Friend WithEvents panColour1 As Panel
    Friend WithEvents panColour2 As Panel
    Friend WithEvents panColour3 As Panel
    Friend WithEvents panColour4 As Panel
    Friend WithEvents grpGridColours As GroupBox
    Friend WithEvents cmdLoadThemeDefaults As Button
    Friend WithEvents panBackground As Panel
    Friend WithEvents lblInstructions As Label
    Friend WithEvents chkEmailHTMLgrid As CheckBox
    Friend WithEvents lblTheme As Label
    Friend WithEvents cmbGridTheme As ComboBox
End Class
