' Lists the user accounts of a single container in report mode, using the same six columns as the
' containers view, then fills the rows through the inherited RefreshUsersInContainer.
Imports Microsoft.ManagementConsole
Imports Fenrirex.Core
Public Class FenrirexTopLevelUsersListView
    Inherits FenrirexUserListView

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub OnInitialize(ByVal status As Microsoft.ManagementConsole.AsyncStatus)
        ' Image 1 is shown while the view loads and is replaced by the node's normal image once
        ' RefreshUsersInContainer returns.
        Me.ScopeNode.SelectedImageIndex = 1
        Me.Columns(0).Title = "Account Name"
        Me.Columns(0).SetWidth(150)
        Me.Columns.Add(New MmcListViewColumn("First Name", 150))
        Me.Columns.Add(New MmcListViewColumn("Last Name", 150))
        Me.Columns.Add(New MmcListViewColumn("Description", 300))
        Me.Columns.Add(New MmcListViewColumn("Status", 80, MmcListViewColumnFormat.Left, False))
        Me.Columns.Add(New MmcListViewColumn("Direct Path", 500, MmcListViewColumnFormat.Left, False))
        Me.Mode = MmcListViewMode.Report

        ' The label depends on licences: RADIUS and PSM show Fenrirex, RADIUS alone shows MFA, and
        ' no RADIUS shows PSM.
        If Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.Mfa) Then

            If Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.PSM) Then
                Me.DescriptionBarText = "All Fenrirex User Accounts in container " & Me.ScopeNode.DisplayName
            Else
                Me.DescriptionBarText = "All MFA User Accounts in container " & Me.ScopeNode.DisplayName
            End If

        Else
            Me.DescriptionBarText = "All PSM User Accounts in container " & Me.ScopeNode.DisplayName
        End If
        ' RefreshUsersInContainer is not overridden here, so the base FenrirexUserListView version
        ' fills the rows once the columns, mode and description are set.
        RefreshUsersInContainer()
        Me.ScopeNode.SelectedImageIndex = Me.ScopeNode.ImageIndex

    End Sub


End Class
