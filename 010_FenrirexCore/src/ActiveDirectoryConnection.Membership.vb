' Resolves directory objects found by GUID into "DOMAIN\name" strings, checks whether an account
' belongs to a group, reads and edits the Self and Everyone access rules tied to one
' extended-right GUID on a user object, and probes write rights by creating and deleting a
' throwaway container. Searchers come from _domainControllerManager: GetDomainSearcher when a
' domain is named, GetGlobalCatalogSearcher otherwise, and GetDirectorySearcherFromGUID for GUID
' lookups. The NetBIOS half of each returned name comes from turning an LDAP DN or path into a DNS
' domain and asking the manager for that domain's NetBIOS name. GetSamGroupNameFromGUID and
' IsMemberInGroup log lookup failures and return an empty string or False, while
' GetDomainAndCommonNameFromGUIDUnhandled has no handler.
Imports System.Runtime.InteropServices
Imports System.DirectoryServices
Imports System.Management
Imports System.IO
Imports System.ServiceProcess
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Newtonsoft.Json
Imports System.ComponentModel

Partial Public Class ActiveDirectoryConnection
    Inherits AbstractConnection

#Region " Variables "


#End Region

#Region " Methods "


#Region " Group Methods "

    ''' <summary>
    ''' Returns "&lt;NetBIOS domain&gt;\&lt;sAMAccountName&gt;" for the object with the given GUID
    ''' in the given scope. Any failure is logged and the empty string is returned, including
    ''' FindOne finding nothing, which surfaces as a null reference in the Catch. Callers therefore
    ''' must test for String.Empty rather than expect an exception.
    ''' </summary>
    Public Function GetSamGroupNameFromGUID(ByVal guid As Guid,
                                            ByVal scope As ActiveDirectoryConnection.TargetScope) As String
        Log.AddHeader1("GetSamGroupNameFromGUID")

        Dim result As String = String.Empty

        Try
            ' Only the two attributes read below are requested, so the search result carries
            ' nothing else.
            Using mySearcher As DirectorySearcher = GetDirectorySearcherFromGUID(guid, scope)
                mySearcher.PropertiesToLoad.Add("sAMAccountName")
                mySearcher.PropertiesToLoad.Add("distinguishedName")

                Log.AddText("Searching for Directory Entry", True, "GetSamGroupNameFromGUID")
                Dim searchresult As SearchResult = mySearcher.FindOne

                ' Slashes inside the DN are escaped to "\/" before GetDNSdomainFromLDAPpath parses
                ' it, which is the escaped form that LDAP path strings use for a literal "/". For
                ' example, "CN=Team/A,DC=x" becomes "CN=Team\/A,DC=x".
                Dim DN As String = searchresult.Properties("distinguishedName")(0).ToString.Replace("/", "\/")
                Dim DNSname As String = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(DN)
                ' The DNS domain taken from the DN is mapped to its NetBIOS name, so the result
                ' uses the short "DOMAIN\" prefix rather than a dotted DNS name.
                Dim NBdomain As String = _domainControllerManager.GetNetBiosDomainNameFromDns(DNSname)

                result = String.Format("{0}\{1}",
                            NBdomain,
                            searchresult.Properties("sAMAccountName")(0))
            End Using

        Catch ex As Exception
            ' The full exception, not just its message, goes to the log, and result keeps its
            ' empty-string start value.
            Log.AddText(String.Format("Error: {0}", ex), True, "GetSamGroupNameFromGUID")
        End Try

        Log.AddText(String.Format("Returning: {0}", result), True, "GetSamGroupNameFromGUID")

        Return result
    End Function

#End Region

