' Backs an MMC property page where two directory groups are chosen: a PSM Users group and a
' remediation-and-alerts exclusion group, each with an enable checkbox, a name box and a browse
' button. RefreshData reads the enable flags and stored GUIDs from the shared GlobalSettings
' object and resolves each GUID to a group name through the global catalog. The browse buttons run
' a single-select object picker, write the chosen group's GUID straight into GlobalSettings and
' show its name. UpdateData clears the flags of unchecked groups and saves, and edits are reported
' through the parent page's Dirty flag.
Imports DSInternals.DataStore
Imports System.DirectoryServices
Imports DSInternals.Replication
Imports DSInternals.Common
Imports System.Text.RegularExpressions
Imports Fenrirex.Core

Public Class MMCRolesPropertiesPsmForm
    ''' <summary>
    ''' Parent page whose Dirty flag this form raises on edits and clears after loading or saving.
    ''' </summary>
    Private _propertyPage As FenrirexRolesPropertiesPsm
    ''' <summary>
    ''' Shared settings object; the browse handlers write GUIDs into it directly, before UpdateData
    ''' saves.
    ''' </summary>
    Private _globalSettings As Core.GlobalSettings
    ''' <summary>
    ''' Used only for GUID-to-name lookups against the global catalog.
    ''' </summary>
    Private _activeDirectoryConnection As Core.ActiveDirectoryConnection

    Public Sub New(ByVal parentPropertyPage As FenrirexRolesPropertiesPsm, ByVal globalsettings As Core.GlobalSettings)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _activeDirectoryConnection = New ActiveDirectoryConnection

        _globalSettings = globalsettings
        _propertyPage = parentPropertyPage
    End Sub

    ''' <summary>
    ''' Loads both groups from the settings into the controls and then resets Dirty, so a freshly
    ''' loaded page does not count as changed.
    ''' </summary>
    Public Sub RefreshData()
        ' User Modifiers
        If (_globalSettings.PsmUsersGroupEnabled) Then
            Try
                txtPsmUsersGroup.Text = _activeDirectoryConnection.GetSamGroupNameFromGUID(New Guid(_globalSettings.GUIDPsmUsers), ActiveDirectoryConnection.TargetScope.GC)
                chkEnablePsmUsersGroup.Checked = True
                _propertyPage.Dirty = False
            Catch ex As Exception
                ' On a failed lookup the group is shown as disabled and the page is marked dirty,
                ' so saving will write the flag as off.
                txtPsmUsersGroup.Text = String.Empty
                chkEnablePsmUsersGroup.Checked = False
                _propertyPage.Dirty = True
                MmcMessageBox("Unable to locate the configured PSM Users group in the directory. Password Policy filtering has been disabled." & vbNewLine & ex.Message, MessageBoxIcon.Exclamation, Me)
            End Try
        Else
            txtPsmUsersGroup.Text = String.Empty
            chkEnablePsmUsersGroup.Checked = False
            _propertyPage.Dirty = False
        End If
        ' Enabled state is set here explicitly because CheckedChanged fires only when the value
        ' actually changes, and the checkbox may already hold the value just assigned.
        txtPsmUsersGroup.Enabled = chkEnablePsmUsersGroup.Checked
        cmdPsmUsersBrowse.Enabled = chkEnablePsmUsersGroup.Checked

        If (_globalSettings.PsmRemediationAndAlertsExclusionGroupEnabled) Then
            Try
                txtRemediationAndAlertsExclusionGroup.Text = _activeDirectoryConnection.GetSamGroupNameFromGUID(New Guid(_globalSettings.GUIDRemediationAndAlertsExclusion), ActiveDirectoryConnection.TargetScope.GC)
                chkEnableRemediationAndAlertsExclusionGroup.Checked = True
                ' This assignment overrides whatever Dirty value the PSM Users block above left,
                ' so the page's final Dirty state comes from this second group.
                _propertyPage.Dirty = False
            Catch ex As Exception
                    txtRemediationAndAlertsExclusionGroup.Text = String.Empty
                chkEnableRemediationAndAlertsExclusionGroup.Checked = False
                _propertyPage.Dirty = True
                    MmcMessageBox("Unable to locate the configured Excluded Users group in the directory. PSM exclusion filtering has been disabled." & vbNewLine & ex.Message, MessageBoxIcon.Exclamation, Me)
            End Try
        Else
                txtRemediationAndAlertsExclusionGroup.Text = String.Empty
            chkEnableRemediationAndAlertsExclusionGroup.Checked = False
            _propertyPage.Dirty = False
        End If
            txtRemediationAndAlertsExclusionGroup.Enabled = chkEnableRemediationAndAlertsExclusionGroup.Checked
            cmdRemediationAndAlertsExclusionBrowse.Enabled = chkEnableRemediationAndAlertsExclusionGroup.Checked
    End Sub

    ''' <summary>
    ''' Commits the page. The enable flags are only cleared here, never set, and the GUIDs were
    ''' already written by the browse handlers; a failed save leaves Dirty unchanged.
    ''' </summary>
    Public Sub UpdateData()


        Try
            If (chkEnableRemediationAndAlertsExclusionGroup.Checked = False) Then
                _globalSettings.PsmRemediationAndAlertsExclusionGroupEnabled = False
            End If

            ' Password Policy filter
            If (chkEnablePsmUsersGroup.Checked = False) Then
                _globalSettings.PsmUsersGroupEnabled = False
            End If

            _globalSettings.Save()
            ' Reset only after Save returns; if Save throws, Dirty keeps its value.
            _propertyPage.Dirty = False
        Catch ex As Exception
                MmcMessageBox("An error occurred committing the changes." & vbNewLine & ex.Message, MessageBoxIcon.Error, "Roles Save Error", Me)
        End Try
    End Sub

        ''' <summary>
        ''' Lets the user pick the exclusion group. A cancelled or failed pick returns Nothing,
        ''' which leaves the stored GUID as it was.
        ''' </summary>
        Private Sub cmdPsmExclusionBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRemediationAndAlertsExclusionBrowse.Click

            Dim AddedGroupGUID As String

            AddedGroupGUID = GetGroupGUIDFromPicker()

            ' Dirty is raised only for a new, different GUID, though updating the text box below
            ' also raises it through TextChanged.
            If String.IsNullOrEmpty(AddedGroupGUID) = False AndAlso
                _globalSettings.GUIDRemediationAndAlertsExclusion <> AddedGroupGUID  Then

                ' GUID changed update configuration
                _globalSettings.GUIDRemediationAndAlertsExclusion = AddedGroupGUID
                _propertyPage.Dirty = True
            End If

            ' Update group name text box
            Try
                    ' Re-resolves the stored GUID even when nothing was picked. If the stored GUID
                    ' is empty, the Guid constructor throws and the Catch handles it.
                    txtRemediationAndAlertsExclusionGroup.Text = _activeDirectoryConnection.GetSamGroupNameFromGUID(New Guid(_globalSettings.GUIDRemediationAndAlertsExclusion), ActiveDirectoryConnection.TargetScope.GC)
            Catch ex As Exception
                ' The warning is shown only when a group was actually picked; after a cancelled
                ' pick, a failed lookup of the old GUID leaves the text box as it was.
                If Not String.IsNullOrEmpty(AddedGroupGUID) Then
                    txtRemediationAndAlertsExclusionGroup.Text = String.Empty
                    MmcMessageBox("Unable to read the name of the selected group." & vbCrLf & ex.Message, MessageBoxIcon.Warning, Me)
                End If
            End Try
    End Sub

        ''' <summary>
        ''' Shows the directory object picker and returns the objectGUID string of the selected
        ''' group, or Nothing when no group was chosen or the picker failed.
        ''' </summary>
        Private Function GetGroupGUIDFromPicker() As String
            Dim GroupPicker As Picker
            Dim SelectedADPath As String = String.Empty

            Try
                GroupPicker = New Picker
                With GroupPicker
                    ' Subtracts the MULTISELECT flag from the default options so only one group
                    ' can be chosen.
                    .InitialOptions = CType(.InitialOptions - Picker.DSOP_OPTIONS.MULTISELECT, Picker.DSOP_OPTIONS)
                End With
                ' Searches the enterprise domain, the global catalog and user-entered uplevel
                ' scopes, showing security groups of universal, global and domain local type, plus
                ' downlevel local and global groups.
                GroupPicker.DirectorySearchScope = Picker.DSOP_SCOPE_TYPE.ENTERPRISE_DOMAIN Or Picker.DSOP_SCOPE_TYPE.GLOBAL_CATALOG Or Picker.DSOP_SCOPE_TYPE.USER_ENTERED_UPLEVEL_SCOPE
                GroupPicker.ADObjectTypeFilter_Both = Picker.DSOP_UPLEVEL_FILTER.UNIVERSAL_GROUPS_SE Or Picker.DSOP_UPLEVEL_FILTER.GLOBAL_GROUPS_SE Or Picker.DSOP_UPLEVEL_FILTER.DOMAIN_LOCAL_GROUPS_SE
                GroupPicker.NTObjectTypeFilter = Picker.DSOP_DOWNLEVEL_FILTER.LOCAL_GROUPS Or Picker.DSOP_DOWNLEVEL_FILTER.GLOBAL_GROUPS
                ' Asks for LDAP paths so each result can be bound with DirectoryEntry below.
                GroupPicker.ResultType = Picker.DSOP_SCOPE.WANT_PROVIDER_LDAP
                ' Passes this form's window handle so the picker opens as its owner.
                GroupPicker.ShowDialog(Me.Handle.ToInt32())

                ' If several items come back, the last one wins, though multiselect is turned off
                ' above.
                For Each SelectedItem As ADPickerItem In GroupPicker.Items
                    SelectedADPath = SelectedItem.ADPath
                Next
            Catch ex As Exception
                MmcMessageBox("An error occurred while selecting role group." & vbNewLine & ex.Message, MessageBoxIcon.Error, "Select role group", Me)
            End Try

            If String.IsNullOrEmpty(SelectedADPath) Then
                Return Nothing
            Else
                ' The DirectoryEntry is created outside the Try, so a binding failure here
                ' propagates to the calling click handler.
                Using GroupEntry As New DirectoryEntry(SelectedADPath)
                    Return GroupEntry.Guid.ToString()
                End Using
            End If
        End Function

        ''' <summary>
        ''' Any change to the name box marks the page dirty, including changes made by code in this
        ''' class.
        ''' </summary>
        Private Sub txtPsmExclusionGroup_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRemediationAndAlertsExclusionGroup.TextChanged
            _propertyPage.Dirty = True
        End Sub

        ''' <summary>
        ''' Keeps the name box and browse button enabled only while the group is enabled. Unchecking
        ''' also clears a shown name, which again raises Dirty through TextChanged.
        ''' </summary>
        Private Sub chkEnablePsmExclusionFilter_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkEnableRemediationAndAlertsExclusionGroup.CheckedChanged
            txtRemediationAndAlertsExclusionGroup.Enabled = chkEnableRemediationAndAlertsExclusionGroup.Checked
            cmdRemediationAndAlertsExclusionBrowse.Enabled = chkEnableRemediationAndAlertsExclusionGroup.Checked
            ' Check if text group name is blank
            If chkEnableRemediationAndAlertsExclusionGroup.Checked = False And String.IsNullOrEmpty(txtRemediationAndAlertsExclusionGroup.Text) = False Then
                txtRemediationAndAlertsExclusionGroup.Text = String.Empty
                _propertyPage.Dirty = True
            End If
        End Sub

        ''' <summary>
        ''' Same flow as the exclusion browse handler, applied to the PSM Users group GUID.
        ''' </summary>
        Private Sub cmdPasswordPolicyBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPsmUsersBrowse.Click

            Dim AddedGroupGUID As String

            AddedGroupGUID = GetGroupGUIDFromPicker()

            If String.IsNullOrEmpty(AddedGroupGUID) = False AndAlso _globalSettings.GUIDPsmUsers <> AddedGroupGUID Then

                ' GUID changed update configuration
                _globalSettings.GUIDPsmUsers = AddedGroupGUID
                _propertyPage.Dirty = True
            End If

                ' Update group name text box
                Try
                    ' When nothing was picked, this redisplays the name of the currently stored
                    ' group. Assigning the text marks the page dirty even if the name did not
                    ' change.
                    txtPsmUsersGroup.Text = _activeDirectoryConnection.GetSamGroupNameFromGUID(New Guid(_globalSettings.GUIDPsmUsers), ActiveDirectoryConnection.TargetScope.GC)
                Catch ex As Exception
                    If Not String.IsNullOrEmpty(AddedGroupGUID) Then
                        txtPsmUsersGroup.Text = String.Empty
                        MmcMessageBox("Unable to read the name of the selected group." & vbCrLf & ex.Message, MessageBoxIcon.Warning, Me)
                    End If
                End Try
    End Sub

        ''' <summary>
        ''' Mirrors the exclusion checkbox handler: it syncs the enabled controls and clears the
        ''' name when the group is turned off.
        ''' </summary>
        Private Sub chkEnablePasswordPolicyFilter_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnablePsmUsersGroup.CheckedChanged
            txtPsmUsersGroup.Enabled = chkEnablePsmUsersGroup.Checked
            cmdPsmUsersBrowse.Enabled = chkEnablePsmUsersGroup.Checked
            ' Check if text group name is blank
            If chkEnablePsmUsersGroup.Checked = False And String.IsNullOrEmpty(txtPsmUsersGroup.Text) = False Then
                txtPsmUsersGroup.Text = String.Empty
                _propertyPage.Dirty = True
            End If
        End Sub

        ''' <summary>
        ''' Marks the page dirty on any change to the PSM Users name box; RefreshData clears the
        ''' flag after its own updates.
        ''' </summary>
        Private Sub txtPasswordPolicyGroup_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPsmUsersGroup.TextChanged
            _propertyPage.Dirty = True
        End Sub
    End Class
