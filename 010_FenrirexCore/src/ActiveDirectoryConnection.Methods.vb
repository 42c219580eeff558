' Resolves a user to a directory entry through a chain of directory searches, and counts enabled
' user accounts across the forest. If the user already has a stored direct path, the resolver
' binds to it. Otherwise it tries a UPN or account-name search in an AD domain, then a search of
' realm containers for external users, then an attribute search domain by domain, stopping at the
' first match it accepts. Along the way it writes the resolved realm, DNS domain, direct path and
' external flag back onto the passed User, so a later call for the same user takes the stored-path
' route. Searchers come from the shared domain controller manager field and are disposed here,
' while the returned entry belongs to the caller.
Imports System.DirectoryServices
Imports System.IO
Imports System.Management
Imports System.Security.AccessControl
Imports System.Text

Partial Public Class ActiveDirectoryConnection
    Inherits AbstractConnection


    ''' <summary>
    ''' Queries the directory to obtain a <see href="DirectoryEntry">Directory Entry</see> for a specified user
    ''' </summary>
    ''' <param name="user">The user</param>
    ''' <param name="attribute">The custom attribute name</param>
    ''' <param name="value">The custom attribute Value</param>
    ''' <returns>The user's DirectoryEntry</returns>
    ''' <exception cref="Exception">Errors obtaining the Directory Entry</exception>
    ''' <permission cref="SecurityException">Does not have sufficient access rights to 
    ''' perform the operation</permission>
    Private Function GetUserDirectoryEntryUnhandled(user As User, attribute As String,
                                                    value As String) As DirectoryEntry
        ' Every trace line below is tagged with the method name so the lines of one resolution can
        ' be grouped. The parameters are logged first, and the user is logged only as present or
        ' absent, before any of its members are read.
        Log.AddHeader2("GetUserDirectoryEntryUnhandled")
        Log.AddText("Received Values    user object exists: " & (user IsNot Nothing).ToString, True,
                    "GetUserDirectoryEntryUnhandled")
        Log.AddText("                            attribute: " & attribute, True,
                    "GetUserDirectoryEntryUnhandled")
        Log.AddText("                                value: " & value, True,
                    "GetUserDirectoryEntryUnhandled")
        ' userDirectoryEntry is the only object handed back. searcher and searchResults are kept
        ' at method scope so the cleanup at the end can dispose whichever ones were created last,
        ' whatever branch ran.
        Dim userDirectoryEntry As DirectoryEntry
        Dim searchResult As SearchResult = Nothing
        Dim searcher As DirectorySearcher = Nothing
        Dim searchResults As SearchResultCollection = Nothing
        Dim domainBasedRealm As Boolean
        ' The caller's attribute path is used only when both attribute and value are non-empty.
        ' For example, an attribute with an empty value falls back to the name-based searches and
        ' then to the configured default attribute.
        Dim useCustomAttribute As Boolean = Not String.IsNullOrEmpty(attribute) AndAlso Not String.IsNullOrEmpty(value)
        Log.AddText($"useCustomAttribute: {useCustomAttribute}", True,
                       "GetUserDirectoryEntryUnhandled")
        Log.AddText($"user DirectPath: {user.DirectPath}", True,
                    "GetUserDirectoryEntryUnhandled")
        ' An empty DirectPath means the user has not been resolved yet, so the full search chain
        ' runs. A stored path skips straight to binding and classifying in the Else branch near
        ' the end.
        If String.IsNullOrEmpty(user.DirectPath) Then
            ' When the caller supplies an attribute/value pair, the UPN, account-name and
            ' realm-container searches are all skipped, and control goes directly to the attribute
            ' search below.
            If Not useCustomAttribute Then
                Log.AddText($"user Domain: {user.Realm}", True,
                       "GetUserDirectoryEntryUnhandled")
                ' With no realm, domainBasedRealm chooses the route. No UPN counts as domain
                ' based, so a user with only an account name is searched through the global
                ' catalog. A UPN the manager does not report as domain based is routed to the
                ' realm-container search further down.
                If String.IsNullOrEmpty(user.Realm) = True Then
                    'No Domain  UPN provided. Search by AccountName

                    If String.IsNullOrEmpty(user.UPN) Then domainBasedRealm = True _
                        Else domainBasedRealm = _domainControllerManager.IsDomainBasedUpn(user.UPN)
                    Log.AddText($"domainBasedRealm: {domainBasedRealm}", True,
                       "GetUserDirectoryEntryUnhandled")
                    If domainBasedRealm = True Then
                        Log.AddText("Creating GC Searcher", True,
                       "GetUserDirectoryEntryUnhandled")
                        searcher = _domainControllerManager.GetGlobalCatalogSearcher
                        Log.AddText("Global Catalog Searcher created", True,
                       "GetUserDirectoryEntryUnhandled")
                    Else
                        Log.AddText("Creating Primary Domain DC searcher", True,
                       "GetUserDirectoryEntryUnhandled")
                        searcher = _domainControllerManager.GetDomainPrimarySearcher
                        Log.AddText("Primary Domain DC Searcher created", True,
                       "GetUserDirectoryEntryUnhandled")
                    End If

                Else
                    'A realm is specified
                    If _domainControllerManager.IsAdDomain(user.Realm) Then

                        Log.AddText($"The specified realm {user.Realm} is an AD domain.", True,
                           "GetUserDirectoryEntryUnhandled")
                        domainBasedRealm = True
                        Log.AddText($"Creating searcher for domain: {user.Realm}", True,
                           "GetUserDirectoryEntryUnhandled")
                        searcher = _domainControllerManager.GetDomainSearcher(user.Realm, "")
                        Log.AddText("Domain Searcher created", True,
                           "GetUserDirectoryEntryUnhandled")
                    Else
                        'Realm is not an AD domain. Search the domain of the DC on which the password service is running.
                        Log.AddText($"The specified realm {user.Realm} is NOT an AD domain.", True,
                            "GetUserDirectoryEntryUnhandled")
                        domainBasedRealm = False
                        Log.AddText("Creating Primary Domain searcher", True,
                           "GetUserDirectoryEntryUnhandled")
                        searcher = _domainControllerManager.GetDomainPrimarySearcher
                        Log.AddText("Primary Domain Searcher created", True,
                            "GetUserDirectoryEntryUnhandled")
                    End If
                End If

                Log.AddText("Adding distinguishedName to searcher", True,
                           "GetUserDirectoryEntryUnhandled")
                ' distinguishedName is requested because a global catalog hit carries a GC path.
                ' The conversion near the end reads this property to rebuild that hit as an LDAP
                ' path.
                searcher.PropertiesToLoad.Add("distinguishedName")

                Log.AddText($"domainBasedRealm: {domainBasedRealm}", True,
                       "GetUserDirectoryEntryUnhandled")
                ' Inside AD the UPN is tried before the account name. The account-name search runs
                ' only when no UPN was given; it is not a fallback after a UPN search that finds
                ' nothing.
                If domainBasedRealm = True Then
                    Log.AddText($"user UPN: {user.UPN}", True,
                       "GetUserDirectoryEntryUnhandled")
                    Log.AddText($"user AccountName: {user.AccountName}", True,
                       "GetUserDirectoryEntryUnhandled")
                    If Not String.IsNullOrEmpty(user.UPN) Then
                        Try
                            ' Values are escaped before they go into the LDAP filter, so
                            ' characters such as parentheses or asterisks in a UPN are matched
                            ' literally instead of changing the filter's structure.
                            searcher.Filter = $"(&(objectCategory=person)(objectClass=user)(userPrincipalName={EscapeLdapFilterValue(user.UPN)}))"
                            Log.AddText($"Searcher Filter: {searcher.Filter}", True,
                               "GetUserDirectoryEntryUnhandled")
                            Log.AddText("Searching for user", True,
                                       "GetUserDirectoryEntryUnhandled")
                            searchResult = searcher.FindOne
                            Log.AddText("Search complete", True,
                                       "GetUserDirectoryEntryUnhandled")
                        Catch ex As Exception
                            ' A failed UPN search is written to the event log against the user's
                            ' SID. The searcher is disposed and the exception rethrown, so no
                            ' later step of the chain runs for this user.
                            EventLog.WriteEntry(EventLogs.FenrirexAD,
                                                $"An error occurred locating the user object {user.UPN} via UPN.{ControlChars.NewLine}{ex.Message}",
                                                EventLogEntryType.Warning, &HAF1, user.AccountSid)
                            Log.AddText($"An error occurred locating the user object {user.UPN} via UPN." & ControlChars.NewLine & ex.ToString, True,
                               "GetUserDirectoryEntryUnhandled")
                            If searcher IsNot Nothing Then searcher.Dispose()
                            Throw ex
                        End Try
                        ' When an administrator@ UPN finds nothing, the text after the @ is
                        ' checked as an AD domain name. If it is one, the user is rewritten as
                        ' that domain's administrator account and resolved again.
                        If searchResult Is Nothing Then
                            Log.AddText("Search result is nothing, checking for administrator account.", True,
                                "GetUserDirectoryEntryUnhandled")
                            'Support the local domain administrator creating their selected MFA and SSPR Methods for the local AD domain from the MSP UI
                            If Not String.IsNullOrEmpty(user.UPN) AndAlso user.UPN.ToLower.Contains("administrator@") Then
                                Log.AddText("Found administrator@ in UPN", True,
                                           "GetUserDirectoryEntryUnhandled")
                                ' Split on @ picks the second piece. For administrator@corp the
                                ' name checked is corp, and that same piece becomes the new realm
                                ' below.
                                If _domainControllerManager.IsAdDomain(user.UPN.Split("@")(1)) Then
                                    'Change UPN to DirectoryServices Entry and SearchResults Collection for "Administrator if the prefix is an AD Domain

                                    'Update the AccountName and UPN so that the user manager and AccountLockoutManager can find the user in AD
                                    user.AccountName = "administrator"
                                    user.Realm = user.UPN.Split("@")(1)
                                    user.DomainDns = Singleton.Instance.GetDomainControllerManager.GetDnsDomainNameFromNetBios(user.Realm)
                                    ' Clearing the UPN decides the route of the second pass. The
                                    ' realm is now set and is an AD domain, so a domain searcher
                                    ' is made, the UPN branch is skipped, and the sAMAccountName
                                    ' search with FindOne runs for administrator. Without the
                                    ' clear, the UPN search would simply run again.
                                    user.UPN = String.Empty
                                    Log.AddText($"Found domain {user.Realm} in UPN", True,
                                           "GetUserDirectoryEntryUnhandled")
                                    Log.AddText("Calling GetUserDirectoryEntryUnhandled again with new administrator details", True,
                                           "GetUserDirectoryEntryUnhandled")
                                    Dim obj As DirectoryEntry = GetUserDirectoryEntryUnhandled(user, attribute, value)
                                    Log.AddText("Returning the administrator user directory entry", True,
                                           "GetUserDirectoryEntryUnhandled")
                                    ' The outer searcher is disposed here because this early
                                    ' return skips the cleanup at the end of the method.
                                    If searcher IsNot Nothing Then searcher.Dispose()
                                    Return obj
                                End If
                            End If
                        End If
                    ElseIf Not String.IsNullOrEmpty(user.AccountName) Then
                        searcher.Filter = $"(&(objectCategory=person)(objectClass=user)(sAMAccountName={EscapeLdapFilterValue(user.AccountName)}))"
                        Log.AddText($"Searcher Filter: {searcher.Filter}", True,
                               "GetUserDirectoryEntryUnhandled")
                        Log.AddText($"user Realm: {user.Realm}", True,
                           "GetUserDirectoryEntryUnhandled")
                        ' Without a realm the account name may exist in several domains of the
                        ' global catalog, so FindAll is used and only a count of exactly one is
                        ' accepted. Two matches give Nothing and fall through to the attribute
                        ' search. With a realm, the searcher is already scoped to that domain and
                        ' FindOne takes the first match.
                        If String.IsNullOrEmpty(user.Realm) Then
                            Log.AddText("Searching for user(s)", True,
                                       "GetUserDirectoryEntryUnhandled")
                            searchResults = searcher.FindAll
                            Log.AddText($"Number of results: {searchResults.Count}", True,
                           "GetUserDirectoryEntryUnhandled")
                            If searchResults.Count = 1 Then
                                searchResult = searchResults.Item(0)
                                Log.AddText("Using single search result", True,
                                           "GetUserDirectoryEntryUnhandled")
                            Else
                                searchResult = Nothing
                                Log.AddText("Search result was ambiguous, setting to nothing", True,
                                           "GetUserDirectoryEntryUnhandled")
                            End If
                        Else
                            Log.AddText("Searching for user", True,
                                       "GetUserDirectoryEntryUnhandled")
                            searchResult = searcher.FindOne
                            Log.AddText("Search complete", True,
                                       "GetUserDirectoryEntryUnhandled")
                        End If
                    Else
                        ' This branch runs when neither a UPN nor an account name is set. The
                        ' attribute search below still runs if a default attribute is configured.
                        Log.AddText("Condition unexpected - Setting Search Result to Nothing", True,
                                   "GetUserDirectoryEntryUnhandled")
                        searchResult = Nothing
                    End If

                Else
                    Log.AddText("User Realm is not an AD domain", True,
                               "GetUserDirectoryEntryUnhandled")

                    ' External users are found as person objects below the configured realms
                    ' container, matched by CN or adminDisplayName. If that container cannot be
                    ' obtained, no search runs here and the result stays Nothing.
                    Dim realmContainer As DirectoryEntry = GetResourceDirectoryEntry(Resources.RealmsContainer)
                    If realmContainer IsNot Nothing Then
                        'Not a domain based realm
                        Log.AddText($"user AccountName: {user.AccountName}", True,
                           "GetUserDirectoryEntryUnhandled")
                        Log.AddText($"user Realm: {user.Realm}", True,
                           "GetUserDirectoryEntryUnhandled")
                        Log.AddText($"user UPN: {user.UPN}", True,
                           "GetUserDirectoryEntryUnhandled")
                        If Not String.IsNullOrEmpty(user.AccountName) AndAlso
                    Not String.IsNullOrEmpty(user.Realm) Then
                            'Search by user name within the specified realm container
                            searcher = New DirectorySearcher(realmContainer)
                            searcher.PropertyNamesOnly = True
                            searcher.SearchScope = SearchScope.Subtree
                            ' This first finds every container anywhere below the realms container
                            ' whose CN equals the realm name. The loop then looks for the account
                            ' inside each of those containers.
                            searcher.Filter = $"(&(objectCategory=container)(objectClass=container)(CN={EscapeLdapFilterValue(user.Realm)}))"
                            Log.AddText($"Searcher Filter: {searcher.Filter}", True,
                           "GetUserDirectoryEntryUnhandled")
                            Log.AddText("Searching all Realms for container matches", True,
                                           "GetUserDirectoryEntryUnhandled")
                            Dim searchResultCollection As SearchResultCollection = searcher.FindAll
                            Log.AddText($"Search complete, Realms found: {searchResultCollection.Count}", True,
                           "GetUserDirectoryEntryUnhandled")
                            Dim firstpass As Boolean = True
                            ' Each pass replaces the searcher with one rooted at a matching
                            ' container, and the person is accepted only if a single container
                            ' holds it. For example, if realm containers A and B both contain
                            ' CN=user1, A's hit is kept, then B's hit resets the result to Nothing
                            ' and ends the loop.
                            For Each result As SearchResult In searchResultCollection
                                searcher.Dispose()
                                searcher = New DirectorySearcher(result.GetDirectoryEntry)
                                searcher.PropertyNamesOnly = True
                                searcher.Filter = $"(&(objectCategory=person)(objectClass=person)(CN={EscapeLdapFilterValue(user.AccountName)}))"
                                Log.AddText($"Searcher Filter: {searcher.Filter}", True,
                           "GetUserDirectoryEntryUnhandled")
                                Log.AddText("Searching for external user", True,
                                           "GetUserDirectoryEntryUnhandled")
                                Dim containerResult As SearchResult = searcher.FindOne
                                Log.AddText("Search for user in Realm complete", True,
                           "GetUserDirectoryEntryUnhandled")
                                If containerResult IsNot Nothing Then
                                    If firstpass = True Then
                                        firstpass = False
                                        searchResult = containerResult
                                        'Multiple domains may have external users configured with the same user name
                                    Else
                                        searchResult = Nothing
                                        Exit For
                                    End If
                                End If
                            Next
                            ' The container collection is disposed here. searchResult, if set,
                            ' came from a per-container FindOne, not from this collection.
                            searchResultCollection.Dispose()
                            ' When no container match was accepted, adminDisplayName is compared
                            ' with realm\account instead. \5C is the LDAP filter escape for a
                            ' backslash, so for realm R and account a the value searched is R\a.
                            ' Again, only a single hit is accepted.
                            If searchResult Is Nothing Then
                                Log.AddText($"Account not found in a Realm container {user.Realm}", True,
                           "GetUserDirectoryEntryUnhandled")
                                'The user may have been invited from the forest root to another directory
                                searcher.Dispose()
                                searcher = New DirectorySearcher(realmContainer)
                                searcher.PropertyNamesOnly = True
                                searcher.SearchScope = SearchScope.Subtree
                                searcher.Filter = $"(&(objectCategory=person)(objectClass=person)(adminDisplayName={EscapeLdapFilterValue(user.Realm)}\5C{EscapeLdapFilterValue(user.AccountName)}))"
                                Log.AddText($"Searcher Filter: {searcher.Filter}", True,
                           "GetUserDirectoryEntryUnhandled")
                                Log.AddText($"Searching in all Realms by UPN for an external user {user.Realm}\{user.AccountName} - MSP Storage Format", True,
                                           "GetUserDirectoryEntryUnhandled")
                                searchResults = searcher.FindAll
                                Log.AddText($"Number of results: {searchResults.Count}", True,
                           "GetUserDirectoryEntryUnhandled")
                                If searchResults.Count = 1 Then
                                    searchResult = searchResults.Item(0)
                                    Log.AddText("Using single search result", True,
                           "GetUserDirectoryEntryUnhandled")
                                Else
                                    searchResult = Nothing
                                    Log.AddText("Search result was ambiguous, setting to nothing", True,
                           "GetUserDirectoryEntryUnhandled")
                                End If
                            End If

                        ElseIf Not String.IsNullOrEmpty(user.UPN) Then
                            ' With only a UPN, adminDisplayName is compared with the whole UPN.
                            ' FindOne takes the first match, with no ambiguity check.
                            searcher = New DirectorySearcher(realmContainer)
                            Log.AddText("Adding distinguishedName to searcher", True,
                           "GetUserDirectoryEntryUnhandled")
                            searcher.PropertiesToLoad.Add("distinguishedName")
                            searcher.SearchScope = SearchScope.Subtree
                            searcher.Filter = $"(&(objectCategory=person)(objectClass=person)(adminDisplayName={EscapeLdapFilterValue(user.UPN)}))"
                            Log.AddText($"Searcher Filter: {searcher.Filter}", True,
                           "GetUserDirectoryEntryUnhandled")
                            Log.AddText("Searching for external user", True,
                           "GetUserDirectoryEntryUnhandled")
                            searchResult = searcher.FindOne
                            Log.AddText("Search complete", True,
                           "GetUserDirectoryEntryUnhandled")
                        End If

                    End If
                    ' Any hit from the realm-container searches marks the user as external. That
                    ' flag later selects realm-name parsing of the path instead of DNS-domain
                    ' parsing.
                    If searchResult IsNot Nothing Then user.ExternalUser = True

                End If
            End If

            'Is the object matched to search result
            If searchResult Is Nothing Then
