' A Windows Forms page in an MMC snap-in that edits Active Directory settings held in a shared
' GlobalSettings object. RefreshData fills the controls from the settings, and UpdateData copies
' most of them back and saves. The custom attribute names and the passthrough group GUID are
' written into the settings by event handlers as the user edits, so the next Save persists them
' too. Every change handler sets the parent page's Dirty flag, which is the shared marker of
' unsaved edits.
Imports System.ComponentModel
Imports System.Security.Permissions
Imports Fenrirex.Core
Imports System.DirectoryServices

Public Class MMCSettingsPropertiesActiveDirectory

    ''' <summary>
    ''' Parent page whose Dirty flag records unsaved changes; most handlers in this class set it,
    ''' and RefreshData and a successful UpdateData clear it.
    ''' </summary>
    Private _propertyPage As FenrirexSettingsPropertiesActiveDirectory
    ''' <summary>
    ''' Shared settings object; some handlers write into it directly instead of waiting for
    ''' UpdateData.
    ''' </summary>
    Private _globalSettings As GlobalSettings
    ''' <summary>
    ''' Used to turn the stored passthrough group GUID back into a readable group name.
    ''' </summary>
    Private _activeDirectoryConnection As ActiveDirectoryConnection


#Region "Public Interface"

    ''' <summary>
    ''' Only stores references; the controls stay empty until RefreshData is called.
    ''' </summary>
    Public Sub New(ByVal parentPropertyPage As FenrirexSettingsPropertiesActiveDirectory, ByVal globalsettings As GlobalSettings)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        _activeDirectoryConnection = New ActiveDirectoryConnection
        _globalSettings = globalsettings
        _propertyPage = parentPropertyPage

    End Sub

    ''' <summary>
    ''' Loads the property pages data from the settings object.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RefreshData()

        'Retrieve User Attributes
        Dim uaLdapAttributes() As String = ActiveDirectoryTools.GetUserLDAPAttributes
        ' The same attribute list feeds both combos, then each drops its own entries: the username
        ' combo loses userPrincipalName and sAMAccountName, the email combo loses mail, and both
        ' lose carLicense and mhsORAddress. Remove does nothing when an entry is absent.
        Me.cmbADUsernameCustomAttributeLookup.Items.AddRange(uaLdapAttributes)
        Me.cmbADUsernameCustomAttributeLookup.Items.Remove("userPrincipalName")
        Me.cmbADUsernameCustomAttributeLookup.Items.Remove("sAMAccountName")
        Me.cmbADUsernameCustomAttributeLookup.Items.Remove("carLicense")
        Me.cmbADUsernameCustomAttributeLookup.Items.Remove("mhsORAddress")
        Me.cmbADEmailAddressCustomAttributeLookup.Items.AddRange(uaLdapAttributes)
        Me.cmbADEmailAddressCustomAttributeLookup.Items.Remove("mail")
        Me.cmbADEmailAddressCustomAttributeLookup.Items.Remove("carLicense")
        Me.cmbADEmailAddressCustomAttributeLookup.Items.Remove("mhsORAddress")

        'Load Active Directory Passthrough group
        If _globalSettings.ADPassthroughEnabled Then
            ' New Guid throws on a malformed stored string, and the lookup throws when the group
            ' cannot be found, so either failure unchecks passthrough.
            Try
                Me.txtADPassthrough.Text = _activeDirectoryConnection.GetSamGroupNameFromGUID(New Guid(_globalSettings.GUIDADPassthrough), ActiveDirectoryConnection.TargetScope.PrimaryDomain)
                Me.chkEnableADPassthrough.Checked = True
                _propertyPage.Dirty = False
            Catch ex As Exception
                Me.txtADPassthrough.Text = ""
                Me.chkEnableADPassthrough.Checked = False
                _propertyPage.Dirty = True
                MmcMessageBox("Unable to locate the configured AD Passthrough group in the directory. AD Passthrough Authentication has been disabled." & vbNewLine & ex.Message, MessageBoxIcon.Exclamation, Me)
            End Try
        Else
            Me.txtADPassthrough.Text = ""
            Me.chkEnableADPassthrough.Checked = False
            _propertyPage.Dirty = False
        End If
        ' Enabled state is set here as well, because CheckedChanged does not fire when Checked is
        ' assigned the value it already has.
        Me.txtADPassthrough.Enabled = Me.chkEnableADPassthrough.Checked
        Me.cmdADPassthroughBrowse.Enabled = Me.chkEnableADPassthrough.Checked

        'Load Password Vault settings
        Me.chkEnablePasswordVault.Checked = _globalSettings.PasswordVaultEnabled

        'Load Randomise AD password settings
        Me.chkRandomiseAdPasswordEnforced.Checked = _globalSettings.RandomiseAdPasswordEnforced
        ' Assigning Value raises ValueChanged, which enables Run Now whenever the period is above
        ' zero; the branch below then overrides that. Run Now stays disabled while the last run
        ' equals the 1 January 2000 marker that cmdRunNow_Click sets. For example, period 30 with
        ' that marker enables the checkbox but disables Run Now.
        Me.nudRandomisePeriod.Value = _globalSettings.RandomiseAdPasswordPeriod
        If Me.nudRandomisePeriod.Value > 0 Then
            Me.chkRandomiseAdPasswordEnforced.Enabled = True
            Me.cmdRunNow.Enabled = If(_globalSettings.RandomiseAdPasswordLastRun <> New Date(2000, 1, 1), True, False)
        Else
            Me.chkRandomiseAdPasswordEnforced.Enabled = False
            Me.cmdRunNow.Enabled = False
        End If

        Me.chkRequirePrivateMobile.Checked = _globalSettings.RequirePrivateMobile

        'Load Username Additional Username settings
        Me.cmbADUsernameCustomAttributeLookup.Text = _globalSettings.ADUsernameCustomAttribute
        ' Setting Text above raises TextChanged, but the value matches the settings, so that
        ' handler writes nothing back.
        If String.IsNullOrEmpty(_globalSettings.ADUsernameCustomAttribute) Then
            Me.chkEnableADUsernameCustomAttributeLookup.Checked = False
            Me.cmbADUsernameCustomAttributeLookup.Enabled = False
        Else
            Me.chkEnableADUsernameCustomAttributeLookup.Checked = True
            Me.cmbADUsernameCustomAttributeLookup.Enabled = True
        End If

        'Load Additional Email Address settings
        Me.cmbADEmailAddressCustomAttributeLookup.Text = _globalSettings.ADEmailAddressCustomAttribute
        If String.IsNullOrEmpty(_globalSettings.ADEmailAddressCustomAttribute) Then
            Me.chkEnableADEmailAddressCustomAttributeLookup.Checked = False
            Me.cmbADEmailAddressCustomAttributeLookup.Enabled = False
        Else
            Me.chkEnableADEmailAddressCustomAttributeLookup.Checked = True
            Me.cmbADEmailAddressCustomAttributeLookup.Enabled = True
        End If
        ' Cleared last because assigning control values above raises change handlers that set
        ' Dirty to True.
        _propertyPage.Dirty = False

    End Sub

    ''' <summary>
    ''' Saves the property pages data.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateData()

        ' Only fields not already written by handlers are copied here; the custom attribute names
        ' and the passthrough GUID are already in the settings object.
        Try
            'retrieve data from Active Directory tab
            _globalSettings.PasswordVaultEnabled = Me.chkEnablePasswordVault.Checked
            ' Turning the password vault off also turns off the RADIUS password extension.
            If Not _globalSettings.PasswordVaultEnabled Then _globalSettings.RadiusPasswordExtensionEnabled = False

            'Randomise AD password settings
            _globalSettings.RandomiseAdPasswordEnforced = Me.chkRandomiseAdPasswordEnforced.Checked
            ' The control's Decimal value is converted implicitly to the settings property's type.
            _globalSettings.RandomiseAdPasswordPeriod = Me.nudRandomisePeriod.Value

            'set private mobile phone requirement
            _globalSettings.RequirePrivateMobile = Me.chkRequirePrivateMobile.Checked

            'disable configured AD Passthrough group if checkbox unchecked
            If Not Me.chkEnableADPassthrough.Checked Then
                ' The passthrough flag is only ever cleared here; when the box is checked, the
                ' stored flag is left as it was.
                _globalSettings.ADPassthroughEnabled = False
            End If

            'Do not save Additional Username attribute if checkbox unchecked
            If Not Me.chkEnableADUsernameCustomAttributeLookup.Checked Then
                ' The email attribute needs no matching step: unchecking its box clears the combo
                ' text, and TextChanged writes that empty value into the settings.
                _globalSettings.ADUsernameCustomAttribute = String.Empty
            End If

            ' If Save throws, Dirty stays set and the in-memory settings keep the new values.
            _globalSettings.Save()
            _propertyPage.Dirty = False
        Catch ex As Exception
            MmcMessageBox("An error occurred committing the changes." & vbNewLine & ex.Message, MessageBoxIcon.Error, Me)
        End Try
    End Sub

