' Manages realms, which are nested directory containers kept under a fixed Realms container in the
' primary domain, using System.DirectoryServices and the shared singleton connection. A realm is
' addressed either as an LDAP path or as a list of names from the top realm down.
' GetContainerPathFromList and GetRealmListFromContainerPath convert between the two forms, so the
' list-based overloads can delegate to the path-based ones. Paths are anchored on the Realms
' container, which is found again with a domain search on each call. Create and Rename apply the
' same name validation before writing. The shared constructor opens one log for every call, and
' each public method writes a header to it first.
Imports System.DirectoryServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Diagnostics.EventLog

Public Class RealmManager

#Region "Private Shared Fields"

    ' --------------------------------------------------------------------------------
    ' Private Shared Fields
    ' --------------------------------------------------------------------------------
    Const LogfileName As String = "RealmManager-{0}.log"
    ''' <summary>
    ''' Shared by every call. It is set once by InitialiseLog from the shared constructor and is not
    ''' replaced afterwards.
    ''' </summary>
    Private Shared _log As Logfile

#End Region

#Region "New(s)"

    ' --------------------------------------------------------------------------------
    ' New 
    ' Initialise the log
    ' --------------------------------------------------------------------------------
    Shared Sub New()
        ' Runs before the first use of any shared member. If InitialiseLog throws here, the
        ' runtime reports a TypeInitializationException and the class stays unusable for the rest
        ' of the process.
        InitialiseLog()
    End Sub

#End Region

#Region " Get "
#Region " List "

    Public Shared Function GetRealmListFromContainerPath(ByVal path As String) As List(Of String)
        _log.AddHeader1("GetRealmListFromContainerPath")
        Dim realms As New List(Of String)

        path = path.Replace("LDAP://", "")
        ' Expects a server segment before the distinguished name; the element at index 1 is the
        ' distinguished name that follows it.
        path = path.Split("/"c)(1)
        Dim p = path.Split(","c)
        For Each p1 In p
            ' The match ignores case. If the path has no CN=Realms component, every component is
            ' collected.
            If p1.ToUpper = "CN=Realms".ToUpper Then
                Exit For
            End If
            ' Splitting on commas works because Create and Rename reject commas in realm names.
            realms.Add(p1.Replace("CN=", ""))
        Next

        If realms.Count > 1 Then
            realms.Reverse()
        End If

        Return realms

    End Function

    Public Shared Function GetContainerPathFromList(ByVal realms As List(Of String)) As String
        _log.AddHeader1("GetContainerPathFromList")
        Dim tempRealms As New List(Of String)
        ' Works on a copy, so the caller's list is not reversed in place.
        tempRealms.AddRange(realms)
        tempRealms.Reverse()

        Dim containerPath As String = "/CN="


        For Each r In tempRealms
            containerPath += $"{r},CN="
        Next


        ' The replacement places the realm chain right after the server segment, in front of
        ' CN=Realms.
        Return GetRootPath().Replace("/CN=", containerPath)
    End Function

