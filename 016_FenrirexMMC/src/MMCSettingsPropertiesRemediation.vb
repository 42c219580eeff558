' Hosts the remediation settings page: it loads dormant-account, breached-password and
' shared-password actions and an optional exclusion group from GlobalSettings into the controls,
' and writes them back. RefreshData fills the controls, then enables or disables them by password
' policy and licence, and finally decides the Dirty flag. Control change handlers mark the owning
' property page Dirty, and UpdateData copies the values into GlobalSettings and saves. Picking a
' group through the browse button writes its GUID into GlobalSettings at once, but it is only
' persisted when UpdateData calls Save.
Imports System.ComponentModel
Imports Fenrirex
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.Principal
Imports Fenrirex.Core
Imports Fenrirex.PasswordSecurity
Imports Fenrirex.Core.Notifications
Imports Fenrirex.Core.Licensing
Imports System.ServiceProcess
Imports Fenrirex.Core.ErrorAndAuditLogging

Public Class MMCSettingsPropertiesRemediation
    ''' <summary>
    ''' Owning property page; its Dirty flag is the only change tracking, set by every handler below
    ''' and cleared after a load or a successful save.
    ''' </summary>
    Private _propertyPage As FenrirexSettingsPropertiesRemediation
    ''' <summary>
    ''' Shared settings object that RefreshData reads and UpdateData writes and saves; the browse
    ''' button also writes the exclusion GUID into it directly.
    ''' </summary>
    Private _globalSettings As GlobalSettings
    Private _activeDirectoryConnection As ActiveDirectoryConnection
    ''' <summary>
    ''' Rebuilt and reloaded on every RefreshData, so policy changes made since the last refresh are
    ''' picked up.
    ''' </summary>
    Private _gpoSettingsPasswordPolicy As PasswordSecurityPolicy
    ''' <summary>
    ''' InitializeComponent runs before _propertyPage is assigned, so handlers raised during
    ''' designer setup can see it as Nothing; the ValueChanged handlers guard for that.
    ''' </summary>
    Public Sub New(ByVal parentPropertyPage As FenrirexSettingsPropertiesRemediation, ByVal globalsettings As GlobalSettings)
        'This call is required by the designer
        InitializeComponent()
        _activeDirectoryConnection = New ActiveDirectoryConnection
        _globalSettings = globalsettings
        _propertyPage = parentPropertyPage
    End Sub

    Public Sub RefreshData()
        'Verify Values
        If nudDormantMfaAccountDays.Minimum > _globalSettings.AlertDormantMfaDays Then
            _globalSettings.AlertDormantMfaDays = 180
        End If
        If nudDormantAdAccountDays.Minimum > _globalSettings.AlertDormantAdDays Then
            _globalSettings.AlertDormantAdDays = 180
        End If

        If nudDormantMfaAccountDays.Maximum < _globalSettings.AlertDormantMfaDays Then
            _globalSettings.AlertDormantMfaDays = 180
        End If
        If nudDormantAdAccountDays.Maximum < _globalSettings.AlertDormantAdDays Then
            _globalSettings.AlertDormantAdDays = 180
        End If
        nudDormantMfaAccountDays.Value = _globalSettings.AlertDormantMfaDays
        nudDormantAdAccountDays.Value = _globalSettings.AlertDormantAdDays

        nudDormantMfaAccountDays.Enabled = (cmbDormantMfaAccount.SelectedIndex > 0)
        nudDormantAdAccountDays.Enabled = (cmbDormantAdAccount.SelectedIndex > 0)

        ' If the index changes, this raises the SelectedIndexChanged handler, which recomputes the
        ' days box's Enabled state from the new index.
        cmbDormantMfaAccount.SelectedIndex = _globalSettings.AccountMfaDormantAction
        cmbDormantAdAccount.SelectedIndex = _globalSettings.AccountAdDormantAction

        cmbAccountBreachedAction.SelectedIndex = _globalSettings.AccountBreachedPasswordAction
        cmbAccountSharedAction.SelectedIndex = _globalSettings.AccountSharedPasswordAction

        ' The stored GUID is resolved to a group name; if it is empty, malformed or the group
        ' cannot be found, New Guid or the lookup throws and the filter is switched off in the
        ' controls instead.
        If _globalSettings.PsmRemediationAndAlertsExclusionGroupEnabled = True Then
            Try
                txtRemediationExclusionGroup.Text = _activeDirectoryConnection.GetSamGroupNameFromGUID(New Guid(_globalSettings.GUIDRemediationAndAlertsExclusion), ActiveDirectoryConnection.TargetScope.PrimaryDomain)
                chkEnableExclusionFilter.Checked = True
                _propertyPage.Dirty = False
            Catch ex As Exception
                'Set GUI to off
                txtRemediationExclusionGroup.Text = ""
                chkEnableExclusionFilter.Checked = False
                'Flag as dirty
                _propertyPage.Dirty = True
                MmcMessageBox("Unable to locate the configured AD Passthrough group in the directory. AD Passthrough Authentication has been disabled." + vbNewLine + ex.Message, MessageBoxIcon.Warning, Me)
            End Try
        Else
            txtRemediationExclusionGroup.Text = ""
            chkEnableExclusionFilter.Checked = False
            _propertyPage.Dirty = False
        End If
        ' The text box and browse button follow the checkbox here explicitly, since the
        ' CheckedChanged handler only runs if Checked actually changed.
        txtRemediationExclusionGroup.Enabled = chkEnableExclusionFilter.Checked
        cmdRemediationExclusionBrowse.Enabled = chkEnableExclusionFilter.Checked


        _gpoSettingsPasswordPolicy = New Fenrirex.PasswordSecurity.PasswordSecurityPolicy(Singleton.Instance().GetLogfile("MMCPasswordSecurityPolicy", False))
        _gpoSettingsPasswordPolicy.Load()

        If _gpoSettingsPasswordPolicy.Loaded = True Then
            ' Breached-password action stays usable while at least one breach database, online or
            ' offline, is left enabled by policy; only both disabled turns it off.
            cmbAccountBreachedAction.Enabled = Not (_gpoSettingsPasswordPolicy.DisableOnlineBreachDatabase AndAlso _gpoSettingsPasswordPolicy.DisableOfflineBreachDatabase)
            If Not cmbAccountBreachedAction.Enabled Then
                RemediationToolTip.SetToolTip(lblBreachedPassword, "Requires the Fenrirex Password Breach Database policy to be enabled.")
            End If
            cmbAccountSharedAction.Enabled = Not _gpoSettingsPasswordPolicy.DisableSharedPasswordProtection
            If Not cmbAccountSharedAction.Enabled Then
                RemediationToolTip.SetToolTip(lblSharedPassword, "Requires the Shared Password Protection policy to be enabled.")
            End If
        Else
            ' With no loaded policy, both password actions are disabled regardless of the stored
            ' settings, and the tooltips say why.
            cmbAccountBreachedAction.Enabled = False
            RemediationToolTip.SetToolTip(lblBreachedPassword, "Requires the PSM Password Policy to be configured via AD Group Policy.")
            cmbAccountSharedAction.Enabled = False
            RemediationToolTip.SetToolTip(lblSharedPassword, "Requires the PSM Password Policy to be configured via AD Group Policy.")
        End If

        ' Licence checks come after the policy checks so that a missing licence overrides any
        ' enabling done above.
        Dim licence As LicenceManager = Singleton.Instance().GetLicenceManager()

        If licence.GetLicenceSettings(LicenceProducts.Mfa).HasLicence = False Then
            cmbDormantMfaAccount.Enabled = False
            nudDormantMfaAccountDays.Enabled = False
            RemediationToolTip.SetToolTip(lblDormantMfaAccount, "This feature requires a licence for MFA.")
        End If

        If licence.GetLicenceSettings(LicenceProducts.Psm).HasLicence = False Then
            cmbDormantAdAccount.Enabled = False
            nudDormantAdAccountDays.Enabled = False
            cmbAccountBreachedAction.Enabled = False
            cmbAccountSharedAction.Enabled = False
            RemediationToolTip.SetToolTip(lblDormantAdAccount, "This feature requires a licence for PSM.")
            RemediationToolTip.SetToolTip(lblBreachedPassword, "This feature requires a licence for PSM.")
            RemediationToolTip.SetToolTip(lblSharedPassword, "This feature requires a licence for PSM.")
            RemediationToolTip.SetToolTip(lblDormantAdAccount, "This feature requires a licence for PSM.")
        End If

        ' Setting Value, SelectedIndex and Text above fires the change handlers, which all mark
        ' the page dirty; this clears that so loading alone never counts as an edit, unless the
        ' stored exclusion group could not be found and the filter was turned off above.
        _propertyPage.Dirty = (_globalSettings.PsmRemediationAndAlertsExclusionGroupEnabled AndAlso Not chkEnableExclusionFilter.Checked)
    End Sub

    ''' <summary>
    ''' Copies control values into GlobalSettings and saves; Dirty is cleared only if Save succeeds,
    ''' so a failed save leaves the page marked as changed.
    ''' </summary>
    Public Sub UpdateData()
        'Set properties
        _globalSettings.AlertDormantMfaDays = CInt(nudDormantMfaAccountDays.Value)
        _globalSettings.AlertDormantAdDays = CInt(nudDormantAdAccountDays.Value)

        _globalSettings.AccountMfaDormantAction = cmbDormantMfaAccount.SelectedIndex()
        _globalSettings.AccountAdDormantAction = cmbDormantAdAccount.SelectedIndex()

        _globalSettings.AccountBreachedPasswordAction = SelectedIndexAsync(cmbAccountBreachedAction)
        _globalSettings.AccountSharedPasswordAction = SelectedIndexAsync(cmbAccountSharedAction)

        Try
            ' This only ever clears the enabled flag; an unchecked filter turns the exclusion off,
            ' while a checked one leaves the stored flag as it was.
            If chkEnableExclusionFilter.Checked = False Then
                _globalSettings.PsmRemediationAndAlertsExclusionGroupEnabled = False
            End If
            _globalSettings.Save()
            _propertyPage.Dirty = False
        Catch ex As Exception
            MmcMessageBox(String.Format("An error occurred committing the changes.{0}{1}", vbCrLf, ex.Message), MessageBoxIcon.Error, Me)
        End Try
    End Sub

    Private Sub chkEnableExclusionFilter_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnableExclusionFilter.CheckedChanged
        txtRemediationExclusionGroup.Enabled = chkEnableExclusionFilter.Checked
        cmdRemediationExclusionBrowse.Enabled = chkEnableExclusionFilter.Checked

        ' Unchecking clears any group name shown; clearing the text also raises TextChanged, which
        ' marks the page Dirty as well.
        If chkEnableExclusionFilter.Checked = False And Not String.IsNullOrEmpty(txtRemediationExclusionGroup.Text) Then
            txtRemediationExclusionGroup.Text = String.Empty
            _propertyPage.Dirty = True
        End If
    End Sub

    Private Sub txtRemediationExclusionGroup_TextChanged(sender As Object, e As EventArgs) Handles txtRemediationExclusionGroup.TextChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub cmdRemediationExclusionBrowse_Click(sender As Object, e As EventArgs) Handles cmdRemediationExclusionBrowse.Click
        ' Nothing comes back when the picker is cancelled, yields no item or fails.
        Dim groupGUID As String = GetGroupGUIDFromPicker()

        ' The GUID is only replaced and the page marked Dirty when a different group was picked;
        ' choosing the current group again changes nothing.
        If String.IsNullOrEmpty(groupGUID) = False AndAlso Not _globalSettings.GUIDRemediationAndAlertsExclusion = groupGUID Then
            _globalSettings.GUIDRemediationAndAlertsExclusion = groupGUID
            _propertyPage.Dirty = True
        End If

        ' Runs even when nothing was picked, re-reading the name of the stored group; a failure
        ' after a new pick clears the text box and is reported.
        Try
            ' New Guid throws on an empty or malformed stored value, which is the usual case when
            ' nothing has been configured yet; that failure is swallowed unless a group was just
            ' picked.
            txtRemediationExclusionGroup.Text = _activeDirectoryConnection.GetSamGroupNameFromGUID(New Guid(_globalSettings.GUIDRemediationAndAlertsExclusion), ActiveDirectoryConnection.TargetScope.PrimaryDomain)
        Catch ex As Exception
            ' Do nothing usually initial load when enabled but no feature is configured
            If String.IsNullOrEmpty(groupGUID) = False Then
                txtRemediationExclusionGroup.Text = String.Empty
                MmcMessageBox("Unable to read the name of the selected group." & vbCrLf & ex.Message, MessageBoxIcon.Warning, Me)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs the directory object picker limited to security groups and returns the picked object's
    ''' GUID as a string, found by binding a DirectoryEntry to the returned LDAP path.
    ''' </summary>
    Private Function GetGroupGUIDFromPicker() As String
        Dim targetFQDN As String = ""
        Try
            'Invoke the directory picker to select the AD Redirect Group
            Dim picker As New Picker
            With picker
                .InitialOptions = CType(.InitialOptions - 1, Picker.DSOP_OPTIONS)
                ' Scope, uplevel and downlevel filters are combined with Or, so any of the listed
                ' scopes and group kinds can be chosen.
                .DirectorySearchScope = CType(Picker.DSOP_SCOPE_TYPE.GLOBAL_CATALOG Or Picker.DSOP_SCOPE_TYPE.ENTERPRISE_DOMAIN Or Picker.DSOP_SCOPE_TYPE.USER_ENTERED_UPLEVEL_SCOPE, Picker.DSOP_SCOPE_TYPE)
                .ADObjectTypeFilter_Both = Picker.DSOP_UPLEVEL_FILTER.UNIVERSAL_GROUPS_SE Or Picker.DSOP_UPLEVEL_FILTER.GLOBAL_GROUPS_SE Or Picker.DSOP_UPLEVEL_FILTER.DOMAIN_LOCAL_GROUPS_SE
                .NTObjectTypeFilter = Picker.DSOP_DOWNLEVEL_FILTER.GLOBAL_GROUPS Or Picker.DSOP_DOWNLEVEL_FILTER.LOCAL_GROUPS
                ' LDAP paths are requested so that ADPath can be passed straight to DirectoryEntry
                ' below.
                .ResultType = Picker.DSOP_SCOPE.WANT_PROVIDER_LDAP
                ' The page's window handle parents the dialog, making it modal to this page.
                .ShowDialog(Handle.ToInt32())
                'pick one
                For Each pickeditem As ADPickerItem In .Items
                    targetFQDN = pickeditem.ADPath
                Next
            End With
        Catch ex As Exception
            ' On a picker error targetFQDN stays empty, so the function returns Nothing below.
            MmcMessageBox("An error occurred while selecting AD Passthrough group." & vbCrLf & ex.Message, MessageBoxIcon.Error, "Select role group", Me)
        End Try

        If String.IsNullOrEmpty(targetFQDN) Then
            Return Nothing
        End If
        ' Disposing the DirectoryEntry after reading Guid releases its directory binding.
        Using groupDirectory As New DirectoryEntry(targetFQDN)
            Return groupDirectory.Guid.ToString
        End Using

    End Function

    Private Sub cmbAccountBreachedAction_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbAccountBreachedAction.SelectedIndexChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub cmbAccountSharedAction_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbAccountSharedAction.SelectedIndexChanged
        _propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' The days box is only editable when an action other than the first entry (index 0) is
    ''' selected; e.g. index 0 disables it, index 1 enables it.
    ''' </summary>
    Private Sub cmbDormantAdAccount_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDormantAdAccount.SelectedIndexChanged
        nudDormantAdAccountDays.Enabled = (cmbDormantAdAccount.SelectedIndex > 0)
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudDormantAdAccount_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudDormantAdAccountDays.ValueChanged
        ' Guards against ValueChanged firing during InitializeComponent, before the constructor
        ' has set _propertyPage.
        If Not Me._propertyPage Is Nothing Then
            _propertyPage.Dirty = True
        End If
    End Sub


    ''' <summary>
    ''' Same rule as the AD dormant action: index 0 disables the MFA days box, and any higher index
    ''' enables it.
    ''' </summary>
    Private Sub cmbDormantMfaAccount_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDormantMfaAccount.SelectedIndexChanged
        nudDormantMfaAccountDays.Enabled = (cmbDormantMfaAccount.SelectedIndex > 0)
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudDormantMfaAccount_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudDormantMfaAccountDays.ValueChanged
        If Not Me._propertyPage Is Nothing Then
            _propertyPage.Dirty = True
        End If
    End Sub

End Class