#Region "If the object could not be matched by UPN or AccountName then try by defined custom attribute"
                ' The attribute search runs when the earlier searches found nothing, or when they
                ' were skipped because the caller gave an attribute/value pair.
                Log.AddText("Search result is nothing", True,
                           "GetUserDirectoryEntryUnhandled")

                '2. search with default attribute
                Log.AddText($"Custom Username Attribute: {_adUsernameCustomAttribute}", True,
                           "GetUserDirectoryEntryUnhandled")
                Dim searchAttribute As String
                ' A caller-supplied attribute wins; otherwise the configured default is used. If
                ' both are empty, the whole attribute search is skipped and the result stays
                ' Nothing.
                If useCustomAttribute Then searchAttribute = attribute Else searchAttribute = _adUsernameCustomAttribute
                Log.AddText($"searchAttribute: {searchAttribute}", True,
                           "GetUserDirectoryEntryUnhandled")
                If Not String.IsNullOrEmpty(searchAttribute) Then
                    Dim searchDomains As List(Of String)
                    ' No realm means every domain name the manager lists is searched in turn. A
                    ' realm limits the search to that one name, which is passed to
                    ' GetDomainSearcher whether or not it is an AD domain.
                    If String.IsNullOrEmpty(user.Realm) Then
                        'No realm specified 
                        searchDomains = _domainControllerManager.DomainDnsNames
                    Else
                        'Just search the specified realm (may be an AD domain or a realm)
                        searchDomains = New List(Of String) From {user.Realm}
                    End If
                    ' The loop stops at the first domain that returns exactly one match. It also
                    ' stops at the first domain with several matches, which ends the search with
                    ' Nothing. Domains with no match are passed over.
                    For Each searchdomain As String In searchDomains
                        Log.AddText($"Searching in domain: {searchdomain}", True,
                           "GetUserDirectoryEntryUnhandled")
                        Log.AddText("Creating searcher", True,
                           "GetUserDirectoryEntryUnhandled")
                        ' Any earlier searcher, including one left over from the name searches
                        ' above, is disposed before a new one is made for this domain.
                        If searcher IsNot Nothing Then searcher.Dispose()
                        searcher = _domainControllerManager.GetDomainSearcher(searchdomain, "")
                        Log.AddText($"Domain Searcher created for domain: {searchdomain}", True,
                       "GetUserDirectoryEntryUnhandled")
                        ' The attribute is matched against the caller's value. Failing that, it is
                        ' matched against the account name, or against the UPN when there is no
                        ' account name. For example, with no value and AccountName user1, the
                        ' default attribute is tested for user1.
                        If useCustomAttribute Then
                            'Use AccountID and custom Attribute  value
                            searcher.Filter = $"(&(objectCategory=person)(objectClass=person)({searchAttribute}={EscapeLdapFilterValue(value)}))"
                        Else
                            'Use AccountName and custom Attribute  value
                            If Not String.IsNullOrEmpty(user.AccountName) Then
                                searcher.Filter = $"(&(objectCategory=person)(objectClass=person)({searchAttribute}={EscapeLdapFilterValue(user.AccountName)}))"
                            ElseIf Not String.IsNullOrEmpty(user.UPN) Then
                                searcher.Filter = $"(&(objectCategory=person)(objectClass=person)({searchAttribute}={EscapeLdapFilterValue(user.UPN)}))"
                            End If
                        End If
                        Log.AddText($"Searcher Filter: {searcher.Filter}", True,
                           "GetUserDirectoryEntryUnhandled")
                        ' objectClass is loaded so that a match can later be classed as internal
                        ' or external without another directory read.
                        searcher.PropertiesToLoad.Add("objectClass")
                        Log.AddText("Searching for user(s)", True,
                                       "GetUserDirectoryEntryUnhandled")
                        ' The previous domain's results are disposed before the next FindAll. When
                        ' a single match is taken, the loop exits at once, so the collection
                        ' holding that result is left for the final cleanup.
                        If searchResults IsNot Nothing Then searchResults.Dispose()
                        searchResults = searcher.FindAll
                        Log.AddText($"Number of results: {searchResults.Count}", True,
                           "GetUserDirectoryEntryUnhandled")
                        ' Zero matches keeps the result Nothing and the loop moves on to the next
                        ' domain.
                        If searchResults.Count = 0 Then
                            'An match was not found
                            Log.AddText("A search result was not found, setting to nothing", True,
                                       "GetUserDirectoryEntryUnhandled")
                            searchResult = Nothing
                        ElseIf searchResults.Count = 1 Then
                            'A "single" match was found for the custom attribute value or account name/UPN
                            'If there were no matches in the previous domain, use the search result
                            'In this instance, if there was a "valid" single match from a previous domain
                            'Then we will treat all subsequent single matches as  ambiguous.
                            If searchResult Is Nothing Then
                                'A single match was not found and this is the first "valid" single match to be found
                                Log.AddText("Search result is nothing", True,
                                               "GetUserDirectoryEntryUnhandled")
                                searchResult = searchResults.Item(0)
                                Log.AddText("Using single search result", True,
                                               "GetUserDirectoryEntryUnhandled")
                                Exit For
                            Else
                                'A single match was found for this custom attribute value in a previous domain
                                Log.AddText("Search result is not nothing", True,
                                               "GetUserDirectoryEntryUnhandled")
                                Log.AddText("Search result was ambiguous, setting to nothing", True,
                                               "GetUserDirectoryEntryUnhandled")
                                searchResult = Nothing
                                EventLog.WriteEntry(EventLogs.FenrirexAD,
                                   $"Multiple user accounts where the attribute {searchAttribute} contains the required value in the forest.",
                                   EventLogEntryType.Warning, &HB07)
                                Log.AddText($"Multiple user accounts where the attribute {searchAttribute} contains the required value in the forest.", True,
                               "GetUserDirectoryEntryUnhandled")
                                Exit For
                            End If
                        Else
                            'Multiple matches were found within this domain for this custom attribute value or account name/UPN
                            Log.AddText("Search result was ambiguous within the domain, setting to nothing", True,
                               "GetUserDirectoryEntryUnhandled")
                            searchResult = Nothing
                            EventLog.WriteEntry(EventLogs.FenrirexAD,
                                   $"Multiple user accounts where the attribute {searchAttribute} contains the required value in the domain.",
                                   EventLogEntryType.Warning, &HB10)
                            Log.AddText($"Multiple user accounts where the attribute {searchAttribute} contains the required value in the domain.", True,
                           "GetUserDirectoryEntryUnhandled")
                            Exit For
                        End If
                    Next
                    ' The outcome is recorded in the event log either way: a warning when nothing
                    ' was found, or an information entry with the path when a match was found.
                    If searchResult Is Nothing Then
                        If useCustomAttribute Then
                            Log.AddText($"A user account where the attribute {searchAttribute} contains the value {value} could not be located in the forest.", True,
                       "GetUserDirectoryEntryUnhandled")
                            EventLog.WriteEntry(EventLogs.FenrirexAD,
                           $"A user account where the attribute {searchAttribute} contains the value {value} could not be located in the forest.",
                           EventLogEntryType.Warning, &HB05)
                        Else
                            Log.AddText($"A user account where the attribute {searchAttribute} contains either {user.AccountName} or {user.UPN} could not be located in the forest.", True,
                           "GetUserDirectoryEntryUnhandled")
                            EventLog.WriteEntry(EventLogs.FenrirexAD,
                           $"A user account where the attribute {searchAttribute} contains either {user.AccountName} or {user.UPN} could not be located in the forest.",
                           EventLogEntryType.Warning, &HB05)
                        End If
                    Else
                        ' A match whose objectClass does not include user, such as a plain person
                        ' object, is marked external. This replaces any flag set earlier.
                        user.ExternalUser = Not searchResult.Properties("objectClass").Contains("user")
                        Log.AddText($"ExternalUser: {user.ExternalUser}", True,
                           "GetUserDirectoryEntryUnhandled")
                        If useCustomAttribute Then
                            Log.AddText($"A user account where the attribute {searchAttribute} contains the value {value} was located in the forest at:{ControlChars.NewLine}{searchResult.Path}", True,
                       "GetUserDirectoryEntryUnhandled")
                            EventLog.WriteEntry(EventLogs.FenrirexAD,
                           $"A user account where the attribute {searchAttribute} contains the value {value} was located in the forest at:{ControlChars.NewLine}{searchResult.Path}",
                           EventLogEntryType.Information, &H710, user.AccountSid)
                        Else
                            Log.AddText($"A user account where the attribute {searchAttribute} contains either {user.AccountName} or {user.UPN} was located in the forest at:{ControlChars.NewLine}{searchResult.Path}", True,
                           "GetUserDirectoryEntryUnhandled")
                            EventLog.WriteEntry(EventLogs.FenrirexAD,
                           $"A user account where the attribute {searchAttribute} contains either {user.AccountName} or {user.UPN} was located in the forest at:{ControlChars.NewLine}{searchResult.Path}",
                           EventLogEntryType.Information, &H710, user.AccountSid)
                        End If

                    End If
                End If
