<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCSettingsPropertiesPinGridForm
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
        Me.grbPolicySettings = New System.Windows.Forms.GroupBox()
        Me.lblPIN = New System.Windows.Forms.Label()
        Me.nudPINMinLength = New System.Windows.Forms.NumericUpDown()
        Me.lblMIP = New System.Windows.Forms.Label()
        Me.nudMIPMaxAge = New System.Windows.Forms.NumericUpDown()
        Me.nudMIPMinAge = New System.Windows.Forms.NumericUpDown()
        Me.nudMIPMinLength = New System.Windows.Forms.NumericUpDown()
        Me.nudMIPHistory = New System.Windows.Forms.NumericUpDown()
        Me.lblMax = New System.Windows.Forms.Label()
        Me.lblMin = New System.Windows.Forms.Label()
        Me.lblMIPage = New System.Windows.Forms.Label()
        Me.lblMinimumLength = New System.Windows.Forms.Label()
        Me.lblMIPsRemembered = New System.Windows.Forms.Label()
        Me.lblMIPHistory = New System.Windows.Forms.Label()
        Me.nudCellUsageInstancesLimit = New System.Windows.Forms.NumericUpDown()
        Me.nudMaxAdjacencies = New System.Windows.Forms.NumericUpDown()
        Me.chkEnforceComplexity = New System.Windows.Forms.CheckedListBox()
        Me.lblMaxCellUsageInstances = New System.Windows.Forms.Label()
        Me.lblMaxAdjacencies = New System.Windows.Forms.Label()
        Me.picPinGrid = New System.Windows.Forms.PictureBox()
        Me.lblEnforceComplexity = New System.Windows.Forms.Label()
        Me.grpPatternComplexity = New System.Windows.Forms.GroupBox()
        Me.lblMinNumberOfQuadrants = New System.Windows.Forms.Label()
        Me.nudMinNumberOfQuadrants = New System.Windows.Forms.NumericUpDown()
        Me.grbPolicySettings.SuspendLayout()
        CType(Me.nudPINMinLength, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMIPMaxAge, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMIPMinAge, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMIPMinLength, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMIPHistory, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudCellUsageInstancesLimit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMaxAdjacencies, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPinGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpPatternComplexity.SuspendLayout()
        CType(Me.nudMinNumberOfQuadrants, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grbPolicySettings
        '
        Me.grbPolicySettings.Controls.Add(Me.lblPIN)
        Me.grbPolicySettings.Controls.Add(Me.nudPINMinLength)
        Me.grbPolicySettings.Controls.Add(Me.lblMIP)
        Me.grbPolicySettings.Controls.Add(Me.nudMIPMaxAge)
        Me.grbPolicySettings.Controls.Add(Me.nudMIPMinAge)
        Me.grbPolicySettings.Controls.Add(Me.nudMIPMinLength)
        Me.grbPolicySettings.Controls.Add(Me.nudMIPHistory)
        Me.grbPolicySettings.Controls.Add(Me.lblMax)
        Me.grbPolicySettings.Controls.Add(Me.lblMin)
        Me.grbPolicySettings.Controls.Add(Me.lblMIPage)
        Me.grbPolicySettings.Controls.Add(Me.lblMinimumLength)
        Me.grbPolicySettings.Controls.Add(Me.lblMIPsRemembered)
        Me.grbPolicySettings.Controls.Add(Me.lblMIPHistory)
        Me.grbPolicySettings.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grbPolicySettings.Location = New System.Drawing.Point(12, 15)
        Me.grbPolicySettings.Name = "grbPolicySettings"
        Me.grbPolicySettings.Size = New System.Drawing.Size(354, 125)
        Me.grbPolicySettings.TabIndex = 10
        Me.grbPolicySettings.TabStop = False
        Me.grbPolicySettings.Text = "Policy Settings"
        '
        'lblPIN
        '
        Me.lblPIN.AutoSize = True
        Me.lblPIN.Location = New System.Drawing.Point(297, 27)
        Me.lblPIN.Name = "lblPIN"
        Me.lblPIN.Size = New System.Drawing.Size(25, 13)
        Me.lblPIN.TabIndex = 47
        Me.lblPIN.Text = "PIN"
        Me.lblPIN.Visible = False
        '
        'nudPINMinLength
        '
        Me.nudPINMinLength.Location = New System.Drawing.Point(240, 25)
        Me.nudPINMinLength.Name = "nudPINMinLength"
        Me.nudPINMinLength.Size = New System.Drawing.Size(56, 20)
        Me.nudPINMinLength.TabIndex = 12
        Me.nudPINMinLength.Visible = False
        '
        'lblMIP
        '
        Me.lblMIP.AutoSize = True
        Me.lblMIP.Location = New System.Drawing.Point(187, 27)
        Me.lblMIP.Name = "lblMIP"
        Me.lblMIP.Size = New System.Drawing.Size(41, 13)
        Me.lblMIP.TabIndex = 45
        Me.lblMIP.Text = "Pattern"
        '
        'nudMIPMaxAge
        '
        Me.nudMIPMaxAge.Location = New System.Drawing.Point(240, 56)
        Me.nudMIPMaxAge.Name = "nudMIPMaxAge"
        Me.nudMIPMaxAge.Size = New System.Drawing.Size(56, 20)
        Me.nudMIPMaxAge.TabIndex = 14
        '
        'nudMIPMinAge
        '
        Me.nudMIPMinAge.Location = New System.Drawing.Point(130, 56)
        Me.nudMIPMinAge.Name = "nudMIPMinAge"
        Me.nudMIPMinAge.Size = New System.Drawing.Size(56, 20)
        Me.nudMIPMinAge.TabIndex = 13
        '
        'nudMIPMinLength
        '
        Me.nudMIPMinLength.Location = New System.Drawing.Point(130, 25)
        Me.nudMIPMinLength.Name = "nudMIPMinLength"
        Me.nudMIPMinLength.Size = New System.Drawing.Size(56, 20)
        Me.nudMIPMinLength.TabIndex = 11
        '
        'nudMIPHistory
        '
        Me.nudMIPHistory.Location = New System.Drawing.Point(130, 87)
        Me.nudMIPHistory.Name = "nudMIPHistory"
        Me.nudMIPHistory.Size = New System.Drawing.Size(56, 20)
        Me.nudMIPHistory.TabIndex = 15
        '
        'lblMax
        '
        Me.lblMax.AutoSize = True
        Me.lblMax.Location = New System.Drawing.Point(297, 58)
        Me.lblMax.Name = "lblMax"
        Me.lblMax.Size = New System.Drawing.Size(26, 13)
        Me.lblMax.TabIndex = 40
        Me.lblMax.Text = "max"
        '
        'lblMin
        '
        Me.lblMin.AutoSize = True
        Me.lblMin.Location = New System.Drawing.Point(187, 58)
        Me.lblMin.Name = "lblMin"
        Me.lblMin.Size = New System.Drawing.Size(23, 13)
        Me.lblMin.TabIndex = 38
        Me.lblMin.Text = "min"
        '
        'lblMIPage
        '
        Me.lblMIPage.AutoSize = True
        Me.lblMIPage.Location = New System.Drawing.Point(15, 58)
        Me.lblMIPage.Name = "lblMIPage"
        Me.lblMIPage.Size = New System.Drawing.Size(101, 13)
        Me.lblMIPage.TabIndex = 37
        Me.lblMIPage.Text = "Pattern age in days:"
        '
        'lblMinimumLength
        '
        Me.lblMinimumLength.AutoSize = True
        Me.lblMinimumLength.Location = New System.Drawing.Point(15, 27)
        Me.lblMinimumLength.Name = "lblMinimumLength"
        Me.lblMinimumLength.Size = New System.Drawing.Size(87, 13)
        Me.lblMinimumLength.TabIndex = 0
        Me.lblMinimumLength.Text = "Minimum Length:"
        '
        'lblMIPsRemembered
        '
        Me.lblMIPsRemembered.AutoSize = True
        Me.lblMIPsRemembered.Location = New System.Drawing.Point(187, 89)
        Me.lblMIPsRemembered.Name = "lblMIPsRemembered"
        Me.lblMIPsRemembered.Size = New System.Drawing.Size(106, 13)
        Me.lblMIPsRemembered.TabIndex = 25
        Me.lblMIPsRemembered.Text = "patterns remembered"
        '
        'lblMIPHistory
        '
        Me.lblMIPHistory.AutoSize = True
        Me.lblMIPHistory.Location = New System.Drawing.Point(15, 89)
        Me.lblMIPHistory.Name = "lblMIPHistory"
        Me.lblMIPHistory.Size = New System.Drawing.Size(116, 13)
        Me.lblMIPHistory.TabIndex = 4
        Me.lblMIPHistory.Text = "Enforce pattern history:"
        '
        'nudCellUsageInstancesLimit
        '
        Me.nudCellUsageInstancesLimit.Location = New System.Drawing.Point(286, 138)
        Me.nudCellUsageInstancesLimit.Name = "nudCellUsageInstancesLimit"
        Me.nudCellUsageInstancesLimit.Size = New System.Drawing.Size(56, 20)
        Me.nudCellUsageInstancesLimit.TabIndex = 23
        '
        'nudMaxAdjacencies
        '
        Me.nudMaxAdjacencies.Location = New System.Drawing.Point(286, 112)
        Me.nudMaxAdjacencies.Name = "nudMaxAdjacencies"
        Me.nudMaxAdjacencies.Size = New System.Drawing.Size(56, 20)
        Me.nudMaxAdjacencies.TabIndex = 22
        '
        'chkEnforceComplexity
        '
        Me.chkEnforceComplexity.FormattingEnabled = True
        Me.chkEnforceComplexity.Items.AddRange(New Object() {"Block sequential straight lines", "Block single plane", "Restrict sequential linear adjacencies", "Restrict cell instance usage", "Restrict number of quadrants"})
        Me.chkEnforceComplexity.Location = New System.Drawing.Point(130, 19)
        Me.chkEnforceComplexity.Name = "chkEnforceComplexity"
        Me.chkEnforceComplexity.Size = New System.Drawing.Size(212, 79)
        Me.chkEnforceComplexity.TabIndex = 21
        '
        'lblMaxCellUsageInstances
        '
        Me.lblMaxCellUsageInstances.AutoSize = True
        Me.lblMaxCellUsageInstances.Location = New System.Drawing.Point(87, 140)
        Me.lblMaxCellUsageInstances.Name = "lblMaxCellUsageInstances"
        Me.lblMaxCellUsageInstances.Size = New System.Drawing.Size(153, 13)
        Me.lblMaxCellUsageInstances.TabIndex = 42
        Me.lblMaxCellUsageInstances.Text = "Maximum cell usage instances:"
        '
        'lblMaxAdjacencies
        '
        Me.lblMaxAdjacencies.AutoSize = True
        Me.lblMaxAdjacencies.Location = New System.Drawing.Point(87, 114)
        Me.lblMaxAdjacencies.Name = "lblMaxAdjacencies"
        Me.lblMaxAdjacencies.Size = New System.Drawing.Size(193, 13)
        Me.lblMaxAdjacencies.TabIndex = 41
        Me.lblMaxAdjacencies.Text = "Maximum sequential linear adjacencies:"
        '
        'picPinGrid
        '
        Me.picPinGrid.BackColor = System.Drawing.SystemColors.Control
        Me.picPinGrid.ErrorImage = Nothing
        Me.picPinGrid.Image = My.Resources.Resources.PINgrid48x48
        Me.picPinGrid.InitialImage = Nothing
        Me.picPinGrid.Location = New System.Drawing.Point(18, 134)
        Me.picPinGrid.Name = "picPinGrid"
        Me.picPinGrid.Size = New System.Drawing.Size(48, 48)
        Me.picPinGrid.TabIndex = 25
        Me.picPinGrid.TabStop = False
        '
        'lblEnforceComplexity
        '
        Me.lblEnforceComplexity.AutoSize = True
        Me.lblEnforceComplexity.Location = New System.Drawing.Point(15, 27)
        Me.lblEnforceComplexity.Name = "lblEnforceComplexity"
        Me.lblEnforceComplexity.Size = New System.Drawing.Size(99, 13)
        Me.lblEnforceComplexity.TabIndex = 35
        Me.lblEnforceComplexity.Text = "Enforce complexity:"
        '
        'grpPatternComplexity
        '
        Me.grpPatternComplexity.Controls.Add(Me.lblMinNumberOfQuadrants)
        Me.grpPatternComplexity.Controls.Add(Me.nudMinNumberOfQuadrants)
        Me.grpPatternComplexity.Controls.Add(Me.lblEnforceComplexity)
        Me.grpPatternComplexity.Controls.Add(Me.picPinGrid)
        Me.grpPatternComplexity.Controls.Add(Me.lblMaxAdjacencies)
        Me.grpPatternComplexity.Controls.Add(Me.lblMaxCellUsageInstances)
        Me.grpPatternComplexity.Controls.Add(Me.chkEnforceComplexity)
        Me.grpPatternComplexity.Controls.Add(Me.nudMaxAdjacencies)
        Me.grpPatternComplexity.Controls.Add(Me.nudCellUsageInstancesLimit)
        Me.grpPatternComplexity.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grpPatternComplexity.Location = New System.Drawing.Point(12, 146)
        Me.grpPatternComplexity.Name = "grpPatternComplexity"
        Me.grpPatternComplexity.Size = New System.Drawing.Size(354, 195)
        Me.grpPatternComplexity.TabIndex = 20
        Me.grpPatternComplexity.TabStop = False
        Me.grpPatternComplexity.Text = "Pattern Complexity"
        '
        'lblMinNumberOfQuadrants
        '
        Me.lblMinNumberOfQuadrants.AutoSize = True
        Me.lblMinNumberOfQuadrants.Location = New System.Drawing.Point(87, 166)
        Me.lblMinNumberOfQuadrants.Name = "lblMinNumberOfQuadrants"
        Me.lblMinNumberOfQuadrants.Size = New System.Drawing.Size(134, 13)
        Me.lblMinNumberOfQuadrants.TabIndex = 43
        Me.lblMinNumberOfQuadrants.Text = "Minimum quadrant number:"
        '
        'nudMinNumberOfQuadrants
        '
        Me.nudMinNumberOfQuadrants.Location = New System.Drawing.Point(286, 164)
        Me.nudMinNumberOfQuadrants.Name = "nudMinNumberOfQuadrants"
        Me.nudMinNumberOfQuadrants.Size = New System.Drawing.Size(56, 20)
        Me.nudMinNumberOfQuadrants.TabIndex = 24
        '
        'MMCSettingsPropertiesPinGridForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpPatternComplexity)
        Me.Controls.Add(Me.grbPolicySettings)
        Me.Name = "MMCSettingsPropertiesPinGridForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.grbPolicySettings.ResumeLayout(False)
        Me.grbPolicySettings.PerformLayout()
        CType(Me.nudPINMinLength, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMIPMaxAge, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMIPMinAge, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMIPMinLength, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMIPHistory, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudCellUsageInstancesLimit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMaxAdjacencies, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPinGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpPatternComplexity.ResumeLayout(False)
        Me.grpPatternComplexity.PerformLayout()
        CType(Me.nudMinNumberOfQuadrants, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grbPolicySettings As System.Windows.Forms.GroupBox
    Friend WithEvents lblMinimumLength As System.Windows.Forms.Label
    Friend WithEvents lblMIPHistory As System.Windows.Forms.Label
    Friend WithEvents picPinGrid As System.Windows.Forms.PictureBox
    Friend WithEvents lblMIPsRemembered As System.Windows.Forms.Label
    Friend WithEvents nudMIPHistory As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudMIPMinLength As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkEnforceComplexity As System.Windows.Forms.CheckedListBox
    Friend WithEvents lblEnforceComplexity As System.Windows.Forms.Label
    Friend WithEvents nudMIPMaxAge As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblMax As System.Windows.Forms.Label
    Friend WithEvents nudMIPMinAge As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblMin As System.Windows.Forms.Label
    Friend WithEvents lblMIPage As System.Windows.Forms.Label
    Friend WithEvents lblMaxCellUsageInstances As System.Windows.Forms.Label
    Friend WithEvents lblMaxAdjacencies As System.Windows.Forms.Label
    Friend WithEvents nudCellUsageInstancesLimit As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudMaxAdjacencies As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblMIP As System.Windows.Forms.Label
    Friend WithEvents lblPIN As System.Windows.Forms.Label
    Friend WithEvents nudPINMinLength As System.Windows.Forms.NumericUpDown
    Friend WithEvents grpPatternComplexity As System.Windows.Forms.GroupBox
    Friend WithEvents lblMinNumberOfQuadrants As System.Windows.Forms.Label
    Friend WithEvents nudMinNumberOfQuadrants As System.Windows.Forms.NumericUpDown

End Class
