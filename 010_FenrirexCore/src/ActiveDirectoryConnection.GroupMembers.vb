Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.IO
Imports System.Security.Principal

Partial Public Class ActiveDirectoryConnection
    Inherits AbstractConnection

#Region "Methods"

#Region "Group Membership and Traversial"

    ''' <summary>
    ''' Return a list of distinguishedNames for all members of the given group. 
    ''' </summary>
    ''' <param name="groupSearcher">The DirectorySearcher of the group to retrieve members of.</param>
    ''' <param name="nested">Specifies if nested groups should be expanded or not.</param>
    ''' <param name="searchPrimaryGroupID">Specifies if members of other groups which have this group set as their primary group should be included</param>
    ''' <param name="includeTypes">Specifies the member types to retrieve. Users only, Computers only, or Users and Computers</param>
    ''' <returns>A generic list of strings</returns>
    '''<category>ActiveDirectoryConnection Methods</category>
    Private Function GetGroupMemberDistinguishedNames(ByVal groupSearcher As DirectorySearcher,
                                                      ByVal nested As Boolean,
                                                      ByVal searchPrimaryGroupID As Boolean,
                                                      ByVal includeTypes As MemberTypes,
                                                      Optional ByVal filterDN As String = "") As Generic.List(Of String)

        Log.AddHeader1("GetGroupMemberDistinguishedNames")

        If groupSearcher Is Nothing Then
            Log.AddText("Received Values         groupSearcher: Nothing", True, "GetGroupMemberDistinguishedNames")
            Throw New ArgumentNullException("No group DirectorySearcher was provided.")
        Else
            Log.AddText("Received Values          group Filter: " & groupSearcher.Filter, True, "GetGroupMemberDistinguishedNames")
        End If
        Log.AddText("                               nested: " & nested.ToString, True, "GetGroupMemberDistinguishedNames")
        Log.AddText("                 searchPrimaryGroupID: " & searchPrimaryGroupID.ToString, True, "GetGroupMemberDistinguishedNames")
        Log.AddText("                         includeTypes: " & includeTypes.ToString, True, "GetGroupMemberDistinguishedNames")
        Log.AddText("                             filterDN: " & filterDN, True, "GetGroupMemberDistinguishedNames")


        ' With user details off, only the last tuple field is filled.
        Log.AddText("Calling GetGroupMembers without user details", True, "GetGroupMemberDistinguishedNames")
        ' get all members
        Dim members As Generic.List(Of Tuple(Of String, String, String, String, String)) = GetGroupMembers(groupSearcher, nested, searchPrimaryGroupID, includeTypes, False, filterDN)

        ' prepare return of List(Of String), these names will be the same as the DirectoryEntry.Name (cn)
        Dim distinguishedNames As New Generic.List(Of String)

        Log.AddText("Converting data in memory", True, "GetGroupMemberDistinguishedNames")
        For Each item As Tuple(Of String, String, String, String, String) In members
            ' Item5 is the escaped distinguishedName here because user details are off.
            ' Foreign security principals are the one exception: for them it holds their
            ' object path.
            distinguishedNames.Add(item.Item5)
        Next

        Log.AddText("Returning values", True, "GetGroupMemberDistinguishedNames")
        Return distinguishedNames
    End Function

    ''' <summary>
    ''' Return a list of information about all members of the given group. 
    ''' </summary>
    ''' <param name="group">The DirectoryEntry of the group to retrieve members of.</param>
    ''' <param name="nested">Specifies if nested groups should be expanded or not.</param>
    ''' <param name="searchPrimaryGroupID">Specifies if members of other groups which have this group set as their primary group should be included</param>
    ''' <param name="includeTypes">Specifies the member types to retrieve. Users only or Users and Computers</param>
    ''' <param name="userDetails">Specifies if user details should be gathered for the group members or just their gDSPath should be returned.</param>
    ''' <returns>A generic list of Tuples containing each member's fields including: accountName (sAMAccountName), emailAddress (mail), domainName (DNS domain), groupTypeDescription (group type description), gDSPath (GDS path)</returns>
    Private Function GetGroupMembers(ByVal group As DirectoryEntry,
                                     ByVal nested As Boolean,
                                     ByVal searchPrimaryGroupID As Boolean,
                                     ByVal includeTypes As MemberTypes,
                                     ByVal userDetails As Boolean,
                                     ByVal filterDN As String,
                                     ByVal processed As Generic.List(Of String)) As Generic.List(Of Tuple(Of String, String, String, String, String))

        Log.AddHeader1("GetGroupMembers")

        If group Is Nothing Then
            Log.AddText("Received Values                 group: Nothing", True, "GetGroupMembers")
            Throw New ArgumentNullException("No group DirectoryEntry was provided.")
        Else
            Log.AddText("Received Values                 group: " & group.Name, True, "GetGroupMembers")
        End If
        Log.AddText("                               nested: " & nested.ToString, True, "GetGroupMembers")
        Log.AddText("                 searchPrimaryGroupID: " & searchPrimaryGroupID.ToString, True, "GetGroupMembers")
        Log.AddText("                         includeTypes: " & includeTypes.ToString, True, "GetGroupMembers")
        Log.AddText("                          userDetails: " & userDetails.ToString, True, "GetGroupMembers")
        Log.AddText("                             filterDN: " & filterDN, True, "GetGroupMembers")

        Dim members = New Generic.List(Of Tuple(Of String, String, String, String, String))

        ' check the group's type (universal, local, global, distribution, security) to see if we can expand its members
        Log.AddText(String.Format("groupType: {0}", group.Properties("groupType").Value), True, "GetGroupMembers")
        Dim foundGroupType As GroupType = GetGroupType(CInt(group.Properties("groupType").Value))
        Log.AddText(String.Format("Group Type: {0}", foundGroupType), True, "GetGroupMembers")
        Select Case foundGroupType
            Case GroupType.UniversalSecurity, GroupType.UniversalDistribution
                ' for universal groups, query the GC for a complete group member listing
                If group.Path.Substring(0, 7) = "LDAP://" Then
                    Dim gcName As String = _domainControllerManager.CurrentGCName
                    Log.AddText(String.Format("Using GC: {0}", gcName), True, "GetGroupMembers")
                    ' A "/" in a distinguishedName would be read as the server/DN separator of
                    ' the ADsPath, so it is escaped. For example, "CN=A/B,OU=X" becomes
                    ' "CN=A\/B,OU=X". The group is rebound to the global catalog, and with a
                    ' server named in the path, ServerBind is used.
                    group = New DirectoryEntry(String.Format("GC://{0}/{1}", gcName, group.Properties("distinguishedName").Value.ToString.Replace("/", "\/")), Nothing, Nothing, AuthenticationTypes.ServerBind)
                End If
            Case GroupType.GlobalSecurity, GroupType.GlobalDistribution
                ' for global groups, query one of its domain controllers for a complete group member listing
                If group.Path.Substring(0, 5) = "GC://" Then
                    ' The DNS domain is derived from the current GC path before rebinding to a
                    ' domain controller of that domain.
                    Dim dnsDomainName As String = GetDNSdomainFromLDAPpath(group.Path)
                    Try
                        Dim dcName As String = _domainControllerManager.GetDCname(dnsDomainName)
                        group = New DirectoryEntry(String.Format("LDAP://{0}/{1}", dcName, group.Properties("distinguishedName").Value.ToString.Replace("/", "\/")), Nothing, Nothing, AuthenticationTypes.ServerBind)
                    Catch ex As Exception
                        ' If the domain controller lookup fails, the DNS domain name is used
                        ' as the server part of the path instead.
                        group = New DirectoryEntry(String.Format("LDAP://{0}/{1}", dnsDomainName, group.Properties("distinguishedName").Value.ToString.Replace("/", "\/")), Nothing, Nothing, AuthenticationTypes.ServerBind)
                    End Try
                End If
            ' For any other group type, the event is logged with id 3829 and an empty list is
            ' returned. No primary group search is done in that case.
            Case Else
                EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("The group could not be enumerated. Unsupported group type: {0}{1}Ldap groupType: {2}{3}Group path: {4}", foundGroupType, vbCrLf, group.Properties("groupType").Value, vbCrLf, group.Path), EventLogEntryType.Error, 3829)
                Log.AddText(String.Format("Unsupported group type: {0}", foundGroupType), True, "GetGroupMembers")
                Log.AddText("Returning no results", True, "GetGroupMembers")
                Return members
        End Select

        Log.AddText(String.Format("Group Path: {0}", group.Path), True, "GetGroupMembers")
        Using memberSearcher = New DirectorySearcher(group)
            ' A page size makes FindAll retrieve results page by page, so the listing is not
            ' cut off at the server's size limit.
            memberSearcher.PageSize = 1500
            memberSearcher.SearchScope = SearchScope.Base
            ' The search runs over the objects named in the group's member attribute, so each
            ' result is a member rather than the group itself. An attribute-scope query only
            ' works with SearchScope.Base, so the scope set on the line above has to stay. The
            ' filter below then applies to those members.
            memberSearcher.AttributeScopeQuery = "member"
            If String.IsNullOrEmpty(filterDN) Then
                memberSearcher.Filter = "(objectClass=*)"
            Else
                ' With nested expansion, groups have to pass the filter as well, so that the
                ' target DN can still be reached inside them.
                If nested Then
                    ' For nested searches, we were having issues with users with illegal userPrincipalNames causing
                    ' the parsing of their group memberships to always fail. filterDN allows us to target the one
                    ' user that really matters.
                    ' Set memberSearcher filter to include the group and DN for nested groups or users
                    memberSearcher.Filter = String.Format("(|(distinguishedName={0})(objectClass=group))", ParseLdapFilterString(filterDN))
                Else
                    ' Set memberSearcher filter to include only DN for everything else (users)
                    memberSearcher.Filter = String.Format("(distinguishedName={0})", ParseLdapFilterString(filterDN))
                End If
            End If

            memberSearcher.PropertiesToLoad.Add("distinguishedName")
            memberSearcher.PropertiesToLoad.Add("objectClass")
            memberSearcher.PropertiesToLoad.Add("groupType")
            If userDetails Then
                ' cn is needed for contacts and for foreign security principals, whose cn is
                ' passed to the SID lookup.
                memberSearcher.PropertiesToLoad.Add("cn")
                memberSearcher.PropertiesToLoad.Add("sAMAccountName")
                ' mail is the email address. You may also consider using userPrincipalName for an alternate email address. But userPrincipalName probably isn't going to contain an email address, e.g. service accounts.
                memberSearcher.PropertiesToLoad.Add("mail")
            ElseIf includeTypes = MemberTypes.Emails Then
                memberSearcher.PropertiesToLoad.Add("mail")
            End If

            Log.AddText("Finding all members", True, "GetGroupMembers")
            Using groupMembers As SearchResultCollection = memberSearcher.FindAll
                Try
                    For Each member As SearchResult In groupMembers
                        Try

                            Dim groupTypeDescription As String = String.Empty
                            Dim userName As String = String.Empty
                            Dim emailAddress As String = String.Empty
                            Dim domainName As String = String.Empty
                            Dim gDsPath As String = String.Empty

                            Dim distinguishedName As String = member.Properties("distinguishedName")(0).ToString.Replace("/", "\/")

                            ' If includeTypes is Emails and the group has a mail value, the group
                            ' is returned as a single member and is not expanded. Otherwise, when
                            ' nested is True, security groups are always expanded. Distribution
                            ' groups are expanded only in Emails mode, which here means only those
                            ' without a mail value.
                            If member.Properties("objectClass").Contains("group") Then
                                Log.AddText(String.Format("groupType: {0}", member.Properties("groupType")(0)), True, "GetGroupMembers")
                                Dim nestedGroupType As GroupType = GetGroupType(CInt(member.Properties("groupType")(0)))
                                Log.AddText(String.Format("Group Type: {0}", nestedGroupType), True, "GetGroupMembers")
                                If member.Properties.Contains("mail") Then
                                    emailAddress = member.Properties("mail")(0).ToString
                                End If
                                If includeTypes = MemberTypes.Emails AndAlso Not String.IsNullOrEmpty(emailAddress) Then
                                    If userDetails Then
                                        gDsPath = String.Format("LDAP://{0}/{1}", _domainControllerManager.GetDCname(GetDNSdomainFromLDAPpath(distinguishedName)), distinguishedName)
                                        userName = member.Properties("sAMAccountName")(0).ToString
                                        domainName = GetDNSdomainFromLDAPpath(distinguishedName)
                                        Select Case nestedGroupType
                                            Case GroupType.GlobalSecurity
                                                groupTypeDescription = "Global Security Group"
                                            Case GroupType.UniversalSecurity
                                                groupTypeDescription = "Universal Security Group"
                                            Case GroupType.GlobalDistribution
                                                groupTypeDescription = "Global Distribution Group"
                                            Case GroupType.UniversalDistribution
                                                groupTypeDescription = "Universal Distribution Group"
                                            Case Else
                                                groupTypeDescription = "Unknown Group"
                                        End Select
                                    Else
                                        ' if the user did not indicate they wanted ALL user details
                                        ' then just return the member's ADsPath in Tuple(x, x, x, x, ADsPath)
                                        gDsPath = distinguishedName
                                    End If

                                    members.Add(Tuple.Create(userName, emailAddress, domainName, groupTypeDescription, gDsPath))
                                Else
                                    ' If nested is true we need to only include members from any group, contact, or user directly attached to the original group
                                    If nested Then
                                        ' If the nested group is Distribution and includeTypes = Emails
                                        ' OR
                                        ' If the nested group is Security
                                        If (nestedGroupType = GroupType.GlobalDistribution OrElse nestedGroupType = GroupType.UniversalDistribution) AndAlso includeTypes = MemberTypes.Emails _
                                                OrElse (nestedGroupType = GroupType.GlobalSecurity OrElse nestedGroupType = GroupType.UniversalSecurity) Then
                                            Log.AddText("Found nested group", True, "GetGroupMembers")
                                            ' Once the target DN has been recorded, further nested
                                            ' groups are not searched. The list holds escaped DNs
                                            ' and Contains is case-sensitive, so filterDN only
                                            ' matches a DN with the same casing and escaping.
                                            If Not String.IsNullOrEmpty(filterDN) AndAlso processed.Contains(filterDN) Then
                                                Log.AddText(String.Format("Skipping the nested group {0} as the target DN has already been found.", distinguishedName), True, "GetGroupMembers")
                                            ElseIf processed.Contains(distinguishedName) Then
                                                Log.AddText(String.Format("Nested group already processed: {0}", distinguishedName), True, "GetGroupMembers")
                                            Else
                                                processed.Add(distinguishedName)
                                                Using nestedMembers As DirectoryEntry = member.GetDirectoryEntry
                                                    Log.AddText(String.Format("Calling nested GetGroupMembers for nested group: {0}", distinguishedName), True, "GetGroupMembers")
                                                    ' The same processed list instance is passed down,
                                                    ' so every level of the recursion shares one record
                                                    ' of handled DNs.
                                                    members.AddRange(GetGroupMembers(nestedMembers, nested, searchPrimaryGroupID, includeTypes, userDetails, filterDN, processed))
                                                End Using
                                            End If

                                        End If
                                    End If
                                End If
                                ' The group's DN is recorded whether or not it was returned or
                                ' expanded, which lets the target check at the next nested group
                                ' see it.
                                processed.Add(distinguishedName)
                            Else
                                ' A member reached through several groups, or again through the
                                ' primary group search, is returned only once.
                                If processed.Contains(distinguishedName) Then
                                    Log.AddText(String.Format("Member already processed: {0}", distinguishedName), True, "GetGroupMembers")
                                Else
                                    Log.AddText(String.Format("Processing member: {0}", distinguishedName), True, "GetGroupMembers")
                                    ' check if the item is a user
                                    If (includeTypes = MemberTypes.UsersAndComputers OrElse includeTypes = MemberTypes.Users OrElse includeTypes = MemberTypes.Emails) AndAlso
                                        member.Properties("objectClass").Contains("user") AndAlso (includeTypes = MemberTypes.Emails OrElse Not member.Properties("objectClass").Contains("computer")) Then
                                        If userDetails Then
                                            gDsPath = String.Format("LDAP://{0}/{1}", _domainControllerManager.GetDCname(GetDNSdomainFromLDAPpath(distinguishedName)), distinguishedName)
                                            userName = member.Properties("sAMAccountName")(0).ToString
                                            If member.Properties.Contains("mail") Then
                                                emailAddress = member.Properties("mail")(0).ToString
                                            End If
                                            domainName = GetDNSdomainFromLDAPpath(distinguishedName)
                                            groupTypeDescription = "Active Directory User"
                                        Else
                                            ' if the user did not indicate they wanted ALL user details
                                            ' then just return the member's ADsPath in Tuple(x, x, x, x, ADsPath)
                                            gDsPath = distinguishedName
                                        End If

                                    ElseIf includeTypes = MemberTypes.Emails AndAlso member.Properties("objectClass").Contains("contact") Then
                                        If userDetails Then
                                            gDsPath = String.Format("LDAP://{0}/{1}", _domainControllerManager.GetDCname(GetDNSdomainFromLDAPpath(distinguishedName)), distinguishedName)
                                            ' Contacts are named by cn, not sAMAccountName.
                                            userName = member.Properties("cn")(0).ToString
                                            If member.Properties.Contains("mail") Then
                                                emailAddress = member.Properties("mail")(0).ToString
                                            End If
                                            domainName = GetDNSdomainFromLDAPpath(distinguishedName)
                                            groupTypeDescription = "Active Directory Contact"
                                        Else
                                            gDsPath = distinguishedName
                                        End If
                                    ElseIf (includeTypes = MemberTypes.UsersAndComputers OrElse
                                            includeTypes = MemberTypes.Users) AndAlso
                                            member.Properties("objectClass").Contains("foreignSecurityPrincipal") Then
                                        ' For a foreign security principal, the object's own path
                                        ' is returned even when userDetails is False, not the
                                        ' escaped DN used for the other member kinds.
                                        gDsPath = member.Path
                                        If userDetails Then
                                            Try
                                                ' If the account name has no "\", Split(...)(1)
                                                ' throws and the catch below is used. In that case
                                                ' the cn becomes the user name and the domain
                                                ' becomes "Unknown".
                                                Dim accountname As String = GetNTAccountNameFromSID(member.Properties("cn")(0).ToString)
                                                userName = accountname.Split("\"c)(1)
                                                domainName = accountname.Split("\"c)(0)

                                            Catch ex As Exception
                                                Log.AddText($"Error: {ex}", True, "GetGroupMembers")
                                                userName = member.Properties("cn")(0).ToString
                                                domainName = "Unknown"
                                            End Try

                                            ' this will detect foreign security principals coming from the same domain or workgroup as this computer
                                            If GetComputerNetBiosName() = domainName Then
                                                groupTypeDescription = "Local Windows Account"
                                            Else
                                                groupTypeDescription = "Windows Domain Account"
                                            End If

                                        End If

                                        ' check if the item is a computer
                                    ElseIf (includeTypes = MemberTypes.UsersAndComputers OrElse includeTypes = MemberTypes.Computers) AndAlso
                                        member.Properties("objectClass").Contains("computer") Then
                                        If userDetails Then
                                            gDsPath = String.Format("LDAP://{0}/{1}", _domainControllerManager.GetDCname(GetDNSdomainFromLDAPpath(distinguishedName)), distinguishedName)
                                            userName = member.Properties("sAMAccountName")(0).ToString
                                            domainName = GetDNSdomainFromLDAPpath(distinguishedName)
                                            groupTypeDescription = "Active Directory Computer"
                                        Else
                                            ' if the user did not indicate they wanted ALL user details
                                            ' then just return the member's ADsPath in Tuple(x, x, x, x, ADsPath)
                                            gDsPath = distinguishedName
                                        End If
                                    End If
                                    ' An empty gDsPath means the member's kind is not covered by
                                    ' includeTypes, so nothing is returned for it. Its DN is still
                                    ' added to processed below.
                                    If Not String.IsNullOrEmpty(gDsPath) Then
                                        ' In Emails mode, only members that have an e-mail address
                                        ' are returned.
                                        If includeTypes <> MemberTypes.Emails OrElse (includeTypes = MemberTypes.Emails AndAlso member.Properties.Contains("mail")) Then
                                            members.Add(Tuple.Create(userName, emailAddress, domainName, groupTypeDescription, gDsPath))
                                        End If
                                    End If
                                    ' Members are recorded even when their kind was filtered out,
                                    ' so a later path to the same member skips it too.
                                    processed.Add(distinguishedName)
                                End If
                            End If


                        Catch ex As Exception
                            Log.AddText($"Error processing SearchResult: {ex}", True, "GetGroupMembers")
                        End Try
                    Next
                Catch ex As Exception
                    Log.AddText($"Error processing SearchResult: {ex}", True, "GetGroupMembers")
                End Try


            End Using
        End Using

        If searchPrimaryGroupID Then
            ' When the target DN has already been found through direct or nested members, the
            ' extra domain-wide search is skipped.
            If Not String.IsNullOrEmpty(filterDN) AndAlso processed.Contains(filterDN) Then
                Log.AddText($"Skipping the PrimaryGroupID search on {group.Path} as the target DN has already been found.", True, "GetGroupMembers")
            Else
                Log.AddText(String.Format("Pre GetPrimaryGroupTokenMembers count: {0}", members.Count), True, "GetGroupMembers")
                members.AddRange(GetPrimaryGroupTokenMembers(group, includeTypes, userDetails, filterDN, processed))
                Log.AddText(String.Format("Post GetPrimaryGroupTokenMembers count: {0}", members.Count), True, "GetGroupMembers")
            End If
        End If

        Return members


    End Function

    ''' <summary>
    ''' Return a list of information about all accounts which have the given group set as their primary group.
    ''' </summary>
    ''' <param name="group">The DirectoryEntry of the group to retrieve primary members of.</param>
    ''' <param name="includeTypes">Specifies the member types to retrieve. Users only, Computers only, or Users and Computers</param>
    ''' <param name="userDetails">Specifies if user details should be gathered for the members or just their gDSPath should be returned.</param>
    ''' <param name="filterDN">If set, only the member with this distinguishedName is returned.</param>
    ''' <param name="processed">The distinguishedNames which have already been processed.</param>
    ''' <returns>A generic list of Tuples containing each member's fields including: accountName (sAMAccountName), emailAddress (mail), domainName (DNS domain), groupTypeDescription (group type description), gDSPath (GDS path)</returns>
    Private Function GetPrimaryGroupTokenMembers(ByVal group As DirectoryEntry,
                                                 ByVal includeTypes As MemberTypes,
                                                 ByVal userDetails As Boolean,
                                                 ByVal filterDN As String,
                                                 ByVal processed As Generic.List(Of String)) As Generic.List(Of Tuple(Of String, String, String, String, String))

        Log.AddHeader2("GetPrimaryGroupTokenMembers")

        If group Is Nothing Then
            Log.AddText("Received Values                 group: Nothing", True, "GetPrimaryGroupTokenMembers")
            Throw New ArgumentNullException("No group DirectoryEntry was provided.")
        Else
            Log.AddText("Received Values                 group: " & group.Name, True, "GetPrimaryGroupTokenMembers")
        End If
        Log.AddText("                         includeTypes: " & includeTypes.ToString, True, "GetPrimaryGroupTokenMembers")
        Log.AddText("                          userDetails: " & userDetails.ToString, True, "GetPrimaryGroupTokenMembers")
        Log.AddText("                             filterDN: " & filterDN, True, "GetPrimaryGroupTokenMembers")

        ' the primaryGroupToken is a constructed attribute and has to be requested explicitly
        group.RefreshCache(New String() {"primaryGroupToken"})
        ' The token is matched against the primaryGroupID attribute of accounts. Reading Value
        ' throws if the refresh above returned no token.
        Dim primaryGroupToken As String = group.Properties("primaryGroupToken").Value.ToString

        Dim members As New Generic.List(Of Tuple(Of String, String, String, String, String))

        ' Only the group's own domain is searched for accounts that use it as their primary
        ' group.
        Using memberSearcher As DirectorySearcher = _domainControllerManager.GetDomainSearcher(GetDNSdomainFromLDAPpath(group.Path), "")
            Dim distinguishedName As String = Nothing
            memberSearcher.PageSize = 1500
            memberSearcher.SearchScope = SearchScope.Subtree
            memberSearcher.PropertiesToLoad.Add("distinguishedName")
            memberSearcher.PropertiesToLoad.Add("userAccountControl")
            If userDetails Then
                memberSearcher.PropertiesToLoad.Add("cn")
                memberSearcher.PropertiesToLoad.Add("sAMAccountName")
                memberSearcher.PropertiesToLoad.Add("mail")
            End If

            ' Only Users, Emails, Computers and UsersAndComputers set a filter here.
            Select Case includeTypes
                Case MemberTypes.Users, MemberTypes.Emails
                    memberSearcher.Filter = String.Format("(&(objectCategory=person)(objectClass=user)(primaryGroupID={0}))", primaryGroupToken)
                Case MemberTypes.Computers
                    memberSearcher.Filter = String.Format("(&(objectCategory=computer)(objectClass=computer)(primaryGroupID={0}))", primaryGroupToken)
                Case MemberTypes.UsersAndComputers
                    memberSearcher.Filter = String.Format("(|(&(objectCategory=person)(objectClass=user)(primaryGroupID={0}))(&(objectCategory=computer)(objectClass=computer)(primaryGroupID={1})))", primaryGroupToken, primaryGroupToken)
            End Select
            Log.AddText(String.Format("memberSearcher.Filter: {0}", memberSearcher.Filter), True, "GetPrimaryGroupTokenMembers")

            Using primaryMembers As SearchResultCollection = memberSearcher.FindAll
                For Each member As SearchResult In primaryMembers
                    Dim userName As String = String.Empty
                    Dim emailAddress As String = String.Empty
                    Dim domainName As String = String.Empty
                    Dim groupTypeDescription As String = String.Empty
                    Dim gDsPath As String = String.Empty

                    distinguishedName = member.Properties("distinguishedName")(0).ToString.Replace("/", "\/")

                    ' Checks run in this order: the target DN first, then duplicates, then
                    ' trust accounts. The target comparison ignores case, but
                    ' distinguishedName is in its escaped form, so filterDN must be escaped
                    ' the same way.
                    If Not String.IsNullOrEmpty(filterDN) AndAlso filterDN.ToLower <> distinguishedName.ToLower Then
                        Log.AddText(String.Format("Skiping DN: {0}", distinguishedName), True, "GetPrimaryGroupTokenMembers")
                    ElseIf processed.Contains(distinguishedName) Then
                        Log.AddText(String.Format("User already processed: {0}", distinguishedName), True, "GetPrimaryGroupTokenMembers")
                    ElseIf (CInt(member.Properties("userAccountControl")(0).ToString) And 2048) <> 2048 Then
                        ' skip interdomain trust accounts
                        If userDetails Then
                            gDsPath = String.Format("LDAP://{0}/{1}", _domainControllerManager.GetDCname(GetDNSdomainFromLDAPpath(distinguishedName)), distinguishedName)
                            userName = member.Properties("sAMAccountName")(0).ToString
                            If member.Properties.Contains("mail") Then
                                emailAddress = member.Properties("mail")(0).ToString
                            End If
                            domainName = GetDNSdomainFromLDAPpath(distinguishedName)
                            ' Every primary group member gets this label, computers included.
                            groupTypeDescription = "Active Directory User"
                        Else
                            gDsPath = distinguishedName
                        End If
                        members.Add(Tuple.Create(userName, emailAddress, domainName, groupTypeDescription, gDsPath))
                        ' Recording primary members here stops them from being returned again
                        ' from another group in the same call.
                        processed.Add(distinguishedName)
                    End If
                Next
            End Using
        End Using

        Log.AddText(String.Format("Primary members count: {0}", members.Count), True, "GetPrimaryGroupTokenMembers")
        Return members
    End Function

    ''' <summary>
    ''' Return a list of information about all members of the given group. 
    ''' </summary>
    ''' <param name="groupSearcher">The DirectorySearcher of the group to retrieve members of.</param>
    ''' <param name="nested">Specifies if nested groups should be expanded or not.</param>
    ''' <param name="searchPrimaryGroupID">Specifies if members of other groups which have this group set as their primary group should be included</param>
    ''' <param name="includeTypes">Specifies the member types to retrieve. Users only, Computers Only, Users and Computers, User Domains, Emails, or AD Objects </param>
    ''' <param name="userDetails">Specifies if user details should be gathered for the group members or just their gDSPath should be returned.</param>
    ''' <returns>A generic list of Tuples containing each member's fields including: accountName (sAMAccountName), emailAddress (mail), domainName (DNS domain), groupTypeDescription (group type description), gDSPath (GDS path)</returns>
    Private Function GetGroupMembers(ByVal groupSearcher As DirectorySearcher,
                                     ByVal nested As Boolean, ByVal searchPrimaryGroupID As Boolean,
                                     ByVal includeTypes As MemberTypes,
                                     ByVal userDetails As Boolean,
                                     Optional ByVal filterDN As String = "") As Generic.List(Of Tuple(Of String, String, String, String, String))

        Log.AddHeader1("GetGroupMembers")

        Dim members = New Generic.List(Of Tuple(Of String, String, String, String, String))

        If groupSearcher Is Nothing Then
            Log.AddText("Received Values         groupSearcher: Nothing", True, "GetGroupMembers")
            Throw New ArgumentNullException("No group DirectorySearcher was provided.")
        Else
            Log.AddText("Received Values          group Filter: " & groupSearcher.Filter, True, "GetGroupMembers")
        End If
        Log.AddText("                               nested: " & nested.ToString, True, "GetGroupMembers")
        Log.AddText("                 searchPrimaryGroupID: " & searchPrimaryGroupID.ToString, True, "GetGroupMembers")
        Log.AddText("                         includeTypes: " & includeTypes.ToString, True, "GetGroupMembers")
        Log.AddText("                          userDetails: " & userDetails.ToString, True, "GetGroupMembers")
        Log.AddText("                             filterDN: " & filterDN, True, "GetGroupMembers")

        ' load the group name and type since we will use them to find the group's Domain Controller name
        groupSearcher.PropertiesToLoad.Add("groupType")
        groupSearcher.PropertiesToLoad.Add("distinguishedName")
        ' Ranged retrieval asks for at most the first member value, which keeps this lookup
        ' cheap even for very large groups. The range key only shows up in the result when the
        ' group has at least one member value.
        groupSearcher.PropertiesToLoad.Add("member;range=0-0")

        Log.AddText("Performing Search", True, "GetGroupMembers")
        ' FindOne returns Nothing when no group matches the filter, and that is reported as
        ' KeyNotFoundException.
        Dim searchResult As SearchResult = groupSearcher.FindOne
        If searchResult Is Nothing Then
            Log.AddText("No group was found", True, "GetGroupMembers")
            Throw New KeyNotFoundException(String.Format("The searcher was unable to find the group with the filter: {0}", groupSearcher.Filter))
        End If
        Log.AddText($"Found group path: {searchResult.Path}", True, "GetGroupMembers")

        ' When the requested range already covers every value, the server can answer with
        ' "member;range=0-*" instead, so both keys are checked. If neither key is present, the
        ' member attribute is empty.
        If searchResult.Properties.Contains("member;range=0-0") OrElse searchResult.Properties.Contains("member;range=0-*") Then
            Dim groupObject As DirectoryEntry = searchResult.GetDirectoryEntry
            Log.AddText($"Calling GetGroupMembers using DirectoryEntry with path: {groupObject.Path}", True, "GetGroupMembers")

            ' Each top-level call starts with an empty processed list, so duplicates are only
            ' suppressed within a single call.
            members = GetGroupMembers(groupObject, nested, searchPrimaryGroupID, includeTypes, userDetails, filterDN, New Generic.List(Of String))
        Else

            ' check the group's type (universal, local, global, distribution, security) to see if we can expand its members
            Log.AddText(String.Format("Group Property Type: {0}", searchResult.Properties("groupType")(0)), True, "GetGroupMembers")
            Dim foundGroupType As GroupType = GetGroupType(CInt(searchResult.Properties("groupType")(0)))
            Log.AddText(String.Format("Group Type: {0}", foundGroupType), True, "GetGroupMembers")
            ' With an empty member attribute, universal groups return an empty list and never
            ' reach the primary group search. Global groups are still bound to a domain
            ' controller and passed on, so members that have this group as their primary group
            ' can still be found.
            Select Case foundGroupType
                Case GroupType.UniversalSecurity, GroupType.UniversalDistribution
                    Log.AddText("Empty Universal Group found.", True, "GetGroupMembers")
                Case GroupType.GlobalSecurity, GroupType.GlobalDistribution
                    ' For global groups, create a new DirectoryEntry on a domain controller.

                    ' From the group's distinguishedName we can extract the domainDnsName

                    Dim dn As String = searchResult.Properties("distinguishedName")(0).ToString
                    Log.AddText(String.Format("Group DN: {0}", dn), True, "GetGroupMembers")

                    Dim dnsDomain As String = GetDNSdomainFromLDAPpath(dn)
                    Log.AddText(String.Format("Group Domain Name: {0}", dnsDomain), True, "GetGroupMembers")

                    Dim dc As String = _domainControllerManager.GetDCname(dnsDomain)
                    Log.AddText(String.Format("Group DC: {0}", dc), True, "GetGroupMembers")

                    ' The DN is escaped only for the path. The unescaped form is kept in dn
                    ' and used for the domain lookup above.
                    Dim groupPath As String = String.Format("LDAP://{0}/{1}", dc, dn.Replace("/", "\/"))
                    Log.AddText(String.Format("Group path: {0}", groupPath), True, "GetGroupMembers")

                    ' Now that we have the domain controller name we can create a DirectoryEntry object and search to get the member names
                    ' Get a new DirectoryEntry for this domain controller so that when we get to GetGroupMembers we can return good data.
                    Log.AddText("Calling GetGroupMembers with new domainSearcher", True, "GetGroupMembers")
                    ' Unlike the nested branch, the domain controller lookup here has no
                    ' fallback, so its exception reaches the caller.
                    members = GetGroupMembers(New DirectoryEntry(groupPath, Nothing, Nothing, AuthenticationTypes.ServerBind), nested, searchPrimaryGroupID, includeTypes, userDetails, filterDN, New Generic.List(Of String))
                Case Else
                    ' Unsupported group types are logged with event id 3830, and an empty list
                    ' is returned.
                    EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("The group could not be enumerated. Unsupported group type: {0}{1}Ldap groupType: {2}{3}Group path: {4}", foundGroupType, vbCrLf, searchResult.Properties("groupType")(0), vbCrLf, searchResult.Path), EventLogEntryType.Error, 3830)
                    Log.AddText(String.Format("Unsupported group type: {0}", foundGroupType), True, "GetGroupMembers")
                    Log.AddText("Returning no results", True, "GetGroupMembers")
                    Return members
            End Select
        End If
        Log.AddText(String.Format("Members count: {0}", members.Count), True, "GetGroupMembers")
        Return members

    End Function

#End Region

    ''' <summary>
    ''' Return the common name for a Directory Entry based on the GUID
    ''' </summary>
    ''' <param name="guid">GUID</param>
    ''' <param name="scope">Specifies the search scope to gather the group objects. GlobalCatalog, DomainController, DNSDomain(Default), 'or GCfirstExceptCurrentDomain</param>
    Public Function GetCommonNameFromGUID(ByVal guid As Guid, ByVal scope As TargetScope) As String

        Log.AddHeader1("GetCommonNameFromGUID")

        Dim commonName As String = String.Empty

        Try
            Using searcher As DirectorySearcher = GetDirectorySearcherFromGUID(guid, scope)
                searcher.PropertiesToLoad.Add("cn")

                Log.AddText("Searching for Directory Entry", True, "GetCommonNameFromGUID")
                Dim searchResult As SearchResult = searcher.FindOne()
                ' If nothing is found, searchResult is Nothing and the resulting exception is
                ' caught, so the caller gets an empty string both for a missing entry and for
                ' any other failure.
                commonName = $"{searchResult.Properties("cn")(0)}"
            End Using
        Catch exception As Exception
            Log.AddText($"Error: {exception}", True, "GetCommonNameFromGUID")
        End Try

        Log.AddText($"Returning: {commonName}", True, "GetCommonNameFromGUID")
        Return commonName
    End Function

#End Region

End Class
