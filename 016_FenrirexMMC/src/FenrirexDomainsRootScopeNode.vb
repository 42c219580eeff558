' Fills the "Domains" node with one FenrirexDomainScopeNode per domain DNS name from the domain
' controller manager. Refresh is enabled only when the snap-in reports a valid admin, and
' RefreshDomainsList checks this again, so for anyone else the list stays empty. OnRefresh turns
' any exception into a failed status and a message box. FenrirexRootScopeNode also calls
' RefreshDomainsList directly after its wizards, and it expects this node to be its first child.
Imports Fenrirex.Core
Imports Microsoft.ManagementConsole
Imports System.Windows.Forms

Public Class FenrirexDomainsRootScopeNode

    Inherits ScopeNode

    Public Sub New()

        Dim connection As AbstractConnection = Singleton.Instance.Connection
        ' set display properties
        Me.DisplayName = "Domains"
        Me.ImageIndex = IconTypes.ADForest

        If DirectCast(Me.SnapIn, FenrirexServerSnapIn).ValidAdmin Then
            ' support menu item on parent
            Me.EnabledStandardVerbs = StandardVerbs.Refresh
        End If


    End Sub


    Protected Overrides Sub OnRefresh(ByVal status As AsyncStatus)

        Try
            Me.RefreshDomainsList(status)
        Catch ex As Exception
            status.Complete("An error occurred refreshing the list of domains.", False)
            MsgBox("An error occurred refreshing the list of domains." + vbCrLf + ex.Message, MsgBoxStyle.Critical, "Domains access error")
        End Try

    End Sub

    Friend Sub RefreshDomainsList(ByVal status As AsyncStatus)

        If DirectCast(Me.SnapIn, FenrirexServerSnapIn).ValidAdmin Then

            status.ReportProgress(0, 1, "Getting Domains...")

            ' The children are cleared only after the names are read, so if the lookup throws, the
            ' existing domain nodes stay in place.
            Dim domstring As List(Of String) = Singleton.Instance.GetDomainControllerManager.DomainDnsNames
            Me.Children.Clear()

            Dim index As Integer = 1

            'add view descriptions
            Dim OUListView As New MmcListViewDescription
            OUListView.DisplayName = "OUs / Containers"
            OUListView.ViewType = GetType(FenrirexTopLevelContainersListView)
            OUListView.Options = MmcListViewOptions.None

            Dim AllUserListView As New MmcListViewDescription
            AllUserListView.DisplayName = "All Users"
            AllUserListView.ViewType = GetType(FenrirexTopLevelUsersListView)
            AllUserListView.Options = MmcListViewOptions.AutoSelectFirstItem

            ' index starts at 1, so the last domain reports Count of Count. For example, three
            ' domains report 1/3, 2/3 and 3/3.
            For Each dns As String In domstring

                status.ReportProgress(index, domstring.Count, String.Format("Adding Domain: {0}", dns))
                'add the domain node to fenrirex server
                Dim n As New FenrirexDomainScopeNode

                n.ViewDescriptions.Add(OUListView)
                n.ViewDescriptions.Add(AllUserListView)
                n.ViewDescriptions.DefaultIndex = 0

                'set the domain name in the displayname
                n.DisplayName = dns
                'set the tag to the domain name as the containers node will need it
                n.Tag = dns
                ' The DNS name in Tag is what FenrirexDomainScopeNode passes to GetContainers to
                ' list its top-level containers.
                Me.Children.Add(n)

                index = index + 1
            Next

            status.Complete("Domains loaded.", True)

        End If

    End Sub

End Class
