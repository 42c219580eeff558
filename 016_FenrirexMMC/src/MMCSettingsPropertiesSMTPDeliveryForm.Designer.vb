<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCSettingsPropertiesSMTPDeliveryForm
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
        Me.rgbEmailDeliveryOptions = New System.Windows.Forms.GroupBox()
        Me.cmdSendTestEmail = New System.Windows.Forms.Button()
        Me.chkSMTPEnableSSL = New System.Windows.Forms.CheckBox()
        Me.nudSMTPPort2 = New System.Windows.Forms.NumericUpDown()
        Me.txtSMTPServer2 = New System.Windows.Forms.TextBox()
        Me.nudSMTPPort1 = New System.Windows.Forms.NumericUpDown()
        Me.txtSMTPFromAddress = New System.Windows.Forms.TextBox()
        Me.txtSMTPServer1 = New System.Windows.Forms.TextBox()
        Me.lblFromAddress = New System.Windows.Forms.Label()
        Me.lblSMTPServer2 = New System.Windows.Forms.Label()
        Me.lblSMTPServer1 = New System.Windows.Forms.Label()
        Me.erpProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.rgbEmailAuthenticationOptions = New System.Windows.Forms.GroupBox()
        Me.radSMTPCredentials = New System.Windows.Forms.RadioButton()
        Me.radSMTPAuthWindows = New System.Windows.Forms.RadioButton()
        Me.radSMTPAuthAnonymous = New System.Windows.Forms.RadioButton()
        Me.grpSMTPCredentials = New System.Windows.Forms.GroupBox()
        Me.txtSMTPPassword = New System.Windows.Forms.TextBox()
        Me.txtSMTPUsername = New System.Windows.Forms.TextBox()
        Me.lblSMTPPassword = New System.Windows.Forms.Label()
        Me.lblSMTPUsername = New System.Windows.Forms.Label()
        Me.tipWindowsIntegrated = New System.Windows.Forms.ToolTip(Me.components)
        Me.rgbEmailDeliveryOptions.SuspendLayout()
        CType(Me.nudSMTPPort2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudSMTPPort1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.rgbEmailAuthenticationOptions.SuspendLayout()
        Me.grpSMTPCredentials.SuspendLayout()
        Me.SuspendLayout()
        '
        'rgbEmailDeliveryOptions
        '
        Me.rgbEmailDeliveryOptions.Controls.Add(Me.cmdSendTestEmail)
        Me.rgbEmailDeliveryOptions.Controls.Add(Me.chkSMTPEnableSSL)
        Me.rgbEmailDeliveryOptions.Controls.Add(Me.nudSMTPPort2)
        Me.rgbEmailDeliveryOptions.Controls.Add(Me.txtSMTPServer2)
        Me.rgbEmailDeliveryOptions.Controls.Add(Me.nudSMTPPort1)
        Me.rgbEmailDeliveryOptions.Controls.Add(Me.txtSMTPFromAddress)
        Me.rgbEmailDeliveryOptions.Controls.Add(Me.txtSMTPServer1)
        Me.rgbEmailDeliveryOptions.Controls.Add(Me.lblFromAddress)
        Me.rgbEmailDeliveryOptions.Controls.Add(Me.lblSMTPServer2)
        Me.rgbEmailDeliveryOptions.Controls.Add(Me.lblSMTPServer1)
        Me.rgbEmailDeliveryOptions.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rgbEmailDeliveryOptions.Location = New System.Drawing.Point(12, 15)
        Me.rgbEmailDeliveryOptions.Name = "rgbEmailDeliveryOptions"
        Me.rgbEmailDeliveryOptions.Size = New System.Drawing.Size(354, 154)
        Me.rgbEmailDeliveryOptions.TabIndex = 10
        Me.rgbEmailDeliveryOptions.TabStop = False
        Me.rgbEmailDeliveryOptions.Text = "Email delivery options"
        '
        'cmdSendTestEmail
        '
        Me.cmdSendTestEmail.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdSendTestEmail.Location = New System.Drawing.Point(247, 119)
        Me.cmdSendTestEmail.Name = "cmdSendTestEmail"
        Me.cmdSendTestEmail.Size = New System.Drawing.Size(91, 23)
        Me.cmdSendTestEmail.TabIndex = 25
        Me.cmdSendTestEmail.Text = "Send &Test Email"
        Me.cmdSendTestEmail.UseVisualStyleBackColor = True
        '
        'chkSMTPEnableSSL
        '
        Me.chkSMTPEnableSSL.AutoSize = True
        Me.chkSMTPEnableSSL.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkSMTPEnableSSL.Location = New System.Drawing.Point(17, 123)
        Me.chkSMTPEnableSSL.Name = "chkSMTPEnableSSL"
        Me.chkSMTPEnableSSL.Size = New System.Drawing.Size(152, 18)
        Me.chkSMTPEnableSSL.TabIndex = 16
        Me.chkSMTPEnableSSL.Text = "Use SSL/TLS Encryption"
        Me.chkSMTPEnableSSL.UseVisualStyleBackColor = True
        '
        'nudSMTPPort2
        '
        Me.nudSMTPPort2.Location = New System.Drawing.Point(283, 88)
        Me.nudSMTPPort2.Name = "nudSMTPPort2"
        Me.nudSMTPPort2.Size = New System.Drawing.Size(55, 20)
        Me.nudSMTPPort2.TabIndex = 15
        '
        'txtSMTPServer2
        '
        Me.txtSMTPServer2.BackColor = System.Drawing.SystemColors.Window
        Me.txtSMTPServer2.Location = New System.Drawing.Point(118, 88)
        Me.txtSMTPServer2.Name = "txtSMTPServer2"
        Me.txtSMTPServer2.Size = New System.Drawing.Size(159, 20)
        Me.txtSMTPServer2.TabIndex = 14
        '
        'nudSMTPPort1
        '
        Me.nudSMTPPort1.Location = New System.Drawing.Point(283, 57)
        Me.nudSMTPPort1.Name = "nudSMTPPort1"
        Me.nudSMTPPort1.Size = New System.Drawing.Size(55, 20)
        Me.nudSMTPPort1.TabIndex = 13
        '
        'txtSMTPFromAddress
        '
        Me.txtSMTPFromAddress.BackColor = System.Drawing.SystemColors.Window
        Me.txtSMTPFromAddress.Location = New System.Drawing.Point(118, 26)
        Me.txtSMTPFromAddress.Name = "txtSMTPFromAddress"
        Me.txtSMTPFromAddress.Size = New System.Drawing.Size(220, 20)
        Me.txtSMTPFromAddress.TabIndex = 11
        '
        'txtSMTPServer1
        '
        Me.txtSMTPServer1.BackColor = System.Drawing.SystemColors.Window
        Me.txtSMTPServer1.Location = New System.Drawing.Point(118, 57)
        Me.txtSMTPServer1.Name = "txtSMTPServer1"
        Me.txtSMTPServer1.Size = New System.Drawing.Size(159, 20)
        Me.txtSMTPServer1.TabIndex = 12
        '
        'lblFromAddress
        '
        Me.lblFromAddress.AutoSize = True
        Me.lblFromAddress.Location = New System.Drawing.Point(14, 28)
        Me.lblFromAddress.Name = "lblFromAddress"
        Me.lblFromAddress.Size = New System.Drawing.Size(73, 13)
        Me.lblFromAddress.TabIndex = 24
        Me.lblFromAddress.Text = "From address:"
        '
        'lblSMTPServer2
        '
        Me.lblSMTPServer2.AutoSize = True
        Me.lblSMTPServer2.Location = New System.Drawing.Point(14, 90)
        Me.lblSMTPServer2.Name = "lblSMTPServer2"
        Me.lblSMTPServer2.Size = New System.Drawing.Size(81, 13)
        Me.lblSMTPServer2.TabIndex = 23
        Me.lblSMTPServer2.Text = "SMTP server 2:"
        '
        'lblSMTPServer1
        '
        Me.lblSMTPServer1.AutoSize = True
        Me.lblSMTPServer1.Location = New System.Drawing.Point(14, 59)
        Me.lblSMTPServer1.Name = "lblSMTPServer1"
        Me.lblSMTPServer1.Size = New System.Drawing.Size(81, 13)
        Me.lblSMTPServer1.TabIndex = 22
        Me.lblSMTPServer1.Text = "SMTP server 1:"
        '
        'erpProvider
        '
        Me.erpProvider.ContainerControl = Me
        '
        'rgbEmailAuthenticationOptions
        '
        Me.rgbEmailAuthenticationOptions.Controls.Add(Me.radSMTPCredentials)
        Me.rgbEmailAuthenticationOptions.Controls.Add(Me.radSMTPAuthWindows)
        Me.rgbEmailAuthenticationOptions.Controls.Add(Me.radSMTPAuthAnonymous)
        Me.rgbEmailAuthenticationOptions.Controls.Add(Me.grpSMTPCredentials)
        Me.rgbEmailAuthenticationOptions.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rgbEmailAuthenticationOptions.Location = New System.Drawing.Point(12, 175)
        Me.rgbEmailAuthenticationOptions.Name = "rgbEmailAuthenticationOptions"
        Me.rgbEmailAuthenticationOptions.Size = New System.Drawing.Size(354, 166)
        Me.rgbEmailAuthenticationOptions.TabIndex = 20
        Me.rgbEmailAuthenticationOptions.TabStop = False
        Me.rgbEmailAuthenticationOptions.Text = "Email authentication options"
        '
        'radSMTPCredentials
        '
        Me.radSMTPCredentials.AutoSize = True
        Me.radSMTPCredentials.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.radSMTPCredentials.Location = New System.Drawing.Point(34, 72)
        Me.radSMTPCredentials.Name = "radSMTPCredentials"
        Me.radSMTPCredentials.Size = New System.Drawing.Size(124, 18)
        Me.radSMTPCredentials.TabIndex = 23
        Me.radSMTPCredentials.TabStop = True
        Me.radSMTPCredentials.Text = "Specify Credentials:"
        Me.radSMTPCredentials.UseVisualStyleBackColor = True
        '
        'radSMTPAuthWindows
        '
        Me.radSMTPAuthWindows.AutoSize = True
        Me.radSMTPAuthWindows.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.radSMTPAuthWindows.Location = New System.Drawing.Point(34, 49)
        Me.radSMTPAuthWindows.Name = "radSMTPAuthWindows"
        Me.radSMTPAuthWindows.Size = New System.Drawing.Size(276, 18)
        Me.radSMTPAuthWindows.TabIndex = 22
        Me.radSMTPAuthWindows.TabStop = True
        Me.radSMTPAuthWindows.Text = "Windows Integrated (Computer account credentials)"
        Me.radSMTPAuthWindows.UseVisualStyleBackColor = True
        '
        'radSMTPAuthAnonymous
        '
        Me.radSMTPAuthAnonymous.AutoSize = True
        Me.radSMTPAuthAnonymous.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.radSMTPAuthAnonymous.Location = New System.Drawing.Point(34, 26)
        Me.radSMTPAuthAnonymous.Name = "radSMTPAuthAnonymous"
        Me.radSMTPAuthAnonymous.Size = New System.Drawing.Size(179, 18)
        Me.radSMTPAuthAnonymous.TabIndex = 21
        Me.radSMTPAuthAnonymous.TabStop = True
        Me.radSMTPAuthAnonymous.Text = "Anonymous (No authentication)"
        Me.radSMTPAuthAnonymous.UseVisualStyleBackColor = True
        '
        'grpSMTPCredentials
        '
        Me.grpSMTPCredentials.Controls.Add(Me.txtSMTPPassword)
        Me.grpSMTPCredentials.Controls.Add(Me.txtSMTPUsername)
        Me.grpSMTPCredentials.Controls.Add(Me.lblSMTPPassword)
        Me.grpSMTPCredentials.Controls.Add(Me.lblSMTPUsername)
        Me.grpSMTPCredentials.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grpSMTPCredentials.Location = New System.Drawing.Point(18, 75)
        Me.grpSMTPCredentials.Name = "grpSMTPCredentials"
        Me.grpSMTPCredentials.Size = New System.Drawing.Size(320, 81)
        Me.grpSMTPCredentials.TabIndex = 24
        Me.grpSMTPCredentials.TabStop = False
        '
        'txtSMTPPassword
        '
        Me.txtSMTPPassword.BackColor = System.Drawing.SystemColors.Window
        Me.txtSMTPPassword.Location = New System.Drawing.Point(100, 49)
        Me.txtSMTPPassword.Name = "txtSMTPPassword"
        Me.txtSMTPPassword.Size = New System.Drawing.Size(206, 20)
        Me.txtSMTPPassword.TabIndex = 26
        Me.txtSMTPPassword.UseSystemPasswordChar = True
        '
        'txtSMTPUsername
        '
        Me.txtSMTPUsername.BackColor = System.Drawing.SystemColors.Window
        Me.txtSMTPUsername.Location = New System.Drawing.Point(100, 20)
        Me.txtSMTPUsername.Name = "txtSMTPUsername"
        Me.txtSMTPUsername.Size = New System.Drawing.Size(206, 20)
        Me.txtSMTPUsername.TabIndex = 25
        '
        'lblSMTPPassword
        '
        Me.lblSMTPPassword.AutoSize = True
        Me.lblSMTPPassword.Location = New System.Drawing.Point(15, 52)
        Me.lblSMTPPassword.Name = "lblSMTPPassword"
        Me.lblSMTPPassword.Size = New System.Drawing.Size(56, 13)
        Me.lblSMTPPassword.TabIndex = 27
        Me.lblSMTPPassword.Text = "Password:"
        '
        'lblSMTPUsername
        '
        Me.lblSMTPUsername.AutoSize = True
        Me.lblSMTPUsername.Location = New System.Drawing.Point(15, 23)
        Me.lblSMTPUsername.Name = "lblSMTPUsername"
        Me.lblSMTPUsername.Size = New System.Drawing.Size(58, 13)
        Me.lblSMTPUsername.TabIndex = 26
        Me.lblSMTPUsername.Text = "Username:"
        '
        'tipWindowsIntegrated
        '
        Me.tipWindowsIntegrated.AutoPopDelay = 5000
        Me.tipWindowsIntegrated.InitialDelay = 200
        Me.tipWindowsIntegrated.IsBalloon = True
        Me.tipWindowsIntegrated.ReshowDelay = 100
        '
        'MMCSettingsPropertiesSMTPDeliveryForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.rgbEmailAuthenticationOptions)
        Me.Controls.Add(Me.rgbEmailDeliveryOptions)
        Me.Name = "MMCSettingsPropertiesSMTPDeliveryForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.rgbEmailDeliveryOptions.ResumeLayout(False)
        Me.rgbEmailDeliveryOptions.PerformLayout()
        CType(Me.nudSMTPPort2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSMTPPort1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.rgbEmailAuthenticationOptions.ResumeLayout(False)
        Me.rgbEmailAuthenticationOptions.PerformLayout()
        Me.grpSMTPCredentials.ResumeLayout(False)
        Me.grpSMTPCredentials.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents rgbEmailDeliveryOptions As GroupBox
    Friend WithEvents txtSMTPFromAddress As TextBox
    Friend WithEvents lblFromAddress As Label
    Friend WithEvents lblSMTPServer2 As Label
    Friend WithEvents lblSMTPServer1 As Label
    Friend WithEvents txtSMTPServer1 As TextBox
    Friend WithEvents nudSMTPPort1 As NumericUpDown
    Friend WithEvents txtSMTPServer2 As TextBox
    Friend WithEvents nudSMTPPort2 As NumericUpDown
    Friend WithEvents erpProvider As ErrorProvider
    Friend WithEvents chkSMTPEnableSSL As CheckBox
    Friend WithEvents rgbEmailAuthenticationOptions As GroupBox
    Friend WithEvents grpSMTPCredentials As GroupBox
    Friend WithEvents radSMTPCredentials As RadioButton
    Friend WithEvents radSMTPAuthWindows As RadioButton
    Friend WithEvents radSMTPAuthAnonymous As RadioButton
    Friend WithEvents txtSMTPPassword As TextBox
    Friend WithEvents txtSMTPUsername As TextBox
    Friend WithEvents lblSMTPPassword As Label
    Friend WithEvents lblSMTPUsername As Label
    Friend WithEvents cmdSendTestEmail As Button
    Friend WithEvents tipWindowsIntegrated As ToolTip
End Class
