' Provides the MMC result list of user accounts for a container scope node, loading rows from the
' shared connection so the administrator can search, enable, disable, delete, message and open
' wizards or property pages for them. RefreshUsersInContainer is the single loader: it rebuilds
' every row and the view-level actions pane from Connection.GetUsersTable, filtered by the _search
' text. OnInitialize, the AddUser action, search changes and Refresh all call it. Each row keeps
' the account's directory path in its fifth sub-item, and every per-account operation builds a
' Fenrirex.Core.User or fills a wizard from that path. View-level actions arrive in OnAction and
' selection-level ones in OnSelectionAction, both matched on the Tag strings given when the
' actions are created.
Imports Microsoft.ManagementConsole
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports Fenrirex.Core
Imports System.IO
Imports System.Security.Cryptography
Imports System.Net.Security
Imports System.ServiceProcess

Public Class FenrirexUserListView
    Inherits MmcListView
    ''' <summary>
    ''' Set to Nothing in the Finally blocks of SendSMStoUser, EnableAccount, DisableAccount and
    ''' OnDelete, while those methods work on their own local User instance.
    ''' </summary>
    Public _user As Fenrirex.Core.User
    ''' <summary>
    ''' Search filter passed to GetUsersTable, where an empty string means no filter;
    ''' RefreshUsersInContainer also uses it to choose between the plain Search action and the Edit
    ''' and Clear search actions.
    ''' </summary>
    Public _search As String = String.Empty

    Protected Overrides Sub OnInitialize(ByVal status As AsyncStatus)
        MyBase.OnInitialize(status)

        ' Image 1 shows on the scope node while the container and user lists load; the node's
        ' normal ImageIndex is put back at the end of this method.
        MyBase.ScopeNode.SelectedImageIndex = 1

        ' Column 0 already exists and shows the node's DisplayName (the account name). The columns
        ' added below map in order to SubItemDisplayNames 0 to 4, so Status is sub-item 3 and
        ' Direct Path is sub-item 4, the indexes the rest of the class relies on.
        MyBase.Columns(0).Title = "Account Name"
        MyBase.Columns(0).SetWidth(150)

        MyBase.Columns.Add(New MmcListViewColumn("First Name", 150, MmcListViewColumnFormat.Left, True))
        MyBase.Columns.Add(New MmcListViewColumn("Last Name", 150, MmcListViewColumnFormat.Left, True))
        MyBase.Columns.Add(New MmcListViewColumn("Description", 300, MmcListViewColumnFormat.Left, True))
        MyBase.Columns.Add(New MmcListViewColumn("Status", 80, MmcListViewColumnFormat.Left, False))
        MyBase.Columns.Add(New MmcListViewColumn("Direct Path", 500, MmcListViewColumnFormat.Left, False))

        MyBase.Mode = MmcListViewMode.Report

        ' Authentication with PasswordManagement gives "Fenrirex", Authentication alone gives
        ' "MFA", and otherwise "PSM". OnAction and RefreshUsersInContainer use the same rule, so
        ' keep all three in step.
        If Singleton.Instance().GetLicenceManager().HasLicence(LicenceProducts.Mfa) Then
            If Singleton.Instance().GetLicenceManager().HasLicence(LicenceProducts.Psm) Then
                MyBase.DescriptionBarText = String.Format("All Fenrirex User Accounts in container {0}", MyBase.ScopeNode.DisplayName)
            Else
                MyBase.DescriptionBarText = String.Format("All MFA User Accounts in container {0}", MyBase.ScopeNode.DisplayName)
            End If
        Else
            MyBase.DescriptionBarText = String.Format("All PSM User Accounts in container {0}", MyBase.ScopeNode.DisplayName)
        End If

        ' The cast assumes the scope node is a FenrirexContainerScopeNode; a failed cast or a
        ' failed container refresh is reported here and does not stop the user list from loading
        ' below.
        Try
            CType(MyBase.ScopeNode, FenrirexContainerScopeNode).RefreshContainerList(status)
        Catch ex As Exception
            MsgBox(String.Format("An error occurred building the list of User Accounts in container {0}.{1}{2}", MyBase.ScopeNode.DisplayName, vbCrLf, ex.Message), MsgBoxStyle.Critical, "Container access error")
        End Try

        RefreshUsersInContainer()

        ' Restores the normal icon after both loads have run, whether or not either one reported
        ' an error.
        MyBase.ScopeNode.SelectedImageIndex = MyBase.ScopeNode.ImageIndex

    End Sub


    Protected Overrides Sub OnAction(ByVal action As Action, ByVal status As AsyncStatus)
        Dim Connection As AbstractConnection = Singleton.Instance().Connection

        ' These tags match the view-level actions built in RefreshUsersInContainer; an unknown tag
        ' is ignored by the empty Case Else.
        Select Case DirectCast(action.Tag, String)
            Case "AddUser"
                Try
                    Dim AddUserWizard As New ManageUserWizard
                    If Singleton.Instance().GetLicenceManager().HasLicence(LicenceProducts.Mfa) Then
                        If Singleton.Instance().GetLicenceManager().HasLicence(LicenceProducts.Psm) Then
                            AddUserWizard.ApplicationProductName = "Add Fenrirex User Account Wizard"
                        Else
                            AddUserWizard.ApplicationProductName = "Add MFA User Account Wizard"
                        End If

                    Else
                        AddUserWizard.ApplicationProductName = "Add PSM User Account Wizard"

                    End If

                    ' A scope Tag that holds an LDAP path is turned into a DNS domain name for the
                    ' wizard; any other Tag is passed through unchanged as the domain.
                    If MyBase.ScopeNode.Tag.ToString().Contains("LDAP://") Then
                        AddUserWizard.Domain = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(MyBase.ScopeNode.Tag)
                    Else
                        AddUserWizard.Domain = MyBase.ScopeNode.Tag
                    End If

                    AddUserWizard.ShowDialog()

                    ' The list is reloaded after the modal wizard closes, whatever its outcome, so
                    ' a newly created account appears without a manual refresh.
                    RefreshUsersInContainer()

                Catch ex As Exception
                    MsgBox(String.Format("An error occurred while running the New User Account Wizard.{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Critical, "New User Account Wizard")
                End Try

            Case "RefreshUsersInDomain"
                RefreshUsersInContainer()
            Case "SearchUsersInContainer"
                SearchUsersInContainer()
            Case "ClearSearchUsers"
                ClearSearchUsers()
            Case Else
        End Select

    End Sub

    Private Sub ClearSearchUsers()
        _search = String.Empty
        ' Clearing the filter resets the description to this generic wording, not the
        ' licence-specific text that OnInitialize sets.
        MyBase.DescriptionBarText = String.Format("All User Accounts in container {0}", MyBase.ScopeNode.DisplayName)

        RefreshUsersInContainer()

    End Sub

    Private Sub SearchUsersInContainer()
        ' InputBox returns an empty string when the user cancels, so cancelling during an active
        ' search clears it the same way as emptying the box does; the current filter is offered as
        ' the default text.
        Dim NewSearchText As String = InputBox(String.Format("Enter all or part of the user account information you are looking for.{0}{1}Note: Search will asses the Account, First and Last names for the information you provide within the current container.", vbCrLf, vbCrLf), "User Account Search", _search)

        ' Nothing is reloaded unless the text changed; for example, an active search "smi" entered
        ' again as "smi" leaves the list as it is.
        If _search <> NewSearchText Then
            _search = NewSearchText

            If String.IsNullOrEmpty(_search) Then
                MyBase.DescriptionBarText = String.Format("All User Accounts in container {0}", MyBase.ScopeNode.DisplayName)
            Else
                MyBase.DescriptionBarText = String.Format("Search results for User Accounts in container {0} containing ""{1}""", MyBase.ScopeNode.DisplayName, _search)
            End If

            RefreshUsersInContainer()
        End If
    End Sub

    Protected Overrides Sub OnSelectionChanged(status As SyncStatus)
        Dim Connection As AbstractConnection = Singleton.Instance().Connection

        ' The selection's actions pane is rebuilt from scratch on every selection change, and each
        ' Action Tag below must match a Case in OnSelectionAction.
        If MyBase.SelectedNodes.Count = 0 Then
            'nothing selected, reset the actions pane
            MyBase.SelectionData.Clear()
        Else
            ' update the actions pane
            MyBase.SelectionData.Update(Me, (MyBase.SelectedNodes.Count > 1), Nothing, Nothing)
            ' The Update call above flags a multi-selection when more than one node is selected;
            ' clearing the items here lets the list below be built fresh.
            MyBase.SelectionData.ActionsPaneItems.Clear()

            MyBase.SelectionData.ActionsPaneItems.Add(New Action("Enable", "Enables the current selection for authentication.", 8, "EnableAccount"))
            MyBase.SelectionData.ActionsPaneItems.Add(New Action("Disable", "Disables the current selection for authentication.", 9, "DisableAccount"))

            ' Send SMS, with its own separator, appears only when SMS is enabled in the global
            ' settings.
            If Singleton.Instance().GetGlobalSettings().SMSEnabled Then
                MyBase.SelectionData.ActionsPaneItems.Add(New ActionSeparator())
                MyBase.SelectionData.ActionsPaneItems.Add(New Action("Send SMS", "Send a SMS / Text message to the user.", 14, "SendSMStoUser"))
            End If

            MyBase.SelectionData.ActionsPaneItems.Add(New ActionSeparator())
            MyBase.SelectionData.ActionsPaneItems.Add(New Action("Manage User Account settings", "Manage the User Account settings for the current selection.", 5, "ManageUserAccounts"))
            ' The three PIN management actions are offered only under the Mfa licence, the same
            ' licence that gates the PIN property pages in OnAddPropertyPages.
            If Singleton.Instance().GetLicenceManager().HasLicence(LicenceProducts.Mfa) Then
                MyBase.SelectionData.ActionsPaneItems.Add(New Action("Manage PINgrid settings", "Manage the PINgrid settings for the current selection.", 24, "ManagePinGrid"))
                MyBase.SelectionData.ActionsPaneItems.Add(New Action("Manage PINphrase settings", "Manage the PINphrase settings for the current selection.", 26, "ManagePinPhrase"))
                MyBase.SelectionData.ActionsPaneItems.Add(New Action("Manage PINpass settings", "Manage the PINpass settings for the current selection.", 25, "ManagePinPass"))
            End If

            ' Delete is enabled only for a single selection, while Properties stays enabled for
            ' any selection, although OnAddPropertyPages adds pages only when one node is
            ' selected.
            If MyBase.SelectedNodes.Count > 1 Then
                MyBase.SelectionData.EnabledStandardVerbs = StandardVerbs.Properties

            Else
                MyBase.SelectionData.EnabledStandardVerbs = StandardVerbs.Properties Or StandardVerbs.Delete

            End If

        End If

    End Sub

    Private Sub SendSMStoUser()
        ' Errors counts selected users with no mobile number, and SMSSucces counts messages handed
        ' to SendMessage; an account that fails to load, does not exist or throws while sending
        ' counts in neither.
        Dim Errors As Integer = 0
        Dim SMSSucces As Integer = 0
        Dim Message As String
        ' Confirm if more than one user is selected
        If MyBase.SelectedNodes.Count > 1 Then
            ' Only a multi-selection asks for confirmation, with No as the default button;
            ' answering No leaves before any message is typed.
            If MsgBox(String.Format("Are you sure you want to send a SMS / Text message to the {0} selected user accounts?", MyBase.SelectedNodes.Count), MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Send SMS") = MsgBoxResult.Yes Then

                Message = InputBox("Enter the message to send to the selected users:", "Send SMS")
            Else
                Exit Sub
            End If
        Else
            ' With a single selection the prompt names the account as container\account.
            Message = InputBox(String.Format("Enter the message to send to {0}\{1}:", MyBase.ScopeNode.DisplayName, MyBase.SelectedNodes(0).DisplayName), "Send SMS")

        End If

        ' Cancelling the InputBox also returns an empty string, so a cancel stops here with the
        ' same notice.
        If String.IsNullOrEmpty(Message) Then
            MsgBox("SMS message was not sent as no message was entered.", MsgBoxStyle.Exclamation, "Send SMS")
            Exit Sub
        End If
        ' Get SMS Message object
        Dim SMSMessage As Fenrirex.Core.Message

        ' One Message object is created before the loop and reused for every recipient; if it
        ' cannot be created, no user is processed.
        Try
            SMSMessage = New Fenrirex.Core.Message

        Catch ex As Exception
            MsgBox(String.Format("SMS message could not be be sent. {0}", ex.Message), MsgBoxStyle.Critical, "Send SMS")
            Exit Sub
        End Try

        For Each Node As ResultNode In MyBase.SelectedNodes
            Try
                ' Sub-item 4 is the Direct Path column that identifies the account, and Using
                ' disposes the User after each node.
                Using User As New Fenrirex.Core.User(Node.SubItemDisplayNames(4))
                    Try
                        ' A load failure is reported but not rethrown, so the Exists check below
                        ' still decides whether this account is processed.
                        User.LoadProtected()

                    Catch ex As Exception
                        MsgBox(String.Format("An error occurred while loading user account information from the directory. Run the User Account Management Wizard to repair the account.{0}{1}{2}", vbCrLf, vbCrLf, ex.Message), MsgBoxStyle.Exclamation, "User Load Error")

                    End Try

                    If User.Exists Then
                        If String.IsNullOrEmpty(User.MobileNumber) Then
                            Errors += 1
                            ' Per-user notices appear only for a single selection; with several,
                            ' the counts are reported once after the loop.
                            If MyBase.SelectedNodes.Count = 1 Then
                                MsgBox("An SMS message can not be sent as there is no mobile phone number configured for the selected user.", MsgBoxStyle.Exclamation, "Send SMS")
                            End If

                        Else
                            SMSMessage.DeliveryMethod = DeliveryMethods.SMS
                            SMSMessage.SendTo = User.MobileNumber
                            SMSMessage.Body = Message
                            SMSMessage.SendMessage()
                            ' Clearing after each send keeps one recipient's fields from carrying
                            ' into the next message built on this shared object.
                            SMSMessage.Clear()
                            If MyBase.SelectedNodes.Count = 1 Then
                                MsgBox(String.Format("SMS message sent to {0} at mobile number {1}", User.AccountName, User.MobileNumber), MsgBoxStyle.Information, "Send SMS")
                            End If

                            SMSSucces += 1

                        End If

                    Else
                        ' Thrown so that the outer Catch reports this account by container and
                        ' name and then moves on to the next node.
                        Throw New ApplicationException("The account specified does not exist.")
                    End If

                End Using

            Catch ex As Exception
                MsgBox(String.Format("An SMS could not be sent to the account {0}\{1}{2}{3}", MyBase.ScopeNode.DisplayName, Node.DisplayName, vbCrLf, ex.Message), MsgBoxStyle.Critical, "Send SMS")

            Finally
                _user = Nothing

            End Try
        Next

        If MyBase.SelectedNodes.Count > 1 Then
            ' With 5 users selected, 3 messages sent and 2 users lacking a number, this reads "SMS
            ' message sent to 3 out of the 5 selected users." followed by the plural note naming
            ' 2; when Errors is 1 the singular wording is used instead.
            Message = String.Format("SMS message sent to {0} out of the {1} selected users.", SMSSucces, MyBase.SelectedNodes.Count)
            If Errors = 1 Then
                Message = String.Format("{0}{1}{2}Note: 1 out of the {3} selected users does not have a mobile phone number configured.", Message, vbCrLf, vbCrLf, MyBase.SelectedNodes.Count)
            ElseIf Errors > 1 Then
                Message = String.Format("{0}{1}{2}Note: {3} out of the {4} selected users do not have a mobile phone number configured.", Message, vbCrLf, vbCrLf, Errors, MyBase.SelectedNodes.Count)
            End If
            MsgBox(Message, MsgBoxStyle.Information, "Send SMS")

        End If

    End Sub

    Private Sub ManageUserAccounts()
        Dim Connection As AbstractConnection = Singleton.Instance().Connection
        Dim AccountDirectPaths As New List(Of String)

        Try
            For Each Node As Object In MyBase.SelectedNodes
                ' Only nodes whose exact runtime type is ResultNode add their Direct Path
                ' (sub-item 4); because the full type name is compared, a derived type would be
                ' skipped.
                If Node.GetType().FullName = "Microsoft.ManagementConsole.ResultNode" Then
                    AccountDirectPaths.Add(CType(Node, ResultNode).SubItemDisplayNames(4))
                End If

            Next

            Dim UserManageWizard As New ManageUserWizard
            UserManageWizard.ApplicationProductName = "User Account Management Wizard"
            UserManageWizard.AccountDirectPaths = AccountDirectPaths.ToArray
            ' Resolves the domain the same way as the AddUser action; unlike AddUser, the list is
            ' not reloaded after this wizard closes.
            If MyBase.ScopeNode.Tag.ToString().Contains("LDAP://") Then
                UserManageWizard.Domain = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(MyBase.ScopeNode.Tag)
            Else
                UserManageWizard.Domain = MyBase.ScopeNode.Tag
            End If

            UserManageWizard.ShowDialog()

        Catch ex As Exception
            MsgBox(String.Format("An error occurred while running the User Account Management Wizard.{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Critical, "User Account Management Wizard Error")

        End Try

    End Sub

    Private Sub ManagePinGrid()
        Dim Connection As AbstractConnection = Singleton.Instance().Connection
        Dim AccountDirectPaths As New List(Of String)

        Try
            ' Collects paths the same way as ManageUserAccounts, for the PINgrid wizard; no domain
            ' is set and the list is not reloaded afterwards.
            For Each Node As Object In MyBase.SelectedNodes
                If Node.GetType().FullName = "Microsoft.ManagementConsole.ResultNode" Then
                    AccountDirectPaths.Add(CType(Node, ResultNode).SubItemDisplayNames(4))
                End If

            Next

            Dim ManagePinGridWizard As New ManagePinGridWizard
            ManagePinGridWizard.ApplicationProductName = "PINgrid User Management Wizard"
            ManagePinGridWizard.AccountDirectPaths = AccountDirectPaths.ToArray
            ManagePinGridWizard.ShowDialog()

        Catch ex As Exception
            MsgBox(String.Format("An error occurred while running the PINgrid User Management Wizard.{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Critical, "PINgrid User Management Wizard Error")

        End Try

    End Sub

    Private Sub ManagePinPhrase()
        Dim Connection As AbstractConnection = Singleton.Instance().Connection
        Dim AccountDirectPaths As New List(Of String)

        Try
            ' Collects paths the same way as ManageUserAccounts, for the PINphrase wizard, with no
            ' domain and no reload afterwards.
            For Each Node As Object In MyBase.SelectedNodes
                If Node.GetType().FullName = "Microsoft.ManagementConsole.ResultNode" Then
                    AccountDirectPaths.Add(CType(Node, ResultNode).SubItemDisplayNames(4))
                End If

            Next

            Dim ManagePinPhraseWizard As New ManagePinPhraseWizard
            ManagePinPhraseWizard.ApplicationProductName = "PINphrase User Management Wizard"
            ManagePinPhraseWizard.AccountDirectPaths = AccountDirectPaths.ToArray
            ManagePinPhraseWizard.ShowDialog()

        Catch ex As Exception
            MsgBox(String.Format("An error occurred while running the PINphrase User Management Wizard.{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Critical, "PINphrase User Management Wizard Error")

        End Try

    End Sub

    Private Sub ManagePinPass()
        Dim Connection As AbstractConnection = Singleton.Instance().Connection
        Dim AccountDirectPaths As New List(Of String)

        Try
            ' Collects paths the same way as ManageUserAccounts, for the PINpass wizard, with no
            ' domain and no reload afterwards.
            For Each Node As Object In MyBase.SelectedNodes
                If Node.GetType().FullName = "Microsoft.ManagementConsole.ResultNode" Then
                    AccountDirectPaths.Add(CType(Node, ResultNode).SubItemDisplayNames(4))
                End If

            Next

            Dim ManagePinPassWizard As New ManagePinPassWizard
            ManagePinPassWizard.ApplicationProductName = "PINpass User Management Wizard"
            ManagePinPassWizard.AccountDirectPaths = AccountDirectPaths.ToArray
            ManagePinPassWizard.ShowDialog()

        Catch ex As Exception
            MsgBox("An error occurred while running the PINpass User Management Wizard." & vbCrLf & ex.Message, MsgBoxStyle.Critical, "PINpass User Management Wizard Error")

        End Try

    End Sub

    Private Sub EnableAccount()
        ' OrElse short-circuits, so confirmation is asked only when more than one node is
        ' selected; with a single node the loop runs straight away.
        If MyBase.SelectedNodes.Count <= 1 OrElse (MsgBox(String.Format("Are you sure you want to enable the {0} selected user accounts?", MyBase.SelectedNodes.Count), MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Enable accounts") = MsgBoxResult.Yes) Then
            For Each Node As ResultNode In MyBase.SelectedNodes
                Try
                    Using User As New Fenrirex.Core.User(Node.SubItemDisplayNames(4))
                        Try
                            ' After a load failure the message is shown and execution goes on to
                            ' the Exists check, which decides whether this account is changed or
                            ' reported as missing.
                            User.LoadProtected()

                        Catch ex As Exception
                            MsgBox(String.Format("An error occurred while loading user account information from the directory. Run the User Account Management Wizard to repair the account.{0}{1}{2}", vbCrLf, vbCrLf, ex.Message), MsgBoxStyle.Exclamation, "User Load Error")

                        End Try
                        If User.Exists Then
                            ' Only a disabled account is changed and saved. The row's Status text
                            ' (sub-item 3) and icon 5 are updated in place to match what
                            ' RefreshUsersInContainer shows for "Enabled", so no reload is needed.
                            If User.Enabled = False Then
                                User.Enabled = True
                                User.Save(False)
                                Node.SubItemDisplayNames(3) = "Enabled"
                                Node.ImageIndex = 5
                            End If
                        Else
                            Throw New ApplicationException("The account specified does not exist.")
                        End If

                    End Using

                Catch ex As Exception
                    MsgBox(String.Format("The account {0}\{1} could not be enabled. {2}", MyBase.ScopeNode.DisplayName, Node.DisplayName, ex.Message), MsgBoxStyle.Critical, "Enable account")

                Finally
                    _user = Nothing

                End Try
            Next
        End If

    End Sub

    Private Sub DisableAccount()
        ' Confirmation is asked only for a multi-selection, as in EnableAccount.
        If MyBase.SelectedNodes.Count <= 1 OrElse (MsgBox(String.Format("Are you sure you want to disabled the {0} selected user accounts?", MyBase.SelectedNodes.Count), MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Disable accounts") = MsgBoxResult.Yes) Then
            For Each Node As ResultNode In MyBase.SelectedNodes
                Try
                    Using User As New Fenrirex.Core.User(Node.SubItemDisplayNames(4))
                        Try
                            User.LoadProtected()

                        Catch ex As Exception
                            MsgBox(String.Format("An error occurred while loading user account information from the directory. Run the User Account Management Wizard to repair the account.{0}{1}{2}", vbCrLf, vbCrLf, ex.Message), MsgBoxStyle.Exclamation, "User Load Error")

                        End Try

                        If User.Exists Then
                            ' Mirrors EnableAccount: only an enabled account is saved, and the row
                            ' then shows "Disabled" with icon 6, just as a reload would.
                            If User.Enabled Then
                                User.Enabled = False
                                User.Save(False)
                                Node.SubItemDisplayNames(3) = "Disabled"
                                Node.ImageIndex = 6

                            End If

                        Else
                            Throw New ApplicationException("The account specified does not exist.")

                        End If

                    End Using

                Catch ex As Exception
                    MsgBox(String.Format("The account {0}\{1} could not be disabled. ", MyBase.ScopeNode.DisplayName, Node.DisplayName) & ex.Message, MsgBoxStyle.Critical, "Disable account")

                Finally
                    _user = Nothing

                End Try
            Next
        End If

    End Sub

    Protected Overrides Sub OnDelete(status As SyncStatus)
        Dim Response As MsgBoxResult

        ' The confirmation wording depends on the selection count, and DefaultButton2 makes No the
        ' default in both prompts.
        If MyBase.SelectedNodes.Count > 1 Then
            Response = MsgBox(String.Format("Are you sure you want to delete the {0} selected user accounts?", MyBase.SelectedNodes.Count), MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Delete User Account")
        Else
            Response = MsgBox(String.Format("Are you sure you want to delete the user account {0}?", MyBase.SelectedNodes(0).DisplayName), MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Delete User Account")

        End If
        If Response = MsgBoxResult.Yes Then
            For Each Node As ResultNode In MyBase.SelectedNodes
                Try
                    Using User As New Fenrirex.Core.User(Node.SubItemDisplayNames(4))

                        ' Each node is handled on its own, and the row is removed only after
                        ' Delete returns, so an account whose deletion throws stays listed and its
                        ' error is shown before the next node.
                        User.Delete()

                        MyBase.ResultNodes.Remove(Node)

                    End Using
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Critical, "Delete User Account")
                Finally
                    _user = Nothing

                End Try
            Next

        End If

    End Sub

    Protected Overrides Sub OnSelectionAction(action As Action, status As AsyncStatus)
        ' Dispatches the selection actions built in OnSelectionChanged by their Tag; an unknown
        ' tag falls to the empty Case Else.
        Select Case DirectCast(action.Tag, String)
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

    Public Overridable Sub RefreshUsersInContainer()
        Dim Connection As AbstractConnection = Singleton.Instance().Connection
        Dim output(,) As String
        Dim ResultNode As ResultNode

        ' Both the rows and the view-level actions are cleared first, so every call rebuilds the
        ' whole view; being Overridable lets a derived view replace this loading.
        MyBase.ResultNodes.Clear()

        MyBase.ActionsPaneItems.Clear()

        ' The current description is saved so a temporary loading message can be shown; it is put
        ' back at the end whether the load succeeded or failed.
        Dim SaveDescription As String = MyBase.DescriptionBarText
        If Singleton.Instance().GetLicenceManager().HasLicence(LicenceProducts.Mfa) Then
            If Singleton.Instance().GetLicenceManager().HasLicence(LicenceProducts.Psm) Then
                MyBase.DescriptionBarText = "Loading Fenrirex User Account information..."
            Else
                MyBase.DescriptionBarText = "Loading MFA User Account information..."
            End If
        Else
            MyBase.DescriptionBarText = "Loading PSM User Account information..."
        End If

        Try
            ' Returns a two-dimensional table with one row per account, filtered by the scope Tag
            ' and _search; its columns 0 to 5 fill the view's columns in the order they were
            ' defined.
            output = Connection.GetUsersTable(MyBase.ScopeNode.Tag, _search, AbstractConnection.Products.Both)

            ' GetLength(0) is the row count; an empty table adds no rows but still builds the
            ' actions below.
            For l As Integer = 0 To output.GetLength(0) - 1
                ResultNode = New ResultNode

                ResultNode.DisplayName = output(l, 0)
                ResultNode.SubItemDisplayNames.Add(output(l, 1))
                ResultNode.SubItemDisplayNames.Add(output(l, 2))
                ResultNode.SubItemDisplayNames.Add(output(l, 3))
                ResultNode.SubItemDisplayNames.Add(output(l, 4))
                ResultNode.SubItemDisplayNames.Add(output(l, 5))

                ' The Status value picks the icon: Enabled gives 5, Disabled 6 and Expired 7, and
                ' any other text falls back to 5, the Enabled icon.
                Select Case output(l, 4)
                    Case "Enabled"
                        ResultNode.ImageIndex = 5
                    Case "Disabled"
                        ResultNode.ImageIndex = 6
                    Case "Expired"
                        ResultNode.ImageIndex = 7
                    Case Else
                        ResultNode.ImageIndex = 5
                End Select

                MyBase.ResultNodes.Add(ResultNode)
            Next

            ' Sorts on column 0, the account name.
            MyBase.Sort(0)

            ' If GetUsersTable or the row loop throws, these actions are skipped and the view's
            ' actions pane stays empty until a later refresh succeeds.
            MyBase.ActionsPaneItems.Add(New ActionSeparator())
            ' With no active filter only Search is offered; with one, the search can be edited or
            ' cleared.
            If String.IsNullOrEmpty(_search) Then
                MyBase.ActionsPaneItems.Add(New Action("Search for User Accounts", "Searches for specific user accounts in the current container.", 12, "SearchUsersInContainer"))
            Else
                MyBase.ActionsPaneItems.Add(New Action("Edit Search for User Accounts", "Searches for specific user accounts in the current container.", 12, "SearchUsersInContainer"))
                MyBase.ActionsPaneItems.Add(New Action("Clear Search results", "Clear the searches results in the current container.", 13, "ClearSearchUsers"))
            End If

            MyBase.ActionsPaneItems.Add(New Action("Refresh Users", "Refreshes the current selection.", 10, "RefreshUsersInDomain"))

            ' The Add action wording follows the same licence rule as OnInitialize and OnAction,
            ' and its Tag "AddUser" is handled in OnAction.
            If Singleton.Instance().GetLicenceManager().HasLicence(LicenceProducts.Mfa) Then
                If Singleton.Instance().GetLicenceManager().HasLicence(LicenceProducts.Psm) Then
                    MyBase.ActionsPaneItems.Add(New Action("Add Fenrirex User Account", "Create a new Fenrirex user in the domain.", 11, "AddUser"))
                Else
                    MyBase.ActionsPaneItems.Add(New Action("Add MFA User Account", "Create a new MFA user in the domain.", 11, "AddUser"))

                End If
            Else
                MyBase.ActionsPaneItems.Add(New Action("Add PSM User Account", "Create a new PSM user in the domain.", 11, "AddUser"))

            End If

        Catch ex As Exception
            MsgBox(String.Format("An error occurred accessing user accounts in the domain {0}.{1}{2}", MyBase.ScopeNode.DisplayName, vbCrLf, ex.Message), MsgBoxStyle.Critical, "User account access error")

        End Try

        MyBase.DescriptionBarText = SaveDescription

    End Sub

    Protected Overrides Sub OnAddPropertyPages(ByVal propertyPageCollection As PropertyPageCollection)
        ' The User is built from the first selected node before the count is checked; when several
        ' nodes are selected it is disposed below and no pages are added.
        Dim User As New Fenrirex.Core.User(MyBase.SelectedNodes(0).SubItemDisplayNames(4))
        Try
            ' A load failure is reported but not rethrown, so the pages below still receive this
            ' User.
            User.LoadProtected()

        Catch ex As Exception
            MsgBox(String.Format("An error occurred while loading user account information from the directory. Run the User Account Management Wizard to repair the account.{0}{1}{2}", vbCrLf, vbCrLf, ex.Message), MsgBoxStyle.Exclamation, "User Load Error")

        End Try

        ' Each page is added inside its own Try, so one page failing to construct does not stop
        ' the others; every page receives the same User instance.
        If MyBase.SelectedNodes.Count = 1 Then
            Try
                propertyPageCollection.Add(New FenrirexUserPropertiesGeneral(User))

            Catch ex As Exception
                MsgBox(String.Format("Unable to open the General tab.{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Exclamation, "Fenrirex Notice")

            End Try

            Try
                propertyPageCollection.Add(New FenrirexUserPropertiesAdPassword(User))

            Catch ex As Exception
                MsgBox(String.Format("Unable to open the Active Directory tab.{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Exclamation, "Fenrirex Notice")

            End Try

            ' Devices, Emergency Override and the PIN pages need the Mfa licence. Emergency
            ' Override also needs AllowTemporaryAccessCode, and each PIN page appears only when
            ' that method is provisioned for the user.
            If Singleton.Instance().GetLicenceManager().HasLicence(LicenceProducts.Mfa) Then
                Try
                    propertyPageCollection.Add(New FenrirexUserPropertiesDevices(User))

                Catch ex As Exception
                    MsgBox(String.Format("Unable to open the Devices tab.{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Exclamation, "Fenrirex Notice")

                End Try

                Try
                    If Singleton.Instance().GetGlobalSettings().AllowTemporaryAccessCode Then
                        propertyPageCollection.Add(New FenrirexUserPropertiesEmergencyOverride(User))
                    End If

                Catch ex As Exception
                    MsgBox(String.Format("Unable to open the Emergency Override tab.{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Exclamation, "Fenrirex Notice")

                End Try

                Try
                    If User.PinGridProvisioned Then
                        propertyPageCollection.Add(New FenrirexUserPropertiesPinGrid(User))
                    End If

                Catch ex As Exception
                    MsgBox(String.Format("Unable to open the PINgrid tab.{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Exclamation, "Fenrirex Notice")

                End Try

                Try
                    If User.PinPhraseProvisioned Then
                        propertyPageCollection.Add(New FenrirexUserPropertiesPinPhrase(User))
                    End If

                Catch ex As Exception
                    MsgBox(String.Format("Unable to open the PINphrase tab.{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Exclamation, "Fenrirex Notice")

                End Try

                Try
                    If User.PinPassProvisioned Then
                        propertyPageCollection.Add(New FenrirexUserPropertiesPinPass(User))
                    End If

                Catch ex As Exception
                    MsgBox(String.Format("Unable to open the PINpass tab.{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Exclamation, "Fenrirex Notice")

                End Try

            End If
        Else
            ' Disposed here only when several nodes are selected, since no page was given this
            ' User.
            User.Dispose()
        End If

    End Sub

End Class
