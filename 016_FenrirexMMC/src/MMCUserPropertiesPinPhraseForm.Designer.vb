<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCUserPropertiesPinPhraseForm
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
        Me.chkPinPhraseEnabled = New System.Windows.Forms.CheckBox()
        Me.chkRequire2FA = New System.Windows.Forms.CheckBox()
        Me.chkEnable2FA = New System.Windows.Forms.CheckBox()
        Me.grbAccountOptions = New System.Windows.Forms.GroupBox()
        Me.chkUseFullAnswer = New System.Windows.Forms.CheckBox()
        Me.picMainMenu = New System.Windows.Forms.PictureBox()
        Me.lblDigits = New System.Windows.Forms.Label()
        Me.nudCodeLength = New System.Windows.Forms.NumericUpDown()
        Me.chkPinPhraseAnswersMustChange = New System.Windows.Forms.CheckBox()
        Me.lblCodeLength = New System.Windows.Forms.Label()
        Me.lblDeliveryMethod = New System.Windows.Forms.Label()
        Me.cmbDelivery = New System.Windows.Forms.ComboBox()
        Me.grpTokenDeliverySettings = New System.Windows.Forms.GroupBox()
        Me.lblQueueType = New System.Windows.Forms.Label()
        Me.cmbQueueType = New System.Windows.Forms.ComboBox()
        Me.lblDays = New System.Windows.Forms.Label()
        Me.nudTokenLifespan = New System.Windows.Forms.NumericUpDown()
        Me.lblTokenLifespan = New System.Windows.Forms.Label()
        Me.grbAccountOptions.SuspendLayout()
        CType(Me.picMainMenu, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudCodeLength, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpTokenDeliverySettings.SuspendLayout()
        CType(Me.nudTokenLifespan, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkPinPhraseEnabled
        '
        Me.chkPinPhraseEnabled.AutoSize = True
        Me.chkPinPhraseEnabled.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkPinPhraseEnabled.Location = New System.Drawing.Point(18, 25)
        Me.chkPinPhraseEnabled.Name = "chkPinPhraseEnabled"
        Me.chkPinPhraseEnabled.Size = New System.Drawing.Size(175, 18)
        Me.chkPinPhraseEnabled.TabIndex = 11
        Me.chkPinPhraseEnabled.Text = "Enable account for PINphrase"
        Me.chkPinPhraseEnabled.UseVisualStyleBackColor = True
        '
        'chkRequire2FA
        '
        Me.chkRequire2FA.AutoSize = True
        Me.chkRequire2FA.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkRequire2FA.Location = New System.Drawing.Point(56, 115)
        Me.chkRequire2FA.Name = "chkRequire2FA"
        Me.chkRequire2FA.Size = New System.Drawing.Size(122, 18)
        Me.chkRequire2FA.TabIndex = 14
        Me.chkRequire2FA.Text = "Disable Deviceless"
        Me.chkRequire2FA.UseVisualStyleBackColor = True
        '
        'chkEnable2FA
        '
        Me.chkEnable2FA.AutoSize = True
        Me.chkEnable2FA.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkEnable2FA.Location = New System.Drawing.Point(37, 85)
        Me.chkEnable2FA.Name = "chkEnable2FA"
        Me.chkEnable2FA.Size = New System.Drawing.Size(193, 18)
        Me.chkEnable2FA.TabIndex = 13
        Me.chkEnable2FA.Text = "Enable Multi-Factor authentication"
        Me.chkEnable2FA.UseVisualStyleBackColor = True
        '
        'grbAccountOptions
        '
        Me.grbAccountOptions.Controls.Add(Me.chkUseFullAnswer)
        Me.grbAccountOptions.Controls.Add(Me.picMainMenu)
        Me.grbAccountOptions.Controls.Add(Me.chkEnable2FA)
        Me.grbAccountOptions.Controls.Add(Me.chkRequire2FA)
        Me.grbAccountOptions.Controls.Add(Me.lblDigits)
        Me.grbAccountOptions.Controls.Add(Me.chkPinPhraseEnabled)
        Me.grbAccountOptions.Controls.Add(Me.nudCodeLength)
        Me.grbAccountOptions.Controls.Add(Me.chkPinPhraseAnswersMustChange)
        Me.grbAccountOptions.Controls.Add(Me.lblCodeLength)
        Me.grbAccountOptions.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grbAccountOptions.Location = New System.Drawing.Point(12, 15)
        Me.grbAccountOptions.Name = "grbAccountOptions"
        Me.grbAccountOptions.Size = New System.Drawing.Size(354, 203)
        Me.grbAccountOptions.TabIndex = 10
        Me.grbAccountOptions.TabStop = False
        Me.grbAccountOptions.Text = "Account options"
        '
        'chkUseFullAnswer
        '
        Me.chkUseFullAnswer.AutoSize = True
        Me.chkUseFullAnswer.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkUseFullAnswer.Location = New System.Drawing.Point(18, 145)
        Me.chkUseFullAnswer.Name = "chkUseFullAnswer"
        Me.chkUseFullAnswer.Size = New System.Drawing.Size(230, 18)
        Me.chkUseFullAnswer.TabIndex = 54
        Me.chkUseFullAnswer.Text = "Use full answer instead of One Time Code"
        Me.chkUseFullAnswer.UseVisualStyleBackColor = True
        '
        'picMainMenu
        '
        Me.picMainMenu.BackColor = System.Drawing.SystemColors.Control
        Me.picMainMenu.ErrorImage = Nothing
        Me.picMainMenu.Image = My.Resources.Resources.PINphrase48x48
        Me.picMainMenu.InitialImage = Nothing
        Me.picMainMenu.Location = New System.Drawing.Point(296, 144)
        Me.picMainMenu.Name = "picMainMenu"
        Me.picMainMenu.Size = New System.Drawing.Size(48, 48)
        Me.picMainMenu.TabIndex = 53
        Me.picMainMenu.TabStop = False
        '
        'lblDigits
        '
        Me.lblDigits.AutoSize = True
        Me.lblDigits.Location = New System.Drawing.Point(197, 177)
        Me.lblDigits.Name = "lblDigits"
        Me.lblDigits.Size = New System.Drawing.Size(33, 13)
        Me.lblDigits.TabIndex = 47
        Me.lblDigits.Text = "Digits"
        '
        'nudCodeLength
        '
        Me.nudCodeLength.Location = New System.Drawing.Point(140, 175)
        Me.nudCodeLength.Name = "nudCodeLength"
        Me.nudCodeLength.Size = New System.Drawing.Size(56, 20)
        Me.nudCodeLength.TabIndex = 16
        '
        'chkPinPhraseAnswersMustChange
        '
        Me.chkPinPhraseAnswersMustChange.AutoSize = True
        Me.chkPinPhraseAnswersMustChange.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkPinPhraseAnswersMustChange.Location = New System.Drawing.Point(37, 55)
        Me.chkPinPhraseAnswersMustChange.Name = "chkPinPhraseAnswersMustChange"
        Me.chkPinPhraseAnswersMustChange.Size = New System.Drawing.Size(224, 18)
        Me.chkPinPhraseAnswersMustChange.TabIndex = 12
        Me.chkPinPhraseAnswersMustChange.Text = "User must change answers at next logon"
        Me.chkPinPhraseAnswersMustChange.UseVisualStyleBackColor = True
        '
        'lblCodeLength
        '
        Me.lblCodeLength.AutoSize = True
        Me.lblCodeLength.Location = New System.Drawing.Point(37, 177)
        Me.lblCodeLength.Name = "lblCodeLength"
        Me.lblCodeLength.Size = New System.Drawing.Size(68, 13)
        Me.lblCodeLength.TabIndex = 7
        Me.lblCodeLength.Text = "OTP Length:"
        '
        'lblDeliveryMethod
        '
        Me.lblDeliveryMethod.AutoSize = True
        Me.lblDeliveryMethod.Location = New System.Drawing.Point(15, 28)
        Me.lblDeliveryMethod.Name = "lblDeliveryMethod"
        Me.lblDeliveryMethod.Size = New System.Drawing.Size(87, 13)
        Me.lblDeliveryMethod.TabIndex = 8
        Me.lblDeliveryMethod.Text = "Delivery Method:"
        '
        'cmbDelivery
        '
        Me.cmbDelivery.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmbDelivery.FormattingEnabled = True
        Me.cmbDelivery.Items.AddRange(New Object() {"No delivery", "SMS / Text", "Email"})
        Me.cmbDelivery.Location = New System.Drawing.Point(118, 25)
        Me.cmbDelivery.Name = "cmbDelivery"
        Me.cmbDelivery.Size = New System.Drawing.Size(222, 21)
        Me.cmbDelivery.TabIndex = 21
        '
        'grpTokenDeliverySettings
        '
        Me.grpTokenDeliverySettings.Controls.Add(Me.lblQueueType)
        Me.grpTokenDeliverySettings.Controls.Add(Me.cmbQueueType)
        Me.grpTokenDeliverySettings.Controls.Add(Me.lblDays)
        Me.grpTokenDeliverySettings.Controls.Add(Me.lblDeliveryMethod)
        Me.grpTokenDeliverySettings.Controls.Add(Me.cmbDelivery)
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
        'lblQueueType
        '
        Me.lblQueueType.AutoSize = True
        Me.lblQueueType.Location = New System.Drawing.Point(15, 59)
        Me.lblQueueType.Name = "lblQueueType"
        Me.lblQueueType.Size = New System.Drawing.Size(69, 13)
        Me.lblQueueType.TabIndex = 54
        Me.lblQueueType.Text = "Queue Type:"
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
        'lblDays
        '
        Me.lblDays.AutoSize = True
        Me.lblDays.Location = New System.Drawing.Point(175, 90)
        Me.lblDays.Name = "lblDays"
        Me.lblDays.Size = New System.Drawing.Size(31, 13)
        Me.lblDays.TabIndex = 50
        Me.lblDays.Text = "Days"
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
        Me.lblTokenLifespan.TabIndex = 48
        Me.lblTokenLifespan.Text = "Token Lifespan:"
        '
        'MMCUserPropertiesPinPhraseForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpTokenDeliverySettings)
        Me.Controls.Add(Me.grbAccountOptions)
        Me.Name = "MMCUserPropertiesPinPhraseForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.grbAccountOptions.ResumeLayout(False)
        Me.grbAccountOptions.PerformLayout()
        CType(Me.picMainMenu, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudCodeLength, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpTokenDeliverySettings.ResumeLayout(False)
        Me.grpTokenDeliverySettings.PerformLayout()
        CType(Me.nudTokenLifespan, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkPinPhraseEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents chkRequire2FA As System.Windows.Forms.CheckBox
    Friend WithEvents grbAccountOptions As System.Windows.Forms.GroupBox
    Friend WithEvents chkEnable2FA As System.Windows.Forms.CheckBox
    Friend WithEvents grpTokenDeliverySettings As System.Windows.Forms.GroupBox
    Friend WithEvents lblQueueType As System.Windows.Forms.Label
    Friend WithEvents cmbQueueType As System.Windows.Forms.ComboBox
    Friend WithEvents lblDays As System.Windows.Forms.Label
    Friend WithEvents nudTokenLifespan As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblTokenLifespan As System.Windows.Forms.Label
    Friend WithEvents lblDigits As System.Windows.Forms.Label
    Friend WithEvents nudCodeLength As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblCodeLength As System.Windows.Forms.Label
    Friend WithEvents lblDeliveryMethod As System.Windows.Forms.Label
    Friend WithEvents cmbDelivery As System.Windows.Forms.ComboBox
    Friend WithEvents chkPinPhraseAnswersMustChange As System.Windows.Forms.CheckBox
    Friend WithEvents picMainMenu As System.Windows.Forms.PictureBox
    Friend WithEvents chkUseFullAnswer As System.Windows.Forms.CheckBox

End Class
