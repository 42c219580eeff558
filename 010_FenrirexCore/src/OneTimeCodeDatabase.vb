' Keeps one-time codes for domain users in Active Directory: each account gets one entry holding a
' hash of its current code, an expiry time and a failure count. Everything lives inside a named
' container that the class can create and lock down with explicit access rules built from group
' SIDs. Callers construct an instance on a domain-joined machine, then call Load or
' CreateDatabase. These resolve and cache the container entry and build the access rules that the
' code operations rely on. CreateOneTimeCode issues codes, CheckOneTimeCode consumes them and
' RemoveExpiredCodes sweeps stale ones. One lock shared by all instances serialises the directory
' work, and nested calls re-enter it.
Imports System.Collections.Generic
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Linq
Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Principal

''' <summary>
''' Holds one-time codes as directory objects under CN=Fenrirex, then CN=Authentication Server, then
''' the database root, then one container per Container name. Call Load() or CreateDatabase() before
''' any code operation.
''' </summary>
Public Class OneTimeCodeDatabase
  Implements IDisposable

#Region "Fields"

  ''' <summary>
  ''' Marker value written to the database root's displayName by CreateDatabase; both root searches
  ''' require CN and displayName to match.
  ''' </summary>
  Private Const DATABASE_ROOT_GUID As String = "34808d4c-1f89-4d79-9aa3-da1197779ebf"
  Private Const DATABASE_ROOT_NAME As String = "One Time Code Database"
  ''' <summary>
  ''' Object class used for the per-user code entries.
  ''' </summary>
  Private Const SCHEMA_CLASS_NAME As String = "document"
  ''' <summary>
  ''' Number of wrong codes an entry tolerates; the attempt that brings the count to this value
  ''' deletes the entry.
  ''' </summary>
  Private Const MAX_BAD_OTC As Integer = 3

  ''' <summary>
  ''' Set true by Load when the container is found and the rules are built, or by a completed
  ''' CreateDatabase; both delete methods reset it.
  ''' </summary>
  Private _Loaded As Boolean
  Private _Container As String

  Private _log As Logfile
  Private _domainControllerManager As DomainControllerManager
  ''' <summary>
  ''' Cached entry for this instance's container; Nothing until resolved, and cleared again when a
  ''' delete removes the object.
  ''' </summary>
  Private _databaseContainerDirectoryEntry As DirectoryEntry
  Private _globalSettings As GlobalSettings
  ''' <summary>
  ''' The five rules below are filled by LoadACLs and read by SetDatabaseACL. If LoadACLs has not
  ''' run, they are Nothing and are skipped.
  ''' </summary>
  Private _ruleFenrirexAdministrators As ActiveDirectoryAccessRule
  Private _ruleFenrirexServers As ActiveDirectoryAccessRule
  Private _ruleAuthenticatedUsers As ActiveDirectoryAccessRule
  Private _ruleAuthenticatedUsersRead As ActiveDirectoryAccessRule
  Private _ruleEnterpriseAdmins As ActiveDirectoryAccessRule

  ''' <summary>
  ''' Shared, so one lock serialises directory work across every instance in the process. Monitor
  ''' locks are re-entrant, so a method holding it may call other locking methods, such as
  ''' CheckOneTimeCode calling RemoveEntry.
  ''' </summary>
  Private Shared ReadOnly _lock As New Object
#End Region 'Fields

#Region "Properties"

  ''' <summary>
  ''' Every code operation checks this flag and throws when it is false.
  ''' </summary>
  Public ReadOnly Property Loaded As Boolean
    Get
      Return _Loaded
    End Get
  End Property

  ''' <summary>
  ''' Used as the CN and displayName of this instance's container under the database root.
  ''' </summary>
  Public ReadOnly Property Container As String
    Get
      Return _Container
    End Get
  End Property

#End Region 'Properties

#Region "Constructors"

  ''' <summary>
  ''' Takes the settings and domain controller manager from the process-wide Singleton instance.
  ''' </summary>
  Public Sub New(ByVal container As String, ByVal log As Logfile)
    Me.New(container, Singleton.Instance.GetGlobalSettings, Singleton.Instance.GetDomainControllerManager, log)
  End Sub

  Public Sub New(ByVal container As String, ByVal globalSettings As GlobalSettings, ByVal domainControllerManager As DomainControllerManager, ByVal log As Logfile)

    log.AddHeader1("New")

    ' An empty name is rejected like Nothing, because it would become the container's CN.
    If String.IsNullOrEmpty(container) Then
      Throw New ArgumentNullException(NameOf(container), "No container name was specified.")
    End If
    If globalSettings Is Nothing Then
      Throw New ArgumentNullException(NameOf(globalSettings), "No globalSettings object was specified.")
    End If
    If domainControllerManager Is Nothing Then
      Throw New ArgumentNullException(NameOf(domainControllerManager), "No domainControllerManager object was specified.")
    End If
    If log Is Nothing Then
      Throw New ArgumentNullException(NameOf(log), "No Logfile object was specified.")
    End If

    _Container = container
    _log = log

    _globalSettings = globalSettings
    _domainControllerManager = domainControllerManager

    ' The class works only through a domain's directory, so a workgroup machine is refused after
    ' the result is logged.
    If domainControllerManager.DomainMember Then
      _log.AddText("Domain Member: True", True, ".ctor")
    Else
      _log.AddText("Domain Member: False", True, ".ctor")
      _log.AddLineBlank()
      Throw New ApplicationException("Unable to create Database instance on a workgroup based system.")
    End If

    _log.AddLineBlank()

  End Sub

#End Region 'Constructors