#End Region

            End If
            'If a custom attribute is not matched and the provided user name is not a domain based upn return nothing
            If searchResult IsNot Nothing Then
                Log.AddText($"SearchResult Path: {searchResult.Path}", True,
                           "GetUserDirectoryEntryUnhandled")
                ' The path prefix decides how the direct path is stored. An LDAP path is kept as
                ' returned, while a GC path is rebuilt as an LDAP path on a domain controller
                ' chosen below.
                If Left(searchResult.Path, 4) = "LDAP" Then
                    'A normal LDAP entry was returned
                    If user.ExternalUser = True Then
                        ' External users get the realm name parsed from the path. Internal users
                        ' get the DNS domain, which is also copied into DomainDns.
                        user.Realm = ActiveDirectoryTools.GetRealmNameFromLDAPpath(searchResult.Path)
                    Else
                        user.Realm = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(searchResult.Path)
                        user.DomainDns = user.Realm
                    End If
                    Log.AddText($"user.Realm: {user.Realm}", True,
                           "GetUserDirectoryEntryUnhandled")
                    user.DirectPath = searchResult.Path
                    Log.AddText($"Updating AccountName with DirectPath: {user.DirectPath}", True,
                           "GetUserDirectoryEntryUnhandled")
                ElseIf Left(searchResult.Path, 2) = "GC" Then
                    'Changed July 2020 - A Global Catalog entry was returned. Convert it to an LDAP path.
                    'It may be a ForeignSecurityPrincipal or a normal user in a remote domain in the enterprise forest
                    'Convert the GC result into a standard LDAP path 
                    Dim dn As String = searchResult.Properties("distinguishedName").Item(0).ToString.Replace("/", "\/")
                    ' The distinguished name comes from the property requested earlier. Forward
                    ' slashes are escaped as \/ because an unescaped slash in an ADsPath would be
                    ' read as the separator after the server name.
                    Log.AddText($"Distinguished Name: {dn}", True,
                                   "GetUserDirectoryEntryUnhandled")
                    Dim dc As String

                    ' External users are bound through a DC of the primary domain. Internal users
                    ' are bound through a DC of their own domain, and their DNS name is also
                    ' looked up from the parsed realm.
                    If user.ExternalUser Then
                        'calculate the realm of the user's home directory
                        user.Realm = ActiveDirectoryTools.GetRealmNameFromLDAPpath(dn)
                        Log.AddText($"User domain calculated as: {user.Realm}", True,
                       "GetUserDirectoryEntryUnhandled")
                        dc = _domainControllerManager.GetDCname(_domainControllerManager.PrimaryDomainName)
                    Else
                        user.Realm = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(dn)
                        user.DomainDns = Singleton.Instance.GetDomainControllerManager.GetDnsDomainNameFromNetBios(user.Realm)
                        Log.AddText($"User domain calculated as: {user.Realm}", True,
                       "GetUserDirectoryEntryUnhandled")
                        dc = _domainControllerManager.GetDCname(user.Realm)
                    End If
                    Log.AddText($"Using Domain Controller: {dc}", True,
                           "GetUserDirectoryEntryUnhandled")
                    user.DirectPath = $"LDAP://{dc}/{dn}"
                    Log.AddText($"Updating AccountName with DirectPath: {user.DirectPath}", True,
                   "GetUserDirectoryEntryUnhandled")
                End If
            End If

            Try
                Log.AddText($"Getting Directory Entry from DirectPath: {user.DirectPath}", True,
                       "GetUserDirectoryEntryUnhandled")
                ' An empty path here means every search failed, and Nothing is returned to the
                ' caller rather than an exception being raised.
                If String.IsNullOrEmpty(user.DirectPath) Then
                    userDirectoryEntry = Nothing
                    Log.AddText("Directory Entry = Nothing", True,
                       "GetUserDirectoryEntryUnhandled")
                Else
                    ' A null user name and password with ServerBind bind as the process identity
                    ' to the server named in the path. The constructor itself does not contact the
                    ' directory, so a bad path shows up only when the caller first reads the
                    ' entry.
                    userDirectoryEntry = New DirectoryEntry(user.DirectPath,
                                                            Nothing, Nothing,
                                                            AuthenticationTypes.ServerBind)
                    Log.AddText("Directory Entry created", True,
                       "GetUserDirectoryEntryUnhandled")
                End If

            Catch ex As Exception
                ' Errors are written to the event log with the path and then rethrown to the
                ' caller.
                EventLog.WriteEntry(EventLogs.FenrirexAD,
    $"An error occurred directly accessing the user object {user.DirectPath} in the directory.{ControlChars.NewLine}{ex.Message}",
    EventLogEntryType.Warning, &HAF4)
                Log.AddText($"An error occurred directly accessing the user object {user.DirectPath} in the directory." & ControlChars.NewLine & ex.ToString, True,
"GetUserDirectoryEntryUnhandled")
                Throw ex
            End Try
        Else
            'The DirectPath is already known - just return the directoryEntry
            Try
                Log.AddText($"Getting Directory Entry: {user.DirectPath}", True,
                       "GetUserDirectoryEntryUnhandled")
                ' On this route the first read of objectClass performs the bind, so a stored path
                ' that no longer resolves throws inside this Try and is logged and rethrown.
                userDirectoryEntry = New DirectoryEntry(user.DirectPath,
                                                        Nothing, Nothing,
                                                        AuthenticationTypes.ServerBind)
                Log.AddText("Directory Entry created", True,
                       "GetUserDirectoryEntryUnhandled")
                Log.AddText($"User domain: {user.Realm}", True,
                       "GetUserDirectoryEntryUnhandled")
                ' objectClass both checks and reclassifies the stored object. user means an
                ' internal account, with its realm and DNS domain taken from the path. person
                ' without user means an external account. Anything else is disposed and yields
                ' Nothing.
                If userDirectoryEntry.Properties("objectClass").Contains("user") Then
                    user.Realm = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(userDirectoryEntry.Path)
                    user.DomainDns = Singleton.Instance.GetDomainControllerManager.GetDnsDomainNameFromNetBios(user.Realm)
                    Log.AddText($"User domain calculated as: {user.Realm}", True,
                       "GetUserDirectoryEntryUnhandled")
                    user.ExternalUser = False
                ElseIf userDirectoryEntry.Properties("objectClass").Contains("person") Then
                    user.Realm = ActiveDirectoryTools.GetRealmNameFromLDAPpath(userDirectoryEntry.Path)
                    Log.AddText($"External user realm calculated as: {user.Realm}", True,
                       "GetUserDirectoryEntryUnhandled")
                    user.ExternalUser = True
                Else
                    Log.AddText("Returning nothing", True,
                       "GetUserDirectoryEntryUnhandled")
                    userDirectoryEntry.Dispose()
                    Return Nothing
                End If

            Catch ex As Exception
                Log.AddText($"An error occurred directly accessing the user object {user.DirectPath} in the directory.{ControlChars.NewLine}{ex}", True,
"GetUserDirectoryEntryUnhandled")
                Throw ex
            End Try
        End If

        ' Cleanup runs only on normal completion. The returned entry is not disposed here, so the
        ' caller owns it and must dispose it.
        Log.AddText("Cleanup objects", True,
"GetUserDirectoryEntryUnhandled")
        If searcher IsNot Nothing Then searcher.Dispose()
        If searchResults IsNot Nothing Then searchResults.Dispose()
        Log.AddText("Returning the user directory entry", True,
"GetUserDirectoryEntryUnhandled")
        Return userDirectoryEntry
    End Function

    ''' <summary>
    ''' Used by the distribution schedule to determine whether an E5 licence is appropriate
    ''' </summary>
    Private Function GetNumberOfEnabledAdUsersInForestUnhandled() As Integer
        ' Counts enabled user accounts through the global catalog, so every domain in the forest
        ' is included. A missing searcher gives 0 rather than an error.
        Log.AddHeader2("GetNumberOfEnabledUsersInDirectoryUnhandled")
        Using searcher = _domainControllerManager.GetGlobalCatalogSearcher
            If searcher Is Nothing Then
                Log.AddText("Searcher is nothing", True,
                           "GetNumberOfEnabledAdUsersInForestUnhandled")
                Log.AddText("Number of results: 0", True,
           "GetNumberOfEnabledAdUsersInForestUnhandled")
                Return 0
            End If
            searcher.SearchScope = SearchScope.Subtree
            searcher.PropertyNamesOnly = True
            ' Setting a page size makes FindAll page through the results, so the count is not
            ' capped at the server's per-query size limit. Only property names are requested
            ' because only the count is used.
            searcher.PageSize = 1500
            'Filter for "normal" Active Directory user accounts in the domain that are not disabled
            searcher.Filter = "(&(objectCategory=person)(objectClass=user)(sAMAccountType=805306368)(!(userAccountControl:1.2.840.113556.1.4.803:=2)))"
            Log.AddText($"Searcher Filter: {searcher.Filter}", True,
           "GetNumberOfEnabledAdUsersInForestUnhandled")
            Log.AddText("Searching for users", True,
                       "GetNumberOfEnabledAdUsersInForestUnhandled")
            ' Count walks all the paged results, so the return value is the full forest total. The
            ' nested Using blocks dispose the collection and the searcher when this return runs.
            Using searchResults = searcher.FindAll
                Log.AddText($"Number of results: {searchResults.Count}", True,
           "GetNumberOfEnabledAdUsersInForestUnhandled")
                Return searchResults.Count
            End Using
        End Using
    End Function

End Class
