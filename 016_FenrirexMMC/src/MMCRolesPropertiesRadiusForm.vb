' Backs a property page that turns RADIUS group filtering on or off and picks the group.
' RefreshData reads the stored group GUID from the shared settings, looks up the group name
' through the directory connection, and sets the checkbox and text box. UpdateData saves the
' settings. The browse button opens a directory object picker, turns the chosen LDAP path into a
' GUID and writes it into the settings at once. Each handler reports changes through the parent
' page's Dirty flag.
Imports System.DirectoryServices
Imports Fenrirex.Core
Imports Microsoft.ManagementConsole

Public Class MMCRolesPropertiesRadiusForm

    Dim _propertyPage As FenrirexRolesPropertiesRadius
    Dim _globalSettings As GlobalSettings
    Dim _activeDirectoryConnection As ActiveDirectoryConnection

    Sub New(parentPropertyPage As FenrirexRolesPropertiesRadius, globalsettings As GlobalSettings)

        ' Dit aanroep is vereist voor de Windows Form-ontwerper.
        InitializeComponent()

        ' Voeg eventuele initialisatie na de InitializeComponent()-aanroep toe.
        _activeDirectoryConnection = New ActiveDirectoryConnection
        _globalSettings = globalsettings
        _propertyPage = parentPropertyPage
    End Sub

    Sub RefreshData()

        If _globalSettings.RadiusFilterEnabled Then

            Try
                txtRadiusGroup.Text = _activeDirectoryConnection.GetSamGroupNameFromGUID(New Guid(_globalSettings.GUIDRadius), ActiveDirectoryConnection.TargetScope.CurrentDomain)
                chkEnableRadiusGroup.Checked = True
                ' Dirty is cleared only after the text and checkbox are set, because those
                ' assignments fire the change handlers below, which mark the page dirty.
                _propertyPage.Dirty = False
            Catch ex As Exception
                txtRadiusGroup.Text = String.Empty
                chkEnableRadiusGroup.Checked = False
                ' Dirty stays true so that the page treats the now-disabled filter as an unsaved
                ' change.
                _propertyPage.Dirty = True
                ThreadSafe.MmcMessageBox("Unable to locate the configured RADIUS Users group in the directory. RADIUS filtering has been disabled." & vbCrLf & ex.Message, MessageBoxIcon.Exclamation, Me)
            End Try

        Else
            txtRadiusGroup.Text = String.Empty
            chkEnableRadiusGroup.Checked = False
            _propertyPage.Dirty = False
        End If

        txtRadiusGroup.Enabled = chkEnableRadiusGroup.Checked
        cmdRadiusBrowse.Enabled = chkEnableRadiusGroup.Checked

    End Sub

    Sub UpdateData()
        Try

            ' Only the disable case is written here; the group GUID was already stored in the
            ' settings by the browse handler.
            If Not chkEnableRadiusGroup.Checked Then
                _globalSettings.RadiusFilterEnabled = False
            End If

            _globalSettings.Save()
            _propertyPage.Dirty = False
        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An error occurred committing the changes." & vbCrLf & ex.Message, MessageBoxIcon.Error, "Roles Save Error", Me)
        End Try
    End Sub

    Private Sub cmdRADIUSBrowse_Click(sender As Object, e As EventArgs) Handles cmdRadiusBrowse.Click

        ' Nothing comes back when the picker is cancelled, returns no item or fails, and the
        ' stored GUID is then left unchanged.
        Dim selectedGUID As String = GetGroupGUIDFromPicker()

        If Not String.IsNullOrEmpty(selectedGUID) Then
            If Not _globalSettings.GUIDRadius = selectedGUID Then
                _globalSettings.GUIDRadius = selectedGUID
                _propertyPage.Dirty = True
            End If
        End If

        ' This runs even when nothing was picked, re-reading the stored GUID. Errors in that case
        ' stay silent, and only a new selection shows a warning.
        Try
            txtRadiusGroup.Text = _activeDirectoryConnection.GetSamGroupNameFromGUID(New Guid(_globalSettings.GUIDRadius), ActiveDirectoryConnection.TargetScope.CurrentDomain)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(selectedGUID) Then
                txtRadiusGroup.Text = String.Empty
                ThreadSafe.MmcMessageBox("Unable to read the name of the selected group." & vbCrLf & ex.Message, MessageBoxIcon.Warning, Me)
            End If
        End Try

    End Sub

    Private Function GetGroupGUIDFromPicker() As String
        Dim selectedGroupADPath As String = String.Empty

        Try
            Dim objPicker As New Picker

            With objPicker
                .InitialOptions = CType(.InitialOptions - 1, Picker.DSOP_OPTIONS)
                .DirectorySearchScope = Picker.DSOP_SCOPE_TYPE.ENTERPRISE_DOMAIN Or Picker.DSOP_SCOPE_TYPE.GLOBAL_CATALOG Or Picker.DSOP_SCOPE_TYPE.USER_ENTERED_UPLEVEL_SCOPE
                .ADObjectTypeFilter_Both = Picker.DSOP_UPLEVEL_FILTER.UNIVERSAL_GROUPS_SE Or Picker.DSOP_UPLEVEL_FILTER.GLOBAL_GROUPS_SE Or Picker.DSOP_UPLEVEL_FILTER.DOMAIN_LOCAL_GROUPS_SE
                .NTObjectTypeFilter = Picker.DSOP_DOWNLEVEL_FILTER.LOCAL_GROUPS Or Picker.DSOP_DOWNLEVEL_FILTER.GLOBAL_GROUPS
                .ResultType = Picker.DSOP_SCOPE.WANT_PROVIDER_LDAP
                .ShowDialog(Handle.ToInt32())

                ' With several items, only the last path is kept.
                For Each objADItem As ADPickerItem In .Items
                    selectedGroupADPath = objADItem.ADPath
                Next
            End With

        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An error occurred while selecting role group." & vbCrLf & ex.Message, MessageBoxIcon.Error, "Select role group", Me)
        End Try

        If String.IsNullOrEmpty(selectedGroupADPath) Then
            Return Nothing
        Else

            ' The result type asks for LDAP provider paths, so the path can open a DirectoryEntry
            ' to read the object's GUID.
            Using ldapCompatibleDirectoryEntry As New DirectoryEntry(selectedGroupADPath)
                Return ldapCompatibleDirectoryEntry.Guid.ToString
            End Using

        End If
    End Function

    ''' <summary>
    ''' This also fires on text set from code, which is why RefreshData resets Dirty afterwards.
    ''' </summary>
    Private Sub txtRADIUS_TextChanged(sender As Object, e As EventArgs) Handles txtRadiusGroup.TextChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkEnableRADIUSfiltering_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableRadiusGroup.CheckedChanged
        txtRadiusGroup.Enabled = chkEnableRadiusGroup.Checked
        cmdRadiusBrowse.Enabled = chkEnableRadiusGroup.Checked

        ' Unchecking clears the group name. Setting the text also fires the TextChanged handler,
        ' which sets Dirty as well.
        If Not chkEnableRadiusGroup.Checked And Not String.IsNullOrEmpty(txtRadiusGroup.Text) Then
            txtRadiusGroup.Text = String.Empty
            _propertyPage.Dirty = True
        End If

    End Sub

End Class