#End Region
#Region " Table "

    ''' <summary>
    ''' Returns the connection's container tuples for the given path, or for the Realms root when
    ''' the path is empty. Callers here treat Item1 as the container name and Item2 as its LDAP
    ''' path.
    ''' </summary>
    Public Shared Function GetRealmsTable(Optional containerPath As String = "") As List(Of Tuple(Of String, String, String))

        _log.AddHeader1("GetRealmsTable")
        Dim ret As List(Of Tuple(Of String, String, String))
        If String.IsNullOrEmpty(containerPath) Then
            ret = Singleton.Instance().Connection.GetContainers(GetRootPath())
        Else
            ret = Singleton.Instance().Connection.GetContainers(containerPath)
        End If

        Return ret
    End Function
    ''' <summary>
    ''' Requires an LDAP path. The search term and the MFA product selector are passed to the
    ''' connection unchanged.
    ''' </summary>
    Public Shared Function GetUsers(path As String, searchTerm As String) As String(,)
        _log.AddHeader1("GetUsers")


        If Not path.StartsWith("LDAP://") Then
            Throw New ArgumentException("Path does not begin with an LDAP:// location.", path)
        End If

        Return Singleton.Instance().Connection.GetUsersTable(path, searchTerm, AbstractConnection.Products.MFA)


    End Function

    ''' <summary>
    ''' Resolves the realm list to its container path first, so an empty list queries the Realms
    ''' root itself.
    ''' </summary>
    Public Shared Function GetUsers(realms As List(Of String), Optional searchTerm As String = "") As String(,)
        _log.AddHeader1("GetUsers")

        If realms Is Nothing Then
            Throw New ArgumentNullException("realms", "realms can not not Null")
        End If
        Dim container As String = GetContainerPathFromList(realms)
        Dim Repo As New ActiveDirectoryConnection()
        Dim rtn As String(,) = GetUsers(container, searchTerm)

        Return rtn
    End Function

    ''' <summary>
    ''' Searches from the Realms root with the wildcard term "*". The root entry is disposed once
    ''' the connection call returns.
    ''' </summary>
    Public Shared Function GetAllUsers() As String(,)
        _log.AddHeader1("GetAllUsers")

        Using rootDirectoryEntry As DirectoryEntry = GetRealmsRootDirectoryEntry()
            Return Singleton.Instance().Connection.GetUsersTable(rootDirectoryEntry.Path, "*", AbstractConnection.Products.MFA)
        End Using

    End Function
#End Region

    ''' <summary>
    ''' Gets a list of Realms (nested Realms ARE supported).
    ''' Nested Realms are returned as a comma separated list. E.g. For the Realm - 'Top Level Realm 1/My nested realm', this function will return the string 'Top Level Realm 1,Nested Realm'
    ''' </summary>
    Public Shared Function GetRealms(Optional search As String = "") As List(Of String)
        _log.AddHeader1("GetRealms")

        ' Only plain name fragments are matched, so a search holding an LDAP path is refused.
        If search?.Contains("LDAP://") Then
            Throw New ArgumentException("Search cannot contain an LDAP path", search)
        End If


        ' Collects the path of every matching container at any depth below the root.
        Dim realms = GetNestedRealms(GetRootPath, search)

        'Expand the path
        'Each realm is returned as a separated list of its parent realm/s and itself, e.g. topRealm,subrealm

        Dim rtn As New List(Of String)
        For Each r In realms
            ' Example: the path of Sub inside Top becomes {"Top","Sub"} and is added as "Top,Sub".
            Dim rr = GetRealmListFromContainerPath(r)
            rtn.Add(String.Join(",", rr))
        Next

        Return rtn
    End Function

    ''' <summary>
    ''' Walks the tree depth-first. A container's path is added when the search is empty or its name
    ''' contains the search text, ignoring case. Its children are searched whether or not it
    ''' matched, so a parent's path comes before its descendants' paths.
    ''' </summary>
    Private Shared Function GetNestedRealms(ldapPath As String, search As String) As List(Of String)
        _log.AddHeader2("GetNestedRealms")

        Dim rtn As New List(Of String)

        Dim containers = Singleton.Instance().Connection.GetContainers(ldapPath)
        For Each c In containers
            If String.IsNullOrEmpty(search) OrElse c.Item1.ToLower.Contains(search.ToLower) Then
                rtn.Add(c.Item2)
            End If
            ' Recursion uses Item2 as the child's LDAP path.
            rtn.AddRange(GetNestedRealms(c.Item2, search))
        Next

        Return rtn
    End Function

    ''' <summary>
    ''' Converts the list to a path; an empty list lists the top-level realms.
    ''' </summary>
    Public Shared Function GetRealmsAt(realms As List(Of String)) As List(Of String)
        _log.AddHeader1("GetRealmsAt")
        Return GetRealmsAt(GetContainerPathFromList(realms))
    End Function

    ''' <summary>
    ''' Returns only the names (Item1) that GetRealmsTable reports for one path, with no recursion.
    ''' An empty path means the Realms root.
    ''' </summary>
    Public Shared Function GetRealmsAt(Optional containerPath As String = "") As List(Of String)
        _log.AddHeader1("GetRealmsAt")

        If Not String.IsNullOrEmpty(containerPath) AndAlso Not containerPath.StartsWith("LDAP://") Then
            Throw New ArgumentException("containerPath was specified but is not an LDAP path.", containerPath)
        End If

        Dim realms As New List(Of String)

        ' Any error while reading the table is swallowed, so the caller gets whatever names were
        ' gathered so far, possibly none.
        Try
            Dim containers = GetRealmsTable(containerPath)
            If containers IsNot Nothing Then
                For Each container As Tuple(Of String, String, String) In containers
                    realms.Add(container.Item1)
                Next
            End If

        Catch ex As Exception

        End Try

        Return realms
    End Function

#End Region

#Region " Create Realms "

    ''' <summary>
    ''' Wraps one name as a single-level chain.
    ''' </summary>
    Public Shared Function Create(ByVal realmName As String, Optional ByVal containerPath As String = "") As Boolean
        _log.AddHeader1("Create")
        Return Create(New List(Of String) From {realmName}, containerPath)
    End Function

    ''' <summary>
    ''' The list is a nesting chain, not a set of siblings: {"Top","Sub"} creates or reuses Top
    ''' under the container, then Sub under Top. Returns True once the last level exists and False
    ''' as soon as a level cannot be created. Levels made before the failure stay in place.
    ''' </summary>
    Public Shared Function Create(ByVal realms As List(Of String), Optional ByVal containerPath As String = "") As Boolean
        _log.AddHeader1("Create")
        Dim dcManager As DomainControllerManager = Singleton.Instance().GetDomainControllerManager
        Dim settings As GlobalSettings = Singleton.Instance().GetGlobalSettings

        ' Every name is validated before any directory write, so one bad name anywhere in the list
        ' aborts the call with nothing created.
        For Each realmName In realms

            If (String.IsNullOrEmpty(realmName)) Then
                Throw New ApplicationException("No Realm name was specified.")
            End If

            If (Not String.IsNullOrEmpty(containerPath) AndAlso Not containerPath.StartsWith("LDAP://")) Then
                Throw New ApplicationException("containerRealm was specified but is not an LDAP path.")
            End If

            If (realmName.Length > 64) Then
                Throw New ApplicationException("A Realm name cannot be longer than 64 characters.")
            End If

            ' These characters (, \ # + < > ; " =) carry special meaning inside a distinguished
            ' name, where realm names are used as CN values; spaces are refused as well. A comma
            ' would also break the comma split in GetRealmListFromContainerPath.
            If (realmName.Contains(",")) Then
                Throw New ApplicationException("A , character was found in the specified Realm name.")
            End If

            If (realmName.Contains("\")) Then
                Throw New ApplicationException("A \ character was found in the specified Realm name.")
            End If

            If (realmName.Contains("#")) Then
                Throw New ApplicationException("A # character was found in the specified Realm name.")
            End If

            If (realmName.Contains("+")) Then
                Throw New ApplicationException("A + character was found in the specified Realm name.")
            End If

            If (realmName.Contains("<")) Then
                Throw New ApplicationException("A < character was found in the specified Realm name.")
            End If

            If (realmName.Contains(">")) Then
                Throw New ApplicationException("A > character was found in the specified Realm name.")
            End If

            If (realmName.Contains(";")) Then
                Throw New ApplicationException("A ; character was found in the specified Realm name.")
            End If

            If (realmName.Contains("""")) Then
                Throw New ApplicationException("A "" character was found in the specified Realm name.")
            End If

            If (realmName.Contains("=")) Then
                Throw New ApplicationException("A = character was found in the specified Realm name.")
            End If

            If (realmName.Contains(" ")) Then
                Throw New ApplicationException("A space character was found in the specified Realm name.")
            End If

            'Multi-tenant - if it is an AD domain or UPN suffix - error
            If dcManager.IsAdDomain(realmName) Then
                Throw New ApplicationException($"Unable to create the Realm {realmName} as it is an Active Directory Domain name.")
            End If

            If dcManager.IsUpnSuffix(realmName) Then
                Throw New ApplicationException($"Unable to create the Realm {realmName} as it is an Active Directory UPN suffix.")
            End If

        Next

        ' Starts at the Realms root unless a container path was given. This variable then advances
        ' down the chain, one level per name.
        Dim realmsContainerEntry As DirectoryEntry
        If (String.IsNullOrEmpty(containerPath)) Then
            realmsContainerEntry = GetRealmsRootDirectoryEntry()
        Else
            realmsContainerEntry = New DirectoryEntry(containerPath)
        End If

        For Each realm In realms
            ' Each parent is disposed once its child entry is obtained, so only the newest level's
            ' entry stays open.
            Dim parentEntry As DirectoryEntry = realmsContainerEntry
            realmsContainerEntry = CreateChild(realm, parentEntry)
            parentEntry.Dispose()
            ' A Nothing child means that level failed; the loop stops and the result is False.
            If realmsContainerEntry Is Nothing Then
                Exit For
            End If
        Next

        realmsContainerEntry?.Dispose()
        ' Tests the reference, which stays set after Dispose. An empty list therefore returns True
        ' without writing anything.
        Return (realmsContainerEntry IsNot Nothing)
    End Function

    Private Shared Function CreateChild(ByVal realmName As String, ByVal container As DirectoryEntry) As DirectoryEntry
        _log.AddHeader2("CreateChild")
        Dim newRealmPath As String = container.Path.Replace("/CN=", $"/CN={realmName},CN=")
        If DirectoryEntry.Exists(newRealmPath) Then
            Return New DirectoryEntry(newRealmPath)
        End If

        ' Adds a child of class "container"; nothing is written to the directory until
        ' CommitChanges.
        Dim childRealmDirectory As DirectoryEntry = container.Children.Add($"CN={realmName}", "container")
        Try
            ' If this first commit fails, the outer handler disposes the entry and returns
            ' Nothing. No object exists at that point, so there is nothing to remove.
            childRealmDirectory.CommitChanges()

            Try

                ' Remove the Authenticated User access rights
                ' S-1-5-11 =  SID for "NT AUTHORITY\Authenticated Users"
                Dim authenticatedUsersSid As New SecurityIdentifier("S-1-5-11")

                ' Remove the Domain Admins access rights
                Dim domainUsersSid As SecurityIdentifier = Singleton.Instance().Connection.GetWellKnownSid(WellKnownSidType.AccountDomainAdminsSid, Singleton.Instance().GetDomainControllerManager().PrimaryDomainName)

                ' Purging strips every access rule for these two SIDs from the new container.
                ' The second CommitChanges writes the changed descriptor. If any part of this
                ' step fails, the new realm is removed again and Nothing is returned.
                childRealmDirectory.ObjectSecurity.PurgeAccessRules(authenticatedUsersSid)
                childRealmDirectory.ObjectSecurity.PurgeAccessRules(domainUsersSid)
                childRealmDirectory.CommitChanges()

            Catch ex As Exception
                container.Children.Remove(childRealmDirectory)
                Throw
            End Try

        Catch ex As Exception
            childRealmDirectory.Dispose()
            Return Nothing
        End Try

        ' The caller owns the returned entry and must dispose it.
        Return childRealmDirectory

    End Function

#End Region

#Region " Exists "

    ''' <summary>
    ''' Empty input gives False. An LDAP path is checked directly. A bare name is looked up by CN
    ''' under the Realms root and counts as existing only when exactly one container matches, so a
    ''' name used in two branches reports False in a subtree search.
    ''' </summary>
    Public Shared Function Exists(realm As String, Optional searchSubTree As Boolean = True) As Boolean
        _log.AddHeader1("Exists")

        If String.IsNullOrEmpty(realm) Then
            Return False
        End If

        If realm.StartsWith("LDAP://") Then
            Return DirectoryEntry.Exists(realm)
        Else
            Return (GetRealmRootSearcher(realm, searchSubTree) IsNot Nothing)
        End If
    End Function

    ''' <summary>
    ''' Checks the path built from the list; an empty list checks the Realms root.
    ''' </summary>
    Public Shared Function Exists(realms As List(Of String)) As Boolean
        _log.AddHeader1("Exists")

        Dim path As String = GetContainerPathFromList(realms)
        Return DirectoryEntry.Exists(path)

    End Function

#End Region

#Region " Delete "

    ''' <summary>
    ''' Rejects an empty list, which would otherwise resolve to the Realms root itself.
    ''' </summary>
    Public Shared Function Delete(realms As List(Of String)) As Boolean
        _log.AddHeader1("Delete")

        If realms IsNot Nothing AndAlso realms.Count = 0 Then
            Throw New ApplicationException("No Realm name was specified.")
        End If
        Dim path As String = GetContainerPathFromList(realms)
        Return Delete(path)

    End Function

    ''' <summary>
    ''' Removes the entry through its parent's Children collection. A missing path throws, while any
    ''' error during the removal returns False.
    ''' </summary>
    Public Shared Function Delete(ByVal realmPath As String) As Boolean
        _log.AddHeader1("Delete")
        If (String.IsNullOrEmpty(realmPath)) Then
            Throw New ApplicationException("No Realm name was specified.")
        End If

        If (Not realmPath.StartsWith("LDAP://")) Then
            Throw New ApplicationException("The specified path is not an LDAP location.")
        End If

        If (DirectoryEntry.Exists(realmPath)) Then
            Using realmDirectory As New DirectoryEntry(realmPath)
                ' The parent is opened as its own entry and disposed together with the realm
                ' entry.
                Using realmsContainerEntry As DirectoryEntry = realmDirectory.Parent
                    Try
                        realmsContainerEntry.Children.Remove(realmDirectory)
                        Return True
                    Catch ex As Exception
                        Return False
                    End Try
                End Using
            End Using
        Else
            Throw New ApplicationException($"Unable to delete the Realm {realmPath} as it does not exist.")
        End If

    End Function