#End Region

#Region "Events"

#Region "ADPassthrough"

    ''' <summary>
    ''' Opens the group picker, stores a newly chosen GUID straight into the settings, and shows the
    ''' group's name.
    ''' </summary>
    Private Sub cmdADPassthroughBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdADPassthroughBrowse.Click
        Dim newGroupGUID As String = GetGroupGUIDFromPicker()

        ' A cancelled or failed pick returns Nothing, which leaves the stored GUID unchanged.
        If Not String.IsNullOrEmpty(newGroupGUID) Then
            If _globalSettings.GUIDADPassthrough <> newGroupGUID Then
                _globalSettings.GUIDADPassthrough = newGroupGUID
                _propertyPage.Dirty = True
            End If
        End If

        'Load Active Directory Passthrough group
        Try
            ' The name is looked up again even when the GUID is unchanged. If the lookup fails,
            ' the text box keeps its previous value, or is cleared after a new pick.
            Me.txtADPassthrough.Text = _activeDirectoryConnection.GetSamGroupNameFromGUID(New Guid(_globalSettings.GUIDADPassthrough), ActiveDirectoryConnection.TargetScope.PrimaryDomain)
        Catch ex As Exception
            'Most probably access denied.... ignore
            If Not String.IsNullOrEmpty(newGroupGUID) Then
                ' Cleared only after a new pick; with no new pick, the earlier name stays in the
                ' box.
                Me.txtADPassthrough.Text = String.Empty
                MmcMessageBox("Unable to read the name of the selected group." & vbCrLf & ex.Message, MessageBoxIcon.Warning, Me)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns the GUID string of the chosen group, or Nothing when the dialog is cancelled or
    ''' raises an error.
    ''' </summary>
    Private Function GetGroupGUIDFromPicker() As String
        Dim adpath As String = ""

        Try

            Dim ADPicker As New Picker()
            With ADPicker
                ' Subtracts the MULTISELECT flag from the picker's default options so that a
                ' single object is picked.
                .InitialOptions -= Picker.DSOP_OPTIONS.MULTISELECT
                ' The search covers the enterprise domain, the global catalog and scopes the user
                ' types in. The filters allow only universal, global and domain-local security
                ' groups, or global and local groups in down-level scopes. LDAP paths are
                ' requested so that DirectoryEntry can bind to the result.
                .DirectorySearchScope = Picker.DSOP_SCOPE_TYPE.ENTERPRISE_DOMAIN Or _
                                           Picker.DSOP_SCOPE_TYPE.GLOBAL_CATALOG Or _
                                           Picker.DSOP_SCOPE_TYPE.USER_ENTERED_UPLEVEL_SCOPE

                .ADObjectTypeFilter_Both = Picker.DSOP_UPLEVEL_FILTER.UNIVERSAL_GROUPS_SE Or _
                                        Picker.DSOP_UPLEVEL_FILTER.GLOBAL_GROUPS_SE Or _
                                        Picker.DSOP_UPLEVEL_FILTER.DOMAIN_LOCAL_GROUPS_SE

                .NTObjectTypeFilter = Picker.DSOP_DOWNLEVEL_FILTER.GLOBAL_GROUPS Or Picker.DSOP_DOWNLEVEL_FILTER.LOCAL_GROUPS

                .ResultType = Picker.DSOP_SCOPE.WANT_PROVIDER_LDAP
            End With

            'Invoke Picker
            ADPicker.ShowDialog(Me.Handle.ToInt32)

            ' If several items came back, the last item's path wins.
            For Each objADPickerItem As ADPickerItem In ADPicker.Items
                adpath = objADPickerItem.ADPath
            Next
        Catch ex As Exception
            MmcMessageBox("An error occurred while selecting AD Passthrough group." & vbNewLine & ex.Message, MessageBoxIcon.Error, "Select role group", Me)
        End Try

        If String.IsNullOrEmpty(adpath) Then
            Return Nothing
        Else
            ' Guid.ToString gives the hyphenated form, which New Guid in RefreshData parses back.
            Using groupEntry As New DirectoryServices.DirectoryEntry(adpath)
                Return groupEntry.Guid.ToString
            End Using
        End If

    End Function


    ''' <summary>
    ''' Any text change marks the page dirty, including the programmatic ones made in RefreshData
    ''' and the browse handler.
    ''' </summary>
    Private Sub txtADPassthrough_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtADPassthrough.TextChanged
        Me._propertyPage.Dirty = True
    End Sub

    Private Sub chkEnableADPassthrough_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkEnableADPassthrough.CheckedChanged

        Me.txtADPassthrough.Enabled = Me.chkEnableADPassthrough.Checked
        Me.cmdADPassthroughBrowse.Enabled = Me.chkEnableADPassthrough.Checked

        ' Clearing the text also raises TextChanged, which sets Dirty again.
        If Not Me.chkEnableADPassthrough.Checked And Not String.IsNullOrEmpty(Me.txtADPassthrough.Text) Then
            Me.txtADPassthrough.Text = String.Empty
            Me._propertyPage.Dirty = True
        End If

    End Sub

