' Presents the user accounts of one realm as a report-style list under an MMC scope node, and runs
' the account commands offered in its actions pane. RefreshUsersInRealm is the only loader. It
' fetches a string table from the shared connection for the realm in ScopeNode.Tag, filtered by
' the _search text, then rebuilds every result node and every view-level action. View actions
' reach OnAction, and selection actions built in OnSelectionChanged reach OnSelectionAction; both
' dispatch on the action's string tag. Per-account commands find each account by
' SubItemDisplayNames(4), the Direct Path, so the column order set in OnInitialize and filled in
' RefreshUsersInRealm must stay aligned.
Imports Microsoft.ManagementConsole
Imports System.Windows.Forms

Public Class FenrirexRealmUserListView
    Inherits MmcListView

    ''' <summary>
    ''' Search filter passed to GetUsersTable on each refresh, where empty means no filtering.
    ''' SearchUsersInRealm sets it and ClearSearchUsers resets it. It also decides which search
    ''' actions RefreshUsersInRealm offers.
    ''' </summary>
    Public _search As String = String.Empty

    ''' <summary>
    ''' Sets up the columns and loads the list once, when the view is first shown.
    ''' </summary>
    Protected Overrides Sub OnInitialize(status As Microsoft.ManagementConsole.AsyncStatus)
        MyBase.OnInitialize(status)

        ' Image 1 is shown on the scope node while the first load runs; the node's normal image is
        ' put back after the refresh below.
        MyBase.ScopeNode.SelectedImageIndex = 1

        ' Column 0 already exists and shows each node's DisplayName, the account name. The columns
        ' added below map in order to SubItemDisplayNames 0 to 4: first name, last name,
        ' description, status and direct path.
        MyBase.Columns.Item(0).Title = "Account Name"
        MyBase.Columns(0).SetWidth(150)

        MyBase.Columns.Add(New MmcListViewColumn("First Name", 150, MmcListViewColumnFormat.Left, True))
        MyBase.Columns.Add(New MmcListViewColumn("Last Name", 150, MmcListViewColumnFormat.Left, True))
        MyBase.Columns.Add(New MmcListViewColumn("Description", 300, MmcListViewColumnFormat.Left, True))
        ' Status and Direct Path are created with the visible flag false. Their sub item values
        ' are still filled and read by the account commands.
        MyBase.Columns.Add(New MmcListViewColumn("Status", 80, MmcListViewColumnFormat.Left, False))
        MyBase.Columns.Add(New MmcListViewColumn("Direct Path", 500, MmcListViewColumnFormat.Left, False))

        MyBase.Mode = MmcListViewMode.Report

        MyBase.DescriptionBarText = String.Format("All Fenrirex User Accounts in Realm {0}", MyBase.ScopeNode.DisplayName)

        ' The description bar text set above is kept, because RefreshUsersInRealm restores the
        ' text it finds on entry.
        RefreshUsersInRealm()

        MyBase.ScopeNode.SelectedImageIndex = MyBase.ScopeNode.ImageIndex

    End Sub

    ''' <summary>
    ''' Handles the view-level actions created by RefreshUsersInRealm. Tags not listed fall through
    ''' to the empty Case Else and are ignored.
    ''' </summary>
    Protected Overrides Sub OnAction(action As Action, status As AsyncStatus)

        Dim _connection As Core.AbstractConnection = Core.Singleton.Instance().Connection

        Select Case CStr(action.Tag)
            Case "AddUser"
                Try
                    Dim userForm As New ManageUserWizard
                    userForm.ApplicationProductName = "Add External MFA User Account Wizard"
                    userForm.ExternalUser = True
                    ' The scope node's Tag holds either an LDAP path, from which the realm name is
                    ' extracted, or a value that is passed to the wizard unchanged.
                    If MyBase.ScopeNode.Tag.ToString.Contains("LDAP://") Then
                        userForm.Domain = Core.ActiveDirectoryTools.GetRealmNameFromLDAPpath(MyBase.ScopeNode.Tag)
                    Else
                        userForm.Domain = MyBase.ScopeNode.Tag
                    End If
                    ' The list is reloaded after the modal wizard closes, whether or not an
                    ' account was added, so a new account appears without a manual refresh.
                    userForm.ShowDialog()
                    RefreshUsersInRealm()
                Catch ex As Exception
                    MsgBox(String.Format("An error occurred while running the New User Account Wizard.{0}{1}", vbNewLine, ex.Message), MsgBoxStyle.Critical, "New User Account Wizard")
                End Try
            Case "RefreshUsersInRealm"
                RefreshUsersInRealm()

            Case "SearchUsersInRealm"
                SearchUsersInRealm()

            Case "ClearSearchUsers"
                ClearSearchUsers()

            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' Drops the filter, restores the unfiltered description text and reloads. The reload also
    ''' swaps the Edit and Clear search items back to the single Search item.
    ''' </summary>
    Private Sub ClearSearchUsers()
        _search = String.Empty
        MyBase.DescriptionBarText = String.Format("All User Accounts in Realm {0}", MyBase.ScopeNode.DisplayName)
        RefreshUsersInRealm()
    End Sub

    ''' <summary>
    ''' Asks for a filter, prefilled with the current one, and reloads only when the text changed.
    ''' </summary>
    Private Sub SearchUsersInRealm()

        Dim search As String = InputBox(String.Format("Enter all or part of the user account information you are looking for.{0}{1}Note: Search will asses the Account, First and Last names for the information you provide within the current container.", vbNewLine, vbNewLine), "User Account Search", _search)
        ' InputBox returns an empty string on Cancel, so cancelling while a filter is active
        ' counts as a new empty filter and clears it. Entering the same text again, for example
        ' "smi" while already filtering on "smi", returns without a reload.
        If _search = search Then
            Exit Sub
        End If

        _search = search

        ' The description text is chosen before the reload and survives it, because
        ' RefreshUsersInRealm restores whatever text it found on entry.
        If String.IsNullOrEmpty(_search) Then
            MyBase.DescriptionBarText = String.Format("All User Accounts in Realm {0}", MyBase.ScopeNode.DisplayName)
        Else
            MyBase.DescriptionBarText = String.Format("Search results for User Accounts in Realm {0} containing ""{1}""", MyBase.ScopeNode.DisplayName, _search)
        End If

        RefreshUsersInRealm()

    End Sub

    ''' <summary>
    ''' Rebuilds the selection's actions and standard verbs every time the selection changes. The
    ''' tags added here are dispatched by OnSelectionAction.
    ''' </summary>
    Protected Overrides Sub OnSelectionChanged(status As Microsoft.ManagementConsole.SyncStatus)

        Dim _connection As Core.AbstractConnection = Core.Singleton.Instance().Connection

        ' With nothing selected, the selection data is cleared so no account actions remain.
        If MyBase.SelectedNodes.Count = 0 Then
            MyBase.SelectionData.Clear()
            Exit Sub
        End If

        ' The second argument is true when more than one node is selected, marking a
        ' multi-selection.
        MyBase.SelectionData.Update(Me, (MyBase.SelectedNodes.Count > 1), Nothing, Nothing)

        ' Cleared first so items from the previous selection are not kept alongside the new ones.
        MyBase.SelectionData.ActionsPaneItems.Clear()

        MyBase.SelectionData.ActionsPaneItems.Add(New Action("Enable", "Enables the current selection for authentication.", 8, "EnableAccount"))
        MyBase.SelectionData.ActionsPaneItems.Add(New Action("Disable", "Disables the current selection for authentication.", 9, "DisableAccount"))

        ' The Send SMS item, with its own separator, exists only while SMS is enabled in the
        ' global settings.
        If Core.Singleton.Instance().GetGlobalSettings().SMSEnabled Then
            MyBase.SelectionData.ActionsPaneItems.Add(New ActionSeparator())

            MyBase.SelectionData.ActionsPaneItems.Add(New Action("Send SMS", "Send a SMS / Text message to the user.", 14, "SendSMStoUser"))
        End If

        MyBase.SelectionData.ActionsPaneItems.Add(New ActionSeparator())
        MyBase.SelectionData.ActionsPaneItems.Add(New Action("Manage User Account settings", "Manage the User Account settings for the current selection.", 5, "ManageUserAccounts"))
        MyBase.SelectionData.ActionsPaneItems.Add(New Action("Manage PINgrid settings", "Manage the PINgrid settings for the current selection.", 24, "ManagePinGrid"))
        MyBase.SelectionData.ActionsPaneItems.Add(New Action("Manage PINphrase settings", "Manage the PINphrase settings for the current selection.", 26, "ManagePinPhrase"))
        MyBase.SelectionData.ActionsPaneItems.Add(New Action("Manage PINpass settings", "Manage the PINpass settings for the current selection.", 25, "ManagePinPass"))

        ' Rename and Properties need exactly one account, so a multi-selection only allows Delete.
        If MyBase.SelectedNodes.Count > 1 Then
            MyBase.SelectionData.EnabledStandardVerbs = StandardVerbs.Delete
        Else
            MyBase.SelectionData.EnabledStandardVerbs = StandardVerbs.Delete Or StandardVerbs.Properties Or StandardVerbs.Rename
        End If

    End Sub

    ''' <summary>
    ''' Renames the selected account in the directory, then reloads the list so the node shows the
    ''' new name.
    ''' </summary>
    Protected Overrides Sub OnRename(newText As String, status As Microsoft.ManagementConsole.SyncStatus)
        MyBase.OnRename(newText, status)

        status.ReportProgress(0, 1, String.Format("Renaming user account from {0} to {1}...", MyBase.SelectedNodes(0).DisplayName, newText))

        Try

            ' The account is addressed as realm\account, built from the scope node name and the
            ' node's current display name, not by the Direct Path used by the other commands.
            Dim _user As Core.User = New Core.User(String.Format("{0}\{1}", MyBase.ScopeNode.DisplayName, MyBase.SelectedNodes(0).DisplayName))
            _user.LoadBasic()
            _user.Rename(newText)
            'refresh the user node display
            RefreshUsersInRealm()

        Catch ex As Exception
            ' A failure completes the status as unsuccessful and returns early, so the success
            ' completion below is not reported.
            status.Complete(ex.Message, False)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rename user account")
            Exit Sub
        End Try

        status.Complete("User account remamed.", True)

    End Sub

    ''' <summary>
    ''' Sends one text message to each selected account that has a mobile number. A single account
    ''' gets immediate feedback; several accounts get a closing summary.
    ''' </summary>
    Private Sub SendSMStoUser()

        Dim _invalidAccounts As Integer = 0
        Dim _validAccounts As Integer = 0

        ' Holds the message body typed by the user, not an account name.
        Dim _account As String

        'when sending to a multiple user:
        If MyBase.SelectedNodes.Count > 1 Then
            ' Sending to several recipients needs confirmation, with No as the default button. A
            ' single recipient is only asked for the text.
            If MsgBox(String.Format("Are you sure you want to send a SMS / Text message to the {0} selected user accounts?", MyBase.SelectedNodes.Count), vbQuestion + vbYesNo + vbDefaultButton2, "Send SMS") = vbYes Then

                _account = InputBox("Enter the message to send to the selected users:", "Send SMS")

            Else
                Exit Sub
            End If
        Else
            _account = InputBox(String.Format("Enter the message to send to {0}\{1}:", MyBase.ScopeNode.DisplayName, MyBase.SelectedNodes(0).DisplayName), "Send SMS")
        End If

        ' An empty body stops before any message object is created. This includes the empty string
        ' InputBox returns on Cancel.
        If String.IsNullOrEmpty(_account) Then
            MsgBox("SMS message was not sent as no message was entered.", MsgBoxStyle.Exclamation, "Send SMS")
            Exit Sub
        End If

        ' One message object is created once and reused for every recipient. If creating it fails,
        ' nothing is sent.
        Dim _message As Core.Message
        Try
            _message = New Core.Message
        Catch ex As Exception
            MsgBox(String.Format("SMS message could not be be sent. {0}", ex.Message), MsgBoxStyle.Critical, "Send SMS")
            Exit Sub
        End Try

        ' Each account is loaded from its Direct Path sub item. Any exception inside one iteration
        ' is reported for that account, and the loop continues with the next.
        For Each node As Microsoft.ManagementConsole.ResultNode In MyBase.SelectedNodes
            Try
                Using _user As New Core.User(node.SubItemDisplayNames(4))

                    Try
                        ' A load failure is only reported. The Exists check below still decides
                        ' whether the account is used.
                        _user.LoadProtected()
                    Catch ex As Exception
                        MsgBox(String.Format("An error occurred while loading user account information from the directory. Run the User Account Management Wizard to repair the account.{0}{1}{2}", vbNewLine, vbNewLine, ex.Message), MsgBoxStyle.Exclamation, "User Load Error")
                    End Try

                    If _user.Exists Then

                        ' Accounts without a mobile number are counted as invalid. When only one
                        ' account is selected, the user also gets an immediate message.
                        If String.IsNullOrEmpty(_user.MobileNumber) Then
                            _invalidAccounts = _invalidAccounts + 1

                            If MyBase.SelectedNodes.Count = 1 Then
                                MsgBox("An SMS message can not be sent as there is no mobile phone number configured for the selected user.", MsgBoxStyle.Exclamation, "Send SMS")
                            End If

                        Else
                            _message.DeliveryMethod = Core.DeliveryMethods.SMS
                            _message.SendTo = _user.MobileNumber

                            _message.Body = _account
                            _message.SendMessage()
                            ' Clearing after each send keeps one recipient's number and body from
                            ' carrying over to the next.
                            _message.Clear()

                            If MyBase.SelectedNodes.Count = 1 Then
                                MsgBox(String.Format("SMS message sent to {0} at mobile number {1}", _user.AccountName, _user.MobileNumber), MsgBoxStyle.Information, "Send SMS")
                            End If

                            _validAccounts = _validAccounts + 1
                        End If

                    Else
                        ' A missing account is raised into the outer handler, which reports it
                        ' with the realm and node name. It is counted in neither total.
                        Throw New ApplicationException("The account specified does not exist.")
                    End If

                End Using
            Catch ex As Exception
                MsgBox(String.Format("An SMS could not be sent to the account {0}\{1}{2}{3}", MyBase.ScopeNode.DisplayName, node.DisplayName, vbNewLine, ex.Message), MsgBoxStyle.Critical, "Send SMS")
            End Try

        Next

        ' For example, 5 selected accounts with 3 sent, 1 without a number and 1 failing give
        ' "sent to 3 out of the 5" plus a note that 1 has no number. The failing account appears
        ' only in its own error box.
        If MyBase.SelectedNodes.Count > 1 Then

            Dim _msg As String = String.Format("SMS message sent to {0} out of the {1} selected users.", _validAccounts, MyBase.SelectedNodes.Count)

            ' Picks singular or plural wording for the note. No note is added when every processed
            ' account had a number.
            If _invalidAccounts = 1 Then
                _msg = String.Format("{0}{1}{2}Note: 1 out of the {3} selected users does not have a mobile phone number configured.", _msg, vbNewLine, vbNewLine, MyBase.SelectedNodes.Count)
            ElseIf _invalidAccounts > 1 Then
                _msg = String.Format("{0}{1}{2}Note: {3} out of the {4} selected users do not have a mobile phone number configured.", _msg, vbNewLine, vbNewLine, _invalidAccounts, MyBase.SelectedNodes.Count)
            End If

            MsgBox(_msg, MsgBoxStyle.Information, "Send SMS")
        End If


    End Sub
    ''' <summary>
    ''' Collects the Direct Path of each selected result node and opens the account management
    ''' wizard once for all of them.
    ''' </summary>
    Private Sub ManageUserAccounts()

        Dim _connection As Core.AbstractConnection = Core.Singleton.Instance().Connection

        Dim pathList As New List(Of String)

        Try
            For Each node In MyBase.SelectedNodes

                ' Only nodes whose runtime type name is exactly ResultNode are collected. Because
                ' the check compares full type names, a subclass of ResultNode would be skipped.
                If node.GetType().FullName = "Microsoft.ManagementConsole.ResultNode" Then
                    pathList.Add(CType(node, ResultNode).SubItemDisplayNames(4))
                End If

            Next

            Dim userForm As New ManageUserWizard
            userForm.ApplicationProductName = "User Account Management Wizard"
            userForm.AccountDirectPaths = pathList.ToArray()
            ' Same realm derivation as the AddUser action: an LDAP path in Tag is turned into a
            ' realm name, otherwise Tag is passed through as is.
            If MyBase.ScopeNode.Tag.ToString.Contains("LDAP://") Then
                userForm.Domain = Core.ActiveDirectoryTools.GetRealmNameFromLDAPpath(MyBase.ScopeNode.Tag)
            Else
                userForm.Domain = MyBase.ScopeNode.Tag
            End If
            userForm.ShowDialog()

        Catch ex As Exception
            MsgBox(String.Format("An error occurred while running the User Account Management Wizard.{0}{1}", vbNewLine, ex.Message), MsgBoxStyle.Critical, "User Account Management Wizard Error")
        End Try

    End Sub
    ''' <summary>
    ''' Same path collection as ManageUserAccounts, handed to the PINgrid wizard. Unlike the account
    ''' wizard, this one is given no domain.
    ''' </summary>
    Private Sub ManagePinGrid()

        Dim _connection As Core.AbstractConnection = Core.Singleton.Instance().Connection

        Dim pathList As New List(Of String)

        Try
            For Each node In MyBase.SelectedNodes

                If node.GetType().FullName = "Microsoft.ManagementConsole.ResultNode" Then
                    pathList.Add(CType(node, ResultNode).SubItemDisplayNames(4))
                End If

            Next

            Dim userForm As New ManagePinGridWizard
            userForm.ApplicationProductName = "PINgrid User Management Wizard"
            userForm.AccountDirectPaths = pathList.ToArray
            userForm.ShowDialog()

        Catch ex As Exception
            MsgBox(String.Format("An error occurred while running the PINgrid User Management Wizard.{0}{1}", vbNewLine, ex.Message), MsgBoxStyle.Critical, "PINgrid User Management Wizard Error")
        End Try

    End Sub
    ''' <summary>
    ''' Same path collection and error handling, opening the PINphrase wizard.
    ''' </summary>
    Private Sub ManagePinPhrase()

        Dim _connection As Core.AbstractConnection = Core.Singleton.Instance().Connection

        Dim pathList As New List(Of String)

        Try
            For Each node In MyBase.SelectedNodes

                If node.GetType().FullName = "Microsoft.ManagementConsole.ResultNode" Then
                    pathList.Add(CType(node, ResultNode).SubItemDisplayNames(4))
                End If

            Next

            Dim userForm As New ManagePinPhraseWizard
            userForm.ApplicationProductName = "PINphrase User Management Wizard"
            userForm.AccountDirectPaths = pathList.ToArray
            userForm.ShowDialog()

        Catch ex As Exception
            MsgBox(String.Format("An error occurred while running the PINphrase User Management Wizard.{0}{1}", vbNewLine, ex.Message), MsgBoxStyle.Critical, "PINphrase User Management Wizard Error")
        End Try

    End Sub
    ''' <summary>
    ''' Same path collection and error handling, opening the PINpass wizard.
    ''' </summary>
    Private Sub ManagePinPass()

        Dim _connection As Core.AbstractConnection = Core.Singleton.Instance().Connection

        Dim pathList As New List(Of String)

        Try
            For Each node In MyBase.SelectedNodes

                If node.GetType().FullName = "Microsoft.ManagementConsole.ResultNode" Then
                    pathList.Add(CType(node, ResultNode).SubItemDisplayNames(4))
                End If

            Next

            Dim userForm As New ManagePinPassWizard
            userForm.ApplicationProductName = "PINpass User Management Wizard"
            userForm.AccountDirectPaths = pathList.ToArray
            userForm.ShowDialog()

        Catch ex As Exception
            MsgBox(String.Format("An error occurred while running the PINpass User Management Wizard.{0}{1}", vbNewLine, ex.Message), MsgBoxStyle.Critical, "PINpass User Management Wizard Error")
        End Try

    End Sub
    ''' <summary>
    ''' Enables each selected account that is currently disabled and updates its row in place
    ''' instead of reloading the list. A failure on one account is reported and the loop continues.
    ''' </summary>
    Private Sub EnableAccount()

        ' Only a multi-selection is confirmed. Choosing No, the default button, cancels the whole
        ' operation.
        If MyBase.SelectedNodes.Count > 1 Then
            If MsgBox(String.Format("Are you sure you want to enable the {0} selected user accounts?", MyBase.SelectedNodes.Count), vbQuestion + vbYesNo + vbDefaultButton2, "Enable accounts") = vbNo Then
                Exit Sub
            End If
        End If

        For Each node As Microsoft.ManagementConsole.ResultNode In MyBase.SelectedNodes

            Try
                Using _user As New Core.User(node.SubItemDisplayNames(4))

                    Try
                        _user.LoadProtected()
                    Catch ex As Exception
                        MsgBox(String.Format("An error occurred while loading user account information from the directory. Run the User Account Management Wizard to repair the account.{0}{1}{2}", vbNewLine, vbNewLine, ex.Message), MsgBoxStyle.Exclamation, "User Load Error")
                    End Try

                    If _user.Exists Then

                        ' Accounts that are already enabled are left untouched, so nothing is
                        ' saved for them.
                        If _user.Enabled = False Then
                            _user.Enabled = True
                            _user.Save(False)

                            ' Sub item 3 is the Status column and image 5 is the enabled icon,
                            ' matching what RefreshUsersInRealm would show after a reload.
                            node.SubItemDisplayNames(3) = "Enabled"
                            node.ImageIndex = 5
                        End If

                    Else
                        Throw New ApplicationException("The account specified does not exist.")
                    End If

                End Using
            Catch ex As Exception
                MsgBox(String.Format("The account {0}\{1} could not be enabled. {2}", MyBase.ScopeNode.DisplayName, node.DisplayName, ex.Message), MsgBoxStyle.Critical, "Enable account")
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Mirror of EnableAccount. It sets Status to Disabled and image 6 only for accounts that are
    ''' currently enabled, and reports failures per account without stopping.
    ''' </summary>
    Private Sub DisableAccount()

        If MyBase.SelectedNodes.Count > 1 Then
            If MsgBox(String.Format("Are you sure you want to disabled the {0} selected user accounts?", MyBase.SelectedNodes.Count), vbQuestion + vbYesNo + vbDefaultButton2, "Disable accounts") = vbNo Then
                Exit Sub
            End If

        End If


        For Each node As Microsoft.ManagementConsole.ResultNode In MyBase.SelectedNodes

            Try
                Using _user As New Core.User(node.SubItemDisplayNames(4))
                    Try
                        _user.LoadProtected()
                    Catch ex As Exception
                        MsgBox(String.Format("An error occurred while loading user account information from the directory. Run the User Account Management Wizard to repair the account.{0}{1}{2}", vbNewLine, vbNewLine, ex.Message), MsgBoxStyle.Exclamation, "User Load Error")
                    End Try

                    If _user.Exists Then
                        If _user.Enabled = True Then
                            _user.Enabled = False
                            _user.Save(False)

                            node.SubItemDisplayNames(3) = "Disabled"
                            node.ImageIndex = 6
                        End If
                    Else
                        Throw New ApplicationException("The account specified does not exist.")
                    End If

                End Using
            Catch ex As Exception
                MsgBox(String.Format("The account {0}\{1} could not be disabled. ", MyBase.ScopeNode.DisplayName, node.DisplayName) & ex.Message, MsgBoxStyle.Critical, "Disable account")
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Deletes the selected accounts after a single confirmation that covers the whole selection.
    ''' </summary>
    Protected Overrides Sub OnDelete(status As Microsoft.ManagementConsole.SyncStatus)

        Dim _confirm As MsgBoxResult

        ' Several accounts are confirmed by count, and one account by its name. No is the default
        ' button in both cases.
        If MyBase.SelectedNodes.Count > 1 Then
            _confirm = MsgBox(String.Format("Are you sure you want to delete the {0} selected user accounts?", MyBase.SelectedNodes.Count), vbQuestion + vbYesNo + vbDefaultButton2, "Delete User Account")
        Else
            _confirm = MsgBox(String.Format("Are you sure you want to delete the user account {0}?", MyBase.SelectedNodes(0).DisplayName), vbQuestion + vbYesNo + vbDefaultButton2, "Delete User Account")
        End If

        If _confirm = MsgBoxResult.Yes Then

            For Each node As Microsoft.ManagementConsole.ResultNode In MyBase.SelectedNodes

                Try
                    Using _user As New Core.User(node.SubItemDisplayNames(4))
                        _user.Delete()
                    End Using
                    ' The node is removed only after Delete returns. An account whose deletion
                    ' throws stays in the list, and the next node is still tried.
                    MyBase.ResultNodes.Remove(node)

                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Critical, "Delete User Account")
                End Try

            Next

        End If


    End Sub

    ''' <summary>
    ''' Dispatches the selection actions built in OnSelectionChanged by tag. Unknown tags do
    ''' nothing.
    ''' </summary>
    Protected Overrides Sub OnSelectionAction(action As Action, status As AsyncStatus)

        Select Case CStr(action.Tag)
            Case "SendSMStoUser"
                SendSMStoUser()

            Case "ManageUserAccounts"
                ManageUserAccounts()

            Case "ManagePinGrid"
                ManagePinGrid()

            Case "ManagePinPhrase"
                ManagePinPhrase()

            Case "ManagePinPass"
                ManagePinPass()

            Case "EnableAccount"
                EnableAccount()

            Case "DisableAccount"
                DisableAccount()

            Case Else
        End Select

    End Sub


    ''' <summary>
    ''' Reloads the whole list using the realm in ScopeNode.Tag and the current _search, then
    ''' rebuilds the view-level actions handled by OnAction.
    ''' </summary>
    Public Overridable Sub RefreshUsersInRealm()
        Dim _connection As Core.AbstractConnection = Core.Singleton.Instance().Connection
        ' Both collections are cleared up front. If the load fails, the list and view actions stay
        ' empty until the next successful refresh.
        MyBase.ResultNodes.Clear()
        MyBase.ActionsPaneItems.Clear()

        Dim resultNode As ResultNode
        ' The current description text is saved, replaced by a loading text and restored at the
        ' end, whether or not the load succeeded.
        Dim text As String = MyBase.DescriptionBarText
        MyBase.DescriptionBarText = "Loading MFA User Account information..."

        Try

            ' The result has one row per account. Column 0 is the account name and columns 1 to 5
            ' become the sub items, where 4 is the status and 5 the Direct Path.
            Dim listArray(,) As String = _connection.GetUsersTable(MyBase.ScopeNode.Tag, _search, Core.AbstractConnection.Products.MFA)

            ' GetLength(0) is the row count, so an empty table adds no nodes.
            For row As Integer = 0 To listArray.GetLength(0) - 1
                resultNode = New ResultNode()

                resultNode.DisplayName = listArray(row, 0)
                resultNode.SubItemDisplayNames.Add(listArray(row, 1))
                resultNode.SubItemDisplayNames.Add(listArray(row, 2))
                resultNode.SubItemDisplayNames.Add(listArray(row, 3))
                resultNode.SubItemDisplayNames.Add(listArray(row, 4))
                resultNode.SubItemDisplayNames.Add(listArray(row, 5))

                ' The status text picks the icon: Enabled 5, Disabled 6, Expired 7. Any other
                ' value falls back to the enabled icon 5.
                Select Case listArray(row, 4)
                    Case "Enabled"
                        resultNode.ImageIndex = 5
                    Case "Disabled"
                        resultNode.ImageIndex = 6
                    Case "Expired"
                        resultNode.ImageIndex = 7
                    Case Else
                        resultNode.ImageIndex = 5
                End Select

                MyBase.ResultNodes.Add(resultNode)
            Next

            ' Sorts the rebuilt list by column 0, the account name.
            MyBase.Sort(0)

            MyBase.ActionsPaneItems.Add(New ActionSeparator())
            ' Without a filter, only Search is offered. With a filter, the item becomes Edit
            ' Search and a Clear item is added.
            If String.IsNullOrEmpty(_search) Then
                MyBase.ActionsPaneItems.Add(New Action("Search for User Accounts", "Searches for specific user accounts in the current Realm.", 12, "SearchUsersInRealm"))
            Else
                MyBase.ActionsPaneItems.Add(New Action("Edit Search for User Accounts", "Searches for specific user accounts in the current Realm.", 12, "SearchUsersInRealm"))
                MyBase.ActionsPaneItems.Add(New Action("Clear Search results", "Clear the searches results in the current Realm.", 13, "ClearSearchUsers"))
            End If

            MyBase.ActionsPaneItems.Add(New Action("Refresh Users", "Refreshes the current selection.", 10, "RefreshUsersInRealm"))
            MyBase.ActionsPaneItems.Add(New Action("Add External MFA User Account", "Create a new External MFA user in the Realm.", 11, "AddUser"))

        Catch ex As Exception
            MsgBox(String.Format("An error occurred accessing user accounts in the Realm {0}.{1}{2}", MyBase.ScopeNode.DisplayName, vbNewLine, ex.Message), MsgBoxStyle.Critical, "User account access error")
        End Try

        MyBase.DescriptionBarText = text

    End Sub

    ''' <summary>
    ''' Adds the property pages for one selected account, after loading its protected data.
    ''' </summary>
    Protected Overrides Sub OnAddPropertyPages(propertyPageCollection As Microsoft.ManagementConsole.PropertyPageCollection)

        Dim _user As Core.User = Nothing
        Try
            ' Only the first selected node is loaded. The Count check below restricts pages to a
            ' single selection.
            _user = New Core.User(MyBase.SelectedNodes(0).SubItemDisplayNames(4))

            _user.LoadProtected()
        Catch ex As Exception
            MsgBox(String.Format("An error occurred while loading user account information from the directory. Run the User Account Management Wizard to repair the account.{0}{1}{2}", vbNewLine, vbNewLine, ex.Message), MsgBoxStyle.Exclamation, "User Load Error")
        End Try

        ' Pages are added only when exactly one node is selected and the protected load has
        ' completed.
        If MyBase.SelectedNodes.Count = 1 AndAlso _user.LoadedProtected Then

            ' Each page is added in its own Try, so one failing page is reported and the remaining
            ' pages are still attempted.
            Try
                propertyPageCollection.Add(New Fenrirex.MMC.FenrirexUserPropertiesGeneral(_user))
            Catch ex As Exception
                MsgBox(String.Format("Unable to open the General tab.{0}{1}", vbNewLine, ex.Message), MsgBoxStyle.Exclamation, "Fenrirex Notice")
            End Try

            ' Every page after General requires an MFA licence.
            If Core.Singleton.Instance().GetLicenceManager().HasLicence(Core.LicenceProducts.Mfa) Then

                Try
                    propertyPageCollection.Add(New Fenrirex.MMC.FenrirexUserPropertiesDevices(_user))
                Catch ex As Exception
                    MsgBox(String.Format("Unable to open the Devices tab.{0}{1}", vbNewLine, ex.Message), MsgBoxStyle.Exclamation, "Fenrirex Notice")
                End Try


                Try
                    ' Emergency Override appears only when temporary access codes are allowed in
                    ' the global settings.
                    If Core.Singleton.Instance().GetGlobalSettings().AllowTemporaryAccessCode = True Then
                        propertyPageCollection.Add(New Fenrirex.MMC.FenrirexUserPropertiesEmergencyOverride(_user))
                    End If
                Catch ex As Exception
                    MsgBox(String.Format("Unable to open the Emergency Override tab.{0}{1}", vbNewLine, ex.Message), MsgBoxStyle.Exclamation, "Fenrirex Notice")
                End Try

                Try
                    ' Each PIN page appears only when the account has that method provisioned. The
                    ' same rule applies to PINphrase and PINpass below.
                    If _user.PinGridProvisioned Then
                        propertyPageCollection.Add(New Fenrirex.MMC.FenrirexUserPropertiesPinGrid(_user))
                    End If
                Catch ex As Exception
                    MsgBox(String.Format("Unable to open the PINgrid tab.{0}{1}", vbNewLine, ex.Message), MsgBoxStyle.Exclamation, "Fenrirex Notice")
                End Try


                Try
                    If _user.PinPhraseProvisioned Then
                        propertyPageCollection.Add(New Fenrirex.MMC.FenrirexUserPropertiesPinPhrase(_user))
                    End If
                Catch ex As Exception
                    MsgBox(String.Format("Unable to open the PINphrase tab.{0}{1}", vbNewLine, ex.Message), MsgBoxStyle.Exclamation, "Fenrirex Notice")
                End Try


                Try
                    If _user.PinPassProvisioned Then
                        propertyPageCollection.Add(New Fenrirex.MMC.FenrirexUserPropertiesPinPass(_user))
                    End If
                Catch ex As Exception
                    MsgBox(String.Format("Unable to open the PINpass tab.{0}{1}", vbNewLine, ex.Message), MsgBoxStyle.Exclamation, "Fenrirex Notice")
                End Try

            End If

        Else
            ' When the branch that builds pages is skipped, the loaded user is disposed here.
            ' Otherwise it is passed to the pages that were created.
            If _user IsNot Nothing Then _user.Dispose()
        End If

    End Sub

End Class
