<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCUserPropertiesPinGridForm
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
        Me.chkPinGridEnabled = New System.Windows.Forms.CheckBox()
        Me.grpTokenDeliverySettings = New System.Windows.Forms.GroupBox()
        Me.lblDays = New System.Windows.Forms.Label()
        Me.lblQueueType = New System.Windows.Forms.Label()
        Me.lblDeliveryMethod = New System.Windows.Forms.Label()
        Me.cmbDelivery = New System.Windows.Forms.ComboBox()
        Me.cmbQueueType = New System.Windows.Forms.ComboBox()
        Me.nudTokenLifespan = New System.Windows.Forms.NumericUpDown()
        Me.lblTokenLifespan = New System.Windows.Forms.Label()
        Me.chkUserMustChangePattern = New System.Windows.Forms.CheckBox()
        Me.chkPatternNeverExpires = New System.Windows.Forms.CheckBox()
        Me.chkRequire2FA = New System.Windows.Forms.CheckBox()
        Me.chkEnable2FA = New System.Windows.Forms.CheckBox()
        Me.grbAccountOptions = New System.Windows.Forms.GroupBox()
        Me.txtGridSize = New System.Windows.Forms.TextBox()
        Me.lblGridSize = New System.Windows.Forms.Label()
        Me.picMainMenu = New System.Windows.Forms.PictureBox()
        Me.grpTokenDeliverySettings.SuspendLayout()
        CType(Me.nudTokenLifespan, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grbAccountOptions.SuspendLayout()
        CType(Me.picMainMenu, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkPinGridEnabled
        '
        Me.chkPinGridEnabled.AutoSize = True
        Me.chkPinGridEnabled.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkPinGridEnabled.Location = New System.Drawing.Point(18, 25)
        Me.chkPinGridEnabled.Name = "chkPinGridEnabled"
        Me.chkPinGridEnabled.Size = New System.Drawing.Size(160, 18)
        Me.chkPinGridEnabled.TabIndex = 11
        Me.chkPinGridEnabled.Text = "Enable account for PINgrid"
        Me.chkPinGridEnabled.UseVisualStyleBackColor = True
        '
        'grpTokenDeliverySettings
        '
        Me.grpTokenDeliverySettings.Controls.Add(Me.lblDays)
        Me.grpTokenDeliverySettings.Controls.Add(Me.lblQueueType)
        Me.grpTokenDeliverySettings.Controls.Add(Me.lblDeliveryMethod)
        Me.grpTokenDeliverySettings.Controls.Add(Me.cmbDelivery)
        Me.grpTokenDeliverySettings.Controls.Add(Me.cmbQueueType)
        Me.grpTokenDeliverySettings.Controls.Add(Me.nudTokenLifespan)
        Me.grpTokenDeliverySettings.Controls.Add(Me.lblTokenLifespan)
        Me.grpTokenDeliverySettings.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grpTokenDeliverySettings.Location = New System.Drawing.Point(12, 224)
        Me.grpTokenDeliverySettings.Name = "grpTokenDeliverySettings"
        Me.grpTokenDeliverySettings.Size = New System.Drawing.Size(354, 117)
        Me.grpTokenDeliverySettings.TabIndex = 20
        Me.grpTokenDeliverySettings.TabStop = False
        Me.grpTokenDeliverySettings.Text = "Token Delivery Settings"
        '
        'lblDays
        '
        Me.lblDays.AutoSize = True
        Me.lblDays.Location = New System.Drawing.Point(175, 90)
        Me.lblDays.Name = "lblDays"
        Me.lblDays.Size = New System.Drawing.Size(31, 13)
        Me.lblDays.TabIndex = 59
        Me.lblDays.Text = "Days"
        '
        'lblQueueType
        '
        Me.lblQueueType.AutoSize = True
        Me.lblQueueType.Location = New System.Drawing.Point(15, 59)
        Me.lblQueueType.Name = "lblQueueType"
        Me.lblQueueType.Size = New System.Drawing.Size(69, 13)
        Me.lblQueueType.TabIndex = 58
        Me.lblQueueType.Text = "Queue Type:"
        '
        'lblDeliveryMethod
        '
        Me.lblDeliveryMethod.AutoSize = True
        Me.lblDeliveryMethod.Location = New System.Drawing.Point(15, 28)
        Me.lblDeliveryMethod.Name = "lblDeliveryMethod"
        Me.lblDeliveryMethod.Size = New System.Drawing.Size(87, 13)
        Me.lblDeliveryMethod.TabIndex = 26
        Me.lblDeliveryMethod.Text = "Delivery Method:"
        '
        'cmbDelivery
        '
        Me.cmbDelivery.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmbDelivery.FormattingEnabled = True
        Me.cmbDelivery.Items.AddRange(New Object() {"No delivery / Soft Token", "SMS / Text", "Email"})
        Me.cmbDelivery.Location = New System.Drawing.Point(118, 25)
        Me.cmbDelivery.Name = "cmbDelivery"
        Me.cmbDelivery.Size = New System.Drawing.Size(222, 21)
        Me.cmbDelivery.TabIndex = 21
        '
        'cmbQueueType
        '
        Me.cmbQueueType.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmbQueueType.FormattingEnabled = True
        Me.cmbQueueType.Items.AddRange(New Object() {"Real-Time", "Pre-Send"})
        Me.cmbQueueType.Location = New System.Drawing.Point(118, 56)
        Me.cmbQueueType.Name = "cmbQueueType"
        Me.cmbQueueType.Size = New System.Drawing.Size(222, 21)
        Me.cmbQueueType.TabIndex = 22
        '
        'nudTokenLifespan
        '
        Me.nudTokenLifespan.Location = New System.Drawing.Point(118, 88)
        Me.nudTokenLifespan.Name = "nudTokenLifespan"
        Me.nudTokenLifespan.Size = New System.Drawing.Size(56, 20)
        Me.nudTokenLifespan.TabIndex = 23
        '
        'lblTokenLifespan
        '
        Me.lblTokenLifespan.AutoSize = True
        Me.lblTokenLifespan.Location = New System.Drawing.Point(15, 90)
        Me.lblTokenLifespan.Name = "lblTokenLifespan"
        Me.lblTokenLifespan.Size = New System.Drawing.Size(84, 13)
        Me.lblTokenLifespan.TabIndex = 57
        Me.lblTokenLifespan.Text = "Token Lifespan:"
        '
        'chkUserMustChangePattern
        '
        Me.chkUserMustChangePattern.AutoSize = True
        Me.chkUserMustChangePattern.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkUserMustChangePattern.Location = New System.Drawing.Point(37, 55)
        Me.chkUserMustChangePattern.Name = "chkUserMustChangePattern"
        Me.chkUserMustChangePattern.Size = New System.Drawing.Size(219, 18)
        Me.chkUserMustChangePattern.TabIndex = 12
        Me.chkUserMustChangePattern.Text = "User must change Pattern at next logon"
        Me.chkUserMustChangePattern.UseVisualStyleBackColor = True
        '
        'chkPatternNeverExpires
        '
        Me.chkPatternNeverExpires.AutoSize = True
        Me.chkPatternNeverExpires.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkPatternNeverExpires.Location = New System.Drawing.Point(37, 85)
        Me.chkPatternNeverExpires.Name = "chkPatternNeverExpires"
        Me.chkPatternNeverExpires.Size = New System.Drawing.Size(132, 18)
        Me.chkPatternNeverExpires.TabIndex = 13
        Me.chkPatternNeverExpires.Text = "Pattern never expires"
        Me.chkPatternNeverExpires.UseVisualStyleBackColor = True
        '
        'chkRequire2FA
        '
        Me.chkRequire2FA.AutoSize = True
        Me.chkRequire2FA.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkRequire2FA.Location = New System.Drawing.Point(56, 145)
        Me.chkRequire2FA.Name = "chkRequire2FA"
        Me.chkRequire2FA.Size = New System.Drawing.Size(122, 18)
        Me.chkRequire2FA.TabIndex = 15
        Me.chkRequire2FA.Text = "Disable Deviceless"
        Me.chkRequire2FA.UseVisualStyleBackColor = True
        '
        'chkEnable2FA
        '
        Me.chkEnable2FA.AutoSize = True
        Me.chkEnable2FA.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkEnable2FA.Location = New System.Drawing.Point(37, 115)
        Me.chkEnable2FA.Name = "chkEnable2FA"
        Me.chkEnable2FA.Size = New System.Drawing.Size(194, 18)
        Me.chkEnable2FA.TabIndex = 14
        Me.chkEnable2FA.Text = "Enable Multi-Factor Authentication"
        Me.chkEnable2FA.UseVisualStyleBackColor = True
        '
        'grbAccountOptions
        '
        Me.grbAccountOptions.Controls.Add(Me.txtGridSize)
        Me.grbAccountOptions.Controls.Add(Me.lblGridSize)
        Me.grbAccountOptions.Controls.Add(Me.chkEnable2FA)
        Me.grbAccountOptions.Controls.Add(Me.chkRequire2FA)
        Me.grbAccountOptions.Controls.Add(Me.picMainMenu)
        Me.grbAccountOptions.Controls.Add(Me.chkPinGridEnabled)
        Me.grbAccountOptions.Controls.Add(Me.chkUserMustChangePattern)
        Me.grbAccountOptions.Controls.Add(Me.chkPatternNeverExpires)
        Me.grbAccountOptions.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grbAccountOptions.Location = New System.Drawing.Point(12, 15)
        Me.grbAccountOptions.Name = "grbAccountOptions"
        Me.grbAccountOptions.Size = New System.Drawing.Size(354, 203)
        Me.grbAccountOptions.TabIndex = 10
        Me.grbAccountOptions.TabStop = False
        Me.grbAccountOptions.Text = "Account options"
        '
        'txtGridSize
        '
        Me.txtGridSize.BackColor = System.Drawing.SystemColors.Window
        Me.txtGridSize.CausesValidation = False
        Me.txtGridSize.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtGridSize.Location = New System.Drawing.Point(118, 174)
        Me.txtGridSize.Name = "txtGridSize"
        Me.txtGridSize.ReadOnly = True
        Me.txtGridSize.Size = New System.Drawing.Size(56, 20)
        Me.txtGridSize.TabIndex = 16
        Me.txtGridSize.TabStop = False
        Me.txtGridSize.WordWrap = False
        '
        'lblGridSize
        '
        Me.lblGridSize.AutoSize = True
        Me.lblGridSize.Location = New System.Drawing.Point(34, 177)
        Me.lblGridSize.Name = "lblGridSize"
        Me.lblGridSize.Size = New System.Drawing.Size(52, 13)
        Me.lblGridSize.TabIndex = 26
        Me.lblGridSize.Text = "Grid Size:"
        '
        'picMainMenu
        '
        Me.picMainMenu.BackColor = System.Drawing.SystemColors.Control
        Me.picMainMenu.ErrorImage = Nothing
        Me.picMainMenu.Image = My.Resources.Resources.PINgrid48x48
        Me.picMainMenu.InitialImage = Nothing
        Me.picMainMenu.Location = New System.Drawing.Point(296, 144)
        Me.picMainMenu.Name = "picMainMenu"
        Me.picMainMenu.Size = New System.Drawing.Size(48, 48)
        Me.picMainMenu.TabIndex = 25
        Me.picMainMenu.TabStop = False
        '
        'MMCUserPropertiesPinGridForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grbAccountOptions)
        Me.Controls.Add(Me.grpTokenDeliverySettings)
        Me.Name = "MMCUserPropertiesPinGridForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.grpTokenDeliverySettings.ResumeLayout(False)
        Me.grpTokenDeliverySettings.PerformLayout()
        CType(Me.nudTokenLifespan, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grbAccountOptions.ResumeLayout(False)
        Me.grbAccountOptions.PerformLayout()
        CType(Me.picMainMenu, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents chkPinGridEnabled As CheckBox
    Friend WithEvents grpTokenDeliverySettings As GroupBox
    Friend WithEvents chkUserMustChangePattern As CheckBox
    Friend WithEvents chkPatternNeverExpires As CheckBox
    Friend WithEvents chkRequire2FA As CheckBox
    Friend WithEvents picMainMenu As PictureBox
    Friend WithEvents grbAccountOptions As GroupBox
    Friend WithEvents chkEnable2FA As CheckBox
    Friend WithEvents lblDeliveryMethod As Label
    Friend WithEvents cmbDelivery As ComboBox
    Friend WithEvents lblQueueType As Label
    Friend WithEvents cmbQueueType As ComboBox
    Friend WithEvents nudTokenLifespan As NumericUpDown
    Friend WithEvents lblTokenLifespan As Label
    Friend WithEvents lblDays As Label
    Friend WithEvents lblGridSize As Label
    Friend WithEvents txtGridSize As TextBox
End Class
