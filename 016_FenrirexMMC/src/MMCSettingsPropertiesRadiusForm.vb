' Lets an administrator view and edit the RADIUS settings of a shared settings object inside a
' management console property page. RefreshData copies the settings into the controls, the change
' handlers track edits by setting the page's Dirty flag, and UpdateData writes the controls back
' and saves. The filter group is chosen through a directory picker whose LDAP path is turned into
' a GUID string. Any failure is shown in a message box instead of being thrown.
Imports System.Windows.Forms
Imports System.ServiceProcess
Imports System.IO

Public Class MMCSettingsPropertiesRadiusForm
    ''' <summary>
    ''' The owning page; every edit sets its Dirty flag, and only a successful save or a clean
    ''' reload clears it.
    ''' </summary>
    Private _propertyPage As FenrirexSettingsPropertiesRadius
    Private _globalSettings As Core.GlobalSettings
    Private _activeDirectoryConnection As Core.ActiveDirectoryConnection


    ''' <summary>
    ''' The settings object is kept for RefreshData and UpdateData to read and write, and a new
    ''' directory connection is used to turn the group GUID into a name.
    ''' </summary>
    Public Sub New(parentPropertyPage As FenrirexSettingsPropertiesRadius, globalsettings As Core.GlobalSettings)
        InitializeComponent()
        _activeDirectoryConnection = New Core.ActiveDirectoryConnection
        _globalSettings = globalsettings
        _propertyPage = parentPropertyPage
    End Sub

    ''' <summary>
    ''' Setting the controls here fires their change handlers, which mark the page dirty, so Dirty
    ''' is set again at the end for the real outcome.
    ''' </summary>
    Public Sub RefreshData()
        ' The link to the Network Policy Server console only appears when that snap-in file exists
        ' at its fixed path.
        llbNPS.Visible = File.Exists("c:\windows\system32\nps.msc")
        chkRequireAccessChallenge.Checked = _globalSettings.RadiusRequireAccessChallenge
        ' Stored timeouts outside 1 to 900 seconds show 60 instead; for example a stored 0 or 1200
        ' seconds shows 60, and 300 shows 300.
        If _globalSettings.RadiusAccessChallengeTimout.TotalSeconds < 1 OrElse _globalSettings.RadiusAccessChallengeTimout.TotalSeconds > 900 Then
            nudAccessChallengeTimout.Value = 60
        Else
            nudAccessChallengeTimout.Value = CDec(_globalSettings.RadiusAccessChallengeTimout.TotalSeconds)
        End If
        chkEnableRadiusExtensions.Checked = _globalSettings.RadiusExtensionsEnabled
        chkIncludeAdPasswordithAccept.Checked = _globalSettings.RadiusPasswordExtensionEnabled
        txtAccessChallengeReplyMessage.Text = _globalSettings.RadiusAccessChallengeReplyMessage

        lblMaxTimeBetweenSteps.Enabled = chkRequireAccessChallenge.Checked
        nudAccessChallengeTimout.Enabled = chkRequireAccessChallenge.Checked
        lblSeconds.Enabled = chkRequireAccessChallenge.Checked

        ' The password option and the reply-message label need both the extensions box and the
        ' global password vault, while the reply text box needs only the extensions box.
        chkIncludeAdPasswordithAccept.Enabled = chkEnableRadiusExtensions.Checked AndAlso
                                                _globalSettings.PasswordVaultEnabled
        lblAccessChallengeReplyMessage.Enabled = chkEnableRadiusExtensions.Checked AndAlso
                                                 _globalSettings.PasswordVaultEnabled

        txtAccessChallengeReplyMessage.Enabled = chkEnableRadiusExtensions.Checked

        chkDisableDevicelessRadius.Checked = _globalSettings.RadiusDisableDeviceless

        If _globalSettings.RadiusFilterEnabled Then
            Try
                ' A malformed stored GUID or a failed directory lookup both land in the Catch
                ' below.
                txtRadiusGroup.Text = _activeDirectoryConnection.GetSamGroupNameFromGUID(New Guid(_globalSettings.GUIDRadius), Core.ActiveDirectoryConnection.TargetScope.PrimaryDomain)
                chkEnableRADIUSfiltering.Checked = True
                _propertyPage.Dirty = False
            Catch ex As Exception
                txtRadiusGroup.Text = String.Empty
                chkEnableRADIUSfiltering.Checked = False
                ' Filtering is turned off in the controls, so the page is left dirty and the next
                ' apply saves that disabled state.
                _propertyPage.Dirty = True
                ThreadSafe.MmcMessageBox($"Unable to locate the configured RADIUS Users group in the directory. RADIUS filtering has been disabled.{vbCrLf}{ex.Message}", MessageBoxIcon.Exclamation, Me)
            End Try
        Else
            txtRadiusGroup.Text = String.Empty
            chkEnableRADIUSfiltering.Checked = False
            _propertyPage.Dirty = False
        End If

        txtRadiusGroup.Enabled = chkEnableRADIUSfiltering.Checked
        cmdRadiusBrowse.Enabled = chkEnableRADIUSfiltering.Checked
    End Sub

    ''' <summary>
    ''' Dirty is cleared only after Save succeeds; if anything throws, the message is shown and the
    ''' page stays dirty.
    ''' </summary>
    Public Sub UpdateData()
        Try
            _globalSettings.RadiusRequireAccessChallenge = chkRequireAccessChallenge.Checked
            ' The up-down value is in seconds, so 60 becomes a one-minute TimeSpan.
            _globalSettings.RadiusAccessChallengeTimout = TimeSpan.FromSeconds(CDbl(nudAccessChallengeTimout.Value))
            _globalSettings.RadiusExtensionsEnabled = chkEnableRadiusExtensions.Checked
            _globalSettings.RadiusPasswordExtensionEnabled = chkIncludeAdPasswordithAccept.Checked
            _globalSettings.RadiusAccessChallengeReplyMessage = txtAccessChallengeReplyMessage.Text
            _globalSettings.RadiusDisableDeviceless = chkDisableDevicelessRadius.Checked
            ' This only ever turns filtering off; the group GUID itself is written by the browse
            ' handler as soon as a group is picked.
            If chkEnableRADIUSfiltering.Checked = False Then
                _globalSettings.RadiusFilterEnabled = False
            End If
            _globalSettings.Save()
            _propertyPage.Dirty = False
        Catch ex As Exception
            ThreadSafe.MmcMessageBox($"An error occurred committing the changes.{vbCrLf}{ex.Message}", MessageBoxIcon.Error,
                                   "RADIUS Save Error", Me)
        End Try
    End Sub

    ''' <summary>
    ''' A cancelled or failed pick returns an empty value and leaves the stored GUID untouched, and
    ''' picking the same group again does not mark the page dirty.
    ''' </summary>
    Private Sub cmdRADIUSBrowse_Click(sender As Object, e As EventArgs) Handles cmdRadiusBrowse.Click

        Dim GroupGuidString As String = GetGroupGUIDFromPicker()

        If Not String.IsNullOrEmpty(GroupGuidString) AndAlso _globalSettings.GUIDRadius <> GroupGuidString Then
            _globalSettings.GUIDRadius = GroupGuidString
            _propertyPage.Dirty = True
        End If

        Try
            ' This runs even when the pick was cancelled, showing the current group's name; a
            ' failed lookup after a new pick clears the text and is reported.
            txtRadiusGroup.Text = _activeDirectoryConnection.GetSamGroupNameFromGUID(New Guid(_globalSettings.GUIDRadius), Core.ActiveDirectoryConnection.TargetScope.PrimaryDomain)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(GroupGuidString) Then
                txtRadiusGroup.Text = String.Empty
                ThreadSafe.MmcMessageBox("Unable to read the name of the selected group." & vbCrLf & ex.Message, MessageBoxIcon.Warning, Me)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the picked group's GUID as a string, or Nothing when the dialog is cancelled,
    ''' returns no items, or throws.
    ''' </summary>
    Private Function GetGroupGUIDFromPicker() As String
        Dim Picker As Picker
        Dim strResult As String = String.Empty
        Try
            Picker = New Picker
            With Picker
                ' Takes the advanced-view flag's value out of the picker's default options.
                .InitialOptions = CType((CInt(.InitialOptions) - CInt(Picker.DSOP_UPLEVEL_FILTER.INCLUDE_ADVANCED_VIEW)), Picker.DSOP_OPTIONS)
                .DirectorySearchScope = CType((Picker.DSOP_SCOPE_TYPE.ENTERPRISE_DOMAIN Or Picker.DSOP_SCOPE_TYPE.GLOBAL_CATALOG Or Picker.DSOP_SCOPE_TYPE.USER_ENTERED_UPLEVEL_SCOPE), Picker.DSOP_SCOPE_TYPE)
                ' Only security groups can be picked (domain local, universal and global), and the
                ' results come back as LDAP paths.
                .ADObjectTypeFilter_Both = CType((Picker.DSOP_UPLEVEL_FILTER.DOMAIN_LOCAL_GROUPS_SE Or Picker.DSOP_UPLEVEL_FILTER.UNIVERSAL_GROUPS_SE Or Picker.DSOP_UPLEVEL_FILTER.GLOBAL_GROUPS_SE), Picker.DSOP_UPLEVEL_FILTER)
                .NTObjectTypeFilter = CType((Picker.DSOP_DOWNLEVEL_FILTER.GLOBAL_GROUPS Or Picker.DSOP_DOWNLEVEL_FILTER.LOCAL_GROUPS), Picker.DSOP_DOWNLEVEL_FILTER)
                .ResultType = Picker.DSOP_SCOPE.WANT_PROVIDER_LDAP
                .ShowDialog(Me.Handle.ToInt32)
                ' When more than one item comes back, the last one wins.
                For Each Item As ADPickerItem In Picker.Items
                    strResult = Item.ADPath
                Next
            End With

        Catch e As Exception
            ThreadSafe.MmcMessageBox("An error occurred while selecting role group." & vbCrLf & e.Message, MessageBoxIcon.Error, "Select role group", Me)
        End Try

        If String.IsNullOrEmpty(strResult) Then
            Return Nothing
        End If

        ' The LDAP path is bound to read the object's GUID; this runs outside the Try above, so a
        ' bind failure goes to the caller.
        Using ldapConnection As New DirectoryServices.DirectoryEntry(strResult)
            Return ldapConnection.Guid.ToString
        End Using
    End Function

    Private Sub llbNPS_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles llbNPS.LinkClicked
        ' The file is checked again here because it may have gone since RefreshData decided
        ' whether to show the link.
        If File.Exists("c:\windows\system32\nps.msc") Then
            Dim npsProcess As Process
            npsProcess = New Process()
            ' The .msc file is opened through its shell association with no arguments.
            Process.Start("c:\windows\system32\nps.msc", "")
        End If
    End Sub

    Private Sub txtRADIUS_TextChanged(sender As Object, e As EventArgs) Handles txtRadiusGroup.TextChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkEnableRADIUSfiltering_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableRADIUSfiltering.CheckedChanged
        txtRadiusGroup.Enabled = chkEnableRADIUSfiltering.Checked
        cmdRadiusBrowse.Enabled = chkEnableRADIUSfiltering.Checked
        ' Unchecking the box clears any group name and marks the page dirty, and UpdateData then
        ' turns filtering off when the page is saved.
        If chkEnableRADIUSfiltering.Checked = False And Not String.IsNullOrEmpty(txtRadiusGroup.Text) Then
            txtRadiusGroup.Text = String.Empty
            _propertyPage.Dirty = True
        End If
    End Sub

    Private Sub chkRequireAccessChallenge_CheckedChanged(sender As Object, e As EventArgs) Handles chkRequireAccessChallenge.CheckedChanged
        lblMaxTimeBetweenSteps.Enabled = chkRequireAccessChallenge.Checked
        nudAccessChallengeTimout.Enabled = chkRequireAccessChallenge.Checked
        lblSeconds.Enabled = chkRequireAccessChallenge.Checked
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudAccessChallengeTimout_ValueChanged(sender As Object, e As EventArgs) Handles nudAccessChallengeTimout.ValueChanged
        ' InitializeComponent runs before the constructor sets _propertyPage, so a value set by
        ' the designer can raise this event while the page is still Nothing.
        If _propertyPage IsNot Nothing Then
            _propertyPage.Dirty = True
        End If
    End Sub

    Private Sub chkEnableRadiusExtensions_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableRadiusExtensions.CheckedChanged
        ' Uses the same enabling rules as RefreshData, so toggling the box and reloading the page
        ' give the same control states.
        chkIncludeAdPasswordithAccept.Enabled = chkEnableRadiusExtensions.Checked AndAlso _globalSettings.PasswordVaultEnabled
        lblAccessChallengeReplyMessage.Enabled = chkEnableRadiusExtensions.Checked AndAlso _globalSettings.PasswordVaultEnabled
        txtAccessChallengeReplyMessage.Enabled = chkEnableRadiusExtensions.Checked
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkIncludeAdPasswordithAccept_CheckedChanged(sender As Object, e As EventArgs) Handles chkIncludeAdPasswordithAccept.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub txtAccessChallengeReplyMessage_TextChanged(sender As Object, e As EventArgs) Handles txtAccessChallengeReplyMessage.TextChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub chkDisableDevicelessRadius_CheckedChanged(sender As Object, e As EventArgs) Handles chkDisableDevicelessRadius.CheckedChanged
        _propertyPage.Dirty = True
    End Sub
End Class
