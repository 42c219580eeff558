<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MMCSettingsPropertiesAlerts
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
        Me.erpProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.grpAccountAndLicenceAlerts = New System.Windows.Forms.GroupBox()
        Me.nudDormantMfaAccountDays = New System.Windows.Forms.NumericUpDown()
        Me.lblDays3 = New System.Windows.Forms.Label()
        Me.lblMfaAccountDormantFor = New System.Windows.Forms.Label()
        Me.chkLicenceEventsAdmin = New System.Windows.Forms.CheckBox()
        Me.chkMfaDeviceChangeManager = New System.Windows.Forms.CheckBox()
        Me.chkMfaDeviceChangeUser = New System.Windows.Forms.CheckBox()
        Me.chkMfaDeviceChangeAdmin = New System.Windows.Forms.CheckBox()
        Me.lblMfaAccountLockedOut = New System.Windows.Forms.Label()
        Me.chkMfaAccountLockedOutManager = New System.Windows.Forms.CheckBox()
        Me.chkMfaAccountLockedOutUser = New System.Windows.Forms.CheckBox()
        Me.chkMfaAccountLockedOutAdmin = New System.Windows.Forms.CheckBox()
        Me.lblMfaDeviceChange = New System.Windows.Forms.Label()
        Me.nudDormantAdAccountDays = New System.Windows.Forms.NumericUpDown()
        Me.lblDays2 = New System.Windows.Forms.Label()
        Me.lblAdAccountDormantFor = New System.Windows.Forms.Label()
        Me.chkAdDormantManager = New System.Windows.Forms.CheckBox()
        Me.chkAdDormantUser = New System.Windows.Forms.CheckBox()
        Me.chkAdDormantAdmin = New System.Windows.Forms.CheckBox()
        Me.chkMfaDormantManager = New System.Windows.Forms.CheckBox()
        Me.chkMfaDormantUser = New System.Windows.Forms.CheckBox()
        Me.chkMfaDormantAdmin = New System.Windows.Forms.CheckBox()
        Me.lblLicenceEvents = New System.Windows.Forms.Label()
        Me.lblUser1 = New System.Windows.Forms.Label()
        Me.lblManager1 = New System.Windows.Forms.Label()
        Me.lblAdmin1 = New System.Windows.Forms.Label()
        Me.nudAdPasswordExpiresDays = New System.Windows.Forms.NumericUpDown()
        Me.lblDays1 = New System.Windows.Forms.Label()
        Me.chkAdPasswordExpiresWithinManager = New System.Windows.Forms.CheckBox()
        Me.chkAdPasswordExpiresWithinUser = New System.Windows.Forms.CheckBox()
        Me.chkAdPasswordExpiresWithinAdmin = New System.Windows.Forms.CheckBox()
        Me.lblPasswordExpiresWithin = New System.Windows.Forms.Label()
        Me.grpAdPasswordAlerts = New System.Windows.Forms.GroupBox()
        Me.chkSharedPasswordManager = New System.Windows.Forms.CheckBox()
        Me.chkSharedPasswordUser = New System.Windows.Forms.CheckBox()
        Me.chkSharedPasswordAdmin = New System.Windows.Forms.CheckBox()
        Me.chkBreachedPasswordManager = New System.Windows.Forms.CheckBox()
        Me.chkBreachedPasswordUser = New System.Windows.Forms.CheckBox()
        Me.chkBreachedPasswordAdmin = New System.Windows.Forms.CheckBox()
        Me.lblSharedPassword = New System.Windows.Forms.Label()
        Me.lblBreachedPassword = New System.Windows.Forms.Label()
        Me.lblUser2 = New System.Windows.Forms.Label()
        Me.lblManager2 = New System.Windows.Forms.Label()
        Me.lblAdmin2 = New System.Windows.Forms.Label()
        Me.AlertToolTip = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpAccountAndLicenceAlerts.SuspendLayout()
        CType(Me.nudDormantMfaAccountDays, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudDormantAdAccountDays, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudAdPasswordExpiresDays, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpAdPasswordAlerts.SuspendLayout()
        Me.SuspendLayout()
        '
        'erpProvider
        '
        Me.erpProvider.ContainerControl = Me
        '
        'grpAccountAndLicenceAlerts
        '
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.nudDormantMfaAccountDays)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.lblDays3)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.lblMfaAccountDormantFor)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.chkLicenceEventsAdmin)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.chkMfaDeviceChangeManager)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.chkMfaDeviceChangeUser)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.chkMfaDeviceChangeAdmin)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.lblMfaAccountLockedOut)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.chkMfaAccountLockedOutManager)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.chkMfaAccountLockedOutUser)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.chkMfaAccountLockedOutAdmin)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.lblMfaDeviceChange)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.nudDormantAdAccountDays)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.lblDays2)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.lblAdAccountDormantFor)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.chkAdDormantManager)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.chkAdDormantUser)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.chkAdDormantAdmin)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.chkMfaDormantManager)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.chkMfaDormantUser)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.chkMfaDormantAdmin)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.lblLicenceEvents)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.lblUser1)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.lblManager1)
        Me.grpAccountAndLicenceAlerts.Controls.Add(Me.lblAdmin1)
        Me.grpAccountAndLicenceAlerts.Location = New System.Drawing.Point(12, 152)
        Me.grpAccountAndLicenceAlerts.Name = "grpAccountAndLicenceAlerts"
        Me.grpAccountAndLicenceAlerts.Size = New System.Drawing.Size(354, 189)
        Me.grpAccountAndLicenceAlerts.TabIndex = 30
        Me.grpAccountAndLicenceAlerts.TabStop = False
        Me.grpAccountAndLicenceAlerts.Text = "Account and Licence Alerts"
        '
        'nudDormantMfaAccountDays
        '
        Me.nudDormantMfaAccountDays.Location = New System.Drawing.Point(145, 69)
        Me.nudDormantMfaAccountDays.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.nudDormantMfaAccountDays.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudDormantMfaAccountDays.Name = "nudDormantMfaAccountDays"
        Me.nudDormantMfaAccountDays.Size = New System.Drawing.Size(43, 20)
        Me.nudDormantMfaAccountDays.TabIndex = 35
        Me.nudDormantMfaAccountDays.Value = New Decimal(New Integer() {180, 0, 0, 0})
        '
        'lblDays3
        '
        Me.lblDays3.AutoSize = True
        Me.lblDays3.Location = New System.Drawing.Point(190, 72)
        Me.lblDays3.Name = "lblDays3"
        Me.lblDays3.Size = New System.Drawing.Size(32, 13)
        Me.lblDays3.TabIndex = 54
        Me.lblDays3.Text = "days:"
        '
        'lblMfaAccountDormantFor
        '
        Me.lblMfaAccountDormantFor.AutoSize = True
        Me.lblMfaAccountDormantFor.Location = New System.Drawing.Point(15, 72)
        Me.lblMfaAccountDormantFor.Name = "lblMfaAccountDormantFor"
        Me.lblMfaAccountDormantFor.Size = New System.Drawing.Size(127, 13)
        Me.lblMfaAccountDormantFor.TabIndex = 53
        Me.lblMfaAccountDormantFor.Text = "MFA account dormant for"
        '
        'chkLicenceEventsAdmin
        '
        Me.chkLicenceEventsAdmin.AutoSize = True
        Me.chkLicenceEventsAdmin.Location = New System.Drawing.Point(243, 155)
        Me.chkLicenceEventsAdmin.Name = "chkLicenceEventsAdmin"
        Me.chkLicenceEventsAdmin.Size = New System.Drawing.Size(15, 14)
        Me.chkLicenceEventsAdmin.TabIndex = 45
        Me.chkLicenceEventsAdmin.UseVisualStyleBackColor = True
        '
        'chkMfaDeviceChangeManager
        '
        Me.chkMfaDeviceChangeManager.AutoSize = True
        Me.chkMfaDeviceChangeManager.Location = New System.Drawing.Point(317, 127)
        Me.chkMfaDeviceChangeManager.Name = "chkMfaDeviceChangeManager"
        Me.chkMfaDeviceChangeManager.Size = New System.Drawing.Size(15, 14)
        Me.chkMfaDeviceChangeManager.TabIndex = 44
        Me.chkMfaDeviceChangeManager.UseVisualStyleBackColor = True
        '
        'chkMfaDeviceChangeUser
        '
        Me.chkMfaDeviceChangeUser.AutoSize = True
        Me.chkMfaDeviceChangeUser.Location = New System.Drawing.Point(280, 127)
        Me.chkMfaDeviceChangeUser.Name = "chkMfaDeviceChangeUser"
        Me.chkMfaDeviceChangeUser.Size = New System.Drawing.Size(15, 14)
        Me.chkMfaDeviceChangeUser.TabIndex = 43
        Me.chkMfaDeviceChangeUser.UseVisualStyleBackColor = True
        '
        'chkMfaDeviceChangeAdmin
        '
        Me.chkMfaDeviceChangeAdmin.AutoSize = True
        Me.chkMfaDeviceChangeAdmin.Location = New System.Drawing.Point(243, 127)
        Me.chkMfaDeviceChangeAdmin.Name = "chkMfaDeviceChangeAdmin"
        Me.chkMfaDeviceChangeAdmin.Size = New System.Drawing.Size(15, 14)
        Me.chkMfaDeviceChangeAdmin.TabIndex = 42
        Me.chkMfaDeviceChangeAdmin.UseVisualStyleBackColor = True
        '
        'lblMfaAccountLockedOut
        '
        Me.lblMfaAccountLockedOut.AutoSize = True
        Me.lblMfaAccountLockedOut.Location = New System.Drawing.Point(15, 100)
        Me.lblMfaAccountLockedOut.Name = "lblMfaAccountLockedOut"
        Me.lblMfaAccountLockedOut.Size = New System.Drawing.Size(127, 13)
        Me.lblMfaAccountLockedOut.TabIndex = 45
        Me.lblMfaAccountLockedOut.Text = "MFA account locked out:"
        '
        'chkMfaAccountLockedOutManager
        '
        Me.chkMfaAccountLockedOutManager.AutoSize = True
        Me.chkMfaAccountLockedOutManager.Location = New System.Drawing.Point(317, 99)
        Me.chkMfaAccountLockedOutManager.Name = "chkMfaAccountLockedOutManager"
        Me.chkMfaAccountLockedOutManager.Size = New System.Drawing.Size(15, 14)
        Me.chkMfaAccountLockedOutManager.TabIndex = 41
        Me.chkMfaAccountLockedOutManager.UseVisualStyleBackColor = True
        '
        'chkMfaAccountLockedOutUser
        '
        Me.chkMfaAccountLockedOutUser.AutoSize = True
        Me.chkMfaAccountLockedOutUser.Location = New System.Drawing.Point(280, 99)
        Me.chkMfaAccountLockedOutUser.Name = "chkMfaAccountLockedOutUser"
        Me.chkMfaAccountLockedOutUser.Size = New System.Drawing.Size(15, 14)
        Me.chkMfaAccountLockedOutUser.TabIndex = 40
        Me.chkMfaAccountLockedOutUser.UseVisualStyleBackColor = True
        '
        'chkMfaAccountLockedOutAdmin
        '
        Me.chkMfaAccountLockedOutAdmin.AutoSize = True
        Me.chkMfaAccountLockedOutAdmin.Location = New System.Drawing.Point(243, 99)
        Me.chkMfaAccountLockedOutAdmin.Name = "chkMfaAccountLockedOutAdmin"
        Me.chkMfaAccountLockedOutAdmin.Size = New System.Drawing.Size(15, 14)
        Me.chkMfaAccountLockedOutAdmin.TabIndex = 39
        Me.chkMfaAccountLockedOutAdmin.UseVisualStyleBackColor = True
        '
        'lblMfaDeviceChange
        '
        Me.lblMfaDeviceChange.AutoSize = True
        Me.lblMfaDeviceChange.Location = New System.Drawing.Point(15, 128)
        Me.lblMfaDeviceChange.Name = "lblMfaDeviceChange"
        Me.lblMfaDeviceChange.Size = New System.Drawing.Size(186, 13)
        Me.lblMfaDeviceChange.TabIndex = 41
        Me.lblMfaDeviceChange.Text = "MFA device change on user account:"
        '
        'nudDormantAdAccountDays
        '
        Me.nudDormantAdAccountDays.Location = New System.Drawing.Point(145, 41)
        Me.nudDormantAdAccountDays.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.nudDormantAdAccountDays.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudDormantAdAccountDays.Name = "nudDormantAdAccountDays"
        Me.nudDormantAdAccountDays.Size = New System.Drawing.Size(43, 20)
        Me.nudDormantAdAccountDays.TabIndex = 31
        Me.nudDormantAdAccountDays.Value = New Decimal(New Integer() {180, 0, 0, 0})
        '
        'lblDays2
        '
        Me.lblDays2.AutoSize = True
        Me.lblDays2.Location = New System.Drawing.Point(190, 44)
        Me.lblDays2.Name = "lblDays2"
        Me.lblDays2.Size = New System.Drawing.Size(32, 13)
        Me.lblDays2.TabIndex = 39
        Me.lblDays2.Text = "days:"
        '
        'lblAdAccountDormantFor
        '
        Me.lblAdAccountDormantFor.AutoSize = True
        Me.lblAdAccountDormantFor.Location = New System.Drawing.Point(15, 44)
        Me.lblAdAccountDormantFor.Name = "lblAdAccountDormantFor"
        Me.lblAdAccountDormantFor.Size = New System.Drawing.Size(120, 13)
        Me.lblAdAccountDormantFor.TabIndex = 38
        Me.lblAdAccountDormantFor.Text = "AD account dormant for"
        '
        'chkAdDormantManager
        '
        Me.chkAdDormantManager.AutoSize = True
        Me.chkAdDormantManager.Location = New System.Drawing.Point(317, 43)
        Me.chkAdDormantManager.Name = "chkAdDormantManager"
        Me.chkAdDormantManager.Size = New System.Drawing.Size(15, 14)
        Me.chkAdDormantManager.TabIndex = 34
        Me.chkAdDormantManager.UseVisualStyleBackColor = True
        '
        'chkAdDormantUser
        '
        Me.chkAdDormantUser.AutoSize = True
        Me.chkAdDormantUser.Location = New System.Drawing.Point(280, 43)
        Me.chkAdDormantUser.Name = "chkAdDormantUser"
        Me.chkAdDormantUser.Size = New System.Drawing.Size(15, 14)
        Me.chkAdDormantUser.TabIndex = 33
        Me.chkAdDormantUser.UseVisualStyleBackColor = True
        '
        'chkAdDormantAdmin
        '
        Me.chkAdDormantAdmin.AutoSize = True
        Me.chkAdDormantAdmin.Location = New System.Drawing.Point(243, 43)
        Me.chkAdDormantAdmin.Name = "chkAdDormantAdmin"
        Me.chkAdDormantAdmin.Size = New System.Drawing.Size(15, 14)
        Me.chkAdDormantAdmin.TabIndex = 32
        Me.chkAdDormantAdmin.UseVisualStyleBackColor = True
        '
        'chkMfaDormantManager
        '
        Me.chkMfaDormantManager.AutoSize = True
        Me.chkMfaDormantManager.Location = New System.Drawing.Point(317, 71)
        Me.chkMfaDormantManager.Name = "chkMfaDormantManager"
        Me.chkMfaDormantManager.Size = New System.Drawing.Size(15, 14)
        Me.chkMfaDormantManager.TabIndex = 38
        Me.chkMfaDormantManager.UseVisualStyleBackColor = True
        '
        'chkMfaDormantUser
        '
        Me.chkMfaDormantUser.AutoSize = True
        Me.chkMfaDormantUser.Location = New System.Drawing.Point(280, 71)
        Me.chkMfaDormantUser.Name = "chkMfaDormantUser"
        Me.chkMfaDormantUser.Size = New System.Drawing.Size(15, 14)
        Me.chkMfaDormantUser.TabIndex = 37
        Me.chkMfaDormantUser.UseVisualStyleBackColor = True
        '
        'chkMfaDormantAdmin
        '
        Me.chkMfaDormantAdmin.AutoSize = True
        Me.chkMfaDormantAdmin.Location = New System.Drawing.Point(243, 71)
        Me.chkMfaDormantAdmin.Name = "chkMfaDormantAdmin"
        Me.chkMfaDormantAdmin.Size = New System.Drawing.Size(15, 14)
        Me.chkMfaDormantAdmin.TabIndex = 36
        Me.chkMfaDormantAdmin.UseVisualStyleBackColor = True
        '
        'lblLicenceEvents
        '
        Me.lblLicenceEvents.AutoSize = True
        Me.lblLicenceEvents.Location = New System.Drawing.Point(15, 156)
        Me.lblLicenceEvents.Name = "lblLicenceEvents"
        Me.lblLicenceEvents.Size = New System.Drawing.Size(83, 13)
        Me.lblLicenceEvents.TabIndex = 30
        Me.lblLicenceEvents.Text = "Licence events:"
        '
        'lblUser1
        '
        Me.lblUser1.AutoSize = True
        Me.lblUser1.Location = New System.Drawing.Point(272, 20)
        Me.lblUser1.Name = "lblUser1"
        Me.lblUser1.Size = New System.Drawing.Size(29, 13)
        Me.lblUser1.TabIndex = 1
        Me.lblUser1.Text = "User"
        '
        'lblManager1
        '
        Me.lblManager1.AutoSize = True
        Me.lblManager1.Location = New System.Drawing.Point(302, 20)
        Me.lblManager1.Name = "lblManager1"
        Me.lblManager1.Size = New System.Drawing.Size(49, 13)
        Me.lblManager1.TabIndex = 14
        Me.lblManager1.Text = "Manager"
        '
        'lblAdmin1
        '
        Me.lblAdmin1.AutoSize = True
        Me.lblAdmin1.Location = New System.Drawing.Point(233, 20)
        Me.lblAdmin1.Name = "lblAdmin1"
        Me.lblAdmin1.Size = New System.Drawing.Size(36, 13)
        Me.lblAdmin1.TabIndex = 11
        Me.lblAdmin1.Text = "Admin"
        '
        'nudAdPasswordExpiresDays
        '
        Me.nudAdPasswordExpiresDays.Location = New System.Drawing.Point(145, 97)
        Me.nudAdPasswordExpiresDays.Maximum = New Decimal(New Integer() {99, 0, 0, 0})
        Me.nudAdPasswordExpiresDays.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudAdPasswordExpiresDays.Name = "nudAdPasswordExpiresDays"
        Me.nudAdPasswordExpiresDays.Size = New System.Drawing.Size(43, 20)
        Me.nudAdPasswordExpiresDays.TabIndex = 17
        Me.nudAdPasswordExpiresDays.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'lblDays1
        '
        Me.lblDays1.AutoSize = True
        Me.lblDays1.Location = New System.Drawing.Point(190, 100)
        Me.lblDays1.Name = "lblDays1"
        Me.lblDays1.Size = New System.Drawing.Size(32, 13)
        Me.lblDays1.TabIndex = 28
        Me.lblDays1.Text = "days:"
        '
        'chkAdPasswordExpiresWithinManager
        '
        Me.chkAdPasswordExpiresWithinManager.AutoSize = True
        Me.chkAdPasswordExpiresWithinManager.Location = New System.Drawing.Point(317, 99)
        Me.chkAdPasswordExpiresWithinManager.Name = "chkAdPasswordExpiresWithinManager"
        Me.chkAdPasswordExpiresWithinManager.Size = New System.Drawing.Size(15, 14)
        Me.chkAdPasswordExpiresWithinManager.TabIndex = 20
        Me.chkAdPasswordExpiresWithinManager.UseVisualStyleBackColor = True
        '
        'chkAdPasswordExpiresWithinUser
        '
        Me.chkAdPasswordExpiresWithinUser.AutoSize = True
        Me.chkAdPasswordExpiresWithinUser.Location = New System.Drawing.Point(280, 99)
        Me.chkAdPasswordExpiresWithinUser.Name = "chkAdPasswordExpiresWithinUser"
        Me.chkAdPasswordExpiresWithinUser.Size = New System.Drawing.Size(15, 14)
        Me.chkAdPasswordExpiresWithinUser.TabIndex = 19
        Me.chkAdPasswordExpiresWithinUser.UseVisualStyleBackColor = True
        '
        'chkAdPasswordExpiresWithinAdmin
        '
        Me.chkAdPasswordExpiresWithinAdmin.AutoSize = True
        Me.chkAdPasswordExpiresWithinAdmin.Location = New System.Drawing.Point(243, 99)
        Me.chkAdPasswordExpiresWithinAdmin.Name = "chkAdPasswordExpiresWithinAdmin"
        Me.chkAdPasswordExpiresWithinAdmin.Size = New System.Drawing.Size(15, 14)
        Me.chkAdPasswordExpiresWithinAdmin.TabIndex = 18
        Me.chkAdPasswordExpiresWithinAdmin.UseVisualStyleBackColor = True
        '
        'lblPasswordExpiresWithin
        '
        Me.lblPasswordExpiresWithin.AutoSize = True
        Me.lblPasswordExpiresWithin.Location = New System.Drawing.Point(15, 100)
        Me.lblPasswordExpiresWithin.Name = "lblPasswordExpiresWithin"
        Me.lblPasswordExpiresWithin.Size = New System.Drawing.Size(119, 13)
        Me.lblPasswordExpiresWithin.TabIndex = 24
        Me.lblPasswordExpiresWithin.Text = "Password expires within"
        '
        'grpAdPasswordAlerts
        '
        Me.grpAdPasswordAlerts.Controls.Add(Me.chkSharedPasswordManager)
        Me.grpAdPasswordAlerts.Controls.Add(Me.chkSharedPasswordUser)
        Me.grpAdPasswordAlerts.Controls.Add(Me.chkSharedPasswordAdmin)
        Me.grpAdPasswordAlerts.Controls.Add(Me.chkBreachedPasswordManager)
        Me.grpAdPasswordAlerts.Controls.Add(Me.chkBreachedPasswordUser)
        Me.grpAdPasswordAlerts.Controls.Add(Me.chkBreachedPasswordAdmin)
        Me.grpAdPasswordAlerts.Controls.Add(Me.lblSharedPassword)
        Me.grpAdPasswordAlerts.Controls.Add(Me.lblBreachedPassword)
        Me.grpAdPasswordAlerts.Controls.Add(Me.lblUser2)
        Me.grpAdPasswordAlerts.Controls.Add(Me.lblManager2)
        Me.grpAdPasswordAlerts.Controls.Add(Me.lblAdmin2)
        Me.grpAdPasswordAlerts.Controls.Add(Me.lblPasswordExpiresWithin)
        Me.grpAdPasswordAlerts.Controls.Add(Me.chkAdPasswordExpiresWithinAdmin)
        Me.grpAdPasswordAlerts.Controls.Add(Me.chkAdPasswordExpiresWithinUser)
        Me.grpAdPasswordAlerts.Controls.Add(Me.chkAdPasswordExpiresWithinManager)
        Me.grpAdPasswordAlerts.Controls.Add(Me.lblDays1)
        Me.grpAdPasswordAlerts.Controls.Add(Me.nudAdPasswordExpiresDays)
        Me.grpAdPasswordAlerts.Location = New System.Drawing.Point(12, 15)
        Me.grpAdPasswordAlerts.Name = "grpAdPasswordAlerts"
        Me.grpAdPasswordAlerts.Size = New System.Drawing.Size(354, 131)
        Me.grpAdPasswordAlerts.TabIndex = 10
        Me.grpAdPasswordAlerts.TabStop = False
        Me.grpAdPasswordAlerts.Text = "Active Directory Password Alerts"
        '
        'chkSharedPasswordManager
        '
        Me.chkSharedPasswordManager.AutoSize = True
        Me.chkSharedPasswordManager.Location = New System.Drawing.Point(317, 71)
        Me.chkSharedPasswordManager.Name = "chkSharedPasswordManager"
        Me.chkSharedPasswordManager.Size = New System.Drawing.Size(15, 14)
        Me.chkSharedPasswordManager.TabIndex = 16
        Me.chkSharedPasswordManager.UseVisualStyleBackColor = True
        '
        'chkSharedPasswordUser
        '
        Me.chkSharedPasswordUser.AutoSize = True
        Me.chkSharedPasswordUser.Location = New System.Drawing.Point(280, 71)
        Me.chkSharedPasswordUser.Name = "chkSharedPasswordUser"
        Me.chkSharedPasswordUser.Size = New System.Drawing.Size(15, 14)
        Me.chkSharedPasswordUser.TabIndex = 15
        Me.chkSharedPasswordUser.UseVisualStyleBackColor = True
        '
        'chkSharedPasswordAdmin
        '
        Me.chkSharedPasswordAdmin.AutoSize = True
        Me.chkSharedPasswordAdmin.Location = New System.Drawing.Point(243, 71)
        Me.chkSharedPasswordAdmin.Name = "chkSharedPasswordAdmin"
        Me.chkSharedPasswordAdmin.Size = New System.Drawing.Size(15, 14)
        Me.chkSharedPasswordAdmin.TabIndex = 14
        Me.chkSharedPasswordAdmin.UseVisualStyleBackColor = True
        '
        'chkBreachedPasswordManager
        '
        Me.chkBreachedPasswordManager.AutoSize = True
        Me.chkBreachedPasswordManager.Location = New System.Drawing.Point(317, 43)
        Me.chkBreachedPasswordManager.Name = "chkBreachedPasswordManager"
        Me.chkBreachedPasswordManager.Size = New System.Drawing.Size(15, 14)
        Me.chkBreachedPasswordManager.TabIndex = 13
        Me.chkBreachedPasswordManager.UseVisualStyleBackColor = True
        '
        'chkBreachedPasswordUser
        '
        Me.chkBreachedPasswordUser.AutoSize = True
        Me.chkBreachedPasswordUser.Location = New System.Drawing.Point(280, 43)
        Me.chkBreachedPasswordUser.Name = "chkBreachedPasswordUser"
        Me.chkBreachedPasswordUser.Size = New System.Drawing.Size(15, 14)
        Me.chkBreachedPasswordUser.TabIndex = 12
        Me.chkBreachedPasswordUser.UseVisualStyleBackColor = True
        '
        'chkBreachedPasswordAdmin
        '
        Me.chkBreachedPasswordAdmin.AutoSize = True
        Me.chkBreachedPasswordAdmin.Location = New System.Drawing.Point(243, 43)
        Me.chkBreachedPasswordAdmin.Name = "chkBreachedPasswordAdmin"
        Me.chkBreachedPasswordAdmin.Size = New System.Drawing.Size(15, 14)
        Me.chkBreachedPasswordAdmin.TabIndex = 11
        Me.chkBreachedPasswordAdmin.UseVisualStyleBackColor = True
        '
        'lblSharedPassword
        '
        Me.lblSharedPassword.AutoSize = True
        Me.lblSharedPassword.Location = New System.Drawing.Point(15, 72)
        Me.lblSharedPassword.Name = "lblSharedPassword"
        Me.lblSharedPassword.Size = New System.Drawing.Size(122, 13)
        Me.lblSharedPassword.TabIndex = 17
        Me.lblSharedPassword.Text = "Shared password found:"
        '
        'lblBreachedPassword
        '
        Me.lblBreachedPassword.AutoSize = True
        Me.lblBreachedPassword.Location = New System.Drawing.Point(15, 44)
        Me.lblBreachedPassword.Name = "lblBreachedPassword"
        Me.lblBreachedPassword.Size = New System.Drawing.Size(134, 13)
        Me.lblBreachedPassword.TabIndex = 16
        Me.lblBreachedPassword.Text = "Breached password found:"
        '
        'lblUser2
        '
        Me.lblUser2.AutoSize = True
        Me.lblUser2.Location = New System.Drawing.Point(272, 20)
        Me.lblUser2.Name = "lblUser2"
        Me.lblUser2.Size = New System.Drawing.Size(29, 13)
        Me.lblUser2.TabIndex = 15
        Me.lblUser2.Text = "User"
        '
        'lblManager2
        '
        Me.lblManager2.AutoSize = True
        Me.lblManager2.Location = New System.Drawing.Point(302, 20)
        Me.lblManager2.Name = "lblManager2"
        Me.lblManager2.Size = New System.Drawing.Size(49, 13)
        Me.lblManager2.TabIndex = 14
        Me.lblManager2.Text = "Manager"
        '
        'lblAdmin2
        '
        Me.lblAdmin2.AutoSize = True
        Me.lblAdmin2.Location = New System.Drawing.Point(233, 20)
        Me.lblAdmin2.Name = "lblAdmin2"
        Me.lblAdmin2.Size = New System.Drawing.Size(36, 13)
        Me.lblAdmin2.TabIndex = 13
        Me.lblAdmin2.Text = "Admin"
        '
        'MMCSettingsPropertiesAlerts
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpAdPasswordAlerts)
        Me.Controls.Add(Me.grpAccountAndLicenceAlerts)
        Me.Name = "MMCSettingsPropertiesAlerts"
        Me.Size = New System.Drawing.Size(378, 354)
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpAccountAndLicenceAlerts.ResumeLayout(False)
        Me.grpAccountAndLicenceAlerts.PerformLayout()
        CType(Me.nudDormantMfaAccountDays, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudDormantAdAccountDays, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudAdPasswordExpiresDays, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpAdPasswordAlerts.ResumeLayout(False)
        Me.grpAdPasswordAlerts.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents erpProvider As System.Windows.Forms.ErrorProvider
    Friend WithEvents grpAccountAndLicenceAlerts As System.Windows.Forms.GroupBox
    Friend WithEvents lblUser1 As System.Windows.Forms.Label
    Friend WithEvents lblManager1 As System.Windows.Forms.Label
    Friend WithEvents lblAdmin1 As System.Windows.Forms.Label
    Friend WithEvents chkAdPasswordExpiresWithinManager As System.Windows.Forms.CheckBox
    Friend WithEvents chkAdPasswordExpiresWithinUser As System.Windows.Forms.CheckBox
    Friend WithEvents chkAdPasswordExpiresWithinAdmin As System.Windows.Forms.CheckBox
    Friend WithEvents lblPasswordExpiresWithin As System.Windows.Forms.Label
    Friend WithEvents chkAdDormantManager As System.Windows.Forms.CheckBox
    Friend WithEvents chkAdDormantUser As System.Windows.Forms.CheckBox
    Friend WithEvents chkAdDormantAdmin As System.Windows.Forms.CheckBox
    Friend WithEvents chkMfaDormantManager As System.Windows.Forms.CheckBox
    Friend WithEvents chkMfaDormantUser As System.Windows.Forms.CheckBox
    Friend WithEvents chkMfaDormantAdmin As System.Windows.Forms.CheckBox
    Friend WithEvents lblLicenceEvents As System.Windows.Forms.Label
    Friend WithEvents nudAdPasswordExpiresDays As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblDays1 As System.Windows.Forms.Label
    Friend WithEvents nudDormantAdAccountDays As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblDays2 As System.Windows.Forms.Label
    Friend WithEvents lblAdAccountDormantFor As System.Windows.Forms.Label
    Friend WithEvents grpAdPasswordAlerts As System.Windows.Forms.GroupBox
    Friend WithEvents chkSharedPasswordManager As System.Windows.Forms.CheckBox
    Friend WithEvents chkSharedPasswordUser As System.Windows.Forms.CheckBox
    Friend WithEvents chkSharedPasswordAdmin As System.Windows.Forms.CheckBox
    Friend WithEvents chkBreachedPasswordManager As System.Windows.Forms.CheckBox
    Friend WithEvents chkBreachedPasswordUser As System.Windows.Forms.CheckBox
    Friend WithEvents chkBreachedPasswordAdmin As System.Windows.Forms.CheckBox
    Friend WithEvents lblSharedPassword As System.Windows.Forms.Label
    Friend WithEvents lblBreachedPassword As System.Windows.Forms.Label
    Friend WithEvents lblUser2 As System.Windows.Forms.Label
    Friend WithEvents lblManager2 As System.Windows.Forms.Label
    Friend WithEvents lblAdmin2 As System.Windows.Forms.Label
    Friend WithEvents nudDormantMfaAccountDays As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblDays3 As System.Windows.Forms.Label
    Friend WithEvents lblMfaAccountDormantFor As System.Windows.Forms.Label
    Friend WithEvents chkLicenceEventsAdmin As System.Windows.Forms.CheckBox
    Friend WithEvents chkMfaDeviceChangeManager As System.Windows.Forms.CheckBox
    Friend WithEvents chkMfaDeviceChangeUser As System.Windows.Forms.CheckBox
    Friend WithEvents chkMfaDeviceChangeAdmin As System.Windows.Forms.CheckBox
    Friend WithEvents lblMfaAccountLockedOut As System.Windows.Forms.Label
    Friend WithEvents chkMfaAccountLockedOutManager As System.Windows.Forms.CheckBox
    Friend WithEvents chkMfaAccountLockedOutUser As System.Windows.Forms.CheckBox
    Friend WithEvents chkMfaAccountLockedOutAdmin As System.Windows.Forms.CheckBox
    Friend WithEvents lblMfaDeviceChange As System.Windows.Forms.Label
    Friend WithEvents AlertToolTip As System.Windows.Forms.ToolTip
End Class
