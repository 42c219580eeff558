' Edits which recipients get each kind of alert, and the day thresholds for expiry and dormancy
' alerts, working on one GlobalSettings instance supplied by the caller. RefreshData copies the
' settings into three day counters and a grid of Administrators, User and Manager checkboxes. It
' then disables rows whose feature is switched off by the Group Policy password policy, lacks an
' MFA or PSM licence, or has no first SMTP server. UpdateData reverses the copy, rebuilding each
' SendAlertTo flag set from the checkboxes before calling Save. The change handlers mark the
' owning property page dirty, and both RefreshData and a successful UpdateData clear that mark at
' the end, so only edits made after loading count as unsaved.
Imports Fenrirex.Core
Imports Fenrirex.Core.Licensing
Imports Fenrirex.PasswordSecurity

''' <summary>
''' This is the alert recipient page hosted by a FenrirexSettingsPropertiesAlerts property page.
''' RefreshData loads the shared GlobalSettings into the controls and disables rows according to
''' policy, licence and mail server. UpdateData writes the controls back and saves.
''' </summary>
Public Class MMCSettingsPropertiesAlerts
    Inherits UserControl

    ''' <summary>
    ''' Owning property page; only its Dirty flag is used here, set by the change handlers and
    ''' cleared after a load and after a successful save.
    ''' </summary>
    Private _propertyPage As FenrirexSettingsPropertiesAlerts
    ''' <summary>
    ''' Settings object shared with the caller; RefreshData may rewrite out-of-range day values in
    ''' it, and UpdateData overwrites every alert field and then saves it.
    ''' </summary>
    Private _globalSettings As GlobalSettings
    Private _activeDirectoryConnection As ActiveDirectoryConnection

    ''' <summary>
    ''' Recreated and reloaded on every RefreshData, so each refresh reflects the policy state at
    ''' that moment rather than a cached copy.
    ''' </summary>
    Private _gpoSettingsPasswordPolicy As PasswordSecurityPolicy

    ''' <summary>
    ''' InitializeComponent runs before the fields are assigned, so any change event raised while
    ''' the designer code builds the controls sees _propertyPage as Nothing.
    ''' </summary>
    Public Sub New(parentPropertyPage As FenrirexSettingsPropertiesAlerts, globalsettings As GlobalSettings)
        InitializeComponent()
        _activeDirectoryConnection = New ActiveDirectoryConnection
        _globalSettings = globalsettings
        _propertyPage = parentPropertyPage
    End Sub

    ''' <summary>
    ''' Fills the controls from the shared settings and then decides which rows stay usable. Licence
    ''' and SMTP checks run after the policy checks, so they can disable controls that the policy
    ''' branch has just enabled, and they replace its tooltips on the same labels.
    ''' </summary>
    Public Sub RefreshData()

        ' Assigning a NumericUpDown a Value outside Minimum to Maximum throws
        ' ArgumentOutOfRangeException, so a stored value outside the control's range is replaced
        ' with 10 days before the counters are filled below. The replacement is written into the
        ' shared settings, so the next UpdateData saves it; for example, a stored 0 under a
        ' Minimum of 1 becomes 10.
        If Me.nudAdPasswordExpiresDays.Minimum > CDec(_globalSettings.AlertAdPasswordExpiresDays) Then
            _globalSettings.AlertAdPasswordExpiresDays = 10
        End If
        If Me.nudAdPasswordExpiresDays.Maximum < CDec(_globalSettings.AlertAdPasswordExpiresDays) Then
            _globalSettings.AlertAdPasswordExpiresDays = 10
        End If

        ' Same range guard for the MFA dormancy counter, falling back to 180 days; too-low and
        ' too-high values are checked separately but get the same default.
        If Me.nudDormantMfaAccountDays.Minimum > CDec(_globalSettings.AlertDormantMfaDays) Then
            _globalSettings.AlertDormantMfaDays = 180
        End If
        If Me.nudDormantMfaAccountDays.Maximum < CDec(_globalSettings.AlertDormantMfaDays) Then
            _globalSettings.AlertDormantMfaDays = 180
        End If

        ' Same guard for AD dormancy, also defaulting to 180 days. Each default has to lie inside
        ' its control's range itself, or the assignment below still throws.
        If Me.nudDormantAdAccountDays.Minimum > CDec(_globalSettings.AlertDormantAdDays) Then
            _globalSettings.AlertDormantAdDays = 180
        End If
        If Me.nudDormantAdAccountDays.Maximum < CDec(_globalSettings.AlertDormantAdDays) Then
            _globalSettings.AlertDormantAdDays = 180
        End If

        ' Setting Value raises ValueChanged when the value differs from the current one, which
        ' marks the page dirty; the reset at the end of this method undoes that.
        Me.nudAdPasswordExpiresDays.Value = _globalSettings.AlertAdPasswordExpiresDays
        Me.nudDormantMfaAccountDays.Value = _globalSettings.AlertDormantMfaDays
        Me.nudDormantAdAccountDays.Value = _globalSettings.AlertDormantAdDays

        ' Each alert is stored as a SendAlertTo flag set, and HasFlag ticks one checkbox per
        ' recipient bit, so Administrators Or Manager ticks the Admin and Manager boxes and leaves
        ' User clear. These assignments raise CheckedChanged, which also sets Dirty until the
        ' final reset.
        chkAdPasswordExpiresWithinAdmin.Checked = _globalSettings.AlertAdPasswordExpires.HasFlag(SendAlertTo.Administrators)
        chkAdPasswordExpiresWithinUser.Checked = _globalSettings.AlertAdPasswordExpires.HasFlag(SendAlertTo.User)
        chkAdPasswordExpiresWithinManager.Checked = _globalSettings.AlertAdPasswordExpires.HasFlag(SendAlertTo.Manager)

        chkAdDormantAdmin.Checked = _globalSettings.AlertAdDormant.HasFlag(SendAlertTo.Administrators)
        chkAdDormantUser.Checked = _globalSettings.AlertAdDormant.HasFlag(SendAlertTo.User)
        chkAdDormantManager.Checked = _globalSettings.AlertAdDormant.HasFlag(SendAlertTo.Manager)

        chkMfaDormantAdmin.Checked = _globalSettings.AlertMfaDormant.HasFlag(SendAlertTo.Administrators)
        chkMfaDormantUser.Checked = _globalSettings.AlertMfaDormant.HasFlag(SendAlertTo.User)
        chkMfaDormantManager.Checked = _globalSettings.AlertMfaDormant.HasFlag(SendAlertTo.Manager)

        chkMfaAccountLockedOutAdmin.Checked = _globalSettings.AlertMfaAccountLockedOut.HasFlag(SendAlertTo.Administrators)
        chkMfaAccountLockedOutUser.Checked = _globalSettings.AlertMfaAccountLockedOut.HasFlag(SendAlertTo.User)
        chkMfaAccountLockedOutManager.Checked = _globalSettings.AlertMfaAccountLockedOut.HasFlag(SendAlertTo.Manager)

        chkMfaDeviceChangeAdmin.Checked = _globalSettings.AlertMfaDeviceChangeOnAccount.HasFlag(SendAlertTo.Administrators)
        chkMfaDeviceChangeUser.Checked = _globalSettings.AlertMfaDeviceChangeOnAccount.HasFlag(SendAlertTo.User)
        chkMfaDeviceChangeManager.Checked = _globalSettings.AlertMfaDeviceChangeOnAccount.HasFlag(SendAlertTo.Manager)

        ' Licence events offer only the Administrators recipient, so any User or Manager bits
        ' stored for them are not shown.
        chkLicenceEventsAdmin.Checked = _globalSettings.AlertLicenceEvents.HasFlag(SendAlertTo.Administrators)

        chkBreachedPasswordAdmin.Checked = _globalSettings.AlertBreachPassword.HasFlag(SendAlertTo.Administrators)
        chkBreachedPasswordUser.Checked = _globalSettings.AlertBreachPassword.HasFlag(SendAlertTo.User)
        chkBreachedPasswordManager.Checked = _globalSettings.AlertBreachPassword.HasFlag(SendAlertTo.Manager)


        chkSharedPasswordAdmin.Checked = _globalSettings.AlertSharedPassword.HasFlag(SendAlertTo.Administrators)
        chkSharedPasswordUser.Checked = _globalSettings.AlertSharedPassword.HasFlag(SendAlertTo.User)
        chkSharedPasswordManager.Checked = _globalSettings.AlertSharedPassword.HasFlag(SendAlertTo.Manager)

        ' The policy object gets its own log from the shared singleton before Load is called, and
        ' its Loaded result decides which branch below applies.
        Dim policyLog As Logfile = Singleton.Instance.GetLogfile("MMCPasswordSecurityPolicy", False)


        _gpoSettingsPasswordPolicy = New PasswordSecurityPolicy(policyLog)
        _gpoSettingsPasswordPolicy.Load()

        If _gpoSettingsPasswordPolicy.Loaded = True Then

            ' A breach row stays usable while either breach database is still allowed. If online
            ' is disabled and offline is not, the test is False OrElse True, so the three boxes
            ' stay enabled; only when both are disabled are they turned off.
            chkBreachedPasswordAdmin.Enabled = (_gpoSettingsPasswordPolicy.DisableOnlineBreachDatabase = False) OrElse (_gpoSettingsPasswordPolicy.DisableOfflineBreachDatabase = False)
            chkBreachedPasswordUser.Enabled = (_gpoSettingsPasswordPolicy.DisableOnlineBreachDatabase = False) OrElse (_gpoSettingsPasswordPolicy.DisableOfflineBreachDatabase = False)
            chkBreachedPasswordManager.Enabled = (_gpoSettingsPasswordPolicy.DisableOnlineBreachDatabase = False) OrElse (_gpoSettingsPasswordPolicy.DisableOfflineBreachDatabase = False)

            ' The Admin box stands for the whole row when deciding whether to show the
            ' explanation, since all three boxes share the same condition.
            If chkBreachedPasswordAdmin.Enabled = False Then
                AlertToolTip.SetToolTip(lblBreachedPassword, "Requires the Fenrirex Password Breach Database policy to be enabled.")
            End If

            ' Shared password alerts follow a single policy switch: the boxes are enabled exactly
            ' when that protection is not disabled.
            chkSharedPasswordAdmin.Enabled = (_gpoSettingsPasswordPolicy.DisableSharedPasswordProtection = False)
            chkSharedPasswordUser.Enabled = (_gpoSettingsPasswordPolicy.DisableSharedPasswordProtection = False)
            chkSharedPasswordManager.Enabled = (_gpoSettingsPasswordPolicy.DisableSharedPasswordProtection = False)

            If chkSharedPasswordAdmin.Enabled = False Then
                AlertToolTip.SetToolTip(lblSharedPassword, "Requires the Shared Password Protection policy to be enabled.")
            End If

            ' Dynamic expiry gates the whole expiry row on DefaultExpiryEnabled, including the day
            ' counter and its label as well as the three recipient boxes.
            With _gpoSettingsPasswordPolicy.DynamicPasswordExpiry
                nudAdPasswordExpiresDays.Enabled = .DefaultExpiryEnabled
                lblDays1.Enabled = .DefaultExpiryEnabled
                chkAdPasswordExpiresWithinAdmin.Enabled = .DefaultExpiryEnabled
                chkAdPasswordExpiresWithinUser.Enabled = .DefaultExpiryEnabled
                chkAdPasswordExpiresWithinManager.Enabled = .DefaultExpiryEnabled

                If .DefaultExpiryEnabled = False Then
                    AlertToolTip.SetToolTip(lblPasswordExpiresWithin, "Requires the PSM Dynamic Password Expiry Policy setting to be enabled.")
                End If

            End With

        Else
            ' Without a loaded policy, every policy-dependent row is switched off and explained.
            ' The AD dormancy row does not depend on the policy and is left untouched here.
            AlertToolTip.SetToolTip(grpAdPasswordAlerts, "Requires the PSM Password Policy to be configured via AD Group Policy.")

            chkBreachedPasswordAdmin.Enabled = False
            chkBreachedPasswordUser.Enabled = False
            chkBreachedPasswordManager.Enabled = False

            AlertToolTip.SetToolTip(lblBreachedPassword, "Requires the PSM Password Policy to be configured via AD Group Policy.")

            chkSharedPasswordAdmin.Enabled = False
            chkSharedPasswordUser.Enabled = False
            chkSharedPasswordManager.Enabled = False

            AlertToolTip.SetToolTip(lblSharedPassword, "Requires the PSM Password Policy to be configured via AD Group Policy.")

            chkAdPasswordExpiresWithinAdmin.Enabled = False
            chkAdPasswordExpiresWithinUser.Enabled = False
            chkAdPasswordExpiresWithinManager.Enabled = False
            nudAdPasswordExpiresDays.Enabled = False
            lblDays1.Enabled = False

            AlertToolTip.SetToolTip(lblPasswordExpiresWithin, "Requires the PSM Password Policy to be configured via AD Group Policy.")

        End If


        'Licence checks
        Dim licenceManager As LicenceManager = Singleton.Instance.GetLicenceManager()

        ' An MFA licence gates the MFA dormancy counter and the three MFA rows. This block only
        ' ever disables controls, so a control that is already off stays off, and the licence
        ' tooltip replaces any policy tooltip on the same label.
        If licenceManager.GetLicenceSettings(LicenceProducts.MFA).HasLicence = False Then
            nudDormantMfaAccountDays.Enabled = False
            chkMfaDormantAdmin.Enabled = False
            chkMfaDormantUser.Enabled = False
            chkMfaDormantManager.Enabled = False

            chkMfaAccountLockedOutAdmin.Enabled = False
            chkMfaAccountLockedOutUser.Enabled = False
            chkMfaAccountLockedOutManager.Enabled = False

            chkMfaDeviceChangeAdmin.Enabled = False
            chkMfaDeviceChangeUser.Enabled = False
            chkMfaDeviceChangeManager.Enabled = False

            AlertToolTip.SetToolTip(lblMfaAccountDormantFor, "This feature requires a licence for MFA.")
            AlertToolTip.SetToolTip(lblMfaAccountLockedOut, "This feature requires a licence for MFA.")
            AlertToolTip.SetToolTip(lblMfaDeviceChange, "This feature requires a licence for MFA.")
        End If
        ' A PSM licence gates all AD and password rows, overriding whatever the policy branch
        ' enabled; the breach and shared password tooltips switch to the licence message.
        If licenceManager.GetLicenceSettings(LicenceProducts.PSM).HasLicence = False Then
            nudAdPasswordExpiresDays.Enabled = False
            nudDormantAdAccountDays.Enabled = False

            chkAdPasswordExpiresWithinAdmin.Enabled = False
            chkAdPasswordExpiresWithinUser.Enabled = False
            chkAdPasswordExpiresWithinManager.Enabled = False

            chkAdDormantAdmin.Enabled = False
            chkAdDormantUser.Enabled = False
            chkAdDormantManager.Enabled = False

            chkBreachedPasswordAdmin.Enabled = False
            chkBreachedPasswordUser.Enabled = False
            chkBreachedPasswordManager.Enabled = False
            chkSharedPasswordAdmin.Enabled = False
            chkSharedPasswordUser.Enabled = False
            chkSharedPasswordManager.Enabled = False


            AlertToolTip.SetToolTip(lblAdAccountDormantFor, "This feature requires a licence for PSM.")
            AlertToolTip.SetToolTip(lblBreachedPassword, "This feature requires a licence for PSM.")
            AlertToolTip.SetToolTip(lblSharedPassword, "This feature requires a licence for PSM.")
            AlertToolTip.SetToolTip(lblPasswordExpiresWithin, "This feature requires a licence for PSM.")

        End If
        ' With no first SMTP server, both alert groups are disabled as a whole; a disabled
        ' GroupBox disables its child controls whatever their own Enabled values are.
        If [String].IsNullOrEmpty(_globalSettings.SMTPServer1) Then
            grpAccountAndLicenceAlerts.Enabled = False
            grpAdPasswordAlerts.Enabled = False
        End If

        ' Cleared last so that the change events raised while the values were loaded above do not
        ' leave the page marked as edited.
        _propertyPage.Dirty = False
    End Sub

    ''' <summary>
    ''' Writes every control back whatever its Enabled state, so a disabled row keeps the recipients
    ''' that RefreshData loaded into it and saves them unchanged.
    ''' </summary>
    Public Sub UpdateData()
        Try

            ' Convert.ToInt32 on a Decimal rounds half to even, so 10.5 becomes 10 and 11.5
            ' becomes 12; whole-number counter values convert exactly.
            _globalSettings.AlertAdPasswordExpiresDays = Convert.ToInt32(nudAdPasswordExpiresDays.Value)
            _globalSettings.AlertDormantAdDays = Convert.ToInt32(nudDormantAdAccountDays.Value)
            _globalSettings.AlertDormantMfaDays = Convert.ToInt32(nudDormantMfaAccountDays.Value)

            ' Each flag set is reset to zero and then OR'd once per ticked box, so unticking a
            ' recipient clears its bit; with Admin and User ticked, the result is Administrators
            ' Or User.
            _globalSettings.AlertAdPasswordExpires = CType(0, SendAlertTo)
            If chkAdPasswordExpiresWithinAdmin.Checked = True Then _globalSettings.AlertAdPasswordExpires = _globalSettings.AlertAdPasswordExpires Or SendAlertTo.Administrators
            If chkAdPasswordExpiresWithinUser.Checked = True Then _globalSettings.AlertAdPasswordExpires = _globalSettings.AlertAdPasswordExpires Or SendAlertTo.User
            If chkAdPasswordExpiresWithinManager.Checked = True Then _globalSettings.AlertAdPasswordExpires = _globalSettings.AlertAdPasswordExpires Or SendAlertTo.Manager

            _globalSettings.AlertAdDormant = CType(0, SendAlertTo)
            If chkAdDormantAdmin.Checked = True Then _globalSettings.AlertAdDormant = _globalSettings.AlertAdDormant Or SendAlertTo.Administrators
            If chkAdDormantUser.Checked = True Then _globalSettings.AlertAdDormant = _globalSettings.AlertAdDormant Or SendAlertTo.User
            If chkAdDormantManager.Checked = True Then _globalSettings.AlertAdDormant = _globalSettings.AlertAdDormant Or SendAlertTo.Manager

            _globalSettings.AlertMfaDormant = CType(0, SendAlertTo)
            If chkMfaDormantAdmin.Checked = True Then _globalSettings.AlertMfaDormant = _globalSettings.AlertMfaDormant Or SendAlertTo.Administrators
            If chkMfaDormantUser.Checked = True Then _globalSettings.AlertMfaDormant = _globalSettings.AlertMfaDormant Or SendAlertTo.User
            If chkMfaDormantManager.Checked = True Then _globalSettings.AlertMfaDormant = _globalSettings.AlertMfaDormant Or SendAlertTo.Manager

            _globalSettings.AlertMfaAccountLockedOut = CType(0, SendAlertTo)
            If chkMfaAccountLockedOutAdmin.Checked = True Then _globalSettings.AlertMfaAccountLockedOut = _globalSettings.AlertMfaAccountLockedOut Or SendAlertTo.Administrators
            If chkMfaAccountLockedOutUser.Checked = True Then _globalSettings.AlertMfaAccountLockedOut = _globalSettings.AlertMfaAccountLockedOut Or SendAlertTo.User
            If chkMfaAccountLockedOutManager.Checked = True Then _globalSettings.AlertMfaAccountLockedOut = _globalSettings.AlertMfaAccountLockedOut Or SendAlertTo.Manager

            _globalSettings.AlertMfaDeviceChangeOnAccount = CType(0, SendAlertTo)
            If chkMfaDeviceChangeAdmin.Checked = True Then _globalSettings.AlertMfaDeviceChangeOnAccount = _globalSettings.AlertMfaDeviceChangeOnAccount Or SendAlertTo.Administrators
            If chkMfaDeviceChangeUser.Checked = True Then _globalSettings.AlertMfaDeviceChangeOnAccount = _globalSettings.AlertMfaDeviceChangeOnAccount Or SendAlertTo.User
            If chkMfaDeviceChangeManager.Checked = True Then _globalSettings.AlertMfaDeviceChangeOnAccount = _globalSettings.AlertMfaDeviceChangeOnAccount Or SendAlertTo.Manager

            ' Only the Administrators bit is rebuilt here, so any other bits previously stored for
            ' licence events are dropped on save.
            _globalSettings.AlertLicenceEvents = CType(0, SendAlertTo)
            If chkLicenceEventsAdmin.Checked = True Then _globalSettings.AlertLicenceEvents = _globalSettings.AlertLicenceEvents Or SendAlertTo.Administrators


            _globalSettings.AlertBreachPassword = CType(0, SendAlertTo)
            If chkBreachedPasswordAdmin.Checked = True Then _globalSettings.AlertBreachPassword = _globalSettings.AlertBreachPassword Or SendAlertTo.Administrators
            If chkBreachedPasswordUser.Checked = True Then _globalSettings.AlertBreachPassword = _globalSettings.AlertBreachPassword Or SendAlertTo.User
            If chkBreachedPasswordManager.Checked = True Then _globalSettings.AlertBreachPassword = _globalSettings.AlertBreachPassword Or SendAlertTo.Manager


            _globalSettings.AlertSharedPassword = CType(0, SendAlertTo)
            If chkSharedPasswordAdmin.Checked = True Then _globalSettings.AlertSharedPassword = _globalSettings.AlertSharedPassword Or SendAlertTo.Administrators
            If chkSharedPasswordUser.Checked = True Then _globalSettings.AlertSharedPassword = _globalSettings.AlertSharedPassword Or SendAlertTo.User
            If chkSharedPasswordManager.Checked = True Then _globalSettings.AlertSharedPassword = _globalSettings.AlertSharedPassword Or SendAlertTo.Manager

            ' Save runs only after every field has been assigned. If Save or an earlier step
            ' throws, the fields already changed stay changed in the shared settings object.
            _globalSettings.Save()
            _propertyPage.Dirty = False

        Catch ex As Exception
            ' Any failure is reported in a message box rather than rethrown. Dirty stays set
            ' because the reset above was skipped, so the page still shows unsaved changes.
            ThreadSafe.MmcMessageBox(String.Format("An error occurred committing the changes.{0}{1}", vbCrLf, ex.Message), MessageBoxIcon.Error, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Guarded against Nothing, unlike the checkbox handlers, so it tolerates a ValueChanged raised
    ''' before the constructor assigns _propertyPage.
    ''' </summary>
    Private Sub nudAdPasswordExpiresDays_ValueChanged(sender As Object, e As EventArgs) Handles nudAdPasswordExpiresDays.ValueChanged
        If Not _propertyPage Is Nothing Then _propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' Same guarded dirty marking for the AD dormancy counter.
    ''' </summary>
    Private Sub nudDormantAdAccount_ValueChanged(sender As Object, e As EventArgs) Handles nudDormantAdAccountDays.ValueChanged
        If Not _propertyPage Is Nothing Then _propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' Same guarded dirty marking for the MFA dormancy counter.
    ''' </summary>
    Private Sub nudDormantMfaAccount_ValueChanged(sender As Object, e As EventArgs) Handles nudDormantMfaAccountDays.ValueChanged
        If Not _propertyPage Is Nothing Then _propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' Each checkbox handler marks the page dirty and relies on _propertyPage having been assigned
    ''' by the constructor.
    ''' </summary>
    Private Sub chkBreachedPasswordAdmin_CheckedChanged(sender As Object, e As EventArgs) Handles chkBreachedPasswordAdmin.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkBreachedPasswordUser_CheckedChanged(sender As Object, e As EventArgs) Handles chkBreachedPasswordUser.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkBreachedPasswordManager_CheckedChanged(sender As Object, e As EventArgs) Handles chkBreachedPasswordManager.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkSharedPasswordAdmin_CheckedChanged(sender As Object, e As EventArgs) Handles chkSharedPasswordAdmin.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkSharedPasswordUser_CheckedChanged(sender As Object, e As EventArgs) Handles chkSharedPasswordUser.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkSharedPasswordManager_CheckedChanged(sender As Object, e As EventArgs) Handles chkSharedPasswordManager.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkAdPasswordExpiresWithinAdmin_CheckedChanged(sender As Object, e As EventArgs) Handles chkAdPasswordExpiresWithinAdmin.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkAdPasswordExpiresWithinUser_CheckedChanged(sender As Object, e As EventArgs) Handles chkAdPasswordExpiresWithinUser.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkAdPasswordExpiresWithinManager_CheckedChanged(sender As Object, e As EventArgs) Handles chkAdPasswordExpiresWithinManager.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkAdDormantAdmin_CheckedChanged(sender As Object, e As EventArgs) Handles chkAdDormantAdmin.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkAdDormantUser_CheckedChanged(sender As Object, e As EventArgs) Handles chkAdDormantUser.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkAdDormantManager_CheckedChanged(sender As Object, e As EventArgs) Handles chkAdDormantManager.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkMfaDormantAdmin_CheckedChanged(sender As Object, e As EventArgs) Handles chkMfaDormantAdmin.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkMfaDormantUser_CheckedChanged(sender As Object, e As EventArgs) Handles chkMfaDormantUser.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkMfaDormantManager_CheckedChanged(sender As Object, e As EventArgs) Handles chkMfaDormantManager.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkMfaAccountLockedOutAdmin_CheckedChanged(sender As Object, e As EventArgs) Handles chkMfaAccountLockedOutAdmin.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkMfaAccountLockedOutUser_CheckedChanged(sender As Object, e As EventArgs) Handles chkMfaAccountLockedOutUser.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkMfaAccountLockedOutManager_CheckedChanged(sender As Object, e As EventArgs) Handles chkMfaAccountLockedOutManager.CheckedChanged
        _propertyPage.Dirty = True
    End Sub
    ''' <summary>
    ''' Bound through Handles to the device-change Admin checkbox; the Handles clause, not the
    ''' method name, decides which control raises it.
    ''' </summary>
    Private Sub chkMfaDeviceAddedAdmin_CheckedChanged(sender As Object, e As EventArgs) Handles chkMfaDeviceChangeAdmin.CheckedChanged
        _propertyPage.Dirty = True
    End Sub
    ''' <summary>
    ''' Handles the device-change User checkbox, whatever the method name suggests.
    ''' </summary>
    Private Sub chkchkMfaDeviceAddedUser_CheckedChanged(sender As Object, e As EventArgs) Handles chkMfaDeviceChangeUser.CheckedChanged
        _propertyPage.Dirty = True
    End Sub
    ''' <summary>
    ''' Handles the device-change Manager checkbox, the last of the three device-change recipient
    ''' boxes.
    ''' </summary>
    Private Sub chkMfaDeviceAddedManager_CheckedChanged(sender As Object, e As EventArgs) Handles chkMfaDeviceChangeManager.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' Sole handler for the licence events checkbox, which is the only recipient choice offered for
    ''' licence alerts.
    ''' </summary>
    Private Sub chkLicenceWarningsAdmin_CheckedChanged(sender As Object, e As EventArgs) Handles chkLicenceEventsAdmin.CheckedChanged
        _propertyPage.Dirty = True
    End Sub
End Class