#End Region

#Region "Custom Attributes"

    Private Sub chkEnableADUsernameCustomAttributeLookup_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkEnableADUsernameCustomAttributeLookup.CheckedChanged

        Me.cmbADUsernameCustomAttributeLookup.Enabled = Me.chkEnableADUsernameCustomAttributeLookup.Checked

        ' Clearing the combo raises its TextChanged handler, which stores an empty attribute name
        ' in the settings, so an unchecked box means no attribute.
        If Not Me.chkEnableADUsernameCustomAttributeLookup.Checked And Not String.IsNullOrEmpty(Me.cmbADUsernameCustomAttributeLookup.Text) Then
            'If Not custom attribute lookup is unchecked and it has a value then remove value 
            Me.cmbADUsernameCustomAttributeLookup.Text = String.Empty
            Me._propertyPage.Dirty = True
        End If

    End Sub

    Private Sub chkEnableADEmailAddressCustomAttributeLookup_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkEnableADEmailAddressCustomAttributeLookup.CheckedChanged

        Me.cmbADEmailAddressCustomAttributeLookup.Enabled = Me.chkEnableADEmailAddressCustomAttributeLookup.Checked

        If Not Me.chkEnableADEmailAddressCustomAttributeLookup.Checked And Not String.IsNullOrEmpty(Me.cmbADEmailAddressCustomAttributeLookup.Text) Then
            'If Not custom attribute lookup is unchecked and it has a value then remove value 
            Me.cmbADEmailAddressCustomAttributeLookup.Text = String.Empty
            Me._propertyPage.Dirty = True
        End If

    End Sub

    ''' <summary>
    ''' Writes straight into the settings. The comparison keeps RefreshData, which assigns the
    ''' stored value, from marking the page dirty.
    ''' </summary>
    Private Sub cmbADUsernameCustomAttributeLookup_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbADUsernameCustomAttributeLookup.TextChanged
        If _globalSettings.ADUsernameCustomAttribute <> Me.cmbADUsernameCustomAttributeLookup.Text Then
            _globalSettings.ADUsernameCustomAttribute = Me.cmbADUsernameCustomAttributeLookup.Text
            _propertyPage.Dirty = True
        End If
    End Sub

    Private Sub cmbADEmailAddressCustomAttributeLookup_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbADEmailAddressCustomAttributeLookup.TextChanged
        If _globalSettings.ADEmailAddressCustomAttribute <> Me.cmbADEmailAddressCustomAttributeLookup.Text Then
            _globalSettings.ADEmailAddressCustomAttribute = Me.cmbADEmailAddressCustomAttributeLookup.Text
            _propertyPage.Dirty = True
        End If
    End Sub

