Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class MMCSettingsPropertiesWebPortalForm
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
        Me.chkSspAllowResetAdPassword = New System.Windows.Forms.CheckBox()
        Me.chkSspAllowUnlockMasterAccount = New System.Windows.Forms.CheckBox()
        Me.rgbSspUserActions = New System.Windows.Forms.GroupBox()
        Me.chkSspAllowTokenDeviceChange = New System.Windows.Forms.CheckBox()
        Me.chkSspAllowMobilePhoneUpdate = New System.Windows.Forms.CheckBox()
        Me.chkSspUnlockMasterAccountOnPasswordReset = New System.Windows.Forms.CheckBox()
        Me.txtSspUrl = New System.Windows.Forms.TextBox()
        Me.lblSspPublicUrl = New System.Windows.Forms.Label()
        Me.erpProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.grpSspLogonPage = New System.Windows.Forms.GroupBox()
        Me.chkSspPasswordResetEmail = New System.Windows.Forms.CheckBox()
        Me.chkSspPasswordResetSms = New System.Windows.Forms.CheckBox()
        Me.lblSspPasswordResetMethod = New System.Windows.Forms.Label()
        Me.chkSspDevicelessMfa = New System.Windows.Forms.CheckBox()
        Me.cmbSspTechnology = New System.Windows.Forms.ComboBox()
        Me.lblSspTechnology = New System.Windows.Forms.Label()
        Me.grpWmpLogonPage = New System.Windows.Forms.GroupBox()
        Me.chkWmpDevicelessMfa = New System.Windows.Forms.CheckBox()
        Me.cmbWmpTechnology = New System.Windows.Forms.ComboBox()
        Me.lblWmpTechnology = New System.Windows.Forms.Label()
        Me.rgbSspUserActions.SuspendLayout()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpSspLogonPage.SuspendLayout()
        Me.grpWmpLogonPage.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkSspAllowResetAdPassword
        '
        Me.chkSspAllowResetAdPassword.AutoSize = True
        Me.chkSspAllowResetAdPassword.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkSspAllowResetAdPassword.Location = New System.Drawing.Point(17, 27)
        Me.chkSspAllowResetAdPassword.Name = "chkSspAllowResetAdPassword"
        Me.chkSspAllowResetAdPassword.Size = New System.Drawing.Size(127, 18)
        Me.chkSspAllowResetAdPassword.TabIndex = 21
        Me.chkSspAllowResetAdPassword.Text = "Reset AD Password"
        Me.chkSspAllowResetAdPassword.UseVisualStyleBackColor = True
        '
        'chkSspAllowUnlockMasterAccount
        '
        Me.chkSspAllowUnlockMasterAccount.AutoSize = True
        Me.chkSspAllowUnlockMasterAccount.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkSspAllowUnlockMasterAccount.Location = New System.Drawing.Point(194, 27)
        Me.chkSspAllowUnlockMasterAccount.Name = "chkSspAllowUnlockMasterAccount"
        Me.chkSspAllowUnlockMasterAccount.Size = New System.Drawing.Size(127, 18)
        Me.chkSspAllowUnlockMasterAccount.TabIndex = 22
        Me.chkSspAllowUnlockMasterAccount.Text = "Unlock AD Account"
        Me.chkSspAllowUnlockMasterAccount.UseVisualStyleBackColor = True
        '
        'rgbSspUserActions
        '
        Me.rgbSspUserActions.Controls.Add(Me.chkSspAllowTokenDeviceChange)
        Me.rgbSspUserActions.Controls.Add(Me.chkSspAllowMobilePhoneUpdate)
        Me.rgbSspUserActions.Controls.Add(Me.chkSspUnlockMasterAccountOnPasswordReset)
        Me.rgbSspUserActions.Controls.Add(Me.chkSspAllowUnlockMasterAccount)
        Me.rgbSspUserActions.Controls.Add(Me.chkSspAllowResetAdPassword)
        Me.rgbSspUserActions.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rgbSspUserActions.Location = New System.Drawing.Point(12, 136)
        Me.rgbSspUserActions.Name = "rgbSspUserActions"
        Me.rgbSspUserActions.Size = New System.Drawing.Size(354, 141)
        Me.rgbSspUserActions.TabIndex = 20
        Me.rgbSspUserActions.TabStop = False
        Me.rgbSspUserActions.Text = "Self Service Portal Allowed User Actions"
        '
        'chkSspAllowTokenDeviceChange
        '
        Me.chkSspAllowTokenDeviceChange.AutoSize = True
        Me.chkSspAllowTokenDeviceChange.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkSspAllowTokenDeviceChange.Location = New System.Drawing.Point(17, 111)
        Me.chkSspAllowTokenDeviceChange.Name = "chkSspAllowTokenDeviceChange"
        Me.chkSspAllowTokenDeviceChange.Size = New System.Drawing.Size(176, 18)
        Me.chkSspAllowTokenDeviceChange.TabIndex = 25
        Me.chkSspAllowTokenDeviceChange.Text = "Add / Remove Token devices"
        Me.chkSspAllowTokenDeviceChange.UseVisualStyleBackColor = True
        '
        'chkSspAllowMobilePhoneUpdate
        '
        Me.chkSspAllowMobilePhoneUpdate.AutoSize = True
        Me.chkSspAllowMobilePhoneUpdate.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkSspAllowMobilePhoneUpdate.Location = New System.Drawing.Point(17, 83)
        Me.chkSspAllowMobilePhoneUpdate.Name = "chkSspAllowMobilePhoneUpdate"
        Me.chkSspAllowMobilePhoneUpdate.Size = New System.Drawing.Size(219, 18)
        Me.chkSspAllowMobilePhoneUpdate.TabIndex = 24
        Me.chkSspAllowMobilePhoneUpdate.Text = "Change Mobile / Cellular phone number"
        Me.chkSspAllowMobilePhoneUpdate.UseVisualStyleBackColor = True
        '
        'chkSspUnlockMasterAccountOnPasswordReset
        '
        Me.chkSspUnlockMasterAccountOnPasswordReset.AutoSize = True
        Me.chkSspUnlockMasterAccountOnPasswordReset.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkSspUnlockMasterAccountOnPasswordReset.Location = New System.Drawing.Point(37, 55)
        Me.chkSspUnlockMasterAccountOnPasswordReset.Name = "chkSspUnlockMasterAccountOnPasswordReset"
        Me.chkSspUnlockMasterAccountOnPasswordReset.Size = New System.Drawing.Size(239, 18)
        Me.chkSspUnlockMasterAccountOnPasswordReset.TabIndex = 23
        Me.chkSspUnlockMasterAccountOnPasswordReset.Text = "&Auto unlock AD Account on password reset"
        Me.chkSspUnlockMasterAccountOnPasswordReset.UseVisualStyleBackColor = True
        '
        'txtSspUrl
        '
        Me.txtSspUrl.BackColor = System.Drawing.SystemColors.Window
        Me.txtSspUrl.Location = New System.Drawing.Point(116, 24)
        Me.txtSspUrl.Name = "txtSspUrl"
        Me.txtSspUrl.Size = New System.Drawing.Size(223, 20)
        Me.txtSspUrl.TabIndex = 11
        '
        'lblSspPublicUrl
        '
        Me.lblSspPublicUrl.AutoSize = True
        Me.lblSspPublicUrl.Location = New System.Drawing.Point(15, 27)
        Me.lblSspPublicUrl.Name = "lblSspPublicUrl"
        Me.lblSspPublicUrl.Size = New System.Drawing.Size(64, 13)
        Me.lblSspPublicUrl.TabIndex = 24
        Me.lblSspPublicUrl.Text = "Public URL:"
        '
        'erpProvider
        '
        Me.erpProvider.ContainerControl = Me
        '
        'grpSspLogonPage
        '
        Me.grpSspLogonPage.Controls.Add(Me.chkSspPasswordResetEmail)
        Me.grpSspLogonPage.Controls.Add(Me.chkSspPasswordResetSms)
        Me.grpSspLogonPage.Controls.Add(Me.lblSspPasswordResetMethod)
        Me.grpSspLogonPage.Controls.Add(Me.chkSspDevicelessMfa)
        Me.grpSspLogonPage.Controls.Add(Me.cmbSspTechnology)
        Me.grpSspLogonPage.Controls.Add(Me.lblSspTechnology)
        Me.grpSspLogonPage.Controls.Add(Me.txtSspUrl)
        Me.grpSspLogonPage.Controls.Add(Me.lblSspPublicUrl)
        Me.grpSspLogonPage.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grpSspLogonPage.Location = New System.Drawing.Point(12, 15)
        Me.grpSspLogonPage.Name = "grpSspLogonPage"
        Me.grpSspLogonPage.Size = New System.Drawing.Size(354, 115)
        Me.grpSspLogonPage.TabIndex = 10
        Me.grpSspLogonPage.TabStop = False
        Me.grpSspLogonPage.Text = "Self Service Portal Logon Page"
        '
        'chkSspPasswordResetEmail
        '
        Me.chkSspPasswordResetEmail.AutoSize = True
        Me.chkSspPasswordResetEmail.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkSspPasswordResetEmail.Location = New System.Drawing.Point(212, 85)
        Me.chkSspPasswordResetEmail.Name = "chkSspPasswordResetEmail"
        Me.chkSspPasswordResetEmail.Size = New System.Drawing.Size(57, 18)
        Me.chkSspPasswordResetEmail.TabIndex = 15
        Me.chkSspPasswordResetEmail.Text = "Email"
        Me.chkSspPasswordResetEmail.UseVisualStyleBackColor = True
        '
        'chkSspPasswordResetSms
        '
        Me.chkSspPasswordResetSms.AutoSize = True
        Me.chkSspPasswordResetSms.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkSspPasswordResetSms.Location = New System.Drawing.Point(116, 85)
        Me.chkSspPasswordResetSms.Name = "chkSspPasswordResetSms"
        Me.chkSspPasswordResetSms.Size = New System.Drawing.Size(87, 18)
        Me.chkSspPasswordResetSms.TabIndex = 14
        Me.chkSspPasswordResetSms.Text = "SMS / Text"
        Me.chkSspPasswordResetSms.UseVisualStyleBackColor = True
        '
        'lblSspPasswordResetMethod
        '
        Me.lblSspPasswordResetMethod.AutoSize = True
        Me.lblSspPasswordResetMethod.Location = New System.Drawing.Point(15, 87)
        Me.lblSspPasswordResetMethod.Name = "lblSspPasswordResetMethod"
        Me.lblSspPasswordResetMethod.Size = New System.Drawing.Size(99, 13)
        Me.lblSspPasswordResetMethod.TabIndex = 28
        Me.lblSspPasswordResetMethod.Text = "Password reset via:"
        '
        'chkSspDevicelessMfa
        '
        Me.chkSspDevicelessMfa.AutoSize = True
        Me.chkSspDevicelessMfa.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkSspDevicelessMfa.Location = New System.Drawing.Point(266, 55)
        Me.chkSspDevicelessMfa.Name = "chkSspDevicelessMfa"
        Me.chkSspDevicelessMfa.Size = New System.Drawing.Size(84, 18)
        Me.chkSspDevicelessMfa.TabIndex = 13
        Me.chkSspDevicelessMfa.Text = "Deviceless"
        Me.chkSspDevicelessMfa.UseVisualStyleBackColor = True
        '
        'cmbSspTechnology
        '
        Me.cmbSspTechnology.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmbSspTechnology.FormattingEnabled = True
        Me.cmbSspTechnology.Location = New System.Drawing.Point(116, 54)
        Me.cmbSspTechnology.Name = "cmbSspTechnology"
        Me.cmbSspTechnology.Size = New System.Drawing.Size(143, 21)
        Me.cmbSspTechnology.TabIndex = 12
        '
        'lblSspTechnology
        '
        Me.lblSspTechnology.AutoSize = True
        Me.lblSspTechnology.Location = New System.Drawing.Point(15, 57)
        Me.lblSspTechnology.Name = "lblSspTechnology"
        Me.lblSspTechnology.Size = New System.Drawing.Size(95, 13)
        Me.lblSspTechnology.TabIndex = 27
        Me.lblSspTechnology.Text = "Logon technology:"
        '
        'grpWmpLogonPage
        '
        Me.grpWmpLogonPage.Controls.Add(Me.chkWmpDevicelessMfa)
        Me.grpWmpLogonPage.Controls.Add(Me.cmbWmpTechnology)
        Me.grpWmpLogonPage.Controls.Add(Me.lblWmpTechnology)
        Me.grpWmpLogonPage.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grpWmpLogonPage.Location = New System.Drawing.Point(12, 283)
        Me.grpWmpLogonPage.Name = "grpWmpLogonPage"
        Me.grpWmpLogonPage.Size = New System.Drawing.Size(354, 58)
        Me.grpWmpLogonPage.TabIndex = 30
        Me.grpWmpLogonPage.TabStop = False
        Me.grpWmpLogonPage.Text = "Web Management Portal Logon Page:"
        '
        'chkWmpDevicelessMfa
        '
        Me.chkWmpDevicelessMfa.AutoSize = True
        Me.chkWmpDevicelessMfa.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkWmpDevicelessMfa.Location = New System.Drawing.Point(266, 25)
        Me.chkWmpDevicelessMfa.Name = "chkWmpDevicelessMfa"
        Me.chkWmpDevicelessMfa.Size = New System.Drawing.Size(84, 18)
        Me.chkWmpDevicelessMfa.TabIndex = 32
        Me.chkWmpDevicelessMfa.Text = "Deviceless"
        Me.chkWmpDevicelessMfa.UseVisualStyleBackColor = True
        '
        'cmbWmpTechnology
        '
        Me.cmbWmpTechnology.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmbWmpTechnology.FormattingEnabled = True
        Me.cmbWmpTechnology.Location = New System.Drawing.Point(116, 24)
        Me.cmbWmpTechnology.Name = "cmbWmpTechnology"
        Me.cmbWmpTechnology.Size = New System.Drawing.Size(143, 21)
        Me.cmbWmpTechnology.TabIndex = 31
        '
        'lblWmpTechnology
        '
        Me.lblWmpTechnology.AutoSize = True
        Me.lblWmpTechnology.Location = New System.Drawing.Point(15, 27)
        Me.lblWmpTechnology.Name = "lblWmpTechnology"
        Me.lblWmpTechnology.Size = New System.Drawing.Size(95, 13)
        Me.lblWmpTechnology.TabIndex = 27
        Me.lblWmpTechnology.Text = "Logon technology:"
        '
        'MMCSettingsPropertiesWebPortalForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpWmpLogonPage)
        Me.Controls.Add(Me.grpSspLogonPage)
        Me.Controls.Add(Me.rgbSspUserActions)
        Me.Name = "MMCSettingsPropertiesWebPortalForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.rgbSspUserActions.ResumeLayout(False)
        Me.rgbSspUserActions.PerformLayout()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpSspLogonPage.ResumeLayout(False)
        Me.grpSspLogonPage.PerformLayout()
        Me.grpWmpLogonPage.ResumeLayout(False)
        Me.grpWmpLogonPage.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents chkSspAllowResetAdPassword As CheckBox
    Friend WithEvents chkSspAllowUnlockMasterAccount As CheckBox
    Friend WithEvents rgbSspUserActions As GroupBox
    Friend WithEvents chkSspUnlockMasterAccountOnPasswordReset As CheckBox
    Friend WithEvents lblSspPublicUrl As Label
    Friend WithEvents txtSspUrl As TextBox
    Friend WithEvents erpProvider As ErrorProvider
    Friend WithEvents chkSspAllowMobilePhoneUpdate As CheckBox
    Friend WithEvents grpSspLogonPage As GroupBox
    Friend WithEvents chkSspAllowTokenDeviceChange As CheckBox
    Friend WithEvents lblSspTechnology As Label
    Friend WithEvents cmbSspTechnology As ComboBox
    Friend WithEvents lblSspPasswordResetMethod As Label
    Friend WithEvents chkSspDevicelessMfa As CheckBox
    Friend WithEvents chkSspPasswordResetEmail As CheckBox
    Friend WithEvents chkSspPasswordResetSms As CheckBox
    Friend WithEvents grpWmpLogonPage As GroupBox
    Friend WithEvents chkWmpDevicelessMfa As CheckBox
    Friend WithEvents cmbWmpTechnology As ComboBox
    Friend WithEvents lblWmpTechnology As Label
End Class
