' Edits which directory groups hold the administrator and operator roles. The groups are stored as
' GUID strings in the GlobalSettings object that is passed in. RefreshData resolves each stored
' GUID to a SAM group name for display. Each browse button opens a directory object picker and
' turns the chosen LDAP path into a GUID. It writes that GUID straight into the settings and marks
' the property page dirty. The settings therefore hold unsaved values until UpdateData calls Save.
Imports System.DirectoryServices
Imports Fenrirex.Core
Imports Microsoft.ManagementConsole

Public Class MMCRolesPropertiesAdministratorsForm

    ''' <summary>
    ''' This form sets the Dirty flag on the owning page when a role changes, and clears it after a
    ''' load or a successful save.
    ''' </summary>
    Dim _propertyPage As FenrirexRolesPropertiesAdministrators
    Dim _globalSettings As GlobalSettings
    Private _activeDirectoryConnection As ActiveDirectoryConnection

    Public Sub New(ByVal parentPropertyPage As FenrirexRolesPropertiesAdministrators, ByVal globalsettings As GlobalSettings)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me._activeDirectoryConnection = New ActiveDirectoryConnection()
        Me._globalSettings = globalsettings
        Me._propertyPage = parentPropertyPage

    End Sub
    ''' <summary>
    ''' Each lookup has its own Try, so a missing or malformed GUID for one role leaves that text
    ''' box unchanged and does not stop the other lookup.
    ''' </summary>
    Public Sub RefreshData()

        Try
            Me.txtAdministrators.Text = _activeDirectoryConnection.GetSamGroupNameFromGUID(New Guid(Me._globalSettings.GUIDAdministrators), CType(0, Core.ActiveDirectoryConnection.TargetScope))
        Catch ex As Exception

        End Try
        Try
            Me.txtOperators.Text = _activeDirectoryConnection.GetSamGroupNameFromGUID(New Guid(Me._globalSettings.GUIDOperators), CType(0, Core.ActiveDirectoryConnection.TargetScope))
        Catch ex As Exception

        End Try

        ' The shown names now match the stored settings, so nothing is pending.
        Me._propertyPage.Dirty = False


    End Sub
    ''' <summary>
    ''' Dirty is cleared only when Save succeeds; on failure it stays set and the error message is
    ''' shown.
    ''' </summary>
    Public Sub UpdateData()

        Try
            Me._globalSettings.Save()
            Me._propertyPage.Dirty = False
        Catch ex2 As Exception
            ThreadSafe.MmcMessageBox("An error occurred committing the changes." & vbCrLf & ex2.Message, MessageBoxIcon.Hand, "Roles Save Error", Me)
        End Try
    End Sub

    Private Sub cmdAdministratorBrowse_Click(sender As Object, e As EventArgs) Handles cmdAdministratorBrowse.Click
        Dim changedGroupGUID As String = Me.GetGroupGUIDFromPicker()
        ' The picker returns Nothing when nothing is chosen, and in VB Nothing compares equal to
        ' "", so the setting is kept. Choosing the same group again also leaves Dirty untouched.
        If changedGroupGUID <> "" AndAlso Me._globalSettings.GUIDAdministrators <> changedGroupGUID Then
            Me._globalSettings.GUIDAdministrators = changedGroupGUID
            Me._propertyPage.Dirty = True
        End If
        ' The name is read again even when nothing changed. The warning appears only if a group
        ' was actually picked, so a cancel over an unreadable stored GUID stays silent.
        Try
            Me.txtAdministrators.Text = _activeDirectoryConnection.GetSamGroupNameFromGUID(New Guid(Me._globalSettings.GUIDAdministrators), CType(0, Core.ActiveDirectoryConnection.TargetScope))
        Catch ex As Exception
            If Not String.IsNullOrEmpty(changedGroupGUID) Then
                Me.txtAdministrators.Text = String.Empty
                ThreadSafe.MmcMessageBox("Unable to read the name of the selected group." & vbCrLf & ex.Message, MessageBoxIcon.Warning, Me)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Follows the same steps as the administrator handler, but for the operators GUID and text
    ''' box.
    ''' </summary>
    Private Sub cmdOperatorBrowse_Click(sender As Object, e As EventArgs) Handles cmdOperatorBrowse.Click
        Dim changedGroupGUID As String = Me.GetGroupGUIDFromPicker()
        If changedGroupGUID <> "" AndAlso Me._globalSettings.GUIDOperators <> changedGroupGUID Then
            Me._globalSettings.GUIDOperators = changedGroupGUID
            Me._propertyPage.Dirty = True
        End If

        Try
            Me.txtOperators.Text = _activeDirectoryConnection.GetSamGroupNameFromGUID(New Guid(Me._globalSettings.GUIDOperators), CType(0, Core.ActiveDirectoryConnection.TargetScope))
        Catch ex As Exception
            If Not String.IsNullOrEmpty(changedGroupGUID) Then
                Me.txtOperators.Text = String.Empty
                ThreadSafe.MmcMessageBox("Unable to read the name of the selected group." & vbCrLf & ex.Message, MessageBoxIcon.Warning, Me)
            End If
        End Try

    End Sub

    Private Function GetGroupGUIDFromPicker() As String
        Dim selectedADPath As String = String.Empty

        Try
            Dim myPicker As New Picker()
            With myPicker
                .InitialOptions = CType(.InitialOptions - 1, Picker.DSOP_OPTIONS)
                .DirectorySearchScope = CType(280, Picker.DSOP_SCOPE_TYPE)
                .ADObjectTypeFilter_Both = CType(672, Picker.DSOP_UPLEVEL_FILTER)
                .NTObjectTypeFilter = CType(6, Picker.DSOP_DOWNLEVEL_FILTER)

                .ResultType = Picker.DSOP_SCOPE.WANT_PROVIDER_LDAP
                .ShowDialog(Handle.ToInt32)
            End With

            ' If several items come back, the last one's path is used; no items leaves the path
            ' empty.
            For Each currentItem As ADPickerItem In myPicker.Items
                selectedADPath = currentItem.ADPath
            Next

        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An error occurred while selecting role group." & vbCrLf & ex.Message, MessageBoxIcon.Hand, "Select role group", Me)
        End Try
        ' A picker error has already been reported and leaves the path empty, so the function
        ' returns Nothing.
        If String.IsNullOrEmpty(selectedADPath) Then
            Return Nothing
        Else
            ' Binding to the LDAP path reads the object's GUID, and Using disposes the entry on
            ' return.
            Using selectentry As New DirectoryEntry(selectedADPath)
                Return selectentry.Guid.ToString
            End Using
        End If

    End Function

End Class
