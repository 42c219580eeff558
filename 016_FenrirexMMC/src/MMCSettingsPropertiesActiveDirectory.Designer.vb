<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCSettingsPropertiesActiveDirectory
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
        Me.grpADPassthroughGroup = New System.Windows.Forms.GroupBox()
        Me.chkEnableADPassthrough = New System.Windows.Forms.CheckBox()
        Me.cmdADPassthroughBrowse = New System.Windows.Forms.Button()
        Me.txtADPassthrough = New System.Windows.Forms.TextBox()
        Me.grpADCustomAttributeLookups = New System.Windows.Forms.GroupBox()
        Me.chkEnableADEmailAddressCustomAttributeLookup = New System.Windows.Forms.CheckBox()
        Me.cmbADEmailAddressCustomAttributeLookup = New System.Windows.Forms.ComboBox()
        Me.chkEnableADUsernameCustomAttributeLookup = New System.Windows.Forms.CheckBox()
        Me.cmbADUsernameCustomAttributeLookup = New System.Windows.Forms.ComboBox()
        Me.grpADoptions = New System.Windows.Forms.GroupBox()
        Me.chkRequirePrivateMobile = New System.Windows.Forms.CheckBox()
        Me.chkEnablePasswordVault = New System.Windows.Forms.CheckBox()
        Me.lblDays = New System.Windows.Forms.Label()
        Me.lblRandomisePeriod = New System.Windows.Forms.Label()
        Me.nudRandomisePeriod = New System.Windows.Forms.NumericUpDown()
        Me.chkRandomiseAdPasswordEnforced = New System.Windows.Forms.CheckBox()
        Me.cmdRunNow = New System.Windows.Forms.Button()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpADPassthroughGroup.SuspendLayout()
        Me.grpADCustomAttributeLookups.SuspendLayout()
        Me.grpADoptions.SuspendLayout()
        CType(Me.nudRandomisePeriod, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'erpProvider
        '
        Me.erpProvider.ContainerControl = Me
        '
        'grpADPassthroughGroup
        '
        Me.grpADPassthroughGroup.Controls.Add(Me.chkEnableADPassthrough)
        Me.grpADPassthroughGroup.Controls.Add(Me.cmdADPassthroughBrowse)
        Me.grpADPassthroughGroup.Controls.Add(Me.txtADPassthrough)
        Me.grpADPassthroughGroup.Location = New System.Drawing.Point(12, 159)
        Me.grpADPassthroughGroup.Name = "grpADPassthroughGroup"
        Me.grpADPassthroughGroup.Size = New System.Drawing.Size(354, 88)
        Me.grpADPassthroughGroup.TabIndex = 20
        Me.grpADPassthroughGroup.TabStop = False
        Me.grpADPassthroughGroup.Text = "AD Passthrough Authentication"
        '
        'chkEnableADPassthrough
        '
        Me.chkEnableADPassthrough.AutoSize = True
        Me.chkEnableADPassthrough.Location = New System.Drawing.Point(17, 27)
        Me.chkEnableADPassthrough.Name = "chkEnableADPassthrough"
        Me.chkEnableADPassthrough.Size = New System.Drawing.Size(270, 17)
        Me.chkEnableADPassthrough.TabIndex = 21
        Me.chkEnableADPassthrough.Text = "Enable Active Directory Passthrough Authentication"
        Me.chkEnableADPassthrough.UseVisualStyleBackColor = True
        '
        'cmdADPassthroughBrowse
        '
        Me.cmdADPassthroughBrowse.Location = New System.Drawing.Point(263, 51)
        Me.cmdADPassthroughBrowse.Name = "cmdADPassthroughBrowse"
        Me.cmdADPassthroughBrowse.Size = New System.Drawing.Size(75, 23)
        Me.cmdADPassthroughBrowse.TabIndex = 23
        Me.cmdADPassthroughBrowse.Text = "Browse..."
        Me.cmdADPassthroughBrowse.UseVisualStyleBackColor = True
        '
        'txtADPassthrough
        '
        Me.txtADPassthrough.BackColor = System.Drawing.SystemColors.Window
        Me.txtADPassthrough.Location = New System.Drawing.Point(17, 53)
        Me.txtADPassthrough.Name = "txtADPassthrough"
        Me.txtADPassthrough.ReadOnly = True
        Me.txtADPassthrough.Size = New System.Drawing.Size(237, 20)
        Me.txtADPassthrough.TabIndex = 22
        '
        'grpADCustomAttributeLookups
        '
        Me.grpADCustomAttributeLookups.Controls.Add(Me.chkEnableADEmailAddressCustomAttributeLookup)
        Me.grpADCustomAttributeLookups.Controls.Add(Me.cmbADEmailAddressCustomAttributeLookup)
        Me.grpADCustomAttributeLookups.Controls.Add(Me.chkEnableADUsernameCustomAttributeLookup)
        Me.grpADCustomAttributeLookups.Controls.Add(Me.cmbADUsernameCustomAttributeLookup)
        Me.grpADCustomAttributeLookups.Location = New System.Drawing.Point(12, 253)
        Me.grpADCustomAttributeLookups.Name = "grpADCustomAttributeLookups"
        Me.grpADCustomAttributeLookups.Size = New System.Drawing.Size(354, 88)
        Me.grpADCustomAttributeLookups.TabIndex = 30
        Me.grpADCustomAttributeLookups.TabStop = False
        Me.grpADCustomAttributeLookups.Text = "AD Custom Attribute Lookups"
        '
        'chkEnableADEmailAddressCustomAttributeLookup
        '
        Me.chkEnableADEmailAddressCustomAttributeLookup.AutoSize = True
        Me.chkEnableADEmailAddressCustomAttributeLookup.Location = New System.Drawing.Point(17, 52)
        Me.chkEnableADEmailAddressCustomAttributeLookup.Name = "chkEnableADEmailAddressCustomAttributeLookup"
        Me.chkEnableADEmailAddressCustomAttributeLookup.Size = New System.Drawing.Size(147, 17)
        Me.chkEnableADEmailAddressCustomAttributeLookup.TabIndex = 33
        Me.chkEnableADEmailAddressCustomAttributeLookup.Text = "Secondary email address:"
        Me.chkEnableADEmailAddressCustomAttributeLookup.UseVisualStyleBackColor = True
        '
        'cmbADEmailAddressCustomAttributeLookup
        '
        Me.cmbADEmailAddressCustomAttributeLookup.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.cmbADEmailAddressCustomAttributeLookup.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cmbADEmailAddressCustomAttributeLookup.FormattingEnabled = True
        Me.cmbADEmailAddressCustomAttributeLookup.Location = New System.Drawing.Point(179, 50)
        Me.cmbADEmailAddressCustomAttributeLookup.Name = "cmbADEmailAddressCustomAttributeLookup"
        Me.cmbADEmailAddressCustomAttributeLookup.Size = New System.Drawing.Size(159, 21)
        Me.cmbADEmailAddressCustomAttributeLookup.TabIndex = 34
        '
        'chkEnableADUsernameCustomAttributeLookup
        '
        Me.chkEnableADUsernameCustomAttributeLookup.AutoSize = True
        Me.chkEnableADUsernameCustomAttributeLookup.Location = New System.Drawing.Point(17, 27)
        Me.chkEnableADUsernameCustomAttributeLookup.Name = "chkEnableADUsernameCustomAttributeLookup"
        Me.chkEnableADUsernameCustomAttributeLookup.Size = New System.Drawing.Size(126, 17)
        Me.chkEnableADUsernameCustomAttributeLookup.TabIndex = 31
        Me.chkEnableADUsernameCustomAttributeLookup.Text = "Additional Username:"
        Me.chkEnableADUsernameCustomAttributeLookup.UseVisualStyleBackColor = True
        '
        'cmbADUsernameCustomAttributeLookup
        '
        Me.cmbADUsernameCustomAttributeLookup.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.cmbADUsernameCustomAttributeLookup.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cmbADUsernameCustomAttributeLookup.FormattingEnabled = True
        Me.cmbADUsernameCustomAttributeLookup.Location = New System.Drawing.Point(179, 25)
        Me.cmbADUsernameCustomAttributeLookup.Name = "cmbADUsernameCustomAttributeLookup"
        Me.cmbADUsernameCustomAttributeLookup.Size = New System.Drawing.Size(159, 21)
        Me.cmbADUsernameCustomAttributeLookup.TabIndex = 32
        '
        'grpADoptions
        '
        Me.grpADoptions.Controls.Add(Me.chkRequirePrivateMobile)
        Me.grpADoptions.Controls.Add(Me.chkEnablePasswordVault)
        Me.grpADoptions.Controls.Add(Me.lblDays)
        Me.grpADoptions.Controls.Add(Me.lblRandomisePeriod)
        Me.grpADoptions.Controls.Add(Me.nudRandomisePeriod)
        Me.grpADoptions.Controls.Add(Me.chkRandomiseAdPasswordEnforced)
        Me.grpADoptions.Controls.Add(Me.cmdRunNow)
        Me.grpADoptions.Location = New System.Drawing.Point(12, 15)
        Me.grpADoptions.Name = "grpADoptions"
        Me.grpADoptions.Size = New System.Drawing.Size(354, 138)
        Me.grpADoptions.TabIndex = 10
        Me.grpADoptions.TabStop = False
        Me.grpADoptions.Text = "AD Options"
        '
        'chkRequirePrivateMobile
        '
        Me.chkRequirePrivateMobile.AutoSize = True
        Me.chkRequirePrivateMobile.Location = New System.Drawing.Point(17, 108)
        Me.chkRequirePrivateMobile.Name = "chkRequirePrivateMobile"
        Me.chkRequirePrivateMobile.Size = New System.Drawing.Size(207, 17)
        Me.chkRequirePrivateMobile.TabIndex = 15
        Me.chkRequirePrivateMobile.Text = "Require private mobile phone numbers"
        Me.chkRequirePrivateMobile.UseVisualStyleBackColor = True
        '
        'chkEnablePasswordVault
        '
        Me.chkEnablePasswordVault.AutoSize = True
        Me.chkEnablePasswordVault.Location = New System.Drawing.Point(17, 27)
        Me.chkEnablePasswordVault.Name = "chkEnablePasswordVault"
        Me.chkEnablePasswordVault.Size = New System.Drawing.Size(187, 17)
        Me.chkEnablePasswordVault.TabIndex = 11
        Me.chkEnablePasswordVault.Text = "Enable Fenrirex Password Vault"
        Me.chkEnablePasswordVault.UseVisualStyleBackColor = True
        '
        'lblDays
        '
        Me.lblDays.AutoSize = True
        Me.lblDays.Location = New System.Drawing.Point(225, 81)
        Me.lblDays.Name = "lblDays"
        Me.lblDays.Size = New System.Drawing.Size(29, 13)
        Me.lblDays.TabIndex = 18
        Me.lblDays.Text = "days"
        '
        'lblRandomisePeriod
        '
        Me.lblRandomisePeriod.AutoSize = True
        Me.lblRandomisePeriod.Location = New System.Drawing.Point(15, 81)
        Me.lblRandomisePeriod.Name = "lblRandomisePeriod"
        Me.lblRandomisePeriod.Size = New System.Drawing.Size(164, 13)
        Me.lblRandomisePeriod.TabIndex = 17
        Me.lblRandomisePeriod.Text = "Randomise AD Passwords every:"
        '
        'nudRandomisePeriod
        '
        Me.nudRandomisePeriod.Location = New System.Drawing.Point(179, 79)
        Me.nudRandomisePeriod.Maximum = New Decimal(New Integer() {365, 0, 0, 0})
        Me.nudRandomisePeriod.Name = "nudRandomisePeriod"
        Me.nudRandomisePeriod.Size = New System.Drawing.Size(44, 20)
        Me.nudRandomisePeriod.TabIndex = 13
        '
        'chkRandomiseAdPasswordEnforced
        '
        Me.chkRandomiseAdPasswordEnforced.AutoSize = True
        Me.chkRandomiseAdPasswordEnforced.Location = New System.Drawing.Point(17, 54)
        Me.chkRandomiseAdPasswordEnforced.Name = "chkRandomiseAdPasswordEnforced"
        Me.chkRandomiseAdPasswordEnforced.Size = New System.Drawing.Size(323, 17)
        Me.chkRandomiseAdPasswordEnforced.TabIndex = 12
        Me.chkRandomiseAdPasswordEnforced.Text = "Enforce random password when changed (Requires DC Agent)"
        Me.chkRandomiseAdPasswordEnforced.UseVisualStyleBackColor = True
        '
        'cmdRunNow
        '
        Me.cmdRunNow.Location = New System.Drawing.Point(263, 77)
        Me.cmdRunNow.Name = "cmdRunNow"
        Me.cmdRunNow.Size = New System.Drawing.Size(75, 23)
        Me.cmdRunNow.TabIndex = 14
        Me.cmdRunNow.Text = "Run Now"
        Me.cmdRunNow.UseVisualStyleBackColor = True
        '
        'MMCSettingsPropertiesActiveDirectory
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpADoptions)
        Me.Controls.Add(Me.grpADCustomAttributeLookups)
        Me.Controls.Add(Me.grpADPassthroughGroup)
        Me.Name = "MMCSettingsPropertiesActiveDirectory"
        Me.Size = New System.Drawing.Size(378, 354)
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpADPassthroughGroup.ResumeLayout(False)
        Me.grpADPassthroughGroup.PerformLayout()
        Me.grpADCustomAttributeLookups.ResumeLayout(False)
        Me.grpADCustomAttributeLookups.PerformLayout()
        Me.grpADoptions.ResumeLayout(False)
        Me.grpADoptions.PerformLayout()
        CType(Me.nudRandomisePeriod, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents erpProvider As System.Windows.Forms.ErrorProvider
    Friend WithEvents grpADPassthroughGroup As System.Windows.Forms.GroupBox
    Friend WithEvents chkEnableADPassthrough As CheckBox
    Friend WithEvents cmdADPassthroughBrowse As Button
    Friend WithEvents txtADPassthrough As TextBox
    Friend WithEvents grpADCustomAttributeLookups As System.Windows.Forms.GroupBox
    Friend WithEvents chkEnableADUsernameCustomAttributeLookup As System.Windows.Forms.CheckBox
    Friend WithEvents cmbADUsernameCustomAttributeLookup As System.Windows.Forms.ComboBox
    Friend WithEvents grpADoptions As System.Windows.Forms.GroupBox
    Friend WithEvents chkRandomiseAdPasswordEnforced As System.Windows.Forms.CheckBox
    Friend WithEvents cmdRunNow As System.Windows.Forms.Button
    Friend WithEvents lblRandomisePeriod As System.Windows.Forms.Label
    Friend WithEvents nudRandomisePeriod As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblDays As System.Windows.Forms.Label
    Friend WithEvents chkEnablePasswordVault As CheckBox
    Friend WithEvents chkEnableADEmailAddressCustomAttributeLookup As CheckBox
    Friend WithEvents cmbADEmailAddressCustomAttributeLookup As ComboBox
    Friend WithEvents chkRequirePrivateMobile As CheckBox
End Class
