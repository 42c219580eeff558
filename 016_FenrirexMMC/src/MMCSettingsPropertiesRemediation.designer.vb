<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCSettingsPropertiesRemediation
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
        Me.erpProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.grpEmailNotificationOptions = New System.Windows.Forms.GroupBox()
        Me.cmbAccountSharedAction = New System.Windows.Forms.ComboBox()
        Me.cmbAccountBreachedAction = New System.Windows.Forms.ComboBox()
        Me.lblDormantMfaAccount = New System.Windows.Forms.Label()
        Me.lblDays1 = New System.Windows.Forms.Label()
        Me.lblSharedPassword = New System.Windows.Forms.Label()
        Me.cmbDormantMfaAccount = New System.Windows.Forms.ComboBox()
        Me.lblBreachedPassword = New System.Windows.Forms.Label()
        Me.lblIfNotUsed1 = New System.Windows.Forms.Label()
        Me.cmbDormantAdAccount = New System.Windows.Forms.ComboBox()
        Me.nudDormantMfaAccountDays = New System.Windows.Forms.NumericUpDown()
        Me.lblDormantAdAccount = New System.Windows.Forms.Label()
        Me.lblIfNotUsed2 = New System.Windows.Forms.Label()
        Me.lblDays2 = New System.Windows.Forms.Label()
        Me.nudDormantAdAccountDays = New System.Windows.Forms.NumericUpDown()
        Me.grpRemediationAlertsExclusionGroup = New System.Windows.Forms.GroupBox()
        Me.chkEnableExclusionFilter = New System.Windows.Forms.CheckBox()
        Me.cmdRemediationExclusionBrowse = New System.Windows.Forms.Button()
        Me.txtRemediationExclusionGroup = New System.Windows.Forms.TextBox()
        Me.RemediationToolTip = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpEmailNotificationOptions.SuspendLayout()
        CType(Me.nudDormantMfaAccountDays, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudDormantAdAccountDays, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpRemediationAlertsExclusionGroup.SuspendLayout()
        Me.SuspendLayout()
        '
        'erpProvider
        '
        Me.erpProvider.ContainerControl = Me
        '
        'grpEmailNotificationOptions
        '
        Me.grpEmailNotificationOptions.Controls.Add(Me.cmbAccountSharedAction)
        Me.grpEmailNotificationOptions.Controls.Add(Me.cmbAccountBreachedAction)
        Me.grpEmailNotificationOptions.Controls.Add(Me.lblDormantMfaAccount)
        Me.grpEmailNotificationOptions.Controls.Add(Me.lblDays1)
        Me.grpEmailNotificationOptions.Controls.Add(Me.lblSharedPassword)
        Me.grpEmailNotificationOptions.Controls.Add(Me.cmbDormantMfaAccount)
        Me.grpEmailNotificationOptions.Controls.Add(Me.lblBreachedPassword)
        Me.grpEmailNotificationOptions.Controls.Add(Me.lblIfNotUsed1)
        Me.grpEmailNotificationOptions.Controls.Add(Me.cmbDormantAdAccount)
        Me.grpEmailNotificationOptions.Controls.Add(Me.nudDormantMfaAccountDays)
        Me.grpEmailNotificationOptions.Controls.Add(Me.lblDormantAdAccount)
        Me.grpEmailNotificationOptions.Controls.Add(Me.lblIfNotUsed2)
        Me.grpEmailNotificationOptions.Controls.Add(Me.lblDays2)
        Me.grpEmailNotificationOptions.Controls.Add(Me.nudDormantAdAccountDays)
        Me.grpEmailNotificationOptions.Location = New System.Drawing.Point(12, 15)
        Me.grpEmailNotificationOptions.Name = "grpEmailNotificationOptions"
        Me.grpEmailNotificationOptions.Size = New System.Drawing.Size(354, 232)
        Me.grpEmailNotificationOptions.TabIndex = 10
        Me.grpEmailNotificationOptions.TabStop = False
        Me.grpEmailNotificationOptions.Text = "Remediation Action"
        '
        'cmbAccountSharedAction
        '
        Me.cmbAccountSharedAction.FormattingEnabled = True
        Me.cmbAccountSharedAction.Items.AddRange(New Object() {"No change", "Must change password at next logon", "Account is disabled"})
        Me.cmbAccountSharedAction.Location = New System.Drawing.Point(138, 194)
        Me.cmbAccountSharedAction.Name = "cmbAccountSharedAction"
        Me.cmbAccountSharedAction.Size = New System.Drawing.Size(200, 21)
        Me.cmbAccountSharedAction.TabIndex = 16
        '
        'cmbAccountBreachedAction
        '
        Me.cmbAccountBreachedAction.FormattingEnabled = True
        Me.cmbAccountBreachedAction.Items.AddRange(New Object() {"No change", "Must change password at next logon", "Account is disabled"})
        Me.cmbAccountBreachedAction.Location = New System.Drawing.Point(138, 164)
        Me.cmbAccountBreachedAction.Name = "cmbAccountBreachedAction"
        Me.cmbAccountBreachedAction.Size = New System.Drawing.Size(200, 21)
        Me.cmbAccountBreachedAction.TabIndex = 15
        '
        'lblDormantMfaAccount
        '
        Me.lblDormantMfaAccount.AutoSize = True
        Me.lblDormantMfaAccount.Location = New System.Drawing.Point(15, 97)
        Me.lblDormantMfaAccount.Name = "lblDormantMfaAccount"
        Me.lblDormantMfaAccount.Size = New System.Drawing.Size(118, 13)
        Me.lblDormantMfaAccount.TabIndex = 55
        Me.lblDormantMfaAccount.Text = "Dormant MFA Account:"
        '
        'lblDays1
        '
        Me.lblDays1.AutoSize = True
        Me.lblDays1.Location = New System.Drawing.Point(313, 57)
        Me.lblDays1.Name = "lblDays1"
        Me.lblDays1.Size = New System.Drawing.Size(29, 13)
        Me.lblDays1.TabIndex = 28
        Me.lblDays1.Text = "days"
        '
        'lblSharedPassword
        '
        Me.lblSharedPassword.AutoSize = True
        Me.lblSharedPassword.Location = New System.Drawing.Point(15, 197)
        Me.lblSharedPassword.Name = "lblSharedPassword"
        Me.lblSharedPassword.Size = New System.Drawing.Size(93, 13)
        Me.lblSharedPassword.TabIndex = 55
        Me.lblSharedPassword.Text = "Shared Password:"
        '
        'cmbDormantMfaAccount
        '
        Me.cmbDormantMfaAccount.FormattingEnabled = True
        Me.cmbDormantMfaAccount.Items.AddRange(New Object() {"No change", "Must change knowledge at next logon", "Account is disabled"})
        Me.cmbDormantMfaAccount.Location = New System.Drawing.Point(138, 94)
        Me.cmbDormantMfaAccount.Name = "cmbDormantMfaAccount"
        Me.cmbDormantMfaAccount.Size = New System.Drawing.Size(200, 21)
        Me.cmbDormantMfaAccount.TabIndex = 13
        '
        'lblBreachedPassword
        '
        Me.lblBreachedPassword.AutoSize = True
        Me.lblBreachedPassword.Location = New System.Drawing.Point(15, 167)
        Me.lblBreachedPassword.Name = "lblBreachedPassword"
        Me.lblBreachedPassword.Size = New System.Drawing.Size(105, 13)
        Me.lblBreachedPassword.TabIndex = 55
        Me.lblBreachedPassword.Text = "Breached Password:"
        '
        'lblIfNotUsed1
        '
        Me.lblIfNotUsed1.AutoSize = True
        Me.lblIfNotUsed1.Location = New System.Drawing.Point(137, 57)
        Me.lblIfNotUsed1.Name = "lblIfNotUsed1"
        Me.lblIfNotUsed1.Size = New System.Drawing.Size(128, 13)
        Me.lblIfNotUsed1.TabIndex = 38
        Me.lblIfNotUsed1.Text = "if account not used within"
        '
        'cmbDormantAdAccount
        '
        Me.cmbDormantAdAccount.FormattingEnabled = True
        Me.cmbDormantAdAccount.Items.AddRange(New Object() {"No change", "Must change password at next logon", "Account is disabled"})
        Me.cmbDormantAdAccount.Location = New System.Drawing.Point(138, 24)
        Me.cmbDormantAdAccount.Name = "cmbDormantAdAccount"
        Me.cmbDormantAdAccount.Size = New System.Drawing.Size(200, 21)
        Me.cmbDormantAdAccount.TabIndex = 11
        '
        'nudDormantMfaAccountDays
        '
        Me.nudDormantMfaAccountDays.Location = New System.Drawing.Point(269, 124)
        Me.nudDormantMfaAccountDays.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.nudDormantMfaAccountDays.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudDormantMfaAccountDays.Name = "nudDormantMfaAccountDays"
        Me.nudDormantMfaAccountDays.Size = New System.Drawing.Size(43, 20)
        Me.nudDormantMfaAccountDays.TabIndex = 14
        Me.nudDormantMfaAccountDays.Value = New Decimal(New Integer() {180, 0, 0, 0})
        '
        'lblDormantAdAccount
        '
        Me.lblDormantAdAccount.AutoSize = True
        Me.lblDormantAdAccount.Location = New System.Drawing.Point(15, 27)
        Me.lblDormantAdAccount.Name = "lblDormantAdAccount"
        Me.lblDormantAdAccount.Size = New System.Drawing.Size(111, 13)
        Me.lblDormantAdAccount.TabIndex = 55
        Me.lblDormantAdAccount.Text = "Dormant AD Account:"
        '
        'lblIfNotUsed2
        '
        Me.lblIfNotUsed2.AutoSize = True
        Me.lblIfNotUsed2.Location = New System.Drawing.Point(138, 127)
        Me.lblIfNotUsed2.Name = "lblIfNotUsed2"
        Me.lblIfNotUsed2.Size = New System.Drawing.Size(128, 13)
        Me.lblIfNotUsed2.TabIndex = 38
        Me.lblIfNotUsed2.Text = "if account not used within"
        '
        'lblDays2
        '
        Me.lblDays2.AutoSize = True
        Me.lblDays2.Location = New System.Drawing.Point(314, 127)
        Me.lblDays2.Name = "lblDays2"
        Me.lblDays2.Size = New System.Drawing.Size(29, 13)
        Me.lblDays2.TabIndex = 28
        Me.lblDays2.Text = "days"
        '
        'nudDormantAdAccountDays
        '
        Me.nudDormantAdAccountDays.Location = New System.Drawing.Point(268, 54)
        Me.nudDormantAdAccountDays.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.nudDormantAdAccountDays.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudDormantAdAccountDays.Name = "nudDormantAdAccountDays"
        Me.nudDormantAdAccountDays.Size = New System.Drawing.Size(43, 20)
        Me.nudDormantAdAccountDays.TabIndex = 12
        Me.nudDormantAdAccountDays.Value = New Decimal(New Integer() {180, 0, 0, 0})
        '
        'grpRemediationAlertsExclusionGroup
        '
        Me.grpRemediationAlertsExclusionGroup.Controls.Add(Me.chkEnableExclusionFilter)
        Me.grpRemediationAlertsExclusionGroup.Controls.Add(Me.cmdRemediationExclusionBrowse)
        Me.grpRemediationAlertsExclusionGroup.Controls.Add(Me.txtRemediationExclusionGroup)
        Me.grpRemediationAlertsExclusionGroup.Location = New System.Drawing.Point(12, 253)
        Me.grpRemediationAlertsExclusionGroup.Name = "grpRemediationAlertsExclusionGroup"
        Me.grpRemediationAlertsExclusionGroup.Size = New System.Drawing.Size(354, 88)
        Me.grpRemediationAlertsExclusionGroup.TabIndex = 20
        Me.grpRemediationAlertsExclusionGroup.TabStop = False
        Me.grpRemediationAlertsExclusionGroup.Text = "Remediation and Alerts Exclusion Group"
        '
        'chkEnableExclusionFilter
        '
        Me.chkEnableExclusionFilter.AutoSize = True
        Me.chkEnableExclusionFilter.Location = New System.Drawing.Point(17, 27)
        Me.chkEnableExclusionFilter.Name = "chkEnableExclusionFilter"
        Me.chkEnableExclusionFilter.Size = New System.Drawing.Size(154, 17)
        Me.chkEnableExclusionFilter.TabIndex = 21
        Me.chkEnableExclusionFilter.Text = "Enable User Exclusion filter"
        Me.chkEnableExclusionFilter.UseVisualStyleBackColor = True
        '
        'cmdRemediationExclusionBrowse
        '
        Me.cmdRemediationExclusionBrowse.Location = New System.Drawing.Point(263, 51)
        Me.cmdRemediationExclusionBrowse.Name = "cmdRemediationExclusionBrowse"
        Me.cmdRemediationExclusionBrowse.Size = New System.Drawing.Size(75, 23)
        Me.cmdRemediationExclusionBrowse.TabIndex = 23
        Me.cmdRemediationExclusionBrowse.Text = "Browse..."
        Me.cmdRemediationExclusionBrowse.UseVisualStyleBackColor = True
        '
        'txtRemediationExclusionGroup
        '
        Me.txtRemediationExclusionGroup.BackColor = System.Drawing.SystemColors.Window
        Me.txtRemediationExclusionGroup.Location = New System.Drawing.Point(17, 53)
        Me.txtRemediationExclusionGroup.Name = "txtRemediationExclusionGroup"
        Me.txtRemediationExclusionGroup.ReadOnly = True
        Me.txtRemediationExclusionGroup.Size = New System.Drawing.Size(237, 20)
        Me.txtRemediationExclusionGroup.TabIndex = 22
        '
        'MMCSettingsPropertiesRemediation
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpRemediationAlertsExclusionGroup)
        Me.Controls.Add(Me.grpEmailNotificationOptions)
        Me.Name = "MMCSettingsPropertiesRemediation"
        Me.Size = New System.Drawing.Size(378, 354)
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpEmailNotificationOptions.ResumeLayout(False)
        Me.grpEmailNotificationOptions.PerformLayout()
        CType(Me.nudDormantMfaAccountDays, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudDormantAdAccountDays, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpRemediationAlertsExclusionGroup.ResumeLayout(False)
        Me.grpRemediationAlertsExclusionGroup.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents erpProvider As System.Windows.Forms.ErrorProvider
    Friend WithEvents grpEmailNotificationOptions As System.Windows.Forms.GroupBox
    Friend WithEvents lblDays2 As System.Windows.Forms.Label
    Friend WithEvents lblIfNotUsed2 As System.Windows.Forms.Label
    Friend WithEvents lblDormantAdAccount As System.Windows.Forms.Label
    Friend WithEvents cmbDormantMfaAccount As System.Windows.Forms.ComboBox
    Friend WithEvents lblDormantMfaAccount As System.Windows.Forms.Label
    Friend WithEvents nudDormantMfaAccountDays As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblIfNotUsed1 As System.Windows.Forms.Label
    Friend WithEvents lblDays1 As System.Windows.Forms.Label
    Friend WithEvents nudDormantAdAccountDays As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbAccountBreachedAction As System.Windows.Forms.ComboBox
    Friend WithEvents lblBreachedPassword As System.Windows.Forms.Label
    Friend WithEvents cmbAccountSharedAction As System.Windows.Forms.ComboBox
    Friend WithEvents lblSharedPassword As System.Windows.Forms.Label
    Friend WithEvents cmbDormantAdAccount As System.Windows.Forms.ComboBox
    Friend WithEvents grpRemediationAlertsExclusionGroup As System.Windows.Forms.GroupBox
    Friend WithEvents chkEnableExclusionFilter As System.Windows.Forms.CheckBox
    Friend WithEvents cmdRemediationExclusionBrowse As System.Windows.Forms.Button
    Friend WithEvents txtRemediationExclusionGroup As System.Windows.Forms.TextBox
    Friend WithEvents RemediationToolTip As System.Windows.Forms.ToolTip


End Class