#Region "Methods"

  ''' <summary>
  ''' Searches only while the cache is empty. Once the container has been found, later calls return
  ''' True from the cached entry without asking the directory again. A failed lookup leaves the
  ''' cache Nothing, so the next call searches again.
  ''' </summary>
  Public Function DatabaseExists() As Boolean
    _log.AddHeader1("DatabaseExists")

    If _databaseContainerDirectoryEntry Is Nothing Then
      _log.AddText("Calling GetDatabaseContainerDirectoryEntry()", True, "DatabaseExists")
      _databaseContainerDirectoryEntry = GetDatabaseContainerDirectoryEntry()
    End If

    Dim dbExists As Boolean = Not (_databaseContainerDirectoryEntry Is Nothing)

    _log.AddText("dbExists: " & dbExists.ToString, True, "DatabaseExists")
    _log.AddLineBlank()

    Return dbExists

  End Function

  ''' <summary>
  ''' Never throws: any failure, including one from LoadACLs, is logged and leaves Loaded false, so
  ''' callers must check Loaded afterwards.
  ''' </summary>
  Public Sub Load()

    _log.AddHeader1("Load")

    SyncLock _lock
      Try
        ' DatabaseExists also fills the cached container entry that the code operations use.
        _Loaded = DatabaseExists()
        If _Loaded Then
          _log.AddText("Calling LoadACLs()", True, "Load")
          ' The rules are built only when the container exists; otherwise CreateDatabase builds
          ' them itself.
          LoadACLs()
        End If
      Catch ex As Exception
        _log.AddText("Error: " & ex.ToString, True, "Load")
        _Loaded = False
      End Try

    End SyncLock

    _log.AddText("Loaded: " & Loaded.ToString, True, "Load")
    _log.AddText("Load Complete", True, "Load")
    _log.AddLineBlank()
  End Sub

  ''' <summary>
  ''' Deletes the whole database root, taking with it the containers of every container name, not
  ''' only this instance's.
  ''' </summary>
  Public Function DeleteDatabaseRoot() As Boolean

    Dim result As Boolean

    _log.AddHeader1("DeleteDatabaseRoot")
    _log.AddText("Loaded: " & Loaded.ToString, True, "DeleteDatabaseRoot")

    SyncLock _lock

      Using search As DirectorySearcher = _domainControllerManager.GetDomainPrimarySearcher
        With search

          .PropertyNamesOnly = True
          ' Matching on both CN and the marker displayName keeps a same-named container without
          ' the marker from being deleted.
          .Filter = String.Format("(&(objectClass=container)(CN={0})(displayName={1}))", DATABASE_ROOT_NAME, DATABASE_ROOT_GUID)

          _log.AddText(String.Format("Searcher Filter: {0}", .Filter), True, "DeleteDatabaseRoot")

          _log.AddText("Searching for resource", True, "DeleteDatabaseRoot")
          Dim searchResult As SearchResult = .FindOne()
          _log.AddText("Search complete", True, "DeleteDatabaseRoot")

          ' This throw happens outside the Try below, so it leaves the method without resetting
          ' Loaded.
          If searchResult Is Nothing Then
            _log.AddText(String.Format("Unable to locate or access the Fenrirex {0} in Active Directory.", DATABASE_ROOT_NAME), True, "DeleteDatabaseRoot")
            _log.AddText("Throwing ActiveDirectoryObjectNotFoundException", True, "DeleteDatabaseRoot")
            _log.AddLineBlank()
            Throw New ActiveDirectoryObjectNotFoundException(String.Format("Unable to locate or access the Fenrirex {0} in Active Directory.", DATABASE_ROOT_NAME))
          End If

          Dim dirEntry As DirectoryEntry = searchResult.GetDirectoryEntry
          _log.AddText(String.Format("Using root path: {0}", dirEntry.Path), True, "DeleteDatabaseRoot")

          Try
            _log.AddText("Calling DeleteTree.", True, "DeleteDatabaseRoot")

            ' DeleteTree removes the object together with everything beneath it in one call.
            dirEntry.DeleteTree()
            ' The cached entry now refers to a deleted object. Dropping it makes the next
            ' DatabaseExists search afresh.
            If _databaseContainerDirectoryEntry IsNot Nothing Then
              _databaseContainerDirectoryEntry.Dispose()
              _databaseContainerDirectoryEntry = Nothing
            End If

            _log.AddText("Setting result = True", True, "DeleteDatabaseRoot")

            result = True

          Catch e As Exception
            _log.AddText(String.Format("Error: {0}", e), True, "DeleteDatabaseRoot")
            result = False
          End Try
        End With
      End Using

    End SyncLock

    ' After any completed attempt, successful or not, the instance counts as unloaded and must be
    ' loaded or created again.
    _Loaded = False
    _log.AddText(String.Format("Return: {0}", result), True, "DeleteDatabaseRoot")
    _log.AddLineBlank()

    Return result

  End Function

  ''' <summary>
  ''' Deletes only this instance's container and its code entries; the root and sibling containers
  ''' stay.
  ''' </summary>
  Public Function DeleteDatabaseContainer() As Boolean

    Dim result As Boolean

    _log.AddHeader1("DeleteDatabaseContainer")
    _log.AddText("Loaded: " & Loaded.ToString, True, "DeleteDatabaseContainer")

    SyncLock _lock

      ' Besides answering, this call fills _databaseContainerDirectoryEntry, which the DeleteTree
      ' below relies on.
      If Me.DatabaseExists() Then
        Try
          _log.AddText("Calling DeleteTree.", True, "DeleteDatabaseContainer")

          _databaseContainerDirectoryEntry.DeleteTree()
          _databaseContainerDirectoryEntry.Dispose()
          _databaseContainerDirectoryEntry = Nothing

          _log.AddText("Setting result = True", True, "DeleteDatabaseContainer")
          result = True

        Catch ex As Exception
          _log.AddText("Error: " & ex.ToString, True, "DeleteDatabaseContainer")
          result = False
        End Try

      Else
        _log.AddText("Unable to delete the database continer as it already does not exist.", True, "DeleteDatabaseContainer")
        result = False

      End If

    End SyncLock

    ' Reset even when nothing was deleted, so a failed or pointless delete also leaves the
    ' instance unloaded.
    _Loaded = False
    _log.AddText("Return: " & result.ToString, True, "DeleteDatabaseContainer")
    _log.AddLineBlank()

    Return result

  End Function

  ''' <summary>
  ''' Validates and creates the database if it does not exist
  ''' </summary>
  Public Function CreateDatabase() As Boolean

    _log.AddHeader1("CreateDatabase")

    ' SetDatabaseACL needs the rules, so they are built here when Load has not already done it.
    If Not Me.Loaded Then
      Me.LoadACLs()
    End If

    SyncLock _lock

      _log.AddText("Creating Fenrirex storage...", True, "CreateDatabase")

      ' Find and bind to the System container
      ' CN=System,DC=Windows,DC=Tld
      Dim searcher As DirectorySearcher = Nothing
      Dim searchResult As SearchResult
      Dim parent, fenriRex As DirectoryEntry

      Try
        ' The subtree search from the domain searcher's root finds the domain's System container,
        ' under which the hierarchy is built.
        searcher = _domainControllerManager.GetDomainPrimarySearcher
        searcher.SearchScope = SearchScope.Subtree
        searcher.PropertyNamesOnly = True
        searcher.Filter = "(&(objectClass=container)(CN=System))"

        _log.AddText(String.Format("Search Filter: {0}", searcher.Filter), True, "CreateDatabase")

        searchResult = searcher.FindOne()
        _log.AddText(String.Format("Search Result exists: {0}", searchResult IsNot Nothing), True, "CreateDatabase")

        ' A missing result makes this call fail inside the Try, so it surfaces as the same
        ' ApplicationException as a search error.
        parent = searchResult.GetDirectoryEntry

      Catch ex As Exception
        _log.AddText(String.Format("Unable to locate the System container. Error: {0}", ex), True, "CreateDatabase")
        _log.AddLineBlank()
        Throw New ApplicationException("Unable to locate the System container.", ex)

      Finally
        If searcher IsNot Nothing Then
          searcher.Dispose()
        End If
      End Try

      Try
        _log.AddText("Creating ""CN=Fenrirex"" container", True, "CreateDatabase")
        ' Each level follows the same pattern: try to add and commit, and treat a denied write as
        ' fatal. On any directory error, fall back to finding an existing child of that name.
        fenriRex = parent.Children.Add("CN=Fenrirex", "container")
        fenriRex.CommitChanges()
        _log.AddText("Created ""CN=Fenrirex"" container", True, "CreateDatabase")
      Catch ex As UnauthorizedAccessException
        _log.AddText(String.Format("Unable to create Fenrirex container. Error: {0}", ex), True, "CreateDatabase")
        _log.AddLineBlank()
        Throw New ApplicationException("Unable to create Fenrirex container.", ex)

      Catch ex As System.DirectoryServices.DirectoryServicesCOMException
        ' This error code is the one the catch treats as already existing. Other directory errors
        ' are only logged here, and the Find below decides whether to go on.
        If ex.ErrorCode = -2147019886 Then ' Already exists. 
          _log.AddText("""CN=Fenrirex"" already exists.", True, "CreateDatabase")

        Else
          _log.AddText(String.Format("Error: ""CN=Fenrirex"" {0}", ex), True, "CreateDatabase")
        End If

        Try
          ' If the child cannot be found either, the real failure is reported with the Find error
          ' as inner exception.
          fenriRex = parent.Children.Find("CN=Fenrirex")
        Catch ex2 As Exception
          _log.AddText(String.Format("Unable to locate the Fenrirex container. Error: {0}", ex2), True, "CreateDatabase")
          _log.AddLineBlank()
          Throw New ApplicationException("Unable to locate existing ""Fenrirex"" Service Connection Point.", ex2)
        End Try
      End Try

      parent = fenriRex

      Dim authenticationServer As DirectoryEntry

      Try
        _log.AddText("Creating ""CN=Authentication Server"" container", True, "CreateDatabase")
        authenticationServer = parent.Children.Add("CN=Authentication Server", "container")

        authenticationServer.CommitChanges()

        _log.AddText("Created ""CN=Authentication Server"" container", True, "CreateDatabase")

      Catch ex As UnauthorizedAccessException
        _log.AddText(String.Format("Unable to create Authentication Server container. Error: {0}", ex), True, "CreateDatabase")
        _log.AddLineBlank()
        Throw New ApplicationException("Unable to create Authentication Server container.", ex)

      Catch ex As System.DirectoryServices.DirectoryServicesCOMException
        If ex.ErrorCode = -2147019886 Then ' Already exists. 
          _log.AddText("""CN=Authentication Server,CN=Fenrirex"" already exists.", True, "CreateDatabase")

        Else
          _log.AddText(String.Format("Error: ""CN=Authentication Server"" {0}", ex), True, "CreateDatabase")
        End If

        Try
          authenticationServer = parent.Children.Find("CN=Authentication Server")
        Catch ex2 As Exception
          _log.AddText(String.Format("Unable to locate the Authentication Server container. Error: {0}", ex2), True, "CreateDatabase")
          _log.AddLineBlank()
          Throw New ApplicationException("Unable to locate the Authentication Server container.", ex2)
        End Try
      End Try

      Dim databaseRoot As DirectoryEntry

      Try
        _log.AddText(String.Format("Creating ""CN={0}"" container", DATABASE_ROOT_NAME), True, "CreateDatabase")
        databaseRoot = authenticationServer.Children.Add(String.Format("CN={0}", DATABASE_ROOT_NAME), "container")
        ' Sets the marker that DatabaseExists and DeleteDatabaseRoot search for. A root found
        ' through the fallback keeps whatever displayName it already has.
        databaseRoot.Properties("displayName").Add(DATABASE_ROOT_GUID)

        databaseRoot.CommitChanges()

        _log.AddText(String.Format("Created ""CN={0}"" container", DATABASE_ROOT_NAME), True, "CreateDatabase")

      Catch ex As UnauthorizedAccessException
        _log.AddText(String.Format("Unable to create {0} container. Error: {1}", DATABASE_ROOT_NAME, ex), True, "CreateDatabase")
        _log.AddLineBlank()
        Throw New ApplicationException(String.Format("Unable to create {0} container.", DATABASE_ROOT_NAME), ex)

      Catch ex As System.DirectoryServices.DirectoryServicesCOMException
        If ex.ErrorCode = -2147019886 Then ' Already exists. 
          _log.AddText(String.Format("""CN={0},CN=Authentication Server,CN=Fenrirex"" already exists.", DATABASE_ROOT_NAME), True, "CreateDatabase")
          _log.AddLineBlank()
        Else
          _log.AddText(String.Format("Error: ""CN={0}"" {1}", DATABASE_ROOT_NAME, ex), True, "CreateDatabase")
        End If

        Try
          databaseRoot = authenticationServer.Children.Find(String.Format("CN={0}", DATABASE_ROOT_NAME))
        Catch ex2 As Exception
          _log.AddText(String.Format("Unable to locate the {0} container. Error: {1}", DATABASE_ROOT_NAME, ex2), True, "CreateDatabase")
          _log.AddLineBlank()
          Throw New ApplicationException(String.Format("Unable to locate the {0} container.", DATABASE_ROOT_NAME), ex2)
        End Try
      End Try

      _log.AddText(String.Format("Setting ACL on ""{0}"" OU", DATABASE_ROOT_NAME), True, "CreateDatabase")
      ' The root's ACL is replaced on every run, including when the root already existed.
      Me.SetDatabaseACL(databaseRoot)

      parent = databaseRoot

      Try
        _log.AddText(String.Format("Creating ""CN={0}"" container", Container), True, "CreateDatabase")
        _databaseContainerDirectoryEntry = parent.Children.Add(String.Format("CN={0}", Container), "container")
        ' The container's displayName simply repeats its name.
        _databaseContainerDirectoryEntry.Properties("displayName").Add(Container)

        _databaseContainerDirectoryEntry.CommitChanges()

        _log.AddText(String.Format("Created ""CN={0}"" container", Container), True, "CreateDatabase")

      Catch ex As UnauthorizedAccessException
        _log.AddText(String.Format("Unable to create {0} container. Error: {1}", Container, ex), True, "CreateDatabase")
        _log.AddLineBlank()
        Throw New ApplicationException(String.Format("Unable to create {0} container.", Container), ex)

      Catch ex As System.DirectoryServices.DirectoryServicesCOMException
        ' An existing container ends creation with False. Loaded stays unchanged and no ACL is
        ' applied; Load is the way to attach to such a container.
        If ex.ErrorCode = -2147019886 Then ' Already exists. 
          _log.AddText(String.Format("""CN= {0},CN={1},CN=Authentication Server,CN=Fenrirex"" already exists.", Container, DATABASE_ROOT_NAME), True, "CreateDatabase")
          _log.AddText("Return: False", True, "CreateDatabase")
          _log.AddLineBlank()
          Return False

        Else
          _log.AddText(String.Format("Error: ""CN={0}"" {1}", Container, ex), True, "CreateDatabase")
        End If

        Try
          _databaseContainerDirectoryEntry = parent.Children.Find(String.Format("CN={0}", Container))
        Catch ex2 As Exception
          _log.AddText(String.Format("Unable to locate the {0} container. Error: {1}", Container, ex2), True, "CreateDatabase")
          _log.AddLineBlank()
          Throw New ApplicationException(String.Format("Unable to locate the {0} container.", Container), ex2)
        End Try

      End Try

      _log.AddText(String.Format("Setting ACL on ""{0}"" OU", _databaseContainerDirectoryEntry.Path), True, "CreateDatabase")
      ' Applied after either creation or the fallback Find, so the container always ends with the
      ' protected rule set.
      Me.SetDatabaseACL(_databaseContainerDirectoryEntry)

      ' Marks the instance ready without calling Load, because the cache and the rules are both
      ' already in place.
      _Loaded = True
      _log.AddText(String.Format("Loaded = {0}", Me.Loaded), True, "CreateDatabase")
    End SyncLock

    _log.AddText(String.Format("Database for container {0} created successfully", Container), True, "CreateDatabase")
    _log.AddText("Return: True", True, "CreateDatabase")
    _log.AddLineBlank()

    Return True

  End Function

  ''' <summary>
  ''' Issues a new code for the user, replacing any earlier one, and returns it in plain text; only
  ''' its hash reaches the directory.
  ''' </summary>
  Public Function CreateOneTimeCode(ByVal user As User, ByVal validity As TimeSpan) As String

    _log.AddHeader1("CreateOneTimeCode")

    _log.AddText("Received Values                  user: " & user.ToString, True, "CreateOneTimeCode")
    _log.AddText("                             validity: " & validity.TotalMinutes, True, "CreateOneTimeCode")
    _log.AddText("Loaded: " & Loaded.ToString, True, "CreateOneTimeCode")

    ' The cached container entry and the rules only exist after Load or CreateDatabase, so every
    ' other state is refused.
    If Not Me.Loaded Then
      Throw New ApplicationException("The One Time Code database has not been loaded. Call Load().")
    End If

    ' Generate a hash of a one time code (OTC), this is to be stored in the OTC database.
    ' This MUST not be recoverable from the database.
    Dim code As String = SymmetricCrypto.NextRandom(0, 999999).ToString("000000")
    ' The number is padded to six digits, for example 42 becomes "000042", so every code the
    ' caller sees has the same length.
    Dim pwHash As String = SymmetricCrypto.HashPassword(code)

    SyncLock _lock

      Dim userOtcEntry As DirectoryEntry = Nothing

      Try
        ' The CN is the account GUID, so each user has at most one entry and a second code
        ' replaces the first.
        userOtcEntry = Me._databaseContainerDirectoryEntry.Children.Add("CN=" & user.AccountGuid, SCHEMA_CLASS_NAME)
        ' Standard attributes carry the code data: displayName holds the hash, wWWHomePage the
        ' expiry and objectVersion the failure count.
        userOtcEntry.Properties("displayName").Value = pwHash
        ' The expiry is local time plus validity: for a 15-minute validity issued at 10:00, the
        ' stored time is 10:15. CheckOneTimeCode parses it back with Common.GetDateFromString.
        userOtcEntry.Properties("wWWHomePage").Value = Common.GetStringFromDate(DateTime.Now.Add(validity), True)
        userOtcEntry.Properties("objectVersion").Value = 0
        userOtcEntry.CommitChanges()

        _log.AddText(String.Format("New entry created: ""{0}"" ", userOtcEntry.Path), True, "CreateOneTimeCode")

      Catch ex As UnauthorizedAccessException
        _log.AddText("Unauthorized to create OTC entry for user " & user.ToString & ". Error: " & ex.ToString, True, "CreateOneTimeCode")
        _log.AddLineBlank()
        Throw New ApplicationException("Unauthorized to create OTC entry for user " & user.ToString & ".", ex)

      Catch ex As System.DirectoryServices.DirectoryServicesCOMException
        ' Only the already-exists case falls through to the update below; any other directory
        ' error aborts.
        If ex.ErrorCode = -2147019886 Then ' Already exists. 
          _log.AddText("OTC entry for user " & user.ToString & " already exists.", True, "CreateOneTimeCode")

        Else
          _log.AddText("Error: ""CN=" & Container & """ " & ex.ToString, True, "CreateOneTimeCode")
          _log.AddLineBlank()
          Throw New ApplicationException("Unable to create OTC entry for user " & user.ToString & ".", ex)

        End If

        If userOtcEntry IsNot Nothing Then
          ' The entry from the failed Add is released before the existing entry is fetched in its
          ' place.
          userOtcEntry.Dispose()
        End If

        Try
          ' Overwriting the hash and resetting the count to 0 makes any earlier code for this user
          ' stop validating and gives the new code a fresh set of attempts.
          userOtcEntry = Me._databaseContainerDirectoryEntry.Children.Find("CN=" & user.AccountGuid)
          userOtcEntry.Properties("displayName").Value = pwHash
          userOtcEntry.Properties("wWWHomePage").Value = Common.GetStringFromDate(DateTime.Now.Add(validity), True)
          userOtcEntry.Properties("objectVersion").Value = 0
          userOtcEntry.CommitChanges()

          _log.AddText("Existing entry has been updated with new information: ""CN=" & Container & """ ", True, "CreateOneTimeCode")

        Catch ex2 As Exception
          _log.AddText("Unable to locate OTC entry for user " & user.ToString & ". Error: " & ex2.ToString, True, "CreateOneTimeCode")
          _log.AddLineBlank()
          Throw New ApplicationException("Unable to locate OTC entry for user " & user.ToString, ex2)

        End Try
      End Try

      _log.AddText("Setting ACL on """ + userOtcEntry.Path + """ OU", True, "CreateOneTimeCode")
      Try
        ' Each code entry also gets the protected rule set. The entry is disposed whether or not
        ' that succeeds.
        Me.SetDatabaseACL(userOtcEntry)
      Finally
        userOtcEntry.Dispose()
      End Try

    End SyncLock

    ' Only asterisks of the code's length are logged, so the code never appears in the log.
    _log.AddText("Returning code: " & New String("*"c, code.Length), True, "CreateOneTimeCode")
    _log.AddLineBlank()
    Return code

  End Function

  ''' <summary>
  ''' Returns True only for a correct, unexpired code. The entry is consumed by success, by expiry
  ''' and by the final allowed failure.
  ''' </summary>
  Public Function CheckOneTimeCode(ByVal user As User, ByVal code As String) As Boolean

    Dim result As Boolean

    _log.AddHeader1("CheckOneTimeCode")

    _log.AddText("Received Values                  user: " & user.ToString, True, "CheckOneTimeCode")
    _log.AddText("                                 code: " & If(String.IsNullOrEmpty(code), String.Empty, New String("*"c, code.Length)), True, "CheckOneTimeCode")

    ' Checked before the Loaded test, so an empty code fails with ArgumentNullException even on an
    ' unloaded instance.
    If String.IsNullOrEmpty(code) Then
      Throw New ArgumentNullException(NameOf(code))
    End If

    _log.AddText("Loaded: " & Loaded.ToString, True, "CheckOneTimeCode")
    If Not Me.Loaded Then
      Throw New ApplicationException("The One Time Code database has not been loaded. Call Load().")
    End If

    SyncLock _lock

      Dim userOTC As DirectoryEntry = Nothing

      Try
        ' A user without an entry makes this lookup fail. The catch below logs it and the method
        ' returns False.
        userOTC = Me._databaseContainerDirectoryEntry.Children.Find("CN=" & user.AccountGuid)
        _log.AddText("An OTC entry for user " & user.ToString & " was found.", True, "CheckOneTimeCode")

        Dim hash As String = userOTC.Properties("displayName").Value.ToString()
        Dim expiry As DateTime = Common.GetDateFromString(userOTC.Properties("wWWHomePage").Value.ToString())
        ' The fail count is stored in objectVersion, and CreateOneTimeCode starts it at 0.
        Dim failCount As Integer = CInt(userOTC.Properties("objectVersion").Value)


        _log.AddText("Hash: (not logged)", True, "CheckOneTimeCode")
        _log.AddText("expiry: " & Common.GetStringFromDate(expiry, True), True, "CheckOneTimeCode")
        _log.AddText("failCount: " & failCount, True, "CheckOneTimeCode")

        ' An expiry equal to the current time counts as expired, matching RemoveExpiredCodes,
        ' which removes entries whose expiry is at or before now.
        If expiry > DateTime.Now Then
          result = SymmetricCrypto.ValidatePassword(code, hash)
          _log.AddText("OTC check result: " & result.ToString, True, "CheckOneTimeCode")
          If result Then
            _log.AddText("The OTC is valid.", True, "CheckOneTimeCode")
            ' Removing the entry on success is what makes the code single-use.
            Me.RemoveEntry(user)
          Else
            ' Starting from 0, the first and second wrong codes save counts 1 and 2. The third
            ' raises the count to 3, which is not below MAX_BAD_OTC, so the entry is removed and
            ' the user needs a new code.
            failCount += 1
            _log.AddText("failCount: " & failCount, True, "CheckOneTimeCode")
            If failCount < MAX_BAD_OTC Then
              userOTC.Properties("objectVersion").Value = failCount
              userOTC.CommitChanges()
              _log.AddText("Saved OTC failCount.", True, "CheckOneTimeCode")
            Else
              _log.AddText("The OTC has failed validation too many times.", True, "CheckOneTimeCode")
              Me.RemoveEntry(user)
            End If
          End If
        Else
          _log.AddText("The OTC has expired.", True, "CheckOneTimeCode")
          ' An expired entry is removed whatever code was supplied, and the result stays False.
          Me.RemoveEntry(user)
        End If

      Catch ex As Exception
        ' Lookup, parse and commit failures are logged and swallowed, so callers only ever see
        ' False for them.
        _log.AddText("Unable to access OTC entry for user " & user.ToString & ". Error: " & ex.ToString, True, "CheckOneTimeCode")
      Finally
        ' userOTC stays Nothing when the Find failed, hence the check before disposing.
        If userOTC IsNot Nothing Then
          userOTC.Dispose()
        End If
      End Try
    End SyncLock

    _log.AddText("Returning: " & result.ToString, True, "CheckOneTimeCode")
    _log.AddLineBlank()
    Return result

  End Function

  ''' <summary>
  ''' Removes the user's code entry by account GUID; the Loaded check and the lock are in the
  ''' private overload.
  ''' </summary>
  Public Sub RemoveEntry(ByVal user As User)

    _log.AddHeader1("RemoveEntry")

    _log.AddText("Received Values                  user: " & user.ToString, True, "RemoveEntry")

    Me.RemoveEntry(user.AccountGuid)

  End Sub

  ''' <summary>
  ''' Deletes every entry whose expiry is at or before the time taken at the start, so entries
  ''' expiring during the sweep are left for the next run.
  ''' </summary>
  Public Sub RemoveExpiredCodes()

    _log.AddHeader1("RemoveExpiredCodes")

    Dim expiredCodeList As New List(Of String)
    Dim now As DateTime = DateTime.Now

    _log.AddText("Loaded: " & Loaded.ToString, True, "RemoveExpiredCodes")
    If Not Me.Loaded Then
      Throw New ApplicationException("The One Time Code database has not been loaded. Call Load().")
    End If

    SyncLock _lock
      Try
        ' Names are collected first and removed afterwards, so the container's children are not
        ' changed while they are being enumerated.
        For Each dirEntry As DirectoryEntry In _databaseContainerDirectoryEntry.Children
          Try
            ' An entry whose expiry cannot be read ends the enumeration through the outer catch.
            ' Only names collected before that point are removed.
            If Common.GetDateFromString(dirEntry.Properties("wWWHomePage").Value.ToString) <= now Then
              ' The cn value equals the account GUID used as the CN in CreateOneTimeCode, so it
              ' can be passed straight to RemoveEntry.
              expiredCodeList.Add(dirEntry.Properties("cn").Value.ToString)
            End If
          Finally
            ' Each enumerated child is disposed once its expiry has been read.
            dirEntry.Dispose()
          End Try
        Next
      Catch ex As Exception
      End Try

      _log.AddText("Expired entries: " & expiredCodeList.Count, True, "RemoveExpiredCodes")

      For Each cn As String In expiredCodeList
        RemoveEntry(cn)
      Next

    End SyncLock

    _log.AddLineBlank()
  End Sub

  ''' <summary>
  ''' Lookup and removal errors are logged, not thrown. Removing an entry that is already gone, as
  ''' CheckOneTimeCode and the sweep may do, does not fail the caller.
  ''' </summary>
  Private Sub RemoveEntry(ByVal accountGuid As String)

    _log.AddHeader2("RemoveEntry")

    _log.AddText("Received Values           accountGuid: " & accountGuid, True, "RemoveEntry")

    If String.IsNullOrEmpty(accountGuid) Then
      Throw New ArgumentNullException(NameOf(accountGuid))
    End If

    _log.AddText("Loaded: " & Loaded.ToString, True, "RemoveEntry")
    If Not Me.Loaded Then
      Throw New ApplicationException("The One Time Code database has not been loaded. Call Load().")
    End If

    SyncLock _lock
      Try
        ' The entry is located by the same CN rule that CreateOneTimeCode uses.
        Dim remove As DirectoryEntry = Me._databaseContainerDirectoryEntry.Children.Find("CN=" & accountGuid)
        If remove Is Nothing Then
          _log.AddText("An OTC entry for account GUID " & accountGuid & " could not be found.", True, "RemoveEntry")

        Else
          _log.AddText("An OTC entry for account GUID " & accountGuid & " was found.", True, "RemoveEntry")

          ' Remove the object
          _databaseContainerDirectoryEntry.Children.Remove(remove)

          _log.AddText("An OTC entry for account GUID " & accountGuid & " was removed.", True, "RemoveEntry")
        End If

      Catch ex As Exception
        _log.AddText("Unable to access OTC entry for account GUID " & accountGuid & ". Error: " & ex.ToString, True, "RemoveEntry")
      End Try
    End SyncLock

    _log.AddLineBlank()

  End Sub

  ''' <summary>
  ''' Replaces the security of the given object with the protected rule set and commits it. Any
  ''' failure becomes an ApplicationException, so creation stops at that object.
  ''' </summary>
  Private Sub SetDatabaseACL(ByVal dirEntry As DirectoryEntry)
    _log.AddHeader2("SetDatabaseACL")
    _log.AddText("Received Values              dirEntry: " & dirEntry.Path, True, "SetDatabaseACL")

    Try
      Dim acl As ActiveDirectorySecurity = dirEntry.ObjectSecurity

      ' Protects the object from inheritance and drops inherited entries. After this, only
      ' explicit rules decide who can read it.
      acl.SetAccessRuleProtection(True, False)

      ' The Authenticated Users full-control and read rules are removed in case they are set
      ' explicitly on the object.
      If _ruleAuthenticatedUsers IsNot Nothing Then
        acl.RemoveAccessRule(_ruleAuthenticatedUsers)
      End If
      If _ruleAuthenticatedUsersRead IsNot Nothing Then
        acl.RemoveAccessRule(_ruleAuthenticatedUsersRead)
      End If
      ' Full control is granted to the configured administrators and servers groups and to
      ' Enterprise Admins. A rule missing because LoadACLs did not run is skipped.
      If _ruleFenrirexAdministrators IsNot Nothing Then
        acl.AddAccessRule(_ruleFenrirexAdministrators)
      End If
      If _ruleFenrirexServers IsNot Nothing Then
        acl.AddAccessRule(_ruleFenrirexServers)
      End If
      If _ruleEnterpriseAdmins IsNot Nothing Then
        acl.AddAccessRule(_ruleEnterpriseAdmins)
      End If

      ' Nothing reaches the directory until this commit, so an exception before it leaves the
      ' object's security unchanged.
      dirEntry.CommitChanges()

      _log.AddText("Database ACL Done.", True, "SetDatabaseACL")
    Catch ex As UnauthorizedAccessException
      _log.AddText("UnauthorizedAccessException Error modifying database ACL: " + ex.ToString, True, "SetDatabaseACL")
      _log.AddLineBlank()
      Throw New ApplicationException("Unauthorized Access modifying database ACL.", ex)
    Catch ex As Exception
      _log.AddText("Unknown error modifying database ACL: " + ex.ToString, True, "SetDatabaseACL")
      _log.AddLineBlank()
      Throw New ApplicationException("Unknown error modifying database ACL.", ex)
    End Try

    _log.AddLineBlank()
  End Sub

  ''' <summary>
  ''' Create the SecurityIdentifier objects required to apply ActiveDirectoryAccessRules.
  ''' </summary>
  Private Sub LoadACLs()

    ' Builds the access rules that SetDatabaseACL applies. Any failure throws, and Load turns that
    ' into Loaded = False.
    _log.AddHeader2("LoadACLs")
    _log.AddText("Getting root doamin searcher", True, "LoadACLs")

    ' Retrieve the objectSID property from the configured groups
    Dim securityIdentifierAdministrators As SecurityIdentifier
    Dim securityIdentifierServers As SecurityIdentifier
    Dim securityIdentifierAuthUsers As SecurityIdentifier

    Using searcher As DirectorySearcher = _domainControllerManager.GetDomainPrimarySearcher
      searcher.SearchScope = SearchScope.Subtree
      searcher.PropertyNamesOnly = True

      _log.AddText("Searching for Fenrirex groups to retrieve SIDs.", True, "LoadACLs")

      Try
        ' The groups are located by the objectGUID values held in GlobalSettings.
        ' ActiveDirectoryTools turns each GUID into the form an LDAP filter expects.
        searcher.Filter = String.Format("(&(objectClass=group)(objectGUID={0}))", ActiveDirectoryTools.GetLDAPFilterStringFromGUID(New Guid(_globalSettings.GUIDAdministrators)))
        _log.AddText("Search Filter: " & searcher.Filter, True, "LoadACLs")
        ' When no group matches, FindOne returns Nothing and this call fails inside the Try,
        ' producing the "Unable to retrieve SID" exception.
        Using dirEntry As DirectoryEntry = searcher.FindOne.GetDirectoryEntry
          _log.AddText(String.Format("Found directory entry: {0}", dirEntry.Path), True, "LoadACLs")

          ' objectSID is read as a byte array, and the SecurityIdentifier is built from it
          ' starting at offset 0.
          Dim bytes As Byte() = CType(dirEntry.Properties("objectSID").Value, Byte())
          securityIdentifierAdministrators = New SecurityIdentifier(bytes, 0)
        End Using

      Catch ex As Exception
        _log.AddText(String.Format("Unable to retrieve SID for {0} group.", DirectoryGroups.Administrators), True, "LoadACLs")
        _log.AddLineBlank()
        Throw New ApplicationException("Unable to retrieve SID for " & DirectoryGroups.Administrators & " group.", ex)
      End Try ' Administrators

      Try
        searcher.Filter = String.Format("(&(objectClass=group)(objectGUID={0}))", ActiveDirectoryTools.GetLDAPFilterStringFromGUID(New Guid(_globalSettings.GUIDServers)))
        _log.AddText(String.Format("Search Filter: {0}", searcher.Filter), True, "LoadACLs")

        Using dirEntry As DirectoryEntry = searcher.FindOne.GetDirectoryEntry
          _log.AddText(String.Format("Found directory entry: {0}", dirEntry.Path), True, "LoadACLs")

          Dim bytes As Byte() = CType(dirEntry.Properties("objectSID").Value, Byte())
          securityIdentifierServers = New SecurityIdentifier(bytes, 0)
        End Using

      Catch ex As Exception
        _log.AddText(String.Format("Unable to retrieve SID for {0} group.", DirectoryGroups.Servers), True, "LoadACLs")
        _log.AddLineBlank()
        Throw New ApplicationException(String.Format("Unable to retrieve SID for {0} group.", DirectoryGroups.Servers), ex)
      End Try ' Servers

    End Using

    ' Full control for the Administrators group
    Try
      ' Both group rules grant GenericAll with Allow.
      _ruleFenrirexAdministrators = New ActiveDirectoryAccessRule(securityIdentifierAdministrators, ActiveDirectoryRights.GenericAll, AccessControlType.Allow)
    Catch ex As Exception
      _log.AddText(String.Format("Unable to create {0} ACL.{1}  Error: {2}{3}", DirectoryGroups.Administrators, vbCrLf, ex, vbCrLf), True, "LoadACLs")
      _log.AddLineBlank()
      Throw New ApplicationException("Unable to create " & DirectoryGroups.Administrators & " ACL.", ex)
    End Try

    ' Full control for the Servers group
    Try
      _ruleFenrirexServers = New ActiveDirectoryAccessRule(securityIdentifierServers, ActiveDirectoryRights.GenericAll, AccessControlType.Allow)
    Catch ex As Exception
      _log.AddText(String.Format("Unable to create {0} ACL.{1}  Error: {2}{3}", DirectoryGroups.Servers, vbCrLf, ex, vbCrLf), True, "LoadACLs")
      _log.AddLineBlank()
      Throw New ApplicationException("Unable to create " & DirectoryGroups.Servers & " ACL.", ex)
    End Try

    ' Authenticated Users group
    ' X-500 Representation S-1-5-11
    securityIdentifierAuthUsers = New SecurityIdentifier("S-1-5-11")

    Try
      ' The two Authenticated Users rules are never granted. They exist so that SetDatabaseACL can
      ' remove matching entries.
      _ruleAuthenticatedUsers = New ActiveDirectoryAccessRule(securityIdentifierAuthUsers, ActiveDirectoryRights.GenericAll, AccessControlType.Allow)
    Catch ex As Exception
      _log.AddText(String.Format("Unable to create Authenticated Users ACL.{0}  Error: {1}{2}", vbCrLf, ex, vbCrLf), True, "LoadACLs")
      _log.AddLineBlank()
      Throw New ApplicationException("Unable to create Authenticated Users ACL.", ex)
    End Try

    Try
      _ruleAuthenticatedUsersRead = New ActiveDirectoryAccessRule(securityIdentifierAuthUsers, ActiveDirectoryRights.GenericRead, AccessControlType.Allow)
    Catch ex As Exception
      _log.AddText(String.Format("Unable to create Authenticated Users readonly ACL.{0}  Error: {1}{2}", vbCrLf, ex, vbCrLf), True, "LoadACLs")
      _log.AddLineBlank()
      Throw New ApplicationException("Unable to create Authenticated Users readonly ACL.", ex)
    End Try

    ' Enterprise Admins should have Full Control
    Try
      ' The Enterprise Admins SID comes from Singleton.Instance.Connection and gets the same
      ' full-control rule as the two groups.
      Dim securityIdentifierEntAdmins As SecurityIdentifier = Singleton.Instance.Connection.GetWellKnownSid(Principal.WellKnownSidType.AccountEnterpriseAdminsSid, "")
      _ruleEnterpriseAdmins = New ActiveDirectoryAccessRule(securityIdentifierEntAdmins, ActiveDirectoryRights.GenericAll, AccessControlType.Allow)
    Catch ex As Exception
      _log.AddText(String.Format("Unable to create Enterprise Admins Full Control ACL.{0}  Error: {1}{2}", vbCrLf, ex, vbCrLf), True, "LoadACLs")
      _log.AddLineBlank()
      Throw New ApplicationException("Unable to create Enterprise Admins Full Control ACL.", ex)
    End Try

    _log.AddLineBlank()

  End Sub

  ''' <summary>
  ''' Returns this instance's container, or Nothing when either the marked root or the container
  ''' under it cannot be found. DatabaseExists reads Nothing as "does not exist".
  ''' </summary>
  Private Function GetDatabaseContainerDirectoryEntry() As DirectoryEntry

    _log.AddHeader2("GetOtcDatabaseContainerDirectoryEntry")

    Dim searchResult As SearchResult
    Dim result As DirectoryEntry = Nothing

    SyncLock _lock

      Using searcher As DirectorySearcher = _domainControllerManager.GetDomainPrimarySearcher
        With searcher
          .PropertyNamesOnly = True
          ' Uses the same CN and displayName filter as DeleteDatabaseRoot, so both find the root
          ' that CreateDatabase marked.
          .Filter = String.Format("(&(objectClass=container)(CN={0})(displayName={1}))", DATABASE_ROOT_NAME, DATABASE_ROOT_GUID)

          _log.AddText(String.Format("Searcher Filter: {0}", .Filter), True, "GetDatabaseContainerDirectoryEntry")

          _log.AddText("Searching for resource", True, "GetDatabaseContainerDirectoryEntry")
          searchResult = .FindOne
          _log.AddText("Search complete", True, "GetDatabaseContainerDirectoryEntry")

          If searchResult Is Nothing Then
            _log.AddText(String.Format("Unable to locate or access the Fenrirex {0} in Active Directory.", DATABASE_ROOT_NAME), True, "GetDatabaseContainerDirectoryEntry")
          Else
            Try
              ' Only direct children of the root are searched, by the container name's CN.
              result = searchResult.GetDirectoryEntry.Children.Find(String.Format("CN={0}", Container))
            Catch ex As Exception
              ' A missing container is logged and not thrown, so result stays Nothing.
              _log.AddText(String.Format("Unable to locate the {0} container. Error: {1}", Container, ex), True, "GetDatabaseContainerDirectoryEntry")
            End Try
          End If
        End With
      End Using
    End SyncLock

    _log.AddText("Returning the directory entry", True, "GetDatabaseContainerDirectoryEntry")
    _log.AddLineBlank()

    Return result

  End Function

  ''' <summary>
  ''' Releases the cached container entry when called with disposing set. The log is still written
  ''' to on every call, including repeated ones.
  ''' </summary>
  Protected Overridable Sub Dispose(disposing As Boolean)
    _log.AddHeader1("Dispose")

    If Not Me.disposedValue Then
      If disposing Then
        If Me._databaseContainerDirectoryEntry IsNot Nothing Then
          _log.AddText("Disposing Directory Entry object", True, "Dispose")
          _databaseContainerDirectoryEntry.Dispose()
        End If

      End If
    End If
    ' Set on every call, so later calls skip the cleanup and the entry is disposed at most once.
    Me.disposedValue = True
  End Sub

#End Region

#Region "IDisposable Support"
  ''' <summary>
  ''' Tracks whether Dispose has already run, so the cleanup in Dispose(Boolean) is skipped on later
  ''' calls.
  ''' </summary>
  Private disposedValue As Boolean ' To detect redundant calls

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
  End Sub
#End Region

End Class
