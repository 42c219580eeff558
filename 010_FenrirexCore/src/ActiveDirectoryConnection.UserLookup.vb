' Reads user accounts from Active Directory or from realm containers and flattens them into a
' two-dimensional string array with one row per account. The row width is the number of
' UsersTableColumns values, and the cells hold account name, first name, last name, description,
' status and path. GetUsersTableUnhandled picks a search root from the path it is given: an LDAP
' path, an AD domain, or a realm name looked up under the realms container. It then builds an LDAP
' filter from the cleaned search term and the product licence, and maps each result's attributes
' into fixed column positions. GetUsersLegacySchemaUnhandled fills the same layout for accounts in
' the legacy XML attribute schema, and GetDirectoryEntryFromGUIDUnhandled resolves a GUID through
' the searcher from GetDirectorySearcherFromGUID. Failures of the searches themselves are not
' caught here; only individual attribute reads are wrapped in Try blocks.
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory

Partial Public Class ActiveDirectoryConnection
    Inherits AbstractConnection

#Region "UserLookup"


    ''' <summary>
    ''' Lists users stored in the legacy schema: accounts whose CustomLDAPAttributeXml value starts
    ''' with FenrirexCoreUser and contains &lt;Enabled&gt;. Returns one row per account in the same
    ''' column layout as GetUsersTableUnhandled.
    ''' </summary>
    Private Function GetUsersLegacySchemaUnhandled(domain As String) As String(,)
        Log.AddHeader2("GetUsersLegacySchemaUnhandled")
        Log.AddText("Received Values                domain: " & domain, True, "GetUsersLegacySchemaUnhandled")
        Log.AddText("Calling GetDomainSearcher", True, "GetUsersLegacySchemaUnhandled")

        Dim domainUsers(,) As String
        ' The searcher and its result collection are both held in Using blocks, so they are
        ' disposed when the method leaves, including when an exception escapes.
        Using searcher As DirectorySearcher = _domainControllerManager.GetDomainSearcher(domain, String.Empty)
            ''/////////////////////////////////Custom LDAP Query//////////////////////////////////////
            'Initialize and configure Search properties
            Log.AddText("Set searcher properties", True, "GetUsersLegacySchemaUnhandled")
            ' A nonzero PageSize turns on paged searching, so results beyond the server's
            ' per-query size limit are still returned, fetched 1500 at a time.
            searcher.PageSize = 1500
            searcher.PropertiesToLoad.Add("givenName")
            searcher.PropertiesToLoad.Add("sn")
            searcher.PropertiesToLoad.Add("sAMAccountName")
            searcher.SearchScope = SearchScope.Subtree
            ' The same attribute is placed in both conditions, and both must hold. Angle brackets
            ' are not special characters in LDAP filter syntax, so <Enabled> is matched as literal
            ' text.
            searcher.Filter = String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexCoreUser*)({1}=*<Enabled>*))", CustomLDAPAttributeXml, CustomLDAPAttributeXml)
            Log.AddText(String.Format("Searcher Filter: {0}", searcher.Filter), True, "GetUsersLegacySchemaUnhandled")

            'Retrieve instance records from AD
            Log.AddText("Searching for user accounts...", True, "GetUsersLegacySchemaUnhandled")
            ' FindAll gathers the matching accounts, and res.Count then serves both to size the
            ' array and in the progress messages.
            Using res As SearchResultCollection = searcher.FindAll
                Log.AddText(String.Format("Search Results Count: {0}", res.Count), True, "GetUsersLegacySchemaUnhandled")
                'Iterate through search results and extract info needed
                Dim resProps As ResultPropertyValueCollection
                'Get a count of the number of attributes we care about (the known values of the schema specified above)
                Dim j As Integer = 0
                Log.AddText("Resizing domainUsers array", True, "GetUsersLegacySchemaUnhandled")
                ' The width comes from the enum rather than a literal so both user-list methods
                ' return arrays of the same shape. This method writes only indexes 0, 1, 2 and 5.
                Dim attributeCount As Integer = [Enum].GetValues(GetType(UsersTableColumns)).Length
                'Now make an array of the right size
                ReDim domainUsers(res.Count - 1, attributeCount - 1)
                ' With no results, the ReDim above gives an upper bound of -1 for the first
                ' dimension, which is an array with zero rows. The loop then does not run, and the
                ' caller gets an empty table rather than Nothing.
                For Each searchResult As SearchResult In res
                    Log.AddText("*******************************", True, "GetUsersLegacySchemaUnhandled")
                    Log.AddText(String.Format("Processing account {0} of {1}", j + 1, res.Count), True, "GetUsersLegacySchemaUnhandled")
                    Log.AddText(String.Format("AccountName: {0}", searchResult.Properties("sAMAccountName")(0)), True, "GetUsersLegacySchemaUnhandled")
                    ' Column 0 is the account name. It is read without a Try, unlike the columns
                    ' below, so an exception while reading it propagates out of the method.
                    domainUsers(j, 0) = searchResult.Properties("sAMAccountName")(0).ToString

                    'figure out the rest of the attributes
                    Try
                        ' Each optional attribute is read in its own Try, so a failure on one only
                        ' blanks that column. A missing attribute yields an empty value
                        ' collection, hence the Count check, and is stored as an empty string.
                        resProps = searchResult.Properties("givenName")
                        If resProps.Count > 0 Then
                            Log.AddText(String.Format("FirstName: {0}", resProps(0)), True, "GetUsersLegacySchemaUnhandled")
                            domainUsers(j, 1) = resProps(0).ToString
                        Else
                            Log.AddText("FirstName: Empty", True, "GetUsersLegacySchemaUnhandled")
                            domainUsers(j, 1) = String.Empty
                        End If
                    Catch ex As Exception
                        Log.AddText(String.Format("Error: {0}", ex), True, "GetUsersLegacySchemaUnhandled")
                        Log.AddText("FirstName: Empty", True, "GetUsersLegacySchemaUnhandled")
                        domainUsers(j, 1) = String.Empty
                    End Try

                    Try
                        ' Column 2 takes the surname the same way, an absent or unreadable sn
                        ' giving an empty string.
                        resProps = searchResult.Properties("sn")
                        If resProps.Count > 0 Then
                            Log.AddText(String.Format("LastName: {0}", resProps(0)), True, "GetUsersLegacySchemaUnhandled")
                            domainUsers(j, 2) = resProps(0).ToString
                        Else
                            Log.AddText("LastName: Empty", True, "GetUsersLegacySchemaUnhandled")
                            domainUsers(j, 2) = String.Empty
                        End If
                    Catch ex As Exception
                        Log.AddText(String.Format("Error: {0}", ex), True, "GetUsersLegacySchemaUnhandled")
                        Log.AddText("LastName: Empty", True, "GetUsersLegacySchemaUnhandled")
                        domainUsers(j, 2) = String.Empty
                    End Try

                    Try
                        ' Column 5 receives the full ADsPath of the result. Columns 3 and 4,
                        ' description and status, are never written in this method and remain
                        ' Nothing in every row.
                        domainUsers(j, 5) = searchResult.Path
                        Log.AddText(String.Format("DirectPath: {0}", searchResult.Path), True, "GetUsersLegacySchemaUnhandled")
                    Catch ex As Exception
                        Log.AddText(String.Format("Error: {0}", ex), True, "GetUsersLegacySchemaUnhandled")
                        Log.AddText("DirectPath: Empty", True, "GetUsersLegacySchemaUnhandled")
                        domainUsers(j, 5) = String.Empty
                    End Try
                    Log.AddText(String.Format("Completed account {0} of {1}", j + 1, res.Count), True, "GetUsersLegacySchemaUnhandled")
                    ' j advances once per result while the loop walks the same collection whose
                    ' Count sized the array, so it stays within the row range.
                    j += 1
                Next
            End Using
        End Using
        Log.AddText("Returning Array for Legacy Schema Users", True, "GetUsersLegacySchemaUnhandled")
        Return domainUsers
    End Function

    ''' <summary>
    ''' Returns one row per matching account. path chooses the search root and which attribute set
    ''' is read, searchTerm narrows the list by substring, and lic limits AD accounts by the value
    ''' of CustomLDAPAttributeEnabled. Realm rows take the account name from cn and the first-name
    ''' column from displayName; AD rows use sAMAccountName and givenName.
    ''' </summary>
    Private Function GetUsersTableUnhandled(path As String, searchTerm As String, lic As Products) As String(,)
        Log.AddHeader2("GetUsersTableUnhandled")
        Log.AddText("Received Values                  path: " & path, True, "GetUsersTableUnhandled")
        Log.AddText("                               search: " & searchTerm, True, "GetUsersTableUnhandled")
        Log.AddText("                                  lic: " & lic.ToString, True, "GetUsersTableUnhandled")

        ''sanitize the searchterm for any special ldap characters *,\,(,),NUL,/ etc
        'https://ldap.com/ldap-filters/
        If String.IsNullOrEmpty(searchTerm) Then
            Log.AddText("No search specified", True, "GetUsersTableUnhandled")
        ElseIf searchTerm = "*" Then
            Log.AddText("Wildcard specified", True, "GetUsersTableUnhandled")
        Else
            ' For anything other than an empty term or a lone *, every character that is not a
            ' word character or a dot is removed before the term is placed inside filters. For
            ' example j.doe*(x) becomes j.doex, and a*b becomes ab, so * acts as a wildcard only
            ' when it is the whole term.
            searchTerm = Text.RegularExpressions.Regex.Replace(searchTerm, "[^\w.]", "")
            Log.AddText(String.Format("Regex searchTerm:{0}", searchTerm), True, "GetUsersTableUnhandled")
        End If

        Dim userArray(,) As String
        ' Not initialised, so it starts False. It is set True only for an LDAP path inside the
        ' realms container or for a non-AD realm name, and it decides the attributes, filter and
        ' column mapping used below.
        Dim realmUsers As Boolean
        Dim searcher As DirectorySearcher
        If path.Contains("LDAP://") Then
            ' The realm check is a plain substring test: the path must contain the realms
            ' container's CN followed by CN=Fenrirex,CN=System somewhere in it.
            realmUsers = path.Contains(String.Format("CN={0},CN=Fenrirex,CN=System", RealmsContainerName))
            Log.AddText(String.Format("realmUsers: {0}", realmUsers), True, "GetUsersTableUnhandled")
            searcher = New DirectorySearcher(New DirectoryEntry(path, Nothing, Nothing, AuthenticationTypes.Secure Or AuthenticationTypes.ServerBind))
            ' With no term, only the immediate children of the given entry are listed. A lone *
            ' counts as a term here, so it searches the whole subtree while still getting the
            ' unfiltered listing filter further down.
            If String.IsNullOrEmpty(searchTerm) Then
                searcher.SearchScope = SearchScope.OneLevel
            Else
                searcher.SearchScope = SearchScope.Subtree
            End If
        ElseIf _domainControllerManager.IsAdDomain(path) Then
            Log.AddText(String.Format("The specified realm {0} is an AD domain.", path), True, "GetUsersTableUnhandled")
            Log.AddText("Calling GetDomainSearcher", True, "GetUsersTableUnhandled")
            searcher = _domainControllerManager.GetDomainSearcher(path, String.Empty)
            searcher.SearchScope = SearchScope.Subtree
        Else
            ' Any other path is taken as the name of a realm to be found under the realms
            ' container.
            realmUsers = True
            Log.AddText(String.Format("The specified realm {0} is NOT an AD domain.", path), True, "GetUsersTableUnhandled")
            ' The realm status mapping below only yields Enabled, Disabled or Unknown, and a PSM
            ' request is rejected here before any directory access.
            If lic = Products.PSM Then
                Throw New ApplicationException("Unable to retrieve PSM users from a Realm.")
            End If

            'Get the realms container
            Dim realmsDirectoryEntry As DirectoryEntry = GetResourceDirectoryEntry(Resources.RealmsContainer)
            Log.AddText("Getting Realms Directory Entry complete", True, "GetUsersTableUnhandled")
            If realmsDirectoryEntry Is Nothing Then
                Throw New ApplicationException("Error locating Realms Container directory entry.")
            End If

            'Initialize the directory searcher to search entire directory subtree of the current Resource
            searcher = New DirectorySearcher(realmsDirectoryEntry)
            ' Only the container itself is wanted from this lookup, so attribute values are not
            ' loaded for it.
            searcher.PropertyNamesOnly = True

            'Filter to the realm specified
            Dim escapedPath As String = path.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
            ' The realm name is escaped using LDAP filter escapes before it becomes the CN value.
            ' Backslash is replaced first so that the backslashes added by the later replacements
            ' are not escaped a second time; for example a(b) becomes a\28b\29.
            searcher.Filter = String.Format("(&(objectCategory=container)(objectClass=container)(CN={0}))", escapedPath)
            Log.AddText(String.Format("Searcher Filter: {0}", searcher.Filter), True, "GetUsersTableUnhandled")

            'Retrieve instance records from the directory
            Dim res As SearchResult
            Log.AddText("Searching for Realm container", True, "GetUsersTableUnhandled")
            ' FindOne returns the first matching container, or Nothing when no realm has that CN.
            res = searcher.FindOne
            Log.AddText("Search complete", True, "GetUsersTableUnhandled")

            ' If no container matches, searcher stays on the Realms container itself, so the user
            ' search below covers every realm, with the attribute values loaded again.
            If res IsNot Nothing Then
                ' A matched realm container becomes the new search root, searched through its full
                ' subtree.
                searcher = New DirectorySearcher(res.GetDirectoryEntry)
                searcher.SearchScope = SearchScope.Subtree
            Else
                searcher.PropertyNamesOnly = False
            End If
        End If

        ''/////////////////////////////////License Query//////////////////////////////////////
        'Initialize and configure Search properties
        Log.AddText("Set searcher properties", True, "GetUsersTableUnhandled")
        ' The same paging as the legacy query. sn and description feed columns 2 and 3 for both
        ' realm and AD rows.
        searcher.PageSize = 1500
        searcher.PropertiesToLoad.Add("sn")
        searcher.PropertiesToLoad.Add("description")

        If realmUsers Then
            ' Realm accounts are matched as person objects with no licence condition. Their status
            ' is derived later from CustomLDAPAttributeEnabledExternal.
            searcher.PropertiesToLoad.Add("displayName")
            searcher.PropertiesToLoad.Add("cn")
            searcher.PropertiesToLoad.Add(CustomLDAPAttributeEnabledExternal)

            ' Empty and * both list every person under the root. Otherwise a term such as smi
            ' builds an OR of three substring tests on cn, displayName and sn, so a match on any
            ' one of them returns the account.
            If String.IsNullOrEmpty(searchTerm) OrElse searchTerm = "*" Then
                searcher.Filter = "(&(objectCategory=person)(objectClass=person))"
            Else
                Dim searchQuery As New Text.StringBuilder
                searchQuery.Append("(|")
                searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=person)(cn=*{0}*))", searchTerm))
                searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=person)(displayName=*{0}*))", searchTerm))
                searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=person)(sn=*{0}*))", searchTerm))
                searchQuery.Append(")")
                searcher.Filter = searchQuery.ToString
            End If
        Else
            'This is an AD Domain
            searcher.PropertiesToLoad.Add("givenName")
            searcher.PropertiesToLoad.Add("sAMAccountName")
            searcher.PropertiesToLoad.Add("userAccountControl")
            searcher.PropertiesToLoad.Add(CustomLDAPAttributeEnabled)

            If String.IsNullOrEmpty(searchTerm) OrElse searchTerm = "*" Then
                Select Case lic

                    Case Products.MFA
                        ' Licence mapping works on the exact value of CustomLDAPAttributeEnabled.
                        ' MFA matches FenrirexEnabled:0 and :1, PSM matches :2, and Both matches
                        ' all three. These are equality matches, so any extra text in the
                        ' attribute value drops the account.
                        searcher.Filter = String.Format("(|(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:0))(&(objectCategory=person)(objectClass=user)({1}=FenrirexEnabled:1)))", CustomLDAPAttributeEnabled, CustomLDAPAttributeEnabled)
                    Case Products.PSM
                        searcher.Filter = String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:2))", CustomLDAPAttributeEnabled)

                    Case Products.Both
                        searcher.Filter = String.Format("(|(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:0))(&(objectCategory=person)(objectClass=user)({1}=FenrirexEnabled:1))(&(objectCategory=person)(objectClass=user)({2}=FenrirexEnabled:2)))", CustomLDAPAttributeEnabled, CustomLDAPAttributeEnabled, CustomLDAPAttributeEnabled)
                End Select
            Else
                ' With a term, each licence value allowed for lic is paired with a substring test
                ' on sAMAccountName, givenName and sn, and all pairs are joined in one OR. MFA
                ' therefore gives six clauses, PSM three and Both nine; for PSM and term smi one
                ' clause is
                ' (&(objectCategory=person)(objectClass=user)(attr=FenrirexEnabled:2)(sn=*smi*)).
                Dim searchQuery As New Text.StringBuilder
                searchQuery.Append("(|")

                Select Case lic

                    Case Products.MFA
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:0)(sAMAccountName=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:0)(givenName=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:0)(sn=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:1)(sAMAccountName=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:1)(givenName=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:1)(sn=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))

                    Case Products.PSM
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:2)(sAMAccountName=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:2)(givenName=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:2)(sn=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))
                    Case Products.Both
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:0)(sAMAccountName=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:0)(givenName=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:0)(sn=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:1)(sAMAccountName=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:1)(givenName=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:1)(sn=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:2)(sAMAccountName=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:2)(givenName=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))
                        searchQuery.Append(String.Format("(&(objectCategory=person)(objectClass=user)({0}=FenrirexEnabled:2)(sn=*{1}*))", CustomLDAPAttributeEnabled, searchTerm))

                End Select
                searchQuery.Append(")")
                searcher.Filter = searchQuery.ToString
            End If
        End If
        Log.AddText(String.Format("Searcher Filter: {0}", searcher.Filter), True, "GetUsersTableUnhandled")

        'Retrieve instance records from AD
        Log.AddText("Searching for user accounts...", True, "GetUsersTableUnhandled")
        ' The result collection is disposed by its Using block; the searcher, which is not in one,
        ' is disposed after the loop.
        Using res As SearchResultCollection = searcher.FindAll
            Log.AddText(String.Format("Search Results Count: {0}", res.Count), True, "GetUsersTableUnhandled")
            'Iterate through search results and extract info needed
            Dim resProps As ResultPropertyValueCollection
            'Get a count of the number of attributes we care about (the known values of the schema specified above)
            Dim c As Integer = 0
            ' The width is taken from the same enum as the legacy method so callers can handle
            ' both tables alike. Columns 0 to 5 are written for each row.
            Dim attributeCount As Integer = [Enum].GetValues(GetType(UsersTableColumns)).Length
            Log.AddText(String.Format("Resizing domainUsers array: {0},{1}", res.Count - 1, attributeCount), True, "GetUsersTableUnhandled")
            'Now make an array of the right size
            ReDim userArray(res.Count - 1, attributeCount - 1)
            ' Rows are filled in result order, with c as the row index. An empty result gives an
            ' array with zero rows, as in the legacy method.
            For Each searchResult As SearchResult In res
                Log.AddText("*******************************", True, "GetUsersTableUnhandled")
                Log.AddText(String.Format("Processing account {0} of {1}", c + 1, res.Count), True, "GetUsersTableUnhandled")
                ' For realm rows the account name comes from cn and the first-name column from
                ' displayName, matching the attributes loaded for realms above.
                If realmUsers Then
                    Log.AddText(String.Format("AccountName: {0}", searchResult.Properties("cn")(0)), True, "GetUsersTableUnhandled")
                    userArray(c, 0) = searchResult.Properties("cn")(0).ToString

                    Try
                        resProps = searchResult.Properties("displayName")
                        If resProps.Count > 0 Then
                            Log.AddText(String.Format("FirstName: {0}", resProps(0)), True, "GetUsersTableUnhandled")
                            userArray(c, 1) = resProps(0).ToString
                        Else
                            Log.AddText("FirstName: Empty", True, "GetUsersTableUnhandled")
                            userArray(c, 1) = String.Empty
                        End If
                    Catch ex As Exception
                        Log.AddText(String.Format("Error: {0}", ex), True, "GetUsersTableUnhandled")
                        Log.AddText("FirstName: Empty", True, "GetUsersTableUnhandled")
                        userArray(c, 1) = String.Empty
                    End Try
                Else
                    Log.AddText(String.Format("AccountName: {0}", searchResult.Properties("sAMAccountName")(0)), True, "GetUsersTableUnhandled")
                    userArray(c, 0) = searchResult.Properties("sAMAccountName")(0).ToString

                    Try
                        resProps = searchResult.Properties("givenName")
                        If resProps.Count > 0 Then
                            Log.AddText(String.Format("FirstName: {0}", resProps(0)), True, "GetUsersTableUnhandled")
                            userArray(c, 1) = resProps(0).ToString
                        Else
                            Log.AddText("FirstName: Empty", True, "GetUsersTableUnhandled")
                            userArray(c, 1) = String.Empty
                        End If
                    Catch ex As Exception
                        Log.AddText(String.Format("Error: {0}", ex), True, "GetUsersTableUnhandled")
                        Log.AddText("FirstName: Empty", True, "GetUsersTableUnhandled")
                        userArray(c, 1) = String.Empty
                    End Try
                End If

                'figure out the rest of the attributes
                Try
                    ' Last name and description are read identically for realm and AD rows, each
                    ' in its own Try with an empty string as the fallback.
                    resProps = searchResult.Properties("sn")
                    If resProps.Count > 0 Then
                        Log.AddText(String.Format("LastName: {0}", resProps(0)), True, "GetUsersTableUnhandled")
                        userArray(c, 2) = resProps(0).ToString
                    Else
                        Log.AddText("LastName: Empty", True, "GetUsersTableUnhandled")
                        userArray(c, 2) = String.Empty
                    End If
                Catch ex As Exception
                    Log.AddText(String.Format("Error: {0}", ex), True, "GetUsersTableUnhandled")
                    Log.AddText("LastName: Empty", True, "GetUsersTableUnhandled")
                    userArray(c, 2) = String.Empty
                End Try

                Try
                    resProps = searchResult.Properties("description")
                    If resProps.Count > 0 Then
                        Log.AddText(String.Format("Description: {0}", resProps(0)), True, "GetUsersTableUnhandled")
                        userArray(c, 3) = resProps(0).ToString
                    Else
                        Log.AddText("Description: Empty", True, "GetUsersTableUnhandled")
                        userArray(c, 3) = String.Empty
                    End If
                Catch ex As Exception
                    Log.AddText(String.Format("Error: {0}", ex), True, "GetUsersTableUnhandled")
                    Log.AddText("Description: Empty", True, "GetUsersTableUnhandled")
                    userArray(c, 3) = String.Empty
                End Try

                If realmUsers Then
                    Try
                        Log.AddText("Getting Core User data", True, "GetUsersTableUnhandled")
                        ' GetDataInAttributeTag extracts the FenrirexEnabled value from the
                        ' external attribute. CBool then converts that string, so 1 gives Enabled
                        ' and 0 gives Disabled, while a value CBool cannot convert throws and the
                        ' row gets Unknown.
                        Dim fenrirexEnabled As String = GetDataInAttributeTag(searchResult.Properties(CustomLDAPAttributeEnabledExternal), LDAPdataType.FenrirexEnabled)
                        Log.AddText(String.Format("fenrirexEnabled: {0}", fenrirexEnabled), True, "GetUsersTableUnhandled")
                        If CBool(fenrirexEnabled) Then
                            Log.AddText("Status: Enabled", True, "GetUsersTableUnhandled")
                            userArray(c, 4) = "Enabled"
                        Else
                            Log.AddText("Status: Disabled", True, "GetUsersTableUnhandled")
                            userArray(c, 4) = "Disabled"
                        End If
                    Catch ex As Exception
                        Log.AddText(String.Format("Error: {0}", ex), True, "GetUsersTableUnhandled")
                        Log.AddText("Status: Unknown", True, "GetUsersTableUnhandled")
                        userArray(c, 4) = "Unknown"
                    End Try
                Else
                    Try
                        ' userAccountControl is read before the licence value, so if it is missing
                        ' or unreadable the status becomes Unknown even when the licence attribute
                        ' is present.
                        Dim userAccountControl As Integer = CInt(searchResult.Properties("userAccountControl")(0))
                        Log.AddText(String.Format("User Account Control: {0}", userAccountControl), True, "GetUsersTableUnhandled")
                        'Use binary to determine if ADDisabled
                        '2 = This account is disabled
                        '512 = This user is a user account
                        'Only flag the disabled flag.
                        Dim intAdDisabled As Boolean = (userAccountControl And 2) = 2
                        Log.AddText(String.Format("AD Account Disabled: {0}", intAdDisabled), True, "GetUsersTableUnhandled")
                        Log.AddText("Getting Core User data", True, "GetUsersTableUnhandled")
                        Dim fenrirexEnabled As String = GetDataInAttributeTag(searchResult.Properties(CustomLDAPAttributeEnabled), LDAPdataType.FenrirexEnabled)
                        Log.AddText(String.Format("fenrirexEnabled: {0}", fenrirexEnabled), True, "GetUsersTableUnhandled")

                        ' Status combines both sources. For example, userAccountControl 514 (512 +
                        ' 2) has bit 2 set, so a licence value of 1 gives Disabled and 2 gives PSM
                        ' Disabled; with 512 they give Enabled and PSM Enabled. A value of 0 is
                        ' Disabled whatever AD says, and any other value matches no case and
                        ' leaves column 4 as Nothing.
                        Select Case fenrirexEnabled
                            Case "0"
                                Log.AddText("Status: Disabled", True, "GetUsersTableUnhandled")
                                userArray(c, 4) = "Disabled"
                            Case "1"
                                If intAdDisabled Then
                                    Log.AddText("Status: Fenrirex is Enabeld, but AD is Disabled", True, "GetUsersTableUnhandled")
                                    userArray(c, 4) = "Disabled"
                                Else
                                    Log.AddText("Status: Enabled", True, "GetUsersTableUnhandled")
                                    userArray(c, 4) = "Enabled"
                                End If
                            Case "2"
                                If intAdDisabled Then
                                    Log.AddText("Status: PSM Disabled", True, "GetUsersTableUnhandled")
                                    userArray(c, 4) = "PSM Disabled"
                                Else
                                    Log.AddText("Status: PSM Enabled", True, "GetUsersTableUnhandled")
                                    userArray(c, 4) = "PSM Enabled"
                                End If
                        End Select
                    Catch ex As Exception
                        Log.AddText(String.Format("Error: {0}", ex), True, "GetUsersTableUnhandled")
                        Log.AddText("Status: Unknown", True, "GetUsersTableUnhandled")
                        userArray(c, 4) = "Unknown"
                    End Try
                End If

                Try
                    ' Column 5 holds the full ADsPath of the result for both realm and AD rows.
                    userArray(c, 5) = searchResult.Path
                    Log.AddText(String.Format("DirectPath: {0}", searchResult.Path), True, "GetUsersTableUnhandled")
                Catch ex As Exception
                    Log.AddText(String.Format("Error: {0}", ex), True, "GetUsersTableUnhandled")
                    Log.AddText("DirectPath: Empty", True, "GetUsersTableUnhandled")
                    userArray(c, 5) = String.Empty
                End Try
                Log.AddText(String.Format("Completed account {0} of {1}", c + 1, res.Count), True, "GetUsersTableUnhandled")
                c += 1
            Next
        End Using
        ' The searcher comes from one of several branches and is not held in a Using block, so it
        ' is disposed explicitly here after its results have been released.
        searcher.Dispose()
        Log.AddText("Returning Array", True, "GetUsersTableUnhandled")
        Return userArray
    End Function


    ''' <summary>
    ''' Resolves a GUID to its directory entry using the searcher that GetDirectorySearcherFromGUID
    ''' configures for the given guid and scope.
    ''' </summary>
    Private Function GetDirectoryEntryFromGUIDUnhandled(guid As Guid, scope As TargetScope) As DirectoryEntry
        Log.AddHeader2("GetDirectoryEntryFromGUIDUnhandled")

        Dim searcher As DirectorySearcher = GetDirectorySearcherFromGUID(guid, scope)

        Log.AddText("Searching for Directory Entry", True, "GetDirectoryEntryFromGUIDUnhandled")
        ' FindOne returns only the first match, or Nothing when no entry matches, in which case
        ' the call on res below throws to the caller.
        Dim res As SearchResult = searcher.FindOne
        Log.AddText("Returning Directory Entry from searcher", True, "GetDirectoryEntryFromGUIDUnhandled")
        Return res.GetDirectoryEntry
    End Function
#End Region

End Class
