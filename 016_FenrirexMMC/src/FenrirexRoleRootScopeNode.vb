' Builds the Roles branch: a fixed list of role names, extended by licence, becomes child
' FenrirexRoleScopeNode items, each with list views for its members. RefreshRoleList does the work
' and is called from OnRefresh, which turns failures into a status message and a message box. The
' Properties verb adds role settings pages, also chosen by licence, and all of them share one
' GlobalSettings object. Nothing is built unless the snap-in reports a valid admin.
Imports Microsoft.ManagementConsole

Imports Fenrirex.Core.Licensing
Imports Fenrirex.Core
Public Class FenrirexRoleRootScopeNode
    Inherits ScopeNode

    Public Sub New()

        Dim thing As AbstractConnection = Singleton.Instance.Connection
        Me.DisplayName = "Roles"
        Me.ImageIndex = 20

        If CType(Me.SnapIn, FenrirexServerSnapIn).ValidAdmin Then
            Me.EnabledStandardVerbs = StandardVerbs.Properties Or StandardVerbs.Refresh
        End If

    End Sub

    Protected Overrides Sub OnRefresh(ByVal status As Microsoft.ManagementConsole.AsyncStatus)
        Try
            RefreshRoleList(status)
        Catch ex As Exception
            status.Complete("An error occurred refreshing the list of roles.", False)
            MsgBox("An error occurred refreshing the list of roles." & vbNewLine & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Refresh Roles")
        End Try
    End Sub

    Friend Sub RefreshRoleList(ByVal status As AsyncStatus)

        ' Without a valid admin the children are left as they were and no progress is reported.
        If CType(Me.SnapIn, FenrirexServerSnapIn).ValidAdmin Then

            status.ReportProgress(0, 1, "Getting Roles...")
            Dim connection As AbstractConnection = Singleton.Instance.Connection
            Dim role As New Fenrirex.Core.Role

            ' These two descriptions are created once per refresh and shared by every child they
            ' are added to.
            Dim userViewDescription As New MmcListViewDescription
            userViewDescription.DisplayName = "User Permission View"
            userViewDescription.ViewType = GetType(FenrirexRoleUserListView)
            userViewDescription.Options = MmcListViewOptions.ExcludeFromNavigation

            Dim alertViewDescription As New MmcListViewDescription
            alertViewDescription.DisplayName = "Alert Recipients View"
            alertViewDescription.ViewType = GetType(FenrirexRoleUserEmailListView)
            alertViewDescription.Options = MmcListViewOptions.ExcludeFromNavigation

            ' With both licences the list is Administrators, Operators, RADIUS Users, PSM Users
            ' and PSM Exclusion, five in all; with neither licence it is just the first two.
            Dim roles As New List(Of String)
            roles.Add("Administrators")
            roles.Add("Operators")
            Dim licMan As LicenceManager = Singleton.Instance.GetLicenceManager

            If licMan.HasLicence(LicenceProducts.Mfa) Then
                roles.Add("RADIUS Users")
            End If
            If licMan.HasLicence(LicenceProducts.PSM) Then
                roles.Add("PSM Users")
                roles.Add("PSM Exclusion")
            End If

            ' Clearing before adding keeps a repeated refresh from duplicating roles.
            Me.Children.Clear()

            Dim itemcount As Integer = 1
            For Each roleName In roles
                ' itemcount starts at 1, so with five roles the progress goes from 1 of 5 through
                ' 5 of 5.
                status.ReportProgress(itemcount, roles.Count, String.Format("Adding Role: {0}", roleName))
                Dim scopeNode As New FenrirexRoleScopeNode
                scopeNode.ViewDescriptions.Add(userViewDescription)
                If roleName = "Administrators" Then
                    scopeNode.ViewDescriptions.Add(alertViewDescription)
                End If
                ' Index 0 is the user permission view, so it opens first; only Administrators also
                ' get the alert recipients view.
                scopeNode.ViewDescriptions.DefaultIndex = 0
                scopeNode.DisplayName = roleName
                ' The Tag holds the role name as text, the same string that is shown in the tree.
                scopeNode.Tag = roleName
                Me.Children.Add(scopeNode)
                itemcount += 1
            Next
            status.Complete("Roles loaded.", True)
        End If
    End Sub

    Protected Overrides Sub OnAddPropertyPages(ByVal propertyPageCollection As Microsoft.ManagementConsole.PropertyPageCollection)
        'add property pages here using propertyPageCollection.Add()
        ' OnAddPropertyPages is called when you invoke the verb action.
        Try
            Dim settings As GlobalSettings = Singleton.Instance.GetGlobalSettings
            ' The Administrators page is always added; the PSM and RADIUS pages follow only with
            ' their licences. An exception is caught and ignored, so any pages added before it
            ' stay.
            propertyPageCollection.Add(New FenrirexRolesPropertiesAdministrators(settings))

            If Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.PSM) Then
                propertyPageCollection.Add(New FenrirexRolesPropertiesPsm(settings))
            End If

            If Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.Mfa) Then
                propertyPageCollection.Add(New FenrirexRolesPropertiesRadius(settings))
            End If

        Catch ex As Exception

        End Try
    End Sub


End Class
