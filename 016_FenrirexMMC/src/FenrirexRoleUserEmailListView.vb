' Shows the recipients of one role in the MMC result pane; the role is named by the owning scope
' node's display name. OnInitialize builds the columns and a Refresh action, then calls
' RefreshUsersInRole. The Refresh action reaches the same method through OnAction, which matches
' the action's tag. RefreshUsersInRole turns each five-part tuple from Role.GetUserEmailDetails
' into one result row and can cap the list at 4000 rows. OnSelectionChanged keeps selected rows
' free of actions and standard verbs.
Imports Microsoft.ManagementConsole
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports Fenrirex.Core
Imports System.DirectoryServices.ActiveDirectory

Public Class FenrirexRoleUserEmailListView
    Inherits MmcListView

    Protected Overrides Sub OnInitialize(ByVal status As AsyncStatus)
        MyBase.OnInitialize(status)

        ' The selected image is set here before loading and set to another index once
        ' RefreshUsersInRole returns, so the node's image differs while recipients load.
        ScopeNode.SelectedImageIndex = 1

        'Modifies colunms that we want
        Columns(0).Title = "Recipient Name"
        Columns(0).SetWidth(150)
        ' The order these columns are added in fixes the order RefreshUsersInRole must add
        ' sub-items: Domain, Email, Type, then Direct Path after the name column.
        Columns.Add(New MmcListViewColumn("Domain", 180))


        Columns.Add(New MmcListViewColumn("Email", 270))
        Columns.Add(New MmcListViewColumn("Type", 200))
        Columns.Add(New MmcListViewColumn("Direct Path", 500, MmcListViewColumnFormat.Left, False))

        Mode = MmcListViewMode.LargeIcon

        DescriptionBarText = "Alert Recipients in Role"

        'Add the Refresh action
        ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("Refresh Recipients", "Refreshes the current selection.", 10, "RefreshRole"))

        'load the accounts in the role
        RefreshUsersInRole()

        ScopeNode.SelectedImageIndex = 0


    End Sub

    Protected Overrides Sub OnAction(ByVal action As Microsoft.ManagementConsole.Action, ByVal status As AsyncStatus)
        Dim oConn As AbstractConnection

        oConn = Singleton.Instance.Connection

        ' The tag compared here is the last argument given to the Refresh action in OnInitialize;
        ' any other tag does nothing.
        Select Case CStr(CType(action, ActionsPaneItem).Tag)
            Case "RefreshRole"
                RefreshUsersInRole()


        End Select

    End Sub

    Protected Overrides Sub OnSelectionChanged(ByVal status As Microsoft.ManagementConsole.SyncStatus)

        Dim oConn As AbstractConnection
        oConn = Singleton.Instance.Connection

        ' With rows selected, selection data is refreshed (flagged as multiple when more than one
        ' is selected), but its actions and standard verbs are emptied, so selected recipients
        ' offer nothing to do.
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

        ' Old rows are removed first, so an empty or failed load leaves the list blank. The
        ' description text is saved and then put back at the end on every path, since both catch
        ' blocks fall through to the restore.
        ResultNodes.Clear()
        strCurrDescription = DescriptionBarText
        DescriptionBarText = "Loading Recipient information..."

        Try
            'Get the user roles
            oUserRoles = New Role(ScopeNode.DisplayName).GetUserEmailDetails
            If Not oUserRoles Is Nothing Then

                'Test if we need to limit the number of results returned
                intMaxSearchResults = 4000
                ' The prompt only appears above 4000 rows. For example, with 5000 recipients, Yes
                ' shows the first 4000 and No shows all 5000.
                If oUserRoles.Count > intMaxSearchResults Then
                    blnTruncateResults = MsgBox(String.Format("This Role contains {0} recipients which may take some time to display.{1}{2}Do you want to display only the first {3} recipients?", oUserRoles.Count, vbNewLine, vbNewLine, intMaxSearchResults), MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.Critical, "Role members") = MsgBoxResult.Yes
                End If

                For Each struRole As Tuple(Of String, String, String, String, String) In oUserRoles
                    'Add display name in first column
                    oResultNodes = New ResultNode

                    oResultNodes.DisplayName = struRole.Item1

                    'Add Domain name in second column
                    oResultNodes.SubItemDisplayNames.Add(struRole.Item3)
                    'Add email in the 3rd column
                    oResultNodes.SubItemDisplayNames.Add(struRole.Item2)
                    'Add Email TYpe in 4th column
                    oResultNodes.SubItemDisplayNames.Add(struRole.Item4)
                    'Add Direct path in 5th column
                    oResultNodes.SubItemDisplayNames.Add(struRole.Item5)

                    oResultNodes.ImageIndex = 5

                    ResultNodes.Add(oResultNodes)

                    'if required, check that we are not breaching the truncation limit
                    If blnTruncateResults Then
                        ' The counter rises after each Add, so truncation shows exactly 4000 rows:
                        ' the 4000th Add brings it to 4000 and the loop exits.
                        intCounter += 1
                        If intCounter >= intMaxSearchResults Then Exit For

                    End If

                Next

                ' This tests the full fetched count, not the rows shown, so only roles of 2000
                ' recipients or fewer are sorted by name. A role of 3000 stays in fetch order.
                If oUserRoles.Count <= 2000 Then
                    'sort the table by the first column
                    Sort(0)

                End If

            End If

        Catch ex As ActiveDirectoryOperationException

            'No role so leave the list empty

        Catch ex As Exception

            MsgBox(String.Format("An error occurred accessing recipients user account roles in the directory service.{0}{1}", vbNewLine, ex.Message), MsgBoxStyle.Critical, "User account role access error")

        End Try

        DescriptionBarText = strCurrDescription

    End Sub


End Class
