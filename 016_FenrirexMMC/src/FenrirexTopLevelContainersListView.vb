' Shows the top level containers of an Active Directory domain and, once a search term is set, the
' matching user accounts in a six-column report. It extends FenrirexUserListView, reusing its
' inherited _search field and overriding RefreshUsersInContainer. OnInitialize sets up the
' columns, asks the FenrirexDomainScopeNode to load its top level containers, then calls
' RefreshUsersInContainer. That method either shows the container tiles with Search and Add
' actions, or queries user rows using the scope node's Tag and the search term.
Imports Microsoft.ManagementConsole
Imports Fenrirex.Core
Public Class FenrirexTopLevelContainersListView
    Inherits FenrirexUserListView

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub OnInitialize(ByVal status As Microsoft.ManagementConsole.AsyncStatus)

        ' The first existing column is renamed and five more are appended, giving six columns that
        ' line up with the six fields per row read in RefreshUsersInContainer.
        Me.Columns(0).Title = "Account Name"
        Me.Columns(0).SetWidth(150)
        Me.Columns.Add(New MmcListViewColumn("First Name", 150))
        Me.Columns.Add(New MmcListViewColumn("Last Name", 150))
        Me.Columns.Add(New MmcListViewColumn("Description", 300))
        Me.Columns.Add(New MmcListViewColumn("Status", 80, MmcListViewColumnFormat.Left, False))
        Me.Columns.Add(New MmcListViewColumn("Direct Path", 500, MmcListViewColumnFormat.Left, False))

        Try
            ' The scope node must be a FenrirexDomainScopeNode. A failed load is reported and the
            ' user refresh still runs.
            CType(Me.ScopeNode, FenrirexDomainScopeNode).RefreshTopLevelContainerList(status)
        Catch ex As Exception
            MsgBox("An error occurred building the list of Top level containers." & vbNewLine & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Containers access error")
        End Try
        RefreshUsersInContainer()


    End Sub
    Public Overrides Sub RefreshUsersInContainer()
        Me.ScopeNode.SelectedImageIndex = 1
        ' Both collections are cleared first, so each call rebuilds the result items and actions
        ' from scratch.
        Me.ResultNodes.Clear()
        Me.ActionsPaneItems.Clear()

        ' An empty or Nothing search term means no search is active, so the view shows the
        ' container children as tiles rather than user rows.
        If String.IsNullOrEmpty(_search) Then
            Me.Mode = MmcListViewMode.Tile
            Me.ActionsPaneItems.Add(New ActionSeparator)
            Me.SelectionData.EnabledStandardVerbs = StandardVerbs.None
            Me.ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("Search for User Accounts", "Searches for specific user accounts in the current container.", 12, "SearchUsersInContainer"))
            ' Add label by licence: RADIUS and PSM give Fenrirex, RADIUS alone gives MFA, and no
            ' RADIUS gives PSM.
            If Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.Mfa) Then
                If Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.PSM) Then
                    Me.ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("Add Fenrirex User Account", "Create a new Fenrirex user in the domain.", 11, "AddUser"))
                Else
                    Me.ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("Add MFA User Account", "Create a new MFA user in the domain.", 11, "AddUser"))
                End If

            Else
                Me.ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("Add PSM User Account", "Create a new PSM user in the domain.", 11, "AddUser"))
            End If
            Me.DescriptionBarText = String.Format("Top level Containers in the Active Directory domain {0}", Me.ScopeNode.DisplayName)
            Me.ScopeNode.SelectedImageIndex = 3

        Else

            Dim helper As AbstractConnection = Singleton.Instance.Connection
            Me.Mode = MmcListViewMode.Report
            Dim node As ResultNode
            Dim language As String
            ' The current description bar text is kept here and put back after the query whether
            ' or not the query failed, since the restore sits after the Try block.
            language = Me.DescriptionBarText
            If Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.Mfa) Then
                If Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.PSM) Then
                    DescriptionBarText = "Loading Fenrirex User Account information..."
                Else
                    DescriptionBarText = "Loading MFA User Account information..."
                End If
            Else
                DescriptionBarText = "Loading PSM User Account information..."
            End If

            Try
                ' The scope node's Tag is passed as text along with the search term. Each returned
                ' row must have at least six fields: field 0 is the account name and fields 1 to 5
                ' are the sub-items in column order.
                Dim results As String(,) = helper.GetUsersTable(CType(Me.ScopeNode.Tag, String), _search, AbstractConnection.Products.Both)
                For I As Integer = 0 To results.GetLength(0) - 1
                    node = New ResultNode
                    node.DisplayName = results(I, 0)
                    node.SubItemDisplayNames.Add(results(I, 1))
                    node.SubItemDisplayNames.Add(results(I, 2))
                    node.SubItemDisplayNames.Add(results(I, 3))
                    node.SubItemDisplayNames.Add(results(I, 4))
                    node.SubItemDisplayNames.Add(results(I, 5))
                    ' Field 4 is the status column: "Disabled" gives image 6, "Expired" gives 7,
                    ' and "Enabled" or any other value gives 5.
                    Select Case results(I, 4)
                        Case "Enabled"
                            node.ImageIndex = 5
                        Case "Disabled"
                            node.ImageIndex = 6
                        Case "Expired"
                            node.ImageIndex = 7
                        Case Else
                            node.ImageIndex = 5
                    End Select
                    Me.ResultNodes.Add(node)
                Next
                ' Sort(0) orders the rows by the first column, the account name.
                Sort(0)

                ' Actions are added only after the rows load; if the query throws, the actions
                ' pane stays empty from the Clear above.
                Me.ActionsPaneItems.Add(New ActionSeparator)
                If Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.Mfa) Then
                    If Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.PSM) Then
                        Me.ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("Add Fenrirex User Account", "Create a new Fenrirex user in the domain.", 11, "AddUser"))
                    Else
                        Me.ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("Add MFA User Account", "Create a new MFA user in the domain.", 11, "AddUser"))
                    End If
                Else
                    Me.ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("Add PSM User Account", "Create a new PSM user in the domain.", 11, "AddUser"))
                End If
                ' Edit Search carries the same "SearchUsersInContainer" tag as the tile view's
                ' Search action, so both lead to the same handling.
                Me.ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("Edit Search for User Accounts", "Searches for specific user accounts in the current container.", 12, "SearchUsersInContainer"))
                Me.ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("Clear Search results", "Clear the searches results in the current container.", 13, "ClearSearchUsers"))


            Catch ex As Exception
                MsgBox(String.Format("An error occurred accessing user accounts in the domain {0}.{1}{2}", Me.ScopeNode.DisplayName, vbNewLine, ex.Message), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "User account access error")
            End Try
            Me.DescriptionBarText = language
            ' The node's selected image goes back to its normal image once the search view is
            ' built, whereas the tile path leaves it at 3.
            Me.ScopeNode.SelectedImageIndex = Me.ScopeNode.ImageIndex
        End If

    End Sub

End Class
