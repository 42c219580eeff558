<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MMCSettingsPropertiesSMSDeliveryForm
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
        Me.rgbSMSDeliveryProvider = New System.Windows.Forms.GroupBox()
        Me.lnkWebSite = New System.Windows.Forms.LinkLabel()
        Me.cmbProvider = New System.Windows.Forms.ComboBox()
        Me.cmdSendTestSMS = New System.Windows.Forms.Button()
        Me.chkUseSSL = New System.Windows.Forms.CheckBox()
        Me.txtSMSPassword = New System.Windows.Forms.TextBox()
        Me.txtSMSUsername = New System.Windows.Forms.TextBox()
        Me.lblProvider = New System.Windows.Forms.Label()
        Me.lblSMSPassword = New System.Windows.Forms.Label()
        Me.lblSMSUsername = New System.Windows.Forms.Label()
        Me.erpProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.chkEnableFlash = New System.Windows.Forms.CheckBox()
        Me.rgbSMSMessageOptions = New System.Windows.Forms.GroupBox()
        Me.cmbDefaultCountryCode = New System.Windows.Forms.ComboBox()
        Me.lblDefaultCountryCode = New System.Windows.Forms.Label()
        Me.lblMessagesPerHourPerUser = New System.Windows.Forms.Label()
        Me.lblSMSRetrySendLimit = New System.Windows.Forms.Label()
        Me.nudSMSMessagesPerHour = New System.Windows.Forms.NumericUpDown()
        Me.lblFromInfo = New System.Windows.Forms.Label()
        Me.txtFromInfo = New System.Windows.Forms.TextBox()
        Me.chkOverwritePrevious = New System.Windows.Forms.CheckBox()
        Me.tipUsername = New System.Windows.Forms.ToolTip(Me.components)
        Me.tipFromInfo = New System.Windows.Forms.ToolTip(Me.components)
        Me.tipDefaultCountyCode = New System.Windows.Forms.ToolTip(Me.components)
        Me.rgbSMSDeliveryProvider.SuspendLayout()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.rgbSMSMessageOptions.SuspendLayout()
        CType(Me.nudSMSMessagesPerHour, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'rgbSMSDeliveryProvider
        '
        Me.rgbSMSDeliveryProvider.Controls.Add(Me.lnkWebSite)
        Me.rgbSMSDeliveryProvider.Controls.Add(Me.cmbProvider)
        Me.rgbSMSDeliveryProvider.Controls.Add(Me.cmdSendTestSMS)
        Me.rgbSMSDeliveryProvider.Controls.Add(Me.chkUseSSL)
        Me.rgbSMSDeliveryProvider.Controls.Add(Me.txtSMSPassword)
        Me.rgbSMSDeliveryProvider.Controls.Add(Me.txtSMSUsername)
        Me.rgbSMSDeliveryProvider.Controls.Add(Me.lblProvider)
        Me.rgbSMSDeliveryProvider.Controls.Add(Me.lblSMSPassword)
        Me.rgbSMSDeliveryProvider.Controls.Add(Me.lblSMSUsername)
        Me.rgbSMSDeliveryProvider.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rgbSMSDeliveryProvider.Location = New System.Drawing.Point(12, 15)
        Me.rgbSMSDeliveryProvider.Name = "rgbSMSDeliveryProvider"
        Me.rgbSMSDeliveryProvider.Size = New System.Drawing.Size(354, 154)
        Me.rgbSMSDeliveryProvider.TabIndex = 10
        Me.rgbSMSDeliveryProvider.TabStop = False
        Me.rgbSMSDeliveryProvider.Text = "SMS / Text delivery provider"
        '
        'lnkWebSite
        '
        Me.lnkWebSite.AutoSize = True
        Me.lnkWebSite.Location = New System.Drawing.Point(287, 27)
        Me.lnkWebSite.Name = "lnkWebSite"
        Me.lnkWebSite.Size = New System.Drawing.Size(51, 13)
        Me.lnkWebSite.TabIndex = 12
        Me.lnkWebSite.TabStop = True
        Me.lnkWebSite.Text = "Web Site"
        '
        'cmbProvider
        '
        Me.cmbProvider.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmbProvider.FormattingEnabled = True
        Me.cmbProvider.Location = New System.Drawing.Point(118, 25)
        Me.cmbProvider.Name = "cmbProvider"
        Me.cmbProvider.Size = New System.Drawing.Size(163, 21)
        Me.cmbProvider.TabIndex = 11
        '
        'cmdSendTestSMS
        '
        Me.cmdSendTestSMS.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdSendTestSMS.Location = New System.Drawing.Point(247, 118)
        Me.cmdSendTestSMS.Name = "cmdSendTestSMS"
        Me.cmdSendTestSMS.Size = New System.Drawing.Size(91, 23)
        Me.cmdSendTestSMS.TabIndex = 16
        Me.cmdSendTestSMS.Text = "Send &Test SMS"
        Me.cmdSendTestSMS.UseVisualStyleBackColor = True
        '
        'chkUseSSL
        '
        Me.chkUseSSL.AutoSize = True
        Me.chkUseSSL.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkUseSSL.Location = New System.Drawing.Point(17, 122)
        Me.chkUseSSL.Name = "chkUseSSL"
        Me.chkUseSSL.Size = New System.Drawing.Size(152, 18)
        Me.chkUseSSL.TabIndex = 15
        Me.chkUseSSL.Text = "Use SSL/TLS Encryption"
        Me.chkUseSSL.UseVisualStyleBackColor = True
        '
        'txtSMSPassword
        '
        Me.txtSMSPassword.Location = New System.Drawing.Point(118, 87)
        Me.txtSMSPassword.Name = "txtSMSPassword"
        Me.txtSMSPassword.Size = New System.Drawing.Size(220, 20)
        Me.txtSMSPassword.TabIndex = 14
        Me.txtSMSPassword.UseSystemPasswordChar = True
        '
        'txtSMSUsername
        '
        Me.txtSMSUsername.Location = New System.Drawing.Point(118, 56)
        Me.txtSMSUsername.Name = "txtSMSUsername"
        Me.txtSMSUsername.Size = New System.Drawing.Size(220, 20)
        Me.txtSMSUsername.TabIndex = 13
        '
        'lblProvider
        '
        Me.lblProvider.AutoSize = True
        Me.lblProvider.Location = New System.Drawing.Point(15, 27)
        Me.lblProvider.Name = "lblProvider"
        Me.lblProvider.Size = New System.Drawing.Size(49, 13)
        Me.lblProvider.TabIndex = 24
        Me.lblProvider.Text = "Provider:"
        '
        'lblSMSPassword
        '
        Me.lblSMSPassword.AutoSize = True
        Me.lblSMSPassword.Location = New System.Drawing.Point(15, 90)
        Me.lblSMSPassword.Name = "lblSMSPassword"
        Me.lblSMSPassword.Size = New System.Drawing.Size(56, 13)
        Me.lblSMSPassword.TabIndex = 23
        Me.lblSMSPassword.Text = "Password:"
        '
        'lblSMSUsername
        '
        Me.lblSMSUsername.AutoSize = True
        Me.lblSMSUsername.Location = New System.Drawing.Point(15, 59)
        Me.lblSMSUsername.Name = "lblSMSUsername"
        Me.lblSMSUsername.Size = New System.Drawing.Size(58, 13)
        Me.lblSMSUsername.TabIndex = 22
        Me.lblSMSUsername.Text = "Username:"
        '
        'erpProvider
        '
        Me.erpProvider.ContainerControl = Me
        '
        'chkEnableFlash
        '
        Me.chkEnableFlash.AutoSize = True
        Me.chkEnableFlash.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkEnableFlash.Location = New System.Drawing.Point(222, 27)
        Me.chkEnableFlash.Name = "chkEnableFlash"
        Me.chkEnableFlash.Size = New System.Drawing.Size(119, 18)
        Me.chkEnableFlash.TabIndex = 22
        Me.chkEnableFlash.Text = "Enable SMS Flash"
        Me.chkEnableFlash.UseVisualStyleBackColor = True
        '
        'rgbSMSMessageOptions
        '
        Me.rgbSMSMessageOptions.Controls.Add(Me.cmbDefaultCountryCode)
        Me.rgbSMSMessageOptions.Controls.Add(Me.lblDefaultCountryCode)
        Me.rgbSMSMessageOptions.Controls.Add(Me.lblMessagesPerHourPerUser)
        Me.rgbSMSMessageOptions.Controls.Add(Me.lblSMSRetrySendLimit)
        Me.rgbSMSMessageOptions.Controls.Add(Me.nudSMSMessagesPerHour)
        Me.rgbSMSMessageOptions.Controls.Add(Me.lblFromInfo)
        Me.rgbSMSMessageOptions.Controls.Add(Me.txtFromInfo)
        Me.rgbSMSMessageOptions.Controls.Add(Me.chkOverwritePrevious)
        Me.rgbSMSMessageOptions.Controls.Add(Me.chkEnableFlash)
        Me.rgbSMSMessageOptions.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rgbSMSMessageOptions.Location = New System.Drawing.Point(12, 175)
        Me.rgbSMSMessageOptions.Name = "rgbSMSMessageOptions"
        Me.rgbSMSMessageOptions.Size = New System.Drawing.Size(354, 166)
        Me.rgbSMSMessageOptions.TabIndex = 20
        Me.rgbSMSMessageOptions.TabStop = False
        Me.rgbSMSMessageOptions.Text = "Message Options"
        '
        'cmbDefaultCountryCode
        '
        Me.cmbDefaultCountryCode.FormattingEnabled = True
        Me.cmbDefaultCountryCode.Location = New System.Drawing.Point(128, 120)
        Me.cmbDefaultCountryCode.Name = "cmbDefaultCountryCode"
        Me.cmbDefaultCountryCode.Size = New System.Drawing.Size(210, 21)
        Me.cmbDefaultCountryCode.TabIndex = 25
        '
        'lblDefaultCountryCode
        '
        Me.lblDefaultCountryCode.AutoSize = True
        Me.lblDefaultCountryCode.Location = New System.Drawing.Point(15, 123)
        Me.lblDefaultCountryCode.Name = "lblDefaultCountryCode"
        Me.lblDefaultCountryCode.Size = New System.Drawing.Size(111, 13)
        Me.lblDefaultCountryCode.TabIndex = 48
        Me.lblDefaultCountryCode.Text = "Default Country Code:"
        '
        'lblMessagesPerHourPerUser
        '
        Me.lblMessagesPerHourPerUser.AutoSize = True
        Me.lblMessagesPerHourPerUser.Location = New System.Drawing.Point(185, 92)
        Me.lblMessagesPerHourPerUser.Name = "lblMessagesPerHourPerUser"
        Me.lblMessagesPerHourPerUser.Size = New System.Drawing.Size(118, 13)
        Me.lblMessagesPerHourPerUser.TabIndex = 46
        Me.lblMessagesPerHourPerUser.Text = "Messages / hour / user"
        '
        'lblSMSRetrySendLimit
        '
        Me.lblSMSRetrySendLimit.AutoSize = True
        Me.lblSMSRetrySendLimit.Location = New System.Drawing.Point(15, 92)
        Me.lblSMSRetrySendLimit.Name = "lblSMSRetrySendLimit"
        Me.lblSMSRetrySendLimit.Size = New System.Drawing.Size(87, 13)
        Me.lblSMSRetrySendLimit.TabIndex = 30
        Me.lblSMSRetrySendLimit.Text = "Retry Send Limit:"
        '
        'nudSMSMessagesPerHour
        '
        Me.nudSMSMessagesPerHour.Location = New System.Drawing.Point(128, 90)
        Me.nudSMSMessagesPerHour.Name = "nudSMSMessagesPerHour"
        Me.nudSMSMessagesPerHour.Size = New System.Drawing.Size(55, 20)
        Me.nudSMSMessagesPerHour.TabIndex = 24
        '
        'lblFromInfo
        '
        Me.lblFromInfo.AutoSize = True
        Me.lblFromInfo.Location = New System.Drawing.Point(15, 61)
        Me.lblFromInfo.Name = "lblFromInfo"
        Me.lblFromInfo.Size = New System.Drawing.Size(54, 13)
        Me.lblFromInfo.TabIndex = 26
        Me.lblFromInfo.Text = "From Info:"
        '
        'txtFromInfo
        '
        Me.txtFromInfo.Location = New System.Drawing.Point(128, 58)
        Me.txtFromInfo.Name = "txtFromInfo"
        Me.txtFromInfo.Size = New System.Drawing.Size(210, 20)
        Me.txtFromInfo.TabIndex = 23
        '
        'chkOverwritePrevious
        '
        Me.chkOverwritePrevious.AutoSize = True
        Me.chkOverwritePrevious.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkOverwritePrevious.Location = New System.Drawing.Point(17, 27)
        Me.chkOverwritePrevious.Name = "chkOverwritePrevious"
        Me.chkOverwritePrevious.Size = New System.Drawing.Size(165, 18)
        Me.chkOverwritePrevious.TabIndex = 21
        Me.chkOverwritePrevious.Text = "Overwrite previous message"
        Me.chkOverwritePrevious.UseVisualStyleBackColor = True
        '
        'tipUsername
        '
        Me.tipUsername.AutoPopDelay = 5000
        Me.tipUsername.InitialDelay = 200
        Me.tipUsername.IsBalloon = True
        Me.tipUsername.ReshowDelay = 100
        '
        'tipFromInfo
        '
        Me.tipFromInfo.AutoPopDelay = 5000
        Me.tipFromInfo.InitialDelay = 200
        Me.tipFromInfo.IsBalloon = True
        Me.tipFromInfo.ReshowDelay = 100
        '
        'tipDefaultCountyCode
        '
        Me.tipDefaultCountyCode.AutoPopDelay = 10000
        Me.tipDefaultCountyCode.InitialDelay = 200
        Me.tipDefaultCountyCode.IsBalloon = True
        Me.tipDefaultCountyCode.ReshowDelay = 100
        '
        'MMCSettingsPropertiesSMSDeliveryForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.rgbSMSMessageOptions)
        Me.Controls.Add(Me.rgbSMSDeliveryProvider)
        Me.Name = "MMCSettingsPropertiesSMSDeliveryForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.rgbSMSDeliveryProvider.ResumeLayout(False)
        Me.rgbSMSDeliveryProvider.PerformLayout()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.rgbSMSMessageOptions.ResumeLayout(False)
        Me.rgbSMSMessageOptions.PerformLayout()
        CType(Me.nudSMSMessagesPerHour, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents rgbSMSDeliveryProvider As GroupBox
    Friend WithEvents lblProvider As Label
    Friend WithEvents lblSMSPassword As Label
    Friend WithEvents lblSMSUsername As Label
    Friend WithEvents txtSMSUsername As TextBox
    Friend WithEvents txtSMSPassword As TextBox
    Friend WithEvents erpProvider As ErrorProvider
    Friend WithEvents chkUseSSL As CheckBox
    Friend WithEvents cmbProvider As ComboBox
    Friend WithEvents chkEnableFlash As CheckBox
    Friend WithEvents rgbSMSMessageOptions As GroupBox
    Friend WithEvents chkOverwritePrevious As CheckBox
    Friend WithEvents lblFromInfo As Label
    Friend WithEvents txtFromInfo As TextBox
    Friend WithEvents lnkWebSite As LinkLabel
    Friend WithEvents lblSMSRetrySendLimit As Label
    Friend WithEvents nudSMSMessagesPerHour As NumericUpDown
    Friend WithEvents lblMessagesPerHourPerUser As Label
    Friend WithEvents tipUsername As ToolTip
    Friend WithEvents cmdSendTestSMS As Button
    Friend WithEvents tipFromInfo As ToolTip
    Friend WithEvents cmbDefaultCountryCode As ComboBox
    Friend WithEvents lblDefaultCountryCode As Label
    Friend WithEvents tipDefaultCountyCode As ToolTip
End Class
