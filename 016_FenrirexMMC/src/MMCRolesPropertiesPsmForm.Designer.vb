<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MMCRolesPropertiesPsmForm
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

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.grpRemediationAndAlertsExclusionUsers = New System.Windows.Forms.GroupBox()
        Me.chkEnableRemediationAndAlertsExclusionGroup = New System.Windows.Forms.CheckBox()
        Me.cmdRemediationAndAlertsExclusionBrowse = New System.Windows.Forms.Button()
        Me.txtRemediationAndAlertsExclusionGroup = New System.Windows.Forms.TextBox()
        Me.lblRemediationAndAlertsExclusionText = New System.Windows.Forms.Label()
        Me.grpPsmUsers = New System.Windows.Forms.GroupBox()
        Me.chkEnablePsmUsersGroup = New System.Windows.Forms.CheckBox()
        Me.cmdPsmUsersBrowse = New System.Windows.Forms.Button()
        Me.txtPsmUsersGroup = New System.Windows.Forms.TextBox()
        Me.lblPasswordPolicyText = New System.Windows.Forms.Label()
        Me.grpRemediationAndAlertsExclusionUsers.SuspendLayout()
        Me.grpPsmUsers.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpRemediationAndAlertsExclusionUsers
        '
        Me.grpRemediationAndAlertsExclusionUsers.Controls.Add(Me.chkEnableRemediationAndAlertsExclusionGroup)
        Me.grpRemediationAndAlertsExclusionUsers.Controls.Add(Me.cmdRemediationAndAlertsExclusionBrowse)
        Me.grpRemediationAndAlertsExclusionUsers.Controls.Add(Me.txtRemediationAndAlertsExclusionGroup)
        Me.grpRemediationAndAlertsExclusionUsers.Controls.Add(Me.lblRemediationAndAlertsExclusionText)
        Me.grpRemediationAndAlertsExclusionUsers.Location = New System.Drawing.Point(12, 181)
        Me.grpRemediationAndAlertsExclusionUsers.Name = "grpRemediationAndAlertsExclusionUsers"
        Me.grpRemediationAndAlertsExclusionUsers.Size = New System.Drawing.Size(354, 160)
        Me.grpRemediationAndAlertsExclusionUsers.TabIndex = 20
        Me.grpRemediationAndAlertsExclusionUsers.TabStop = False
        Me.grpRemediationAndAlertsExclusionUsers.Text = "Remediation and Alerts Exclusion"
        '
        'chkEnableRemediationAndAlertsExclusionGroup
        '
        Me.chkEnableRemediationAndAlertsExclusionGroup.AutoSize = True
        Me.chkEnableRemediationAndAlertsExclusionGroup.Location = New System.Drawing.Point(17, 28)
        Me.chkEnableRemediationAndAlertsExclusionGroup.Name = "chkEnableRemediationAndAlertsExclusionGroup"
        Me.chkEnableRemediationAndAlertsExclusionGroup.Size = New System.Drawing.Size(249, 17)
        Me.chkEnableRemediationAndAlertsExclusionGroup.TabIndex = 21
        Me.chkEnableRemediationAndAlertsExclusionGroup.Text = "Enable Remediation and Alerts Exclusion group"
        Me.chkEnableRemediationAndAlertsExclusionGroup.UseVisualStyleBackColor = True
        '
        'cmdRemediationAndAlertsExclusionBrowse
        '
        Me.cmdRemediationAndAlertsExclusionBrowse.Location = New System.Drawing.Point(262, 124)
        Me.cmdRemediationAndAlertsExclusionBrowse.Name = "cmdRemediationAndAlertsExclusionBrowse"
        Me.cmdRemediationAndAlertsExclusionBrowse.Size = New System.Drawing.Size(75, 23)
        Me.cmdRemediationAndAlertsExclusionBrowse.TabIndex = 23
        Me.cmdRemediationAndAlertsExclusionBrowse.Text = "Browse..."
        Me.cmdRemediationAndAlertsExclusionBrowse.UseVisualStyleBackColor = True
        '
        'txtRemediationAndAlertsExclusionGroup
        '
        Me.txtRemediationAndAlertsExclusionGroup.BackColor = System.Drawing.SystemColors.Window
        Me.txtRemediationAndAlertsExclusionGroup.Location = New System.Drawing.Point(17, 98)
        Me.txtRemediationAndAlertsExclusionGroup.Name = "txtRemediationAndAlertsExclusionGroup"
        Me.txtRemediationAndAlertsExclusionGroup.ReadOnly = True
        Me.txtRemediationAndAlertsExclusionGroup.Size = New System.Drawing.Size(320, 20)
        Me.txtRemediationAndAlertsExclusionGroup.TabIndex = 22
        '
        'lblRemediationAndAlertsExclusionText
        '
        Me.lblRemediationAndAlertsExclusionText.Location = New System.Drawing.Point(14, 54)
        Me.lblRemediationAndAlertsExclusionText.Name = "lblRemediationAndAlertsExclusionText"
        Me.lblRemediationAndAlertsExclusionText.Size = New System.Drawing.Size(323, 27)
        Me.lblRemediationAndAlertsExclusionText.TabIndex = 2
        Me.lblRemediationAndAlertsExclusionText.Text = "Remediation and Alerts will not be actioned, however, real-time policy checks wil" &
    "l still apply when a password is changed."
        '
        'grpPsmUsers
        '
        Me.grpPsmUsers.Controls.Add(Me.chkEnablePsmUsersGroup)
        Me.grpPsmUsers.Controls.Add(Me.cmdPsmUsersBrowse)
        Me.grpPsmUsers.Controls.Add(Me.txtPsmUsersGroup)
        Me.grpPsmUsers.Controls.Add(Me.lblPasswordPolicyText)
        Me.grpPsmUsers.Location = New System.Drawing.Point(12, 15)
        Me.grpPsmUsers.Name = "grpPsmUsers"
        Me.grpPsmUsers.Size = New System.Drawing.Size(354, 160)
        Me.grpPsmUsers.TabIndex = 10
        Me.grpPsmUsers.TabStop = False
        Me.grpPsmUsers.Text = "Password Security Management Users"
        '
        'chkEnablePsmUsersGroup
        '
        Me.chkEnablePsmUsersGroup.AutoSize = True
        Me.chkEnablePsmUsersGroup.Location = New System.Drawing.Point(17, 28)
        Me.chkEnablePsmUsersGroup.Name = "chkEnablePsmUsersGroup"
        Me.chkEnablePsmUsersGroup.Size = New System.Drawing.Size(274, 17)
        Me.chkEnablePsmUsersGroup.TabIndex = 11
        Me.chkEnablePsmUsersGroup.Text = "Enable Password Security Management Users group"
        Me.chkEnablePsmUsersGroup.UseVisualStyleBackColor = True
        '
        'cmdPsmUsersBrowse
        '
        Me.cmdPsmUsersBrowse.Location = New System.Drawing.Point(262, 124)
        Me.cmdPsmUsersBrowse.Name = "cmdPsmUsersBrowse"
        Me.cmdPsmUsersBrowse.Size = New System.Drawing.Size(75, 23)
        Me.cmdPsmUsersBrowse.TabIndex = 13
        Me.cmdPsmUsersBrowse.Text = "Browse..."
        Me.cmdPsmUsersBrowse.UseVisualStyleBackColor = True
        '
        'txtPsmUsersGroup
        '
        Me.txtPsmUsersGroup.BackColor = System.Drawing.SystemColors.Window
        Me.txtPsmUsersGroup.Location = New System.Drawing.Point(17, 98)
        Me.txtPsmUsersGroup.Name = "txtPsmUsersGroup"
        Me.txtPsmUsersGroup.ReadOnly = True
        Me.txtPsmUsersGroup.Size = New System.Drawing.Size(320, 20)
        Me.txtPsmUsersGroup.TabIndex = 12
        '
        'lblPasswordPolicyText
        '
        Me.lblPasswordPolicyText.Location = New System.Drawing.Point(14, 54)
        Me.lblPasswordPolicyText.Name = "lblPasswordPolicyText"
        Me.lblPasswordPolicyText.Size = New System.Drawing.Size(323, 27)
        Me.lblPasswordPolicyText.TabIndex = 2
        Me.lblPasswordPolicyText.Text = "Provide PSM protection to members of the group only, otherwise, all enabled user " &
    "accounts in the AD Forest will be protected."
        '
        'MMCRolesPropertiesPsmForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpPsmUsers)
        Me.Controls.Add(Me.grpRemediationAndAlertsExclusionUsers)
        Me.Name = "MMCRolesPropertiesPsmForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.grpRemediationAndAlertsExclusionUsers.ResumeLayout(False)
        Me.grpRemediationAndAlertsExclusionUsers.PerformLayout()
        Me.grpPsmUsers.ResumeLayout(False)
        Me.grpPsmUsers.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpRemediationAndAlertsExclusionUsers As System.Windows.Forms.GroupBox
    Friend WithEvents lblRemediationAndAlertsExclusionText As System.Windows.Forms.Label
    Friend WithEvents txtRemediationAndAlertsExclusionGroup As System.Windows.Forms.TextBox
    Friend WithEvents cmdRemediationAndAlertsExclusionBrowse As System.Windows.Forms.Button
    Friend WithEvents chkEnableRemediationAndAlertsExclusionGroup As System.Windows.Forms.CheckBox
    Friend WithEvents grpPsmUsers As System.Windows.Forms.GroupBox
    Friend WithEvents chkEnablePsmUsersGroup As System.Windows.Forms.CheckBox
    Friend WithEvents cmdPsmUsersBrowse As System.Windows.Forms.Button
    Friend WithEvents txtPsmUsersGroup As System.Windows.Forms.TextBox
    Friend WithEvents lblPasswordPolicyText As System.Windows.Forms.Label
End Class
