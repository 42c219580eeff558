<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCSettingsPropertiesAuthenticatorAppForm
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MMCSettingsPropertiesAuthenticatorAppForm))
        Me.chkBiometrics = New System.Windows.Forms.CheckBox()
        Me.chkOtpCopyPaste = New System.Windows.Forms.CheckBox()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.erpProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.grpCustomBranding = New System.Windows.Forms.GroupBox()
        Me.txtLogoUrl = New System.Windows.Forms.TextBox()
        Me.txtLogoDescription = New System.Windows.Forms.TextBox()
        Me.lblLogoUrl = New System.Windows.Forms.Label()
        Me.lblLogoDescription = New System.Windows.Forms.Label()
        Me.rgbAppOptions = New System.Windows.Forms.GroupBox()
        Me.chkTransactionValidation = New System.Windows.Forms.CheckBox()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpCustomBranding.SuspendLayout()
        Me.rgbAppOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkBiometrics
        '
        Me.chkBiometrics.AutoSize = True
        Me.chkBiometrics.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkBiometrics.Location = New System.Drawing.Point(18, 54)
        Me.chkBiometrics.Name = "chkBiometrics"
        Me.chkBiometrics.Size = New System.Drawing.Size(137, 18)
        Me.chkBiometrics.TabIndex = 21
        Me.chkBiometrics.Text = "Biometrics App launch"
        Me.chkBiometrics.UseVisualStyleBackColor = True
        '
        'chkOtpCopyPaste
        '
        Me.chkOtpCopyPaste.AutoSize = True
        Me.chkOtpCopyPaste.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkOtpCopyPaste.Location = New System.Drawing.Point(18, 82)
        Me.chkOtpCopyPaste.Name = "chkOtpCopyPaste"
        Me.chkOtpCopyPaste.Size = New System.Drawing.Size(192, 18)
        Me.chkOtpCopyPaste.TabIndex = 22
        Me.chkOtpCopyPaste.Text = "One Time Passcode copy && paste"
        Me.chkOtpCopyPaste.UseVisualStyleBackColor = True
        '
        'lblDescription
        '
        Me.lblDescription.Location = New System.Drawing.Point(15, 27)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(323, 13)
        Me.lblDescription.TabIndex = 26
        Me.lblDescription.Text = "Select the functionality to be enabled within the Authenticator App."
        '
        'lblInfo
        '
        Me.lblInfo.Location = New System.Drawing.Point(15, 85)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(324, 56)
        Me.lblInfo.TabIndex = 24
        Me.lblInfo.Text = resources.GetString("lblInfo.Text")
        '
        'erpProvider
        '
        Me.erpProvider.ContainerControl = Me
        '
        'grpCustomBranding
        '
        Me.grpCustomBranding.Controls.Add(Me.txtLogoUrl)
        Me.grpCustomBranding.Controls.Add(Me.txtLogoDescription)
        Me.grpCustomBranding.Controls.Add(Me.lblInfo)
        Me.grpCustomBranding.Controls.Add(Me.lblLogoUrl)
        Me.grpCustomBranding.Controls.Add(Me.lblLogoDescription)
        Me.grpCustomBranding.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grpCustomBranding.Location = New System.Drawing.Point(12, 15)
        Me.grpCustomBranding.Name = "grpCustomBranding"
        Me.grpCustomBranding.Size = New System.Drawing.Size(354, 158)
        Me.grpCustomBranding.TabIndex = 10
        Me.grpCustomBranding.TabStop = False
        Me.grpCustomBranding.Text = "Custom Branding"
        '
        'txtLogoUrl
        '
        Me.txtLogoUrl.BackColor = System.Drawing.SystemColors.Window
        Me.txtLogoUrl.Location = New System.Drawing.Point(139, 24)
        Me.txtLogoUrl.Name = "txtLogoUrl"
        Me.txtLogoUrl.Size = New System.Drawing.Size(200, 20)
        Me.txtLogoUrl.TabIndex = 11
        '
        'txtLogoDescription
        '
        Me.txtLogoDescription.BackColor = System.Drawing.SystemColors.Window
        Me.txtLogoDescription.Location = New System.Drawing.Point(139, 54)
        Me.txtLogoDescription.Name = "txtLogoDescription"
        Me.txtLogoDescription.Size = New System.Drawing.Size(200, 20)
        Me.txtLogoDescription.TabIndex = 12
        '
        'lblLogoUrl
        '
        Me.lblLogoUrl.AutoSize = True
        Me.lblLogoUrl.Location = New System.Drawing.Point(15, 27)
        Me.lblLogoUrl.Name = "lblLogoUrl"
        Me.lblLogoUrl.Size = New System.Drawing.Size(59, 13)
        Me.lblLogoUrl.TabIndex = 28
        Me.lblLogoUrl.Text = "Logo URL:"
        '
        'lblLogoDescription
        '
        Me.lblLogoDescription.AutoSize = True
        Me.lblLogoDescription.Location = New System.Drawing.Point(15, 57)
        Me.lblLogoDescription.Name = "lblLogoDescription"
        Me.lblLogoDescription.Size = New System.Drawing.Size(90, 13)
        Me.lblLogoDescription.TabIndex = 27
        Me.lblLogoDescription.Text = "Logo Description:"
        '
        'rgbAppOptions
        '
        Me.rgbAppOptions.Controls.Add(Me.lblDescription)
        Me.rgbAppOptions.Controls.Add(Me.chkTransactionValidation)
        Me.rgbAppOptions.Controls.Add(Me.chkOtpCopyPaste)
        Me.rgbAppOptions.Controls.Add(Me.chkBiometrics)
        Me.rgbAppOptions.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rgbAppOptions.Location = New System.Drawing.Point(12, 179)
        Me.rgbAppOptions.Name = "rgbAppOptions"
        Me.rgbAppOptions.Size = New System.Drawing.Size(354, 162)
        Me.rgbAppOptions.TabIndex = 20
        Me.rgbAppOptions.TabStop = False
        Me.rgbAppOptions.Text = "App Options"
        '
        'chkTransactionValidation
        '
        Me.chkTransactionValidation.AutoSize = True
        Me.chkTransactionValidation.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkTransactionValidation.Location = New System.Drawing.Point(18, 110)
        Me.chkTransactionValidation.Name = "chkTransactionValidation"
        Me.chkTransactionValidation.Size = New System.Drawing.Size(137, 18)
        Me.chkTransactionValidation.TabIndex = 23
        Me.chkTransactionValidation.Text = "Transaction Validation"
        Me.chkTransactionValidation.UseVisualStyleBackColor = True
        '
        'MMCSettingsPropertiesAuthenticatorAppForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpCustomBranding)
        Me.Controls.Add(Me.rgbAppOptions)
        Me.Name = "MMCSettingsPropertiesAuthenticatorAppForm"
        Me.Size = New System.Drawing.Size(378, 354)
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpCustomBranding.ResumeLayout(False)
        Me.grpCustomBranding.PerformLayout()
        Me.rgbAppOptions.ResumeLayout(False)
        Me.rgbAppOptions.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents chkBiometrics As CheckBox
    Friend WithEvents chkOtpCopyPaste As CheckBox
    Friend WithEvents lblInfo As Label
    Friend WithEvents erpProvider As ErrorProvider
    Friend WithEvents grpCustomBranding As GroupBox
    Friend WithEvents lblDescription As Label
    Friend WithEvents lblLogoDescription As Label
    Friend WithEvents lblLogoUrl As Label
    Friend WithEvents rgbAppOptions As GroupBox
    Friend WithEvents txtLogoUrl As TextBox
    Friend WithEvents txtLogoDescription As TextBox
    Friend WithEvents chkTransactionValidation As CheckBox
End Class