#Region " Membership "

    ''' <summary>
    ''' Decides whether accountName (plain, or "DOMAIN\name") belongs to groupName (plain, or
    ''' "DOMAIN\commonName"). The account is first found and its distinguishedName read, then a
    ''' group searcher is built and IsDistinguishedNameInGroup gives the answer. Empty or null
    ''' arguments throw, because that check sits outside the Try. Every later error is logged and
    ''' yields False, as does an account that is not found.
    ''' </summary>
    Public Overrides Function IsMemberInGroup(ByVal groupName As String,
                                              ByVal accountName As String,
                                              ByVal includeTypes As AbstractConnection.MemberTypes) As Boolean
        Log.AddHeader1("IsMemberInGroup")

        Log.AddText("Received Values         groupName: " & groupName, True, "IsMemberInGroup")
        Log.AddText("                      accountName: " & accountName, True, "IsMemberInGroup")
        Log.AddText("                     includeTypes: " & includeTypes.ToString, True, "IsMemberInGroup")

        ' Or evaluates both sides, which is harmless here because IsNullOrEmpty accepts null.
        If String.IsNullOrEmpty(groupName) Or String.IsNullOrEmpty(accountName) Then
            Log.AddText("No groupname or accountName was provided.", True, "IsMemberInGroup")
            Throw New ArgumentNullException("No groupname or accountName was provided.")
        End If


        ' The comparison ignores case through ToUpper, so "nt authority\system" also
        ' short-circuits to False before any directory search.
        If accountName.ToUpper = "NT AUTHORITY\SYSTEM" Then
            Log.AddText("Unexpected name recieved: NT AUTHORITY\SYSTEM. Return False.", True, "IsMemberInGroup")
            Return False
        End If

        ' None is treated as "users and computers", so the filter below is always set for that
        ' input.
        If includeTypes = AbstractConnection.MemberTypes.None Then
            includeTypes = AbstractConnection.MemberTypes.UsersAndComputers
            Log.AddText("Including Users and Computers in results.", True, "IsMemberInGroup")
        End If

        Dim myAccountDirectorySearcher As DirectorySearcher = Nothing
        Dim myGroupDirectorySearcher As DirectorySearcher = Nothing

        Try

            ' A domain prefix narrows the search to that domain's searcher, and the name keeps
            ' only the text after the first backslash. For example, "DOM\acct01" searches DOM for
            ' sAMAccountName "acct01". Without a prefix, the global catalog is used.
            If accountName.Contains("\") Then
                myAccountDirectorySearcher = _domainControllerManager.GetDomainSearcher(accountName.Split("\"c)(0), "")
                accountName = accountName.Split("\"c)(1)

            Else
                myAccountDirectorySearcher = _domainControllerManager.GetGlobalCatalogSearcher
            End If

            Log.AddText("myAccountDirectorySearcher created.", True, "IsMemberInGroup")

            myAccountDirectorySearcher.PropertiesToLoad.Add("distinguishedName")


            ' Each filter matches sAMAccountName with the value escaped, so "*" or parentheses in
            ' the name cannot change the filter. An includeTypes value other than these three
            ' cases leaves whatever filter the searcher already had.
            Select Case includeTypes
                Case AbstractConnection.MemberTypes.Users
                    myAccountDirectorySearcher.Filter =
                        String.Format("(&(objectCategory=person)(objectClass=user)(sAMAccountName={0}))", EscapeLdapFilterValue(accountName))
                Case AbstractConnection.MemberTypes.Computers
                    myAccountDirectorySearcher.Filter =
                        String.Format("(&(objectCategory=computer)(objectClass=computer)(sAMAccountName={0}))", EscapeLdapFilterValue(accountName))
                Case AbstractConnection.MemberTypes.UsersAndComputers
                    myAccountDirectorySearcher.Filter =
                        String.Format("(|(&(objectCategory=person)(objectClass=user)(sAMAccountName={0}))(&(objectCategory=computer)(objectClass=computer)(sAMAccountName={1})))",
                                      EscapeLdapFilterValue(accountName),
                                      EscapeLdapFilterValue(accountName))

            End Select
            Log.AddText(String.Format("Using filter: {0}", myAccountDirectorySearcher.Filter), True, "IsMemberInGroup")


            Dim result = False
            ' The searcher is disposed as soon as its single result is read. Finally disposes it
            ' again, which is why the variable is declared outside the Try.
            Dim accountResult As SearchResult = myAccountDirectorySearcher.FindOne
            myAccountDirectorySearcher.Dispose()

            If accountResult Is Nothing Then
                Log.AddText("Account not found in AD", True, "IsMemberInGroup")
            Else

                ' Only the first distinguishedName value is used, and it is passed to the group
                ' test unescaped.
                Dim accountDN As String = accountResult.Properties("distinguishedName")(0).ToString


                ' The same prefix rule applies to the group as to the account. The group is
                ' matched by CN rather than sAMAccountName, so the part after the backslash must
                ' be the group's common name.
                If groupName.Contains("\") Then
                    myGroupDirectorySearcher = _domainControllerManager.GetDomainSearcher(groupName.Split("\"c)(0), "")
                    groupName = groupName.Split("\"c)(1)

                Else
                    myGroupDirectorySearcher = _domainControllerManager.GetGlobalCatalogSearcher
                End If

                Log.AddText("myGroupDirectorySearcher created.", True, "IsMemberInGroup")


                ' Subtree scope with PropertyNamesOnly set, and the filter keeps objectClass=group
                ' so a user or container with the same CN is not matched.
                myGroupDirectorySearcher.SearchScope = SearchScope.Subtree
                myGroupDirectorySearcher.PropertyNamesOnly = True
                myGroupDirectorySearcher.Filter = String.Format("(&(objectClass=group)(CN={0}))", EscapeLdapFilterValue(groupName))

                Log.AddText("Calling GetGroupMemberDistinguishedNames", True, "IsMemberInGroup")
                ' The returned list is used only for the count logged below. The membership answer
                ' comes from IsDistinguishedNameInGroup on the same searcher.
                Dim roleMemberDistinguishedNames As List(Of String) = GetGroupMemberDistinguishedNames(myGroupDirectorySearcher,
                                                                                                       True,
                                                                                                       False,
                                                                                                       includeTypes,
                                                                                                       "")
                Log.AddText(String.Format("Role members found: {0}", roleMemberDistinguishedNames.Count), True, "IsMemberInGroup")

                ' The account's DN found above is tested against the group located by
                ' myGroupDirectorySearcher.
                result = IsDistinguishedNameInGroup(accountDN, myGroupDirectorySearcher)

                myGroupDirectorySearcher.Dispose()

            End If

            Log.AddText(String.Format("Returning {0}", result), True, "IsMemberInGroup")

            Return result

        Catch ex As Exception
            ' Any directory or lookup error ends as False, so callers cannot tell "not a member"
            ' from "lookup failed" except through the log.
            Log.AddText(String.Format("Error: {0}", ex), True, "IsMemberInGroup")
            Return False
        Finally
            If myAccountDirectorySearcher IsNot Nothing Then myAccountDirectorySearcher.Dispose()
            If myGroupDirectorySearcher IsNot Nothing Then myGroupDirectorySearcher.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Escapes the five characters that carry meaning in an LDAP search filter, so user input
    ''' matches literally. For example, "a*(b)" becomes "a\2a\28b\29". Null is returned as null, an
    ''' empty string comes back empty, and every other character is copied unchanged.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If

        Dim sb As New StringBuilder()
        ' Each character is handled once, in order, so the backslashes added by an escape are
        ' never escaped again.
        For Each ch As Char In value
            Select Case ch
                Case "\"c
                    sb.Append("\5c")
                Case "*"c
                    sb.Append("\2a")
                Case "("c
                    sb.Append("\28")
                Case ")"c
                    sb.Append("\29")
                Case ChrW(0)
                    sb.Append("\00")
                Case Else
                    sb.Append(ch)
            End Select
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Returns True if the user's security descriptor holds an explicit Deny rule for the Self SID
    ''' whose object type is the GUID in ext_right_ID. Only Self is checked, not Everyone, and the
    ''' first match ends the loop. Reading ObjectSecurity happens before the Try, so a failure there
    ''' reaches the caller, while an error while enumerating rules is logged and gives False.
    ''' </summary>
    Private Function GetUserCannotChangePassword(user As User) As Boolean
        Dim ext_right_ID = New Guid("AB721A53-1E2F-11D0-9819-00AA0040529B")

        Dim sd As ActiveDirectorySecurity = user.DirectoryEntry.ObjectSecurity
        Dim SelfSID = New SecurityIdentifier(WellKnownSidType.SelfSid, Nothing)

        Try
            ' Explicit rules only (includeExplicit True, includeInherited False), with identities
            ' as SecurityIdentifier so they can be compared with SelfSID directly.
            Dim listofrules = sd.GetAccessRules(True, False, GetType(SecurityIdentifier))
            For Each rule As ActiveDirectoryAccessRule In listofrules
                ' IsInherited is tested again on each rule, so an inherited rule is never counted
                ' even if one appears in the list.
                If rule.IsInherited = False AndAlso
                    rule.AccessControlType = AccessControlType.Deny AndAlso
                    rule.ObjectType = ext_right_ID AndAlso
                    rule.IdentityReference = SelfSID Then

                    Return True

                End If
            Next
        Catch ex As Exception
            Log.AddText(String.Format("Error checking 'Self' DENY ACL from user account: {0}", ex), True, "GetUserCannotChangePassword")
        End Try

        ' Reached when no rule matched or enumeration failed.
        Return False

    End Function

    ''' <summary>
    ''' Stores the key and, when it is not null or empty, inserts it at the front of _keys, so the
    ''' newest key is at index 0. There is no duplicate check: calling twice with the same key puts
    ''' it in _keys twice, and an empty key still replaces _symmetricKey but adds nothing to _keys.
    ''' </summary>
    Public Sub SetSymmetricKey(ByVal key As String)
        Log.AddHeader1("SetSymmetricKey")

        _symmetricKey = key

        If Not String.IsNullOrEmpty(_symmetricKey) Then
            _keys.Insert(0, _symmetricKey)
        End If

        Log.AddText("_symmetricKey Set", True, "SetSymmetricKey")

    End Sub

    ''' <summary>
    ''' Builds four rules for the ext_right_ID object type, an Allow and a Deny each for Self and
    ''' for Everyone, all with the same rights mask. It then swaps which pair is on the user's
    ''' descriptor according to user.UserCannotChangePasswordAD. Each remove or add sits in its own
    ''' Try, so one failure is logged and the remaining steps still run. Only sd is edited here.
    ''' </summary>
    Private Sub SetUserCannotChangePassword(user As User)
        Dim ext_right_ID = New Guid("AB721A53-1E2F-11D0-9819-00AA0040529B")

        Dim sd As ActiveDirectorySecurity = user.DirectoryEntry.ObjectSecurity
        Dim SelfSID = New SecurityIdentifier(WellKnownSidType.SelfSid, Nothing)
        Dim EveryoneSID = New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)

        ' The four rule constructions differ only in SID and AccessControlType. Keeping the masks
        ' identical lets RemoveAccessRule match a rule built by the opposite branch on an earlier
        ' call.
        Dim selfDenyRule = New ActiveDirectoryAccessRule(SelfSID,
                                                      ActiveDirectoryRights.DeleteTree Or
                                                      ActiveDirectoryRights.ExtendedRight Or
                                                      ActiveDirectoryRights.CreateChild Or
                                                      ActiveDirectoryRights.DeleteChild Or
                                                      ActiveDirectoryRights.ListChildren Or
                                                      ActiveDirectoryRights.ReadProperty Or
                                                      ActiveDirectoryRights.WriteProperty Or
                                                      ActiveDirectoryRights.Delete Or
                                                      ActiveDirectoryRights.ListObject Or
                                                      ActiveDirectoryRights.ReadControl Or
                                                      ActiveDirectoryRights.WriteOwner Or
                                                      ActiveDirectoryRights.GenericExecute Or
                                                      ActiveDirectoryRights.GenericWrite Or
                                                      ActiveDirectoryRights.GenericRead,
                                                      AccessControlType.Deny,
                                                      ext_right_ID)

        Dim selfAllowRule = New ActiveDirectoryAccessRule(SelfSID,
                                                      ActiveDirectoryRights.DeleteTree Or
                                                      ActiveDirectoryRights.ExtendedRight Or
                                                      ActiveDirectoryRights.CreateChild Or
                                                      ActiveDirectoryRights.DeleteChild Or
                                                      ActiveDirectoryRights.ListChildren Or
                                                      ActiveDirectoryRights.ReadProperty Or
                                                      ActiveDirectoryRights.WriteProperty Or
                                                      ActiveDirectoryRights.Delete Or
                                                      ActiveDirectoryRights.ListObject Or
                                                      ActiveDirectoryRights.ReadControl Or
                                                      ActiveDirectoryRights.WriteOwner Or
                                                      ActiveDirectoryRights.GenericExecute Or
                                                      ActiveDirectoryRights.GenericWrite Or
                                                      ActiveDirectoryRights.GenericRead,
                                                      AccessControlType.Allow,
                                                      ext_right_ID)

        Dim everyoneDenyRule = New ActiveDirectoryAccessRule(EveryoneSID,
                                                      ActiveDirectoryRights.DeleteTree Or
                                                      ActiveDirectoryRights.ExtendedRight Or
                                                      ActiveDirectoryRights.CreateChild Or
                                                      ActiveDirectoryRights.DeleteChild Or
                                                      ActiveDirectoryRights.ListChildren Or
                                                      ActiveDirectoryRights.ReadProperty Or
                                                      ActiveDirectoryRights.WriteProperty Or
                                                      ActiveDirectoryRights.Delete Or
                                                      ActiveDirectoryRights.ListObject Or
                                                      ActiveDirectoryRights.ReadControl Or
                                                      ActiveDirectoryRights.WriteOwner Or
                                                      ActiveDirectoryRights.GenericExecute Or
                                                      ActiveDirectoryRights.GenericWrite Or
                                                      ActiveDirectoryRights.GenericRead,
                                                      AccessControlType.Deny,
                                                      ext_right_ID)

        Dim everyoneAllowRule = New ActiveDirectoryAccessRule(EveryoneSID,
                                                      ActiveDirectoryRights.DeleteTree Or
                                                      ActiveDirectoryRights.ExtendedRight Or
                                                      ActiveDirectoryRights.CreateChild Or
                                                      ActiveDirectoryRights.DeleteChild Or
                                                      ActiveDirectoryRights.ListChildren Or
                                                      ActiveDirectoryRights.ReadProperty Or
                                                      ActiveDirectoryRights.WriteProperty Or
                                                      ActiveDirectoryRights.Delete Or
                                                      ActiveDirectoryRights.ListObject Or
                                                      ActiveDirectoryRights.ReadControl Or
                                                      ActiveDirectoryRights.WriteOwner Or
                                                      ActiveDirectoryRights.GenericExecute Or
                                                      ActiveDirectoryRights.GenericWrite Or
                                                      ActiveDirectoryRights.GenericRead,
                                                      AccessControlType.Allow,
                                                      ext_right_ID)

        ' True state: the Allow rules are removed first, then the Deny rules added, leaving only
        ' Deny entries for Self and Everyone on this object type.
        If user.UserCannotChangePasswordAD Then

            Try
                If selfAllowRule IsNot Nothing Then
                    sd.RemoveAccessRule(selfAllowRule)
                End If
            Catch ex As Exception
                Log.AddText(String.Format("Error removing 'Self' ACL to user account: {0}", ex),
                            True,
                            "SetUserCannotChangePassword")
            End Try

            Try
                If everyoneAllowRule IsNot Nothing Then
                    sd.RemoveAccessRule(everyoneAllowRule)
                End If
            Catch ex As Exception
                Log.AddText(String.Format("Error removing 'Everyone' ACL to user account: {0}", ex),
                            True,
                            "SetUserCannotChangePassword")
            End Try

            Try
                If selfDenyRule IsNot Nothing Then
                    sd.AddAccessRule(selfDenyRule)
                End If
            Catch ex As Exception
                Log.AddText(String.Format("Error adding 'Self' ACL from user account: {0}", ex),
                                    True,
                                    "SetUserCannotChangePassword")
            End Try

            Try
                If everyoneDenyRule IsNot Nothing Then
                    sd.AddAccessRule(everyoneDenyRule)
                End If
            Catch ex As Exception
                Log.AddText(String.Format("Error adding 'Everyone' ACL from user account: {0}", ex),
                            True,
                            "SetUserCannotChangePassword")
            End Try

        Else

            ' False state: the mirror order, removing the Deny rules and then adding the Allow
            ' rules.
            Try
                If selfDenyRule IsNot Nothing Then
                    sd.RemoveAccessRule(selfDenyRule)
                End If
            Catch ex As Exception
                Log.AddText(String.Format("Error removing 'Self' ACL from user account: {0}", ex),
                                    True,
                                    "SetUserCannotChangePassword")
            End Try

            Try
                If everyoneDenyRule IsNot Nothing Then
                    sd.RemoveAccessRule(everyoneDenyRule)
                End If
            Catch ex As Exception
                Log.AddText(String.Format("Error removing 'Everyone' ACL from user account: {0}", ex),
                            True,
                            "SetUserCannotChangePassword")
            End Try

            Try
                If selfAllowRule IsNot Nothing Then
                    sd.AddAccessRule(selfAllowRule)
                End If
            Catch ex As Exception
                Log.AddText(String.Format("Error adding 'Self' ACL to user account: {0}", ex),
                            True,
                            "SetUserCannotChangePassword")
            End Try

            Try
                If everyoneAllowRule IsNot Nothing Then
                    sd.AddAccessRule(everyoneAllowRule)
                End If
            Catch ex As Exception
                Log.AddText(String.Format("Error adding 'Everyone' ACL to user account: {0}", ex),
                                    True,
                                    "SetUserCannotChangePassword")
            End Try

            ' Logged only in this branch. The True branch writes no success line.
            Log.AddText(String.Format("'User cannot change password' removed from account: {0}", user),
                        True,
                        "SetUserCannotChangePassword")

        End If


    End Sub

