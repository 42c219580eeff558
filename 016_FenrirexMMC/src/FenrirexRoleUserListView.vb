' Lists the user accounts of one role in the MMC result pane; the role is named by the owning
' scope node's display name. OnInitialize sets up the columns and a Refresh action, then loads the
' rows through RefreshUsersInRole. OnAction calls the same method again when the Refresh tag
' arrives. Rows come from Role.GetUserDetails as five-part tuples, with an optional cap at 4000.
' Selected rows get no actions or standard verbs.
Imports Microsoft.ManagementConsole
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports Fenrirex.Core
Imports System.DirectoryServices.ActiveDirectory

Public Class FenrirexRoleUserListView
    Inherits MmcListView


    Protected Overrides Sub OnInitialize(ByVal status As AsyncStatus)
        MyBase.OnInitialize(status)

        ' The selected image changes before the load and again after it returns, marking the node
        ' while accounts are being read.
        ScopeNode.SelectedImageIndex = 1

        'Modifies colunms that we want
        Columns(0).Title = "Account Name"
        Columns(0).SetWidth(150)
        ' Sub-items in RefreshUsersInRole must be added in this order: Domain, Email, Direct Path;
        ' this view has no Type column.
        Columns.Add(New MmcListViewColumn("Domain", 180))


        Columns.Add(New MmcListViewColumn("Email", 270))
        Columns.Add(New MmcListViewColumn("Direct Path", 500, MmcListViewColumnFormat.Left, False))

        Mode = MmcListViewMode.LargeIcon

        DescriptionBarText = "All Accounts in Role"

        'Add the Refresh action
        ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("Refresh Users", "Refreshes the current selection.", 10, "RefreshRole"))

        'load the accounts in the role
        RefreshUsersInRole()

        ScopeNode.SelectedImageIndex = 0


    End Sub

    Protected Overrides Sub OnAction(ByVal action As Microsoft.ManagementConsole.Action, ByVal status As AsyncStatus)
        Dim oConn As AbstractConnection

        oConn = Singleton.Instance.Connection

        ' Matches the tag given as the last argument of the Refresh action built in OnInitialize.
        Select Case CStr(CType(action, ActionsPaneItem).Tag)
            Case "RefreshRole"
                RefreshUsersInRole()


        End Select

    End Sub

    Protected Overrides Sub OnSelectionChanged(ByVal status As Microsoft.ManagementConsole.SyncStatus)

        Dim oConn As AbstractConnection
        oConn = Singleton.Instance.Connection

        ' Selecting rows refreshes selection data but empties its actions and standard verbs, so
        ' nothing can be done to an account from here.
        If (SelectedNodes.Count = 0) Then
            SelectionData.Clear()
        Else
            SelectionData.Update(Me, SelectedNodes.Count > 1, Nothing, Nothing)
            SelectionData.ActionsPaneItems.Clear()
            SelectionData.EnabledStandardVerbs = StandardVerbs.None

        End If

    End Sub

    Public Sub RefreshUsersInRole()

        Dim oResultNodes As ResultNode
        Dim strCurrDescription As String
        Dim oUserRoles As List(Of Tuple(Of String, String, String, String, String))
        Dim blnTruncateResults As Boolean
        Dim intMaxSearchResults As Integer
        Dim intCounter As Integer

        ' Rows are cleared and the description text is swapped for a loading message. The saved
        ' text is restored after the Try block, which every path reaches because both catch blocks
        ' fall through.
        ResultNodes.Clear()
        strCurrDescription = DescriptionBarText
        DescriptionBarText = "Loading Role Account information..."

        Try
            'Get the user roles
            oUserRoles = New Role(ScopeNode.DisplayName).GetUserDetails
            If Not oUserRoles Is Nothing Then

                'Test if we need to limit the number of results returned
                intMaxSearchResults = 4000
                ' Only counts above 4000 trigger the prompt. For 6000 accounts, Yes keeps the
                ' first 4000 and No shows all 6000.
                If oUserRoles.Count > intMaxSearchResults Then
                    blnTruncateResults = MsgBox(String.Format("This Role contains {0} user accounts which may take some time to display.{1}{2}Do you want to display only the first {3} accounts?", oUserRoles.Count, vbNewLine, vbNewLine, intMaxSearchResults), MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.Critical, "Role members") = MsgBoxResult.Yes
                End If

                For Each struRole As Tuple(Of String, String, String, String, String) In oUserRoles
                    'Add display name in first column
                    oResultNodes = New ResultNode

                    oResultNodes.DisplayName = struRole.Item1

                    'Add Domain name in second column
                    oResultNodes.SubItemDisplayNames.Add(struRole.Item3)
                    'Add email in the 3rd column
                    oResultNodes.SubItemDisplayNames.Add(struRole.Item2)
                    'Add Direct path in 4th column
                    oResultNodes.SubItemDisplayNames.Add(struRole.Item5)

                    oResultNodes.ImageIndex = 5

                    ResultNodes.Add(oResultNodes)

                    'if required, check that we are not breaching the truncation limit
                    If blnTruncateResults Then
                        ' The counter is bumped after each Add, so the loop exits right after the
                        ' 4000th row when truncation was chosen.
                        intCounter += 1
                        If intCounter >= intMaxSearchResults Then Exit For

                    End If

                Next

                ' Sorting depends on the fetched count, not on the rows shown, so any role above
                ' 2000 accounts is left unsorted even when it is truncated.
                If oUserRoles.Count <= 2000 Then
                    'sort the table by the first column
                    Sort(0)

                End If

            End If

        Catch ex As ActiveDirectoryOperationException

            'No role so leave the list empty

        Catch ex As Exception

            MsgBox(String.Format("An error occurred accessing user account roles in the directory service.{0}{1}", vbNewLine, ex.Message), MsgBoxStyle.Critical, "User account role access error")

        End Try

        DescriptionBarText = strCurrDescription

    End Sub


End Class