#End Region

#Region "Randomise AD Passwords"

    Private Sub cmdRunNow_Click(sender As Object, e As EventArgs) Handles cmdRunNow.Click
        ' After a Yes answer, where No is the default, this saves at once instead of waiting for
        ' UpdateData. It stores the 1 January 2000 marker as the last-run date. If the save fails,
        ' the earlier date is restored so memory matches what was last saved.
        If MmcMessageBox("Are you sure you want to schedule a randomise AD password operation now?", MessageBoxIcon.Question, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2, "AD Password Randomisation", Me) = Windows.Forms.DialogResult.Yes Then
            Dim previousLastRun As Date = _globalSettings.RandomiseAdPasswordLastRun
            _globalSettings.RandomiseAdPasswordLastRun = New Date(2000, 1, 1)
            Try
                _globalSettings.Save()
            Catch ex As Exception
                _globalSettings.RandomiseAdPasswordLastRun = previousLastRun
                MmcMessageBox("An error occurred committing the changes." & vbNewLine & ex.Message, MessageBoxIcon.Error, Me)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Unlike RefreshData, this enables Run Now whenever the period is above zero, whatever the
    ''' last-run date is. It also sets Dirty during RefreshData's own assignment, which RefreshData
    ''' clears at its end.
    ''' </summary>
    Private Sub nudRandomisePeriod_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles nudRandomisePeriod.ValueChanged

        If Me.nudRandomisePeriod.Value > 0 Then
            Me.chkRandomiseAdPasswordEnforced.Enabled = True
            Me.cmdRunNow.Enabled = True
        Else
            Me.chkRandomiseAdPasswordEnforced.Enabled = False
            Me.cmdRunNow.Enabled = False
        End If

        _propertyPage.Dirty = True

    End Sub

    Private Sub chkRandomiseAdPasswordEnforced_CheckedChanged(sender As Object, e As EventArgs) Handles chkRandomiseAdPasswordEnforced.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

#End Region

    ''' <summary>
    ''' UpdateData also clears the RADIUS password extension when the vault is left unchecked.
    ''' </summary>
    Private Sub chkEnablePasswordVault_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkEnablePasswordVault.CheckedChanged
        Me._propertyPage.Dirty = True
    End Sub

    Private Sub chkRequirePrivateMobile_CheckedChanged(sender As Object, e As EventArgs) Handles chkRequirePrivateMobile.CheckedChanged
        Me._propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' A checkbox raises Click after it toggles, so Checked is already the new state here. Setting
    ''' Checked from code does not raise Click, so RefreshData never shows this note.
    ''' </summary>
    Private Sub chkRequirePrivateMobile_Click(sender As Object, e As EventArgs) Handles chkRequirePrivateMobile.Click
        If chkRequirePrivateMobile.Checked Then
            MmcMessageBox($"Note: Existing user accounts will not be updated by enabling this setting.{vbNewLine}{vbNewLine}To make the mobile numbers of existing user accounts private run the User Account Management Wizard or edit the user account properties.",
                MessageBoxIcon.Information, "Private Mobile Phone Numbers", Me)
        End If
    End Sub

#End Region

End Class
