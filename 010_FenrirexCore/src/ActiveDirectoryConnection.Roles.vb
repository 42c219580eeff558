' Manages role membership in Active Directory for this connection: it removes an account from a
' role's group, lists a role's members in several shapes, resolves the Security Identifier of a
' role's group, and checks whether a Windows identity belongs to a role. GetRoleDirectoryEntry and
' GetRoleDirectorySearcher map a role to its group. GetGroupMembers and
' GetGroupMemberDistinguishedNames pull out the members. The lookup methods share one shape: a
' first attempt, then a single retry after a COMException, with _domainControllerManager.Reset()
' called in between. Any other exception, or any failure on the retry, becomes an
' ActiveDirectoryOperationException. IsIdentityInRole depends on GetRoleSID, which uses a
' well-known SID for EnterpriseDomainControllers and reads objectSid from the role's group for
' every other role.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Runtime.InteropServices
Imports System.Security.Principal

Partial Public Class ActiveDirectoryConnection
    Inherits AbstractConnection

#Region "GetRolesInADAccount"

    ''' <summary>
    ''' Removes the account with the given path from the group of the Role specified.
    ''' </summary>
    ''' <param name="directPath">The path of the account to remove.</param>
    ''' <param name="role">The role to remove the account from.</param>
    Public Overrides Sub RemoveAccountFromRole(ByVal directPath As String, ByVal role As Roles)
        Log.AddHeader1("RemoveAccountFromRole")
        Log.AddText("Received Values            directPath: " & directPath, True, "RemoveAccountFromRole")
        Log.AddText("                                 role: " & role.ToString, True, "RemoveAccountFromRole")
        ' An empty or Nothing path is rejected before any directory object is opened, so no role
        ' entry is created or disposed on that path.
        If String.IsNullOrEmpty(directPath) Then
            Log.AddText("Throwing ApplicationException", True, "RemoveAccountFromRole")
            Throw New ApplicationException("Unable to remove user from role as no DirectPath was specified.")
        End If
        Log.AddText("Calling GetRoleDirectoryEntry", True, "RemoveAccountFromRole")
        ' The Using block disposes the role's group entry whether the removal returns normally or
        ' the catch block throws.
        Using roleEntry As DirectoryEntry = GetRoleDirectoryEntry(role)
            Try
                Log.AddText("Invoke Remove", True, "RemoveAccountFromRole")
                ' Invoke calls the group object's native "Remove" method with the account path as
                ' its only argument. Unlike the lookup methods, this call is never retried after a
                ' COMException.
                roleEntry.Invoke("Remove", New Object() {directPath})
                Log.AddText("Invoke complete", True, "RemoveAccountFromRole")
                Return
            Catch ex As Exception
                Log.AddText("Error: " & ex.ToString, True, "RemoveAccountFromRole")
                Log.AddText("Throwing ApplicationException", True, "RemoveAccountFromRole")
                ' The caught exception is not passed on as an inner exception. Its detail survives
                ' only in the log written just above, and callers see only this fixed message.
                Throw New ApplicationException("The selected account cannot be removed.")
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Returns the e-mail details of the members of the Role specified.
    ''' </summary>
    ''' <param name="role">The role to query.</param>
    Public Overrides Function GetUserEmailDetailsInRole(ByVal role As Roles) As List(Of Tuple(Of String, String, String, String, String))
        Log.AddHeader1("GetUserEmailDetailsInRole")
        Log.AddText("Received Values                  role: " & role.ToString, True, "GetUserEmailDetailsInRole")
        Dim result As List(Of Tuple(Of String, String, String, String, String)) = Nothing
        Dim retryRequired As Boolean
        Dim searcher As DirectorySearcher
        Try
            Log.AddText("Calling GetRoleDirectorySearcher", True, "GetUserEmailDetailsInRole")
            ' GetRoleDirectorySearcher is inside the Try, so a COMException raised while building
            ' the searcher also triggers the retry, not just one raised during the member query.
            searcher = GetRoleDirectorySearcher(role)
            Log.AddText("Calling GetGroupMembers", True, "GetUserEmailDetailsInRole")
            ' This call differs from the one in GetUserDetailsInRole only in the MemberTypes value
            ' (Emails here, Users there). Every other argument is passed unchanged.
            result = GetGroupMembers(searcher, True, False, MemberTypes.Emails, True, "")
        Catch ex As System.Runtime.InteropServices.COMException
            Log.AddText("Error: " & ex.ToString, True, "GetUserEmailDetailsInRole")
            retryRequired = True
        Catch ex As Exception
            Log.AddText("Unable to retrieve accounts in role from Active Directory: " & ex.ToString, True, "GetUserEmailDetailsInRole")
            Log.AddText("Throwing ActiveDirectoryOperationException", True, "GetUserEmailDetailsInRole")
            Throw New ActiveDirectoryOperationException("Unable to retrieve accounts in role from Active Directory: " & ex.Message, ex)
        End Try
        Log.AddText("retry: " & CStr(retryRequired), True, "GetUserEmailDetailsInRole")
        If retryRequired Then
            Log.AddText("Calling ResetCurrentServerNames", True, "GetUserEmailDetailsInRole")
            ' The reset has to run before the searcher is rebuilt, so the second searcher is
            ' created after the reset. The searcher from the first attempt is discarded, not
            ' reused.
            _domainControllerManager.Reset()
            Log.AddText("Current server names have been reset", True, "GetUserEmailDetailsInRole")
            Try
                Log.AddText("Calling GetRoleDirectorySearcher attempt #2", True, "GetUserEmailDetailsInRole")
                searcher = GetRoleDirectorySearcher(role)
                Log.AddText("Calling GetGroupMembers attempt #2", True, "GetUserEmailDetailsInRole")
                result = GetGroupMembers(searcher, True, False, MemberTypes.Emails, True, "")
            Catch ex As Exception
                Log.AddText("Error: " & ex.ToString, True, "GetUserEmailDetailsInRole")
                Throw New ActiveDirectoryOperationException("Unable to retrieve accounts in role from Active Directory after two attempts: " & ex.Message, ex)
            End Try
        End If
        Log.AddText("Returning Role Users Array", True, "GetUserEmailDetailsInRole")
        Return result
    End Function

    ''' <summary>
    ''' Returns the user details of the members of the Role specified.
    ''' </summary>
    ''' <param name="role">The role to query.</param>
    Public Overrides Function GetUserDetailsInRole(ByVal role As Roles) As List(Of Tuple(Of String, String, String, String, String))
        Log.AddHeader1("GetUserDetailsInRole")
        Log.AddText("Received Values                  role: " & role.ToString, True, "GetUserDetailsInRole")
        Dim result As List(Of Tuple(Of String, String, String, String, String)) = Nothing
        Dim retryRequired As Boolean
        Dim searcher As DirectorySearcher
        Try
            Log.AddText("Calling GetRoleDirectorySearcher", True, "GetUserDetailsInRole")
            searcher = GetRoleDirectorySearcher(role)
            Log.AddText("Calling GetGroupMembers", True, "GetUserDetailsInRole")
            ' Same pattern as GetUserEmailDetailsInRole, but MemberTypes.Users selects the member
            ' details returned.
            result = GetGroupMembers(searcher, True, False, MemberTypes.Users, True, "")
        Catch ex As System.Runtime.InteropServices.COMException
            Log.AddText("Error: " & ex.ToString, True, "GetUserDetailsInRole")
            retryRequired = True
        Catch ex As Exception
            Log.AddText("Unable to retrieve accounts in role from Active Directory: " & ex.ToString, True, "GetUserDetailsInRole")
            Log.AddText("Throwing ActiveDirectoryOperationException", True, "GetUserDetailsInRole")
            Throw New ActiveDirectoryOperationException("Unable to retrieve accounts in role from Active Directory: " & ex.Message, ex)
        End Try
        Log.AddText("retry: " & CStr(retryRequired), True, "GetUserDetailsInRole")
        If retryRequired Then
            Log.AddText("Calling ResetCurrentServerNames", True, "GetUserDetailsInRole")
            _domainControllerManager.Reset()
            Log.AddText("Current server names have been reset", True, "GetUserDetailsInRole")
            Try
                Log.AddText("Calling GetRoleDirectorySearcher attempt #2", True, "GetUserDetailsInRole")
                searcher = GetRoleDirectorySearcher(role)
                Log.AddText("Calling GetGroupMembers attempt #2", True, "GetUserDetailsInRole")
                result = GetGroupMembers(searcher, True, False, MemberTypes.Users, True, "")
            Catch ex As Exception
                Log.AddText("Error: " & ex.ToString, True, "GetUserDetailsInRole")
                Throw New ActiveDirectoryOperationException("Unable to retrieve accounts in role from Active Directory after two attempts: " & ex.Message, ex)
            End Try
        End If
        Log.AddText("Returning Role Users Array", True, "GetUserDetailsInRole")
        Return result
    End Function

    ''' <summary>
    ''' Returns the e-mail addresses of the members of the Role specified.
    ''' </summary>
    ''' <param name="role">The role to query.</param>
    Public Overrides Function GetEmailAddressesInRole(ByVal role As Roles) As List(Of String)
        Log.AddHeader1("GetEmailAddressesInRole")
        Log.AddText("Received Values                  role: " & role.ToString, True, "GetEmailAddressesInRole")
        Log.AddText("Calling GetUserEmailDetailsInRole()", True, "GetEmailAddressesInRole")
        ' The tuples come from GetUserEmailDetailsInRole, so this method gets that method's single
        ' retry and its ActiveDirectoryOperationException on failure. Nothing is caught here.
        Dim details As List(Of Tuple(Of String, String, String, String, String)) = GetUserEmailDetailsInRole(role)
        Dim result As New List(Of String)
        Log.AddText("Converting data in memory", True, "GetEmailAddressesInRole")
        For Each item As Tuple(Of String, String, String, String, String) In details
            ' Only Item2 of each tuple is kept. Member order and any duplicates are preserved, and
            ' an empty member list gives an empty result.
            result.Add(item.Item2)
        Next
        Log.AddText("Returning values", True, "GetEmailAddressesInRole")
        Return result
    End Function

    ''' <summary>
    ''' Returns the distinguished names of the members of the Role specified.
    ''' </summary>
    ''' <param name="role">The role to query.</param>
    Public Overrides Function GetDistinguishedNamesInRole(ByVal role As Roles) As List(Of String)
        Log.AddHeader1("GetDistinguishedNamesInRole")
        Log.AddText("Received Values                  role: " & role.ToString, True, "GetDistinguishedNamesInRole")
        Dim result As List(Of String) = Nothing
        Dim retryRequired As Boolean
        Dim searcher As DirectorySearcher
        Try
            Log.AddText("Calling GetRoleDirectorySearcher", True, "GetDistinguishedNamesInRole")
            searcher = GetRoleDirectorySearcher(role)
            ' When no searcher is found for the role, the method returns an empty list and does
            ' not report an error. GetRoleSID treats the same case as a failure.
            If searcher Is Nothing Then
                Log.AddText("No searcher was found", True, "GetDistinguishedNamesInRole")
                result = New List(Of String)
            Else
                Log.AddText("Calling GetGroupMemberDistinguishedNames", True, "GetDistinguishedNamesInRole")
                ' Distinguished names come from a separate helper rather than from
                ' GetGroupMembers. The arguments mirror the user-detail call, apart from that
                ' call's extra Boolean.
                result = GetGroupMemberDistinguishedNames(searcher, True, False, MemberTypes.Users, "")
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            Log.AddText("Error: " & ex.ToString, True, "GetDistinguishedNamesInRole")
            retryRequired = True
        Catch ex As Exception
            Log.AddText("Unable to retrieve accounts in role from Active Directory: " & ex.ToString, True, "GetDistinguishedNamesInRole")
            Log.AddText("Throwing ActiveDirectoryOperationException", True, "GetDistinguishedNamesInRole")
            Throw New ActiveDirectoryOperationException("Unable to retrieve accounts in role from Active Directory: " & ex.Message, ex)
        End Try
        Log.AddText("retry: " & CStr(retryRequired), True, "GetDistinguishedNamesInRole")
        If retryRequired Then
            Log.AddText("Calling ResetCurrentServerNames", True, "GetDistinguishedNamesInRole")
            _domainControllerManager.Reset()
            Log.AddText("Current server names have been reset", True, "GetDistinguishedNamesInRole")
            Try
                Log.AddText("Calling GetRoleDirectorySearcher attempt #2", True, "GetDistinguishedNamesInRole")
                searcher = GetRoleDirectorySearcher(role)
                ' The retry applies the same rule as the first attempt: a missing searcher still
                ' gives an empty list, not an exception.
                If searcher Is Nothing Then
                    Log.AddText("No searcher was found", True, "GetDistinguishedNamesInRole")
                    result = New List(Of String)
                Else
                    Log.AddText("Calling GetGroupMemberDistinguishedNames attempt #2", True, "GetDistinguishedNamesInRole")
                    result = GetGroupMemberDistinguishedNames(searcher, True, False, MemberTypes.Users, "")
                End If
            Catch ex As Exception
                Log.AddText("Error: " & ex.ToString, True, "GetDistinguishedNamesInRole")
                Throw New ActiveDirectoryOperationException("Unable to retrieve accounts in role from Active Directory after two attempts: " & ex.Message, ex)
            End Try
        End If
        Log.AddText("Returning Role Users Array", True, "GetDistinguishedNamesInRole")
        Return result
    End Function

    ''' <summary>
    ''' Returns the Security Identifier of the group behind the Role specified.
    ''' </summary>
    ''' <param name="role">The role to look up.</param>
    Private Function GetRoleSID(ByVal role As Roles) As SecurityIdentifier
        Log.AddHeader2("GetRoleSID")
        Log.AddText("Received Values                  role: " & role.ToString, True, "GetRoleSID")
        Log.AddText("Creating Role Security Identifier", True, "GetRoleSID")
        Dim result As SecurityIdentifier
        ' EnterpriseDomainControllers needs no directory query. Its SID comes from the well-known
        ' SID type with Nothing as the domain SID, because this well-known SID does not belong to
        ' any domain.
        If role = Roles.EnterpriseDomainControllers Then
            result = New SecurityIdentifier(WellKnownSidType.EnterpriseControllersSid, Nothing)
        Else
            ' A role with no searcher is reported as an error here, unlike
            ' GetDistinguishedNamesInRole.
            Dim searcher As DirectorySearcher = GetRoleDirectorySearcher(role)
            If searcher Is Nothing Then
                Log.AddText("No searcher was found", True, "GetRoleSID")
                Throw New ActiveDirectoryOperationException("Unable to find the group for role " & role.ToString & " in Active Directory.")
            End If
            ' Adding objectSid to PropertiesToLoad changes the searcher returned by
            ' GetRoleDirectorySearcher. The search result then includes the SID bytes read below.
            searcher.PropertiesToLoad.Add("objectSid")
            Log.AddText("Performing search for group", True, "GetRoleSID")
            ' FindOne returns only the first matching group. A Nothing result means the role's
            ' group does not exist, which is reported as an ActiveDirectoryOperationException.
            Dim searchResult As SearchResult = searcher.FindOne()
            If searchResult Is Nothing Then
                Log.AddText("No group was found", True, "GetRoleSID")
                Throw New ActiveDirectoryOperationException("Unable to find the group for role " & role.ToString & " in Active Directory.")
            End If
            Log.AddText("Getting objectSid", True, "GetRoleSID")
            ' The first value of objectSid is cast to a byte array, which holds the binary form of
            ' the group's SID.
            Dim sidBytes As Byte() = CType(searchResult.Properties("objectSid")(0), Byte())
            Log.AddText("objectSid size: {0} bytes", sidBytes, True, "GetRoleSID")
            ' The bytes are converted to the string SID form and then parsed by the
            ' SecurityIdentifier constructor. The constructor throws if the string is not a valid
            ' SID.
            Dim sidString As String = ActiveDirectoryTools.ConvertByteToStringSid(sidBytes)
            Log.AddText("sidString: " & sidString, True, "GetRoleSID")
            result = New SecurityIdentifier(sidString)
        End If
        Log.AddText("Returning Role SecurityIdentifier", True, "GetRoleSID")
        Return result
    End Function

    ''' <summary>
    ''' Indicates whether the identity provided exists in the Role specified.
    ''' </summary>
    ''' <param name="identity">The identity to check for role membership on.</param>
    Public Overrides Function IsIdentityInRole(ByVal role As Roles, ByVal identity As IIdentity) As Boolean
        Log.AddHeader1("IsIdentityInRole")
        Log.AddText("Received Values                  role: " & CStr(role.ToString), True, "IsIdentityInRole")
        ' A Nothing identity returns False without touching the directory or writing to the event
        ' log.
        If identity Is Nothing Then
            Log.AddText("                             identity: Nothing", True, "IsIdentityInRole")
            Log.AddText("Identity provided was nothing. Return False.", True, "IsIdentityInRole")
            Return False
        End If
        Log.AddText("                        identity name: " & identity.Name, True, "IsIdentityInRole")

        Dim iw As WindowsIdentity
        Try
            Log.AddText("Converting identity to Windows Identity.", True, "IsIdentityInRole")
            ' CType throws when the identity is not a WindowsIdentity, for example a generic
            ' identity. That case writes event 2808 at Error level and returns False instead of
            ' throwing.
            iw = CType(identity, WindowsIdentity)
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexAD, "Unable to convert the identity " & CStr(identity.Name) & " to a Windows Identity." & vbCrLf & CStr(ex.Message), EventLogEntryType.Error, 2808)
            Log.AddText("Error converting identity " & CStr(identity.Name) & " to a Windows Identity. " & ex.ToString, True, "IsIdentityInRole")
            Log.AddText("Return False", True, "IsIdentityInRole")
            Return False
        End Try

        ' A name ending in "$" is treated as a computer account. EnterpriseDomainControllers
        ' accepts only such names, and every other role rejects them. For example,
        ' "DOMAIN\HOST01$" can pass only for EnterpriseDomainControllers, while "DOMAIN\jsmith"
        ' can pass only for the other roles.
        If role = Roles.EnterpriseDomainControllers Then ' Here we are dealing with a SID specific which cannod be derived using an OS operation
            If iw.Name.Substring(iw.Name.Length - 1, 1) = "$" Then
                Log.AddText("Working with a computer account: " & CStr(iw.Name), True, "IsIdentityInRole")
            Else
                Log.AddText("User account detected which is not valid for this role. Return False.", True, "IsIdentityInRole")
                Return False
            End If
        Else
            ' A rejected computer account logs a blank line before returning False. Otherwise this
            ' branch mirrors the EnterpriseDomainControllers branch above.
            If iw.Name.Substring(iw.Name.Length - 1, 1) = "$" Then
                Log.AddText("Computer account detected which is not valid for this role. Return False.", True, "IsIdentityInRole")
                Log.AddLineBlank()
                Return False
            Else
                Log.AddText("Working with a user account: " & CStr(iw.Name), True, "IsIdentityInRole")
            End If
        End If
        Dim wp As WindowsPrincipal
        Try
            Log.AddText("Creating Windows Principal", True, "IsIdentityInRole")
            ' Failing to build the principal is logged as event 2819 at Warning level and returns
            ' False rather than throwing.
            wp = New WindowsPrincipal(iw)
        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexAD, "Unable to access the Windows Principal for " & CStr(iw.Name) & "." & vbCrLf & CStr(ex.Message), EventLogEntryType.Warning, 2819)
            Log.AddText("Error: " & ex.ToString, True, "IsIdentityInRole")
            Log.AddText("Return False", True, "IsIdentityInRole")
            Return False
        End Try

        ' GetRoleSID is called outside any Try, so a missing group or a directory failure escapes
        ' IsIdentityInRole as an exception instead of becoming False.
        Dim sid As System.Security.Principal.SecurityIdentifier = GetRoleSID(role)

        Dim result As Boolean
        Try
            ' Membership holds if the identity carries a GroupSid claim whose value equals the
            ' role SID, or if the principal reports the SID through IsInRole. OrElse skips
            ' IsInRole once the claim matches. If either call throws, result keeps its default of
            ' False.
            result = iw.HasClaim(System.Security.Claims.ClaimTypes.GroupSid, sid.Value) OrElse wp.IsInRole(sid)
        Catch ex As Exception
            ' The same event id 2819 is used here as for the principal creation failure, so the
            ' message text is the only thing that tells the two apart in the event log.
            EventLog.WriteEntry(EventLogs.FenrirexAD, "Unable to access the Windows Principal for the role " & CStr(role.ToString) & "." & vbCrLf & CStr(ex.Message), EventLogEntryType.Warning, 2819)
            Log.AddText("Error: " & ex.ToString, True, "IsIdentityInRole")
        End Try

        Log.AddText("Return " & CStr(result), True, "IsIdentityInRole")
        Return result
    End Function

#End Region

#Region "GetUsersLegacySchema"

    ''' <summary>
    ''' Returns a two dimensional array containing user information.
    ''' </summary>
    ''' <param name="domain">The domain to query.</param>
    Public Function GetUsersLegacySchema(ByVal domain As String) As String(,)
        ' Public but not Overrides, so it can be reached only through this class. It wraps
        ' GetUsersLegacySchemaUnhandled in the same single-retry pattern and returns that method's
        ' two-dimensional array as it is.
        Log.AddHeader1("GetUsersLegacySchema")
        Log.AddText("Received Values                domain: " & domain, True, "GetUsersLegacySchema")
        Dim retryRequired As Boolean
        Dim result(,) As String = Nothing
        Try
            Log.AddText("Calling GetUsersLegacySchemaUnhandled", True, "GetUsersLegacySchema")
            result = GetUsersLegacySchemaUnhandled(domain)
        Catch ex As System.Runtime.InteropServices.COMException
            Log.AddText("Error: " & ex.ToString, True, "GetUsersLegacySchema")
            retryRequired = True
        Catch ex As Exception
            Log.AddText("Error: " & CStr(ex.ToString), True, "GetUsersLegacySchema")
            Throw New ActiveDirectoryOperationException("Unable to retrieve users from Active Directory: " & CStr(ex.Message), ex)
        End Try
        Log.AddText("retry: " & CStr(retryRequired), True, "GetUsersLegacySchema")
        If retryRequired Then
            Log.AddText("Calling ResetCurrentServerNames", True, "GetUsersLegacySchema")
            ' Resetting the domain controller manager before the second call lets
            ' GetUsersLegacySchemaUnhandled start again from fresh server state rather than the
            ' state that failed.
            _domainControllerManager.Reset()
            Log.AddText("Current server names have been reset", True, "GetUsersLegacySchema")
            Try
                Log.AddText("Calling GetUsersLegacySchemaUnhandled attempt #2", True, "GetUsersLegacySchema")
                result = GetUsersLegacySchemaUnhandled(domain)
            Catch ex As Exception
                Log.AddText("Error: " & CStr(ex.ToString), True, "GetUsersLegacySchema")
                Throw New ActiveDirectoryOperationException("Unable to retrieve users from Active Directory after two attempts: " & CStr(ex.Message), ex)
            End Try
        End If
        Log.AddText("Returning Users Array for Schema v6", True, "GetUsersLegacySchema")
        Return result
    End Function

#End Region

#Region "UserProperty"


    ''' <summary>
    ''' Attribute and value default to empty strings and are passed unchanged to
    ''' GetUserDirectoryEntryUnhandled on both attempts. The returned DirectoryEntry is not disposed
    ''' here, so disposing it falls to the caller.
    ''' </summary>
    Public Overrides Function GetUserDirectoryEntry(user As User, Optional attribute As String = "", Optional value As String = "") As DirectoryEntry
        Log.AddHeader1("GetUserDirectoryEntry")
        ' Only whether a user object was supplied is logged, not its contents. A Nothing user
        ' still reaches GetUserDirectoryEntryUnhandled, which decides how to handle it.
        Log.AddText("Received Values    user object exists: " & CStr((Not (user Is Nothing))), True, "GetUserDirectoryEntry")
        Log.AddText("                            attribute: " & attribute, True, "GetUserDirectoryEntry")
        Log.AddText("                                value: " & value, True, "GetUserDirectoryEntry")
        Dim retryRequired As Boolean
        Dim result As DirectoryEntry = Nothing
        Try
            Log.AddText("Calling GetUserDirectoryEntryUnhandled", True, "GetUserDirectoryEntry")
            result = GetUserDirectoryEntryUnhandled(user, attribute, value)
        Catch ex As System.Runtime.InteropServices.COMException
            Log.AddText("Error: " & CStr(ex.ToString), True, "GetUserDirectoryEntry")
            retryRequired = True
        Catch ex As Exception
            Log.AddText("Unable to retrieve user Directory Entry from Active Directory: " & CStr(ex.ToString), True, "GetUserDirectoryEntry")
            Log.AddText("Throwing ActiveDirectoryOperationException", True, "GetUserDirectoryEntry")
            Throw New ActiveDirectoryOperationException("Unable to retrieve user Directory Entry from Active Directory: " & CStr(ex.Message), ex)
        End Try
        Log.AddText("retry: " & CStr(retryRequired), True, "GetUserDirectoryEntry")
        If retryRequired Then
            Log.AddText("Calling ResetCurrentServerNames", True, "GetUserDirectoryEntry")
            ' The reset runs only after a COMException, so a normal call never disturbs the shared
            ' domain controller state.
            _domainControllerManager.Reset()
            Log.AddText("Current server names have been reset", True, "GetUserDirectoryEntry")
            Try
                Log.AddText("Calling GetUserDirectoryEntryUnhandled attempt #2", True, "GetUserDirectoryEntry")
                result = GetUserDirectoryEntryUnhandled(user, attribute, value)
            Catch ex As Exception
                Log.AddText("Error: " & CStr(ex.ToString), True, "GetUserDirectoryEntry")
                Throw New ActiveDirectoryOperationException("Unable to retrieve user Directory Entry from Active Directory after two attempts: " & CStr(ex.Message), ex)
            End Try
        End If
        Log.AddText("Returning the user directory entry", True, "GetUserDirectoryEntry")
        Return result
    End Function


#End Region

End Class