#End Region


#Region " Nested Public methods "


    ''' <summary>
    ''' Tests whether the current credentials can write to the domain: it finds the System container
    ''' through a searcher for TestDomain, creates a container under it named by a new GUID, commits
    ''' it, deletes it and commits again. Progress and errors are written both to Log and to
    ''' outputLog, which is the caller's user-facing text. outputLog must not be Nothing, because it
    ''' is written before the Try.
    ''' </summary>
    Private Function TestDomainDirectoryAdminUnhandled(ByVal TestDomain As String,
                                           ByVal outputLog As StringBuilder) As Boolean
        Log.AddHeader2("TestDomainDirectoryAdminUnhandled")

        Log.AddText("Received Values            TestDomain: " & TestDomain, True, "TestDomainDirectoryAdminUnhandled")
        Log.AddText("                           log exists: " & (outputLog IsNot Nothing).ToString, True, "TestDomainDirectoryAdminUnhandled")

        Dim SystemContainer As DirectoryEntry = Nothing

        Dim result As Boolean

        Dim PrimaryDomainName As String = String.Empty

        ' Runs outside any Try, so a Nothing outputLog throws to the caller even though the
        ' previous line logged whether it exists.
        outputLog.AppendLine()
        outputLog.AppendLine("- Checking rights in directory...")
        Log.AddText("Checking rights in directory...", True, "TestDomainDirectoryAdminUnhandled")

        Try
            ' The searcher is scoped to TestDomain, but PrimaryDomainName, read from the manager
            ' on the next line, is what the log and the access-denied advice show.
            Using domainSearcher As DirectorySearcher = _domainControllerManager.GetDomainSearcher(TestDomain, "")

                PrimaryDomainName = _domainControllerManager.PrimaryDomainName
                Log.AddText(String.Format("Setting up searcher in domain: {0}", PrimaryDomainName), True, "TestDomainDirectoryAdminUnhandled")

                domainSearcher.SearchScope = SearchScope.Subtree
                domainSearcher.PropertyNamesOnly = True
                ' Filters for a container whose CN is "System"; FindOne returns the first match in
                ' subtree order.
                domainSearcher.Filter = "(&(objectClass=container)(CN=System))"

                ' If nothing matches, FindOne returns Nothing and GetDirectoryEntry throws. That
                ' lands in the Catch below and reports the container as not found.
                Dim searchresult As SearchResult = domainSearcher.FindOne
                Log.AddText("System Container found", True, "TestDomainDirectoryAdminUnhandled")
                SystemContainer = searchresult.GetDirectoryEntry
                Log.AddText("Directory Entry obtained", True, "TestDomainDirectoryAdminUnhandled")

            End Using


        Catch ex As Exception
            ' Only the message goes to outputLog, while the full exception goes to Log.
            ' SystemContainer stays Nothing, so the write test below is skipped.
            outputLog.AppendLine(String.Format("  Unable to locate the System Container.{0}" &
                                                  "  Error: {1}",
                                                  vbNewLine,
                                                  ex.Message))
            Log.AddText(String.Format("Unable to locate the System Container: {0}", ex), True, "TestDomainDirectoryAdminUnhandled")
            result = False

        End Try

        ' A missing container ends the test with False, without trying to write.
        If SystemContainer Is Nothing Then
            Log.AddText("System Container is Nothing", True, "TestDomainDirectoryAdminUnhandled")
            result = False
        Else

            Try
                ' A fresh GUID for the CN avoids colliding with an existing child of the System
                ' container.
                Dim name As String = Guid.NewGuid.ToString
                Using test As DirectoryEntry = SystemContainer.Children.Add(String.Format("CN={0}", name),
                                                                            "container")
                    Log.AddText(String.Format("Creating test object: {0}", test.Path), True, "TestDomainDirectoryAdminUnhandled")
                    ' The first commit creates the object in the directory, which is the actual
                    ' rights check. A denial here raises the UnauthorizedAccessException handled
                    ' below.
                    test.CommitChanges()
                    ' DeleteTree removes the new container and anything under it, and the second
                    ' commit finishes the removal.
                    test.DeleteTree()
                    Log.AddText("Deleting test object.", True, "TestDomainDirectoryAdminUnhandled")
                    test.CommitChanges()
                End Using

                outputLog.AppendLine("  Done.")
                Log.AddText("Test Done", True, "TestDomainDirectoryAdminUnhandled")
                result = True

            Catch ex As UnauthorizedAccessException
                ' Access denied is reported with advice naming PrimaryDomainName, the one case
                ' where the user is told which domain needs rights.
                outputLog.AppendLine(String.Format("  Error: {0}{1}" &
                                                   "  Please try again with Domain Admin rights in the {2} domain.",
                                                   ex.Message,
                                                   vbNewLine,
                                                   PrimaryDomainName))
                Log.AddText(String.Format("  UnauthorizedAccessException Error: {0}", ex), True, "TestDomainDirectoryAdminUnhandled")
                result = False

            Catch ex As InvalidOperationException
                outputLog.AppendLine(String.Format("  Error: {0}", ex.Message))
                Log.AddText(String.Format("  InvalidOperationException Error: {0}", ex), True, "TestDomainDirectoryAdminUnhandled")
                result = False

            Catch ex As Exception
                outputLog.AppendLine(String.Format("  Error: {0}{1}", ex.Message, vbNewLine))
                Log.AddText(String.Format("  Error: {0}", ex), True, "TestDomainDirectoryAdminUnhandled")
                result = False

            End Try

        End If

        ' The entry from GetDirectoryEntry is disposed on every path, and the searcher's Using
        ' block has already ended.
        If SystemContainer IsNot Nothing Then SystemContainer.Dispose()

        Log.AddText(String.Format("Return: {0}", result), True, "TestDomainDirectoryAdminUnhandled")

        Return result

    End Function

    ''' <summary>
    ''' Returns "&lt;NetBIOS domain&gt;\&lt;cn&gt;" for the object with the given GUID, with no
    ''' exception handling. A search error, or a search that finds nothing (a null result), reaches
    ''' the caller. Unlike GetSamGroupNameFromGUID, it returns the common name rather than
    ''' sAMAccountName and derives the domain from the result's Path rather than from its
    ''' distinguishedName.
    ''' </summary>
    Private Function GetDomainAndCommonNameFromGUIDUnhandled(ByVal guid As Guid,
                                                             ByVal scope As ActiveDirectoryConnection.TargetScope) As String

        Log.AddHeader2("GetDomainAndCommonNameFromGUIDUnhandled")

        Dim result As String = String.Empty

        ' Only "cn" is added to PropertiesToLoad, since the domain comes from searchresult.Path,
        ' which needs no attribute.
        Using mySearcher As DirectorySearcher = GetDirectorySearcherFromGUID(guid, scope)
            mySearcher.PropertiesToLoad.Add("cn")

            Log.AddText("Searching for Directory Entry", True, "GetDomainAndCommonNameFromGUIDUnhandled")
            Dim searchresult As SearchResult = mySearcher.FindOne

            ' The first cn value is taken. A result without cn throws here and propagates.
            Dim cn As String = searchresult.Properties("cn")(0).ToString

            Log.AddText(String.Format("CN: {0}", cn), True, "GetDomainAndCommonNameFromGUIDUnhandled")

            ' The path is passed as returned, without the "/" escaping that
            ' GetSamGroupNameFromGUID applies to its DN.
            Dim DNSname As String = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(searchresult.Path)

            Log.AddText(String.Format("DNSname: {0}", DNSname), True, "GetDomainAndCommonNameFromGUIDUnhandled")

            Dim NBdomain As String = _domainControllerManager.GetNetBiosDomainNameFromDns(DNSname)

            Log.AddText(String.Format("NetBIOSname: {0}", NBdomain), True, "GetDomainAndCommonNameFromGUIDUnhandled")

            ' Joined with a single backslash. For example, NetBIOS "DOM" and cn "Sales" give
            ' "DOM\Sales".
            result = String.Format("{0}\{1}",
                        NBdomain,
                        cn)
        End Using

        Log.AddText(String.Format("Returning: {0}", result), True, "GetDomainAndCommonNameFromGUIDUnhandled")

        Return result
    End Function

#End Region

#End Region

End Class