#End Region

#Region " Rename "

    ''' <summary>
    ''' Renames the last realm in the list; it keeps its parent.
    ''' </summary>
    Public Shared Function Rename(realms As List(Of String), newRealmName As String) As Boolean
        _log.AddHeader1("Rename")

        Dim path As String = GetContainerPathFromList(realms)
        Return Rename(path, newRealmName)

    End Function

    ''' <summary>
    ''' Applies the same name rules as Create, then renames in place by changing only the CN. All
    ''' argument checks run before the existence check. A missing path throws, while a failed rename
    ''' returns False.
    ''' </summary>
    Public Shared Function Rename(ByVal oldRealmPath As String, ByVal newRealmName As String) As Boolean
        _log.AddHeader1("Rename")
        If (String.IsNullOrEmpty(oldRealmPath)) Then
            Throw New ApplicationException("No old Realm was specified.")
        End If

        If (Not oldRealmPath.StartsWith("LDAP://")) Then
            Throw New ApplicationException("The specified path is not an LDAP location.")
        End If

        If (String.IsNullOrEmpty(newRealmName)) Then
            Throw New ApplicationException("No new Realm name was specified.")
        End If

        If (newRealmName.Length > 64) Then
            Throw New ApplicationException("The new Realm name cannot be longer than 64 characters.")
        End If

        If (newRealmName.Contains(",")) Then
            Throw New ApplicationException("A "","" character was found in the specified Realm name.")
        End If

        If (newRealmName.Contains("\")) Then
            Throw New ApplicationException("A \ character was found in the specified Realm name.")
        End If

        If (newRealmName.Contains("#")) Then
            Throw New ApplicationException("A # character was found in the specified Realm name.")
        End If

        If (newRealmName.Contains("+")) Then
            Throw New ApplicationException("A + character was found in the specified Realm name.")
        End If

        If (newRealmName.Contains("<")) Then
            Throw New ApplicationException("A < character was found in the specified Realm name.")
        End If

        If (newRealmName.Contains(">")) Then
            Throw New ApplicationException("A > character was found in the specified Realm name.")
        End If

        If (newRealmName.Contains(";")) Then
            Throw New ApplicationException("A ; character was found in the specified Realm name.")
        End If

        If (newRealmName.Contains("""")) Then
            Throw New ApplicationException("A "" character was found in the specified Realm name.")
        End If

        If (newRealmName.Contains("=")) Then
            Throw New ApplicationException("A = character was found in the specified Realm name.")
        End If

        If (newRealmName.Contains(" ")) Then
            Throw New ApplicationException("A space character was found in the specified Realm name.")
        End If

        Dim dcManager As DomainControllerManager = Singleton.Instance().GetDomainControllerManager
        If dcManager.IsAdDomain(newRealmName) Then
            Throw New ApplicationException($"Unable to rename the Realm {newRealmName} as it is an Active Directory Domain name.")
        End If

        If dcManager.IsUpnSuffix(newRealmName) Then
            Throw New ApplicationException($"Unable to rename the Realm {newRealmName} as it is an Active Directory UPN suffix.")
        End If

        If (DirectoryEntry.Exists(oldRealmPath)) Then
            Using realmDirectory As New DirectoryEntry(oldRealmPath)
                Try
                    ' Passing only a relative name keeps the object under its current parent.
                    realmDirectory.Rename($"CN={newRealmName}")
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End Using
        Else
            ' ActiveDirectoryTools reads the old realm name from the path for the message.
            Throw New ApplicationException($"Unable to rename the Realm {ActiveDirectoryTools.GetRealmNameFromLDAPpath(oldRealmPath)} to {newRealmName} as the existing path does not exist: {oldRealmPath}")
        End If
    End Function

#End Region

#Region " Privates "

    ''' <summary>
    ''' Finds the single container named realmName below the Realms root. Returns Nothing when the
    ''' root cannot be found, or when zero or several containers match.
    ''' </summary>
    Private Shared Function GetRealmRootSearcher(realmName As String, searchSubTree As Boolean) As SearchResult
        _log.AddHeader2("GetRealmRootSearcher")

        Dim searcher As SearchResult = GetRealmsRootContainerSearcher()
        If searcher Is Nothing Then
            Return Nothing
        End If

        Dim searchResults As SearchResultCollection = Nothing

        'Need to use a using statement on the entry to ensure the connection is disposed of and not pooled up and running out
        Using entry As DirectoryEntry = searcher.GetDirectoryEntry()
            Dim realmRootDirectorySearcher As DirectorySearcher = New DirectorySearcher(entry)
            ' Only attribute names are requested, because callers need just the match itself.
            realmRootDirectorySearcher.PropertyNamesOnly = True
            realmRootDirectorySearcher.Filter = $"(&(objectCategory=container)(objectClass=container)(CN={realmName}))"
            ' Subtree searches the whole realm tree. OneLevel examines only the direct children
            ' of the realms root.
            realmRootDirectorySearcher.SearchScope = If(searchSubTree, SearchScope.Subtree, SearchScope.OneLevel)

            searchResults = realmRootDirectorySearcher.FindAll
            realmRootDirectorySearcher.Dispose()
        End Using

        Using searchResults
            ' A count of 0 and a count above 1 both give Nothing, so an ambiguous name reads as
            ' not found.
            Select Case searchResults.Count
                Case Is = 0
                    Return Nothing
                Case Is = 1
                    Return searchResults(0)
                Case Else
                    'Multiple
                    Return Nothing
            End Select
        End Using
    End Function

    ''' <summary>
    ''' Returns only the path string, so callers never hold the root entry. Each call repeats the
    ''' domain search.
    ''' </summary>
    Public Shared Function GetRootPath() As String
        _log.AddHeader1("GetRootPath")

        ' Need to dispose else connection pooling leaks!
        Using rootEntry As DirectoryEntry = GetRealmsRootDirectoryEntry()
            Return rootEntry.Path
        End Using
    End Function


    ''' <summary>
    ''' The caller owns the returned entry and must dispose it.
    ''' </summary>
    Private Shared Function GetRealmsRootDirectoryEntry() As DirectoryEntry
        _log.AddHeader2("GetRealmsRootDirectoryEntry")
        Return GetRealmsRootContainerSearcher().GetDirectoryEntry()
    End Function

    ''' <summary>
    ''' Looks up the Realms container by its fixed distinguished name,
    ''' CN=Realms,CN=Fenrirex,CN=System, under the primary domain's DN. ActiveDirectoryTools builds
    ''' that DN from the primary DNS domain name. FindOne yields Nothing if the container is absent.
    ''' </summary>
    Private Shared Function GetRealmsRootContainerSearcher() As SearchResult
        _log.AddHeader2("GetRealmsRootContainerSearcher")

        Dim dcManager As DomainControllerManager = Singleton.Instance().GetDomainControllerManager()
        Dim realmsRootDirectorySearcher As DirectorySearcher = dcManager.GetDomainPrimarySearcher

        ' Sets the filter and options on the searcher supplied by the domain controller manager
        ' before running it.
        realmsRootDirectorySearcher.PropertyNamesOnly = True
        realmsRootDirectorySearcher.Filter = $"(&(objectCategory=container)(objectClass=container)(distinguishedName=CN=Realms,CN=Fenrirex,CN=System,{ActiveDirectoryTools.GetDistinguishedNameFromDNSdomain(dcManager.PrimaryDomainName)}))"
        Return realmsRootDirectorySearcher.FindOne()
    End Function

    ''' <summary>
    ''' Registers the FenrirexCore event source in the Application log when it is missing, then
    ''' creates the log file. Any failure is written to that source as event 4078 and rethrown
    ''' wrapped, which stops the type from initialising.
    ''' </summary>
    Private Shared Sub InitialiseLog()
        Try
            If Not EventLog.SourceExists(EventLogs.FenrirexCore) Then
                CreateEventSource(EventLogs.FenrirexCore, $"Application")
            End If

            ' Creates and headers the log only when none exists yet.
            If (_log Is Nothing) Then
                _log = Singleton.Instance().GetLogfile(LogfileName, False)
                _log.AddHeader1("Realm Manager Log")
                _log.AddText($"   LoggingFolder    : {_log.LogFilePath}", True, "InitialiseLog")
                _log.AddLineBlank()
            End If
        Catch ex As Exception
            WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred initialising the realm manager log file.{vbCrLf}{ex.Message}", System.Diagnostics.EventLogEntryType.Error, 4078)
            Throw New ApplicationException("An unexpected error occurred initialising the log file.", ex)
        End Try
    End Sub

#End Region

End Class
