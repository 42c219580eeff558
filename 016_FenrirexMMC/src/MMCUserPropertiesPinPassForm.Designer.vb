<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MMCUserPropertiesPinPassForm
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Me.chkPinPassEnabled = New System.Windows.Forms.CheckBox()
        Me.grbAccountOptions = New System.Windows.Forms.GroupBox()
        Me.radPinPassPINoff = New System.Windows.Forms.RadioButton()
        Me.radPinPassPINon = New System.Windows.Forms.RadioButton()
        Me.radPinPassPINisADpassword = New System.Windows.Forms.RadioButton()
        Me.chkUserMustChangePIN = New System.Windows.Forms.CheckBox()
        Me.picMainMenu = New System.Windows.Forms.PictureBox()
        Me.cmdResetPIN = New System.Windows.Forms.Button()
        Me.lblOTPLength = New System.Windows.Forms.Label()
        Me.lblDigits = New System.Windows.Forms.Label()
        Me.nudCodeLength = New System.Windows.Forms.NumericUpDown()
        Me.nudTokensPerMessage = New System.Windows.Forms.NumericUpDown()
        Me.lblCodesPerMessage = New System.Windows.Forms.Label()
        Me.lblDeliveryMethod = New System.Windows.Forms.Label()
        Me.cmbDelivery = New System.Windows.Forms.ComboBox()
        Me.grpTokenDeliverySettings = New System.Windows.Forms.GroupBox()
        Me.lblQueueType = New System.Windows.Forms.Label()
        Me.cmbQueueType = New System.Windows.Forms.ComboBox()
        Me.lblDays = New System.Windows.Forms.Label()
        Me.nudTokenLifespan = New System.Windows.Forms.NumericUpDown()
        Me.lblTokenLifespan = New System.Windows.Forms.Label()
        Me.tipCodesPerMessage = New System.Windows.Forms.ToolTip(Me.components)
        Me.grbAccountOptions.SuspendLayout()
        CType(Me.picMainMenu, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudCodeLength, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudTokensPerMessage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpTokenDeliverySettings.SuspendLayout()
        CType(Me.nudTokenLifespan, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkPinPassEnabled
        '
        Me.chkPinPassEnabled.AutoSize = True
        Me.chkPinPassEnabled.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkPinPassEnabled.Location = New System.Drawing.Point(18, 25)
        Me.chkPinPassEnabled.Name = "chkPinPassEnabled"
        Me.chkPinPassEnabled.Size = New System.Drawing.Size(165, 18)
        Me.chkPinPassEnabled.TabIndex = 11
        Me.chkPinPassEnabled.Text = "Enable account for PINpass"
        Me.chkPinPassEnabled.UseVisualStyleBackColor = True
        '
        'grbAccountOptions
        '
        Me.grbAccountOptions.Controls.Add(Me.radPinPassPINoff)
        Me.grbAccountOptions.Controls.Add(Me.radPinPassPINon)
        Me.grbAccountOptions.Controls.Add(Me.radPinPassPINisADpassword)
        Me.grbAccountOptions.Controls.Add(Me.chkUserMustChangePIN)
        Me.grbAccountOptions.Controls.Add(Me.picMainMenu)
        Me.grbAccountOptions.Controls.Add(Me.cmdResetPIN)
        Me.grbAccountOptions.Controls.Add(Me.chkPinPassEnabled)
        Me.grbAccountOptions.Controls.Add(Me.lblOTPLength)
        Me.grbAccountOptions.Controls.Add(Me.lblDigits)
        Me.grbAccountOptions.Controls.Add(Me.nudCodeLength)
        Me.grbAccountOptions.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grbAccountOptions.Location = New System.Drawing.Point(12, 15)
        Me.grbAccountOptions.Name = "grbAccountOptions"
        Me.grbAccountOptions.Size = New System.Drawing.Size(354, 203)
        Me.grbAccountOptions.TabIndex = 10
        Me.grbAccountOptions.TabStop = False
        Me.grbAccountOptions.Text = "Account options"
        '
        'radPinPassPINoff
        '
        Me.radPinPassPINoff.AutoSize = True
        Me.radPinPassPINoff.Location = New System.Drawing.Point(116, 85)
        Me.radPinPassPINoff.Name = "radPinPassPINoff"
        Me.radPinPassPINoff.Size = New System.Drawing.Size(60, 17)
        Me.radPinPassPINoff.TabIndex = 14
        Me.radPinPassPINoff.TabStop = True
        Me.radPinPassPINoff.Text = "PIN Off"
        Me.radPinPassPINoff.UseVisualStyleBackColor = True
        '
        'radPinPassPINon
        '
        Me.radPinPassPINon.AutoSize = True
        Me.radPinPassPINon.Location = New System.Drawing.Point(37, 85)
        Me.radPinPassPINon.Name = "radPinPassPINon"
        Me.radPinPassPINon.Size = New System.Drawing.Size(60, 17)
        Me.radPinPassPINon.TabIndex = 13
        Me.radPinPassPINon.TabStop = True
        Me.radPinPassPINon.Text = "PIN On"
        Me.radPinPassPINon.UseVisualStyleBackColor = True
        '
        'radPinPassPINisADpassword
        '
        Me.radPinPassPINisADpassword.AutoSize = True
        Me.radPinPassPINisADpassword.Location = New System.Drawing.Point(195, 85)
        Me.radPinPassPINisADpassword.Name = "radPinPassPINisADpassword"
        Me.radPinPassPINisADpassword.Size = New System.Drawing.Size(145, 17)
        Me.radPinPassPINisADpassword.TabIndex = 15
        Me.radPinPassPINisADpassword.TabStop = True
        Me.radPinPassPINisADpassword.Text = "Use AD password as PIN"
        Me.radPinPassPINisADpassword.UseVisualStyleBackColor = True
        '
        'chkUserMustChangePIN
        '
        Me.chkUserMustChangePIN.AutoSize = True
        Me.chkUserMustChangePIN.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkUserMustChangePIN.Location = New System.Drawing.Point(37, 55)
        Me.chkUserMustChangePIN.Name = "chkUserMustChangePIN"
        Me.chkUserMustChangePIN.Size = New System.Drawing.Size(203, 18)
        Me.chkUserMustChangePIN.TabIndex = 12
        Me.chkUserMustChangePIN.Text = "User must change PIN at next logon"
        Me.chkUserMustChangePIN.UseVisualStyleBackColor = True
        '
        'picMainMenu
        '
        Me.picMainMenu.BackColor = System.Drawing.SystemColors.Control
        Me.picMainMenu.ErrorImage = Nothing
        Me.picMainMenu.Image = My.Resources.Resources.PINpass48x48
        Me.picMainMenu.InitialImage = Nothing
        Me.picMainMenu.Location = New System.Drawing.Point(296, 144)
        Me.picMainMenu.Name = "picMainMenu"
        Me.picMainMenu.Size = New System.Drawing.Size(48, 48)
        Me.picMainMenu.TabIndex = 52
        Me.picMainMenu.TabStop = False
        '
        'cmdResetPIN
        '
        Me.cmdResetPIN.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdResetPIN.Location = New System.Drawing.Point(37, 117)
        Me.cmdResetPIN.Name = "cmdResetPIN"
        Me.cmdResetPIN.Size = New System.Drawing.Size(75, 23)
        Me.cmdResetPIN.TabIndex = 16
        Me.cmdResetPIN.Text = "Reset PIN"
        Me.cmdResetPIN.UseVisualStyleBackColor = True
        '
        'lblOTPLength
        '
        Me.lblOTPLength.AutoSize = True
        Me.lblOTPLength.Location = New System.Drawing.Point(15, 159)
        Me.lblOTPLength.Name = "lblOTPLength"
        Me.lblOTPLength.Size = New System.Drawing.Size(68, 13)
        Me.lblOTPLength.TabIndex = 7
        Me.lblOTPLength.Text = "OTP Length:"
        '
        'lblDigits
        '
        Me.lblDigits.AutoSize = True
        Me.lblDigits.Location = New System.Drawing.Point(175, 159)
        Me.lblDigits.Name = "lblDigits"
        Me.lblDigits.Size = New System.Drawing.Size(33, 13)
        Me.lblDigits.TabIndex = 47
        Me.lblDigits.Text = "Digits"
        '
        'nudCodeLength
        '
        Me.nudCodeLength.Location = New System.Drawing.Point(118, 157)
        Me.nudCodeLength.Name = "nudCodeLength"
        Me.nudCodeLength.Size = New System.Drawing.Size(56, 20)
        Me.nudCodeLength.TabIndex = 17
        '
        'nudTokensPerMessage
        '
        Me.nudTokensPerMessage.Location = New System.Drawing.Point(284, 88)
        Me.nudTokensPerMessage.Name = "nudTokensPerMessage"
        Me.nudTokensPerMessage.Size = New System.Drawing.Size(56, 20)
        Me.nudTokensPerMessage.TabIndex = 24
        Me.tipCodesPerMessage.SetToolTip(Me.nudTokensPerMessage, "The number of OTP codes to include in each SMS/Email message.")
        '
        'lblCodesPerMessage
        '
        Me.lblCodesPerMessage.AutoSize = True
        Me.lblCodesPerMessage.Location = New System.Drawing.Point(221, 90)
        Me.lblCodesPerMessage.Name = "lblCodesPerMessage"
        Me.lblCodesPerMessage.Size = New System.Drawing.Size(64, 13)
        Me.lblCodesPerMessage.TabIndex = 51
        Me.lblCodesPerMessage.Text = "Codes/msg:"
        '
        'lblDeliveryMethod
        '
        Me.lblDeliveryMethod.AutoSize = True
        Me.lblDeliveryMethod.Location = New System.Drawing.Point(15, 28)
        Me.lblDeliveryMethod.Name = "lblDeliveryMethod"
        Me.lblDeliveryMethod.Size = New System.Drawing.Size(87, 13)
        Me.lblDeliveryMethod.TabIndex = 6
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
        'grpTokenDeliverySettings
        '
        Me.grpTokenDeliverySettings.Controls.Add(Me.lblQueueType)
        Me.grpTokenDeliverySettings.Controls.Add(Me.lblDeliveryMethod)
        Me.grpTokenDeliverySettings.Controls.Add(Me.cmbDelivery)
        Me.grpTokenDeliverySettings.Controls.Add(Me.cmbQueueType)
        Me.grpTokenDeliverySettings.Controls.Add(Me.lblDays)
        Me.grpTokenDeliverySettings.Controls.Add(Me.nudTokenLifespan)
        Me.grpTokenDeliverySettings.Controls.Add(Me.nudTokensPerMessage)
        Me.grpTokenDeliverySettings.Controls.Add(Me.lblTokenLifespan)
        Me.grpTokenDeliverySettings.Controls.Add(Me.lblCodesPerMessage)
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
        'MMCUserPropertiesPinPassForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpTokenDeliverySettings)
        Me.Controls.Add(Me.grbAccountOptions)
        Me.Name = "MMCUserPropertiesPinPassForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.grbAccountOptions.ResumeLayout(False)
        Me.grbAccountOptions.PerformLayout()
        CType(Me.picMainMenu, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudCodeLength, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudTokensPerMessage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpTokenDeliverySettings.ResumeLayout(False)
        Me.grpTokenDeliverySettings.PerformLayout()
        CType(Me.nudTokenLifespan, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkPinPassEnabled As CheckBox
    Friend WithEvents grbAccountOptions As GroupBox
    Friend WithEvents cmdResetPIN As Button
    Friend WithEvents cmbDelivery As ComboBox
    Friend WithEvents lblDeliveryMethod As Label
    Friend WithEvents grpTokenDeliverySettings As GroupBox
    Friend WithEvents lblOTPLength As Label
    Friend WithEvents lblDigits As Label
    Friend WithEvents nudCodeLength As NumericUpDown
    Friend WithEvents lblDays As Label
    Friend WithEvents nudTokenLifespan As NumericUpDown
    Friend WithEvents lblTokenLifespan As Label
    Friend WithEvents nudTokensPerMessage As NumericUpDown
    Friend WithEvents lblCodesPerMessage As Label
    Friend WithEvents lblQueueType As Label
    Friend WithEvents cmbQueueType As ComboBox
    Friend WithEvents picMainMenu As PictureBox
    Friend WithEvents chkUserMustChangePIN As CheckBox
    Friend WithEvents tipCodesPerMessage As ToolTip
    Friend WithEvents radPinPassPINoff As RadioButton
    Friend WithEvents radPinPassPINon As RadioButton
    Friend WithEvents radPinPassPINisADpassword As RadioButton
End Class
