' Stores YubiKey OTP records in Active Directory. A root container, found by a fixed GUID in its
' displayName, holds one container per database name and a shared Key Store service connection
' point. Each record is a child named publicId-slot: its displayName carries the private ID and
' AES key, encrypted with a symmetric key, and its other attributes carry the counters as plain
' strings. The symmetric key is kept in the Key Store, encrypted under a server certificate, and
' ACLs built from the Fenrirex group SIDs are applied to the objects this class creates. Callers
' construct an instance and then call Load, or CreateDatabase for a new container, because record
' methods throw until Loaded is true; all directory work is serialized on one lock shared by every
' instance.
Imports System.IO
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports Fenrirex.Yubikey.Offline

''' <summary>
''' An instance caches the root and container DirectoryEntry objects and the plain symmetric key
''' between calls; Dispose releases the two entries.
''' </summary>
Public Class YubiKeyDatabase
    Implements IDisposable

    ''' <summary>
    ''' Unique identifier for a YubiKey database created in Active Directory
    ''' </summary>
    Private Const DatabaseRootGuid As String = "74cd318f-3679-4526-919f-3abe5bdcd27d"
    ''' <summary>
    ''' CN of the root container. Searches pair it with DatabaseRootGuid in displayName, and
    ''' GetKeyStoreDirectoryEntry replaces it inside the root path to reach the Key Store.
    ''' </summary>
    Private Const DatabaseRootName As String = "YubiKey Database"

    ''' <summary>
    ''' The name of the AD entry that holds the symmetric key information if needed.
    ''' </summary>
    Private Const KeyStoreName As String = "Key Store"

    ''' <summary>
    ''' The name of the schema class used to hold YubiKey entries.
    ''' </summary>
    Private Const SchemaClassName As String = "document"

    ''' <summary>
    ''' Serializes asynchronous calls to this object.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()

    Public Enum ColumnIndexes
        RowType
        ''' <summary>
        ''' This column specifies the date/time that the row was created.
        ''' </summary>
        DateCreated
        ''' <summary>
        ''' This column specifies the slot number for this record.
        ''' </summary>
        SlotNumber
        ''' <summary>
        ''' This column specifies the Public ID for this record.
        ''' </summary>
        PublicId
        PrivateId
        PrivateKey

    End Enum


#Region "    Properties     "

    ''' <summary>
    ''' Set by Load and CreateDatabase and cleared by both delete methods; every record method
    ''' checks it before touching the directory.
    ''' </summary>
    Private _Loaded As Boolean
    ''' <summary>
    ''' CN of this instance's container under the root; fixed by the constructor and also written to
    ''' the container's displayName by CreateDatabase.
    ''' </summary>
    Private _Container As String

    Public ReadOnly Property Loaded As Boolean
        Get
            Return _Loaded
        End Get
    End Property

    Public ReadOnly Property Container As String
        Get
            Return _Container
        End Get
    End Property

#End Region


#Region "    New     "

    ''' <summary>
    ''' Takes the global settings and the domain controller manager from the process-wide Singleton
    ''' and passes them to the full constructor.
    ''' </summary>
    Public Sub New(ByVal container As String, ByVal log As Logfile)
        Me.New(container, Singleton.Instance().GetGlobalSettings(), Singleton.Instance().GetDomainControllerManager(), log)
    End Sub

    ''' <summary>
    ''' Checks every dependency and refuses to run on a machine that is not a domain member, so
    ''' later methods can rely on a domain searcher. Nothing is read from the directory here; Load
    ''' or CreateDatabase does that.
    ''' </summary>
    Public Sub New(container As String, globalSettings As GlobalSettings, domainControllerManager As DomainControllerManager, ByVal log As Logfile)
        log.AddHeader1("New")

        If String.IsNullOrEmpty(container) Then
            Throw New ArgumentNullException("container", "No container name was specified.")
        End If

        If globalSettings Is Nothing Then
            Throw New ArgumentNullException("globalSettings", "No globalSettings object was specified.")
        End If

        If domainControllerManager Is Nothing Then
            Throw New ArgumentNullException("domainControllerManager", "No domainControllerManager object was specified.")
        End If
        If log Is Nothing Then
            Throw New ArgumentNullException("log", "No Logfile object was specified.")
        End If

        Me._Container = container
        Me._log = log
        _globalSettings = globalSettings
        _domainControllerManager = domainControllerManager

        ' DomainMember is the only gate; a workgroup machine gets an ApplicationException after
        ' the result has been logged.
        If domainControllerManager.DomainMember = True Then
            _log.AddText("Domain Member: True", True, ".ctor")

        Else
            _log.AddText("Domain Member: False", True, ".ctor")
            Throw New ApplicationException("Unable to create Database instance on a workgroup based system.")
        End If

    End Sub

#End Region

#Region "    Private properties / members     "

    Private _log As Logfile
    Private _domainControllerManager As DomainControllerManager
    ''' <summary>
    ''' Plain key used to encrypt and decrypt record data. LoadSymmetricKey decrypts it from the Key
    ''' Store, or CreateDatabase generates it; only its certificate-encrypted form is ever written
    ''' to the directory.
    ''' </summary>
    Private _symmetricKey As String
    ''' <summary>
    ''' Root entry, found by the GUID search or created by CreateDatabase. GetKeyStoreDirectoryEntry
    ''' and CreateDatabasePartition build on it, so it must be set before either runs.
    ''' </summary>
    Private _databaseRootDirectoryEntry As DirectoryEntry
    ''' <summary>
    ''' Parent of every record entry. DatabaseExists treats its presence as proof that the database
    ''' exists.
    ''' </summary>
    Private _databaseContainerDirectoryEntry As DirectoryEntry
    Private _globalSettings As GlobalSettings

    ''' <summary>
    ''' Full control for the administrators group.
    ''' </summary>
    Private _ruleFenrirexAdministrators As ActiveDirectoryAccessRule

    ''' <summary>
    ''' Full control for the servers group.
    ''' </summary>
    Private _ruleFenrirexServers As ActiveDirectoryAccessRule

    ''' <summary>
    ''' Full control for Authenticated Users (removed from the database ACL).
    ''' </summary>
    Private _ruleAuthenticatedUsers As ActiveDirectoryAccessRule

    ''' <summary>
    ''' 131220 (ReadControl, ReadProperty, ListChildren, ListObject) for Authenticated Users (removed from the database ACL).
    ''' </summary>
    Private _ruleAuthenticatedUsersRead As ActiveDirectoryAccessRule

    ''' <summary>
    ''' Full control for Enterprise Admins.
    ''' </summary>
    Private _ruleEnterpriseAdmins As ActiveDirectoryAccessRule

#End Region

#Region "    Methods     "

    ''' <summary>
    ''' Searches the directory only while the container entry is not cached. Once it is cached,
    ''' later calls return True without checking the directory again. A root that exists without
    ''' this instance's container still gives False, because LoadDatabaseDirectoryEntries then
    ''' leaves the container field Nothing.
    ''' </summary>
    Public Function DatabaseExists() As Boolean

        _log.AddHeader1("DatabaseExists")

        If _databaseContainerDirectoryEntry Is Nothing Then
            _log.AddText("Calling LoadDatabaseDirectoryEntries()", True, "DatabaseExists")
            LoadDatabaseDirectoryEntries()
        End If

        Dim dbExists As Boolean = _databaseContainerDirectoryEntry IsNot Nothing
        _log.AddText(String.Format("Returning dbExists: {0}", dbExists), True, "DatabaseExists")

        Return dbExists

    End Function

    ''' <summary>
    ''' Order matters. The symmetric key is loaded first, and LoadACLs runs only if the key
    ''' decrypted, so Loaded ends True only when both steps succeeded. Any exception, including a
    ''' group SID that LoadACLs cannot resolve, is logged and leaves Loaded False instead of
    ''' reaching the caller.
    ''' </summary>
    Public Sub Load()

        _log.AddHeader1("Load")

        ' SyncLock is re-entrant on the same thread, so the nested locks taken in DatabaseExists
        ' and LoadDatabaseDirectoryEntries do not block this call.
        SyncLock _lock
            Try

                _Loaded = DatabaseExists()

                ' The first call filled the cache, so this second call returns from the field
                ' without searching.
                If DatabaseExists() Then

                    _log.AddText("Calling LoadSymmetricKey()", True, "Load")
                    _Loaded = LoadSymmetricKey()
                    _log.AddText("LoadSymmetricKey result: " & _Loaded.ToString, True, "Load")

                    If _Loaded Then

                        _log.AddText("Calling LoadACLs()", True, "Load")
                        ' These rules are what AddYubiKey later applies to each record through
                        ' SetDatabaseACL.
                        LoadACLs()

                    End If

                Else

                    _log.AddText("Exists: False", True, "Load")

                End If

            Catch ex As Exception
                _log.AddText("Error: " + ex.ToString, True, "Load")
                _Loaded = False
            End Try
        End SyncLock

        _log.AddText(String.Format("Loaded is: {0}. Load Complete", Loaded), True, "Load")

    End Sub


    ''' <summary>
    ''' Deletes the whole tree under the GUID-tagged root: every container, every record and the Key
    ''' Store with its encrypted key. It does not require Loaded. A missing root throws
    ''' ActiveDirectoryObjectNotFoundException and leaves Loaded unchanged; a failed DeleteTree
    ''' returns False; either completed outcome resets Loaded.
    ''' </summary>
    Public Function DeleteDatabaseRoot() As Boolean

        _log.AddHeader1("DeleteDatabaseRoot")
        _log.AddText(String.Format("Loaded: {0}", Loaded), True, "DeleteDatabaseRoot")

        Dim result As Boolean

        SyncLock _lock

            Using searcher As DirectorySearcher = _domainControllerManager.GetDomainPrimarySearcher()
                searcher.PropertyNamesOnly = True

                ' Uses the same filter as LoadDatabaseDirectoryEntries, so only a container with
                ' both the expected CN and the GUID displayName matches.
                searcher.Filter = String.Format("(&(objectClass=container)(CN={0})(displayName={1}))", DatabaseRootName, DatabaseRootGuid)
                _log.AddText(String.Format("Searcher Filter: {0}", searcher.Filter), True, "DeleteDatabaseRoot")

                _log.AddText("Searching for resource", True, "DeleteDatabaseRoot")
                Dim searchResult As SearchResult = searcher.FindOne()
                _log.AddText("Search complete", True, "DeleteDatabaseRoot")

                If searchResult Is Nothing Then
                    _log.AddText(String.Format("Unable to locate or access the Fenrirex {0} in Active Directory.", DatabaseRootName), True, "DeleteDatabaseRoot")
                    _log.AddText("Throwing ActiveDirectoryObjectNotFoundException", True, "DeleteDatabaseRoot")
                    Throw New ActiveDirectoryObjectNotFoundException(String.Format("Unable to locate or access the Fenrirex {0} in Active Directory.", DatabaseRootName))
                End If

                ' The entry from the search result is disposed at the end of this block; the
                ' cached root field is a separate object.
                Using de As DirectoryEntry = searchResult.GetDirectoryEntry

                    _log.AddText(String.Format("Using root path: {0}", de.Path), True, "DeleteDatabaseRoot")

                    Try

                        _log.AddText("Calling DeleteTree.", True, "DeleteDatabaseRoot")
                        de.DeleteTree()
                        ' Clearing the cached container makes the next DatabaseExists search
                        ' again, instead of reporting the deleted database as present.
                        If _databaseContainerDirectoryEntry IsNot Nothing Then
                            _databaseContainerDirectoryEntry.Dispose()
                            _databaseContainerDirectoryEntry = Nothing
                        End If
                        _log.AddText("Setting result = True", True, "DeleteDatabaseRoot")
                        result = True

                    Catch ex As Exception
                        _log.AddText(String.Format("Exception in DeleteDatabaseRoot. {0}", ex), True, "DeleteDatabaseRoot")
                        result = False

                    End Try

                End Using

            End Using


        End SyncLock

        ' Reset whether or not DeleteTree succeeded, so record methods refuse to run until Load or
        ' CreateDatabase succeeds again.
        _Loaded = False
        _log.AddText(String.Format("Returning: {0}", result), True, "DeleteDatabaseRoot")

        Return result

    End Function

    ''' <summary>
    ''' Deletes only this instance's container and its records; the root, the Key Store and any
    ''' other containers remain. Because the Key Store keeps its key, a later CreateDatabase for the
    ''' same name loads that key instead of generating a new one. Loaded becomes False whatever the
    ''' result.
    ''' </summary>
    Public Function DeleteDatabaseContainer() As Boolean

        _log.AddHeader1("DeleteDatabaseContainer")
        _log.AddText(String.Format("Loaded: {0}", Loaded), True, "DeleteDatabaseContainer")

        Dim result As Boolean

        SyncLock _lock

            ' DatabaseExists may search and fill the container field, and the DeleteTree call
            ' below depends on that field.
            If DatabaseExists() Then

                Try

                    _log.AddText("Calling DeleteTree.", True, "DeleteDatabaseContainer")
                    _databaseContainerDirectoryEntry.DeleteTree()
                    _databaseContainerDirectoryEntry.Dispose()
                    _databaseContainerDirectoryEntry = Nothing
                    _log.AddText("Setting result = True", True, "DeleteDatabaseContainer")
                    result = True

                Catch ex As Exception
                    _log.AddText(String.Format("Exception in DeleteDatabaseContainer. {0}", ex), True, "DeleteDatabaseContainer")
                    result = False

                End Try

            Else

                _log.AddText("Unable to delete the database continer as it already does not exist.", True, "DeleteDatabaseContainer")
                result = False

            End If

        End SyncLock

        _Loaded = False
        _log.AddText($"Returning: {result}", True, "DeleteDatabaseContainer")

        Return result

    End Function

    ''' <summary>
    ''' Creates a YubiKey database on a writable domain controller.
    ''' </summary>
    ''' <returns></returns>
    Public Function CreateDatabase() As Boolean

        ' Builds the chain System, CN=Fenrirex, CN=Authentication Server, CN=YubiKey Database,
        ' CN=<Container>, then the Key Store. Each shared level is created, or found if it already
        ' exists, so repeating the call for another container reuses them. The root gets the GUID
        ' displayName that the searches look for, and SetDatabaseACL is applied to the root, the
        ' container and a newly created Key Store. The method either returns True with Loaded set,
        ' or throws ApplicationException; its one False return is for an existing container.
        _log.AddHeader1("CreateDatabase")

        Dim systemDirectoryEntry As DirectoryEntry = Nothing
        Dim introductionDirectoryEntry As DirectoryEntry = Nothing

        ' The ACL rules must exist before the first SetDatabaseACL call. Without them,
        ' SetDatabaseACL would still cut off inheritance but grant nothing. A loaded instance
        ' already built the rules in Load.
        If Not Loaded Then
            LoadACLs()
        End If

        SyncLock _lock
            Try

                Dim searcher As DirectorySearcher = Nothing

                _log.AddText("Creating Fenrirex storage...", True, "CreateDatabase")

                Try

                    searcher = _domainControllerManager.GetDomainPrimarySearcher()

                    searcher.SearchScope = SearchScope.Subtree
                    searcher.PropertyNamesOnly = True
                    ' This is a subtree search from the domain searcher's root. If nothing
                    ' matches, result is Nothing, GetDirectoryEntry throws, and the catch turns
                    ' that into the System container error.
                    searcher.Filter = "(&(objectClass=container)(CN=System))"
                    _log.AddText(String.Format("Search Filter: {0}", searcher.Filter), True, "CreateDatabase")
                    Dim result As SearchResult = searcher.FindOne()
                    _log.AddText(String.Format("Search Result exists: {0}", Not result Is Nothing), True, "CreateDatabase")
                    systemDirectoryEntry = result.GetDirectoryEntry
                Catch ex As Exception
                    _log.AddText(String.Format("Unable to locate the System container. {0}", ex), True, "CreateDatabase")
                    Throw New ApplicationException("Unable to locate the System container.", ex)
                Finally
                    If searcher IsNot Nothing Then
                        searcher.Dispose()
                    End If
                End Try


                Try

                    _log.AddText("Creating ""CN=Fenrirex"" container", True, "CreateDatabase")
                    ' Add only builds the entry locally. CommitChanges is where an existing object
                    ' or missing rights turn into exceptions.
                    introductionDirectoryEntry = systemDirectoryEntry.Children.Add("CN=Fenrirex", "container")
                    introductionDirectoryEntry.CommitChanges()
                    _log.AddText("Created ""CN=Fenrirex"" container", True, "CreateDatabase")

                Catch ex As UnauthorizedAccessException
                    _log.AddText(String.Format("Unable to create Fenrirex container. {0}", ex), True, "CreateDatabase")
                    Throw New ApplicationException("Unable to create Fenrirex container.", ex)
                Catch ex As DirectoryServicesCOMException
                    ' The code treats this COM error code as the already-exists case. Any other
                    ' COM error is only logged. Both cases fall through to Find, which throws if
                    ' the container is really absent.
                    If ex.ErrorCode = -2147019886 Then
                        _log.AddText("""CN=Fenrirex"" already exists.", True, "CreateDatabase")
                    Else
                        _log.AddText(String.Format("Exception. ""CN=Fenrirex"". {0}", ex), True, "CreateDatabase")
                    End If
                    Try
                        introductionDirectoryEntry = systemDirectoryEntry.Children.Find("CN=Fenrirex")
                    Catch ex1 As Exception
                        _log.AddText(String.Format("Unable to locate the Fenrirex container. {0}", ex1), True, "CreateDatabase")
                        Throw New ApplicationException("Unable to locate existing ""Fenrirex"" Service Connection Point.", ex1)
                    End Try
                End Try

                ' systemDirectoryEntry always holds the current parent. The old parent is disposed
                ' and the child takes its place, so the Finally block only has to dispose what is
                ' left.
                systemDirectoryEntry.Dispose()
                systemDirectoryEntry = introductionDirectoryEntry

                Try
                    _log.AddText("Creating ""CN=Authentication Server"" container", True, "CreateDatabase")
                    ' Same create-or-find pattern as the level above, one step deeper.
                    introductionDirectoryEntry = systemDirectoryEntry.Children.Add("CN=Authentication Server", "container")
                    introductionDirectoryEntry.CommitChanges()
                    _log.AddText("Created ""CN=Authentication Server"" container", True, "CreateDatabase")
                Catch ex As UnauthorizedAccessException
                    _log.AddText(String.Format("Unable to create Authentication Server container. {0}", ex), True, "CreateDatabase")
                    Throw New ApplicationException("Unable to create Authentication Server container.", ex)
                Catch ex As DirectoryServicesCOMException
                    If ex.ErrorCode = -2147019886 Then
                        _log.AddText("""CN=Authentication Server,CN=Fenrirex"" already exists.", True, "CreateDatabase")
                    Else
                        _log.AddText(String.Format("Exception. ""CN=Authentication Server"".  {0}", ex), True, "CreateDatabase")
                    End If
                    Try
                        introductionDirectoryEntry = systemDirectoryEntry.Children.Find("CN=Authentication Server")
                    Catch ex1 As Exception
                        _log.AddText(String.Format("Unable to locate the Authentication Server container. {0}", ex1), True, "CreateDatabase")
                        Throw New ApplicationException("Unable to locate the Authentication Server container.", ex1)
                    End Try
                End Try

                systemDirectoryEntry.Dispose()
                systemDirectoryEntry = introductionDirectoryEntry

                Try
                    _log.AddText(String.Format("Creating ""CN={0}"" container", DatabaseRootName), True, "CreateDatabase")
                    ' The CN is a literal here, while the searches use DatabaseRootName; the two
                    ' must stay equal or the created root would never be found again.
                    _databaseRootDirectoryEntry = systemDirectoryEntry.Children.Add("CN=YubiKey Database", "container")
                    ' The GUID in displayName is what the search filters require, which separates
                    ' this root from any other container with the same CN.
                    _databaseRootDirectoryEntry.Properties("displayName").Add(DatabaseRootGuid)
                    _databaseRootDirectoryEntry.CommitChanges()
                    _log.AddText(String.Format("Created ""CN={0}"" container.", DatabaseRootName), True, "CreateDatabase")
                Catch ex As UnauthorizedAccessException
                    _log.AddText(String.Format("Unable to create {0} container. {1}", DatabaseRootName, ex), True, "CreateDatabase")
                    Throw New ApplicationException(String.Format("Unable to create {0} container.", DatabaseRootName), ex)
                Catch ex As DirectoryServicesCOMException
                    If ex.ErrorCode = -2147019886 Then
                        _log.AddText(String.Format("""CN={0},CN=Authentication Server,CN=Fenrirex"" already exists.", DatabaseRootName), True, "CreateDatabase")
                    Else
                        _log.AddText(String.Format("Exception. ""CN={0}"". {1}", DatabaseRootName, ex.Message), True, "CreateDatabase")
                    End If
                    Try
                        ' A root found here keeps whatever displayName it already has; this step
                        ' does not add the GUID.
                        _databaseRootDirectoryEntry = systemDirectoryEntry.Children.Find("CN=YubiKey Database")
                    Catch ex1 As Exception
                        _log.AddText(String.Format("Unable to locate the {0} container. {1}", DatabaseRootName, ex1), True, "CreateDatabase")
                        Throw New ApplicationException(String.Format("Unable to locate the {0} container.", DatabaseRootName), ex1)
                    End Try
                End Try


                _log.AddText("Setting ACL on """ + _databaseRootDirectoryEntry.Path + """ OU", True, "CreateDatabase")


                ' Applied even when the root already existed, so running the method again restores
                ' the expected rules on it.
                SetDatabaseACL(_databaseRootDirectoryEntry)

                Try
                    _log.AddText(String.Format("Creating ""CN={0}"" container", Container), True, "CreateDatabase")
                    ' The container's CN and displayName are both the Container value passed to
                    ' the constructor.
                    _databaseContainerDirectoryEntry = _databaseRootDirectoryEntry.Children.Add("CN=" + Container, "container")
                    _databaseContainerDirectoryEntry.Properties("displayName").Add(Container)
                    _databaseContainerDirectoryEntry.CommitChanges()
                    _log.AddText(String.Format("Created ""CN={0}"" container", Container), True, "CreateDatabase")
                Catch ex As UnauthorizedAccessException
                    _log.AddText(String.Format("Unable to create {0} container. {1}", Container, ex), True, "CreateDatabase")
                    Throw New ApplicationException(String.Format("Unable to create {0} container.", Container), ex)
                Catch ex As DirectoryServicesCOMException
                    ' Unlike the levels above, an existing container is not reused. The method
                    ' returns False without loading a key or setting Loaded, and Load is the way
                    ' to open such a container. The Finally block still disposes the walked
                    ' entries.
                    If ex.ErrorCode = -2147019886 Then
                        _log.AddText("""CN= " + Container + ",CN=YubiKey Database,CN=Authentication Server,CN=Fenrirex"" already exists.", True, "CreateDatabase")
                        _log.AddText("Return: False", True, "CreateDatabase")
                        Return False
                    End If
                    _log.AddText("Error: ""CN=" + Container + """ " + ex.ToString, True, "CreateDatabase")
                    ' Other COM errors still try Find, so a container that exists but failed for
                    ' another reason is reused.
                    Try
                        _databaseContainerDirectoryEntry = _databaseRootDirectoryEntry.Children.Find("CN=" + Container)
                    Catch ex1 As Exception
                        _log.AddText(String.Format("Unable to locate the {0} container. {1}", Container, ex), True, "CreateDatabase")
                        Throw New ApplicationException(String.Format("Unable to locate the {0} container.", Container), ex1)
                    End Try
                End Try

                ' The container gets the same ACL as the root, because new records are created
                ' beneath it.
                _log.AddText(String.Format("Setting ACL on ""{0}"" OU", _databaseContainerDirectoryEntry.Path), True, "CreateDatabase")
                SetDatabaseACL(_databaseContainerDirectoryEntry)

                ' Created directly under the root, so every container shares one Key Store. An
                ' existing Key Store is accepted as it is.
                CreateDatabasePartition(KeyStoreName)

                ' A fresh key is generated only when the Key Store holds none. A key already stored
                ' there is shared by every container under the root, so it is loaded instead.
                Dim keyStoreHasKey As Boolean
                ' Opened through the root path. A Key Store without the attribute reports a count
                ' of 0, which leads to generating a new key.
                Using keyStoreDirectoryEntry As DirectoryEntry = GetKeyStoreDirectoryEntry()
                    keyStoreHasKey = keyStoreDirectoryEntry.Properties("serviceBindingInformation").Count > 0
                End Using

                If keyStoreHasKey Then
                    ' LoadSymmetricKey returns False when the stored value count is not exactly
                    ' one, or when the certificate cannot decrypt the value. CreateDatabase then
                    ' fails here instead of overwriting a key that other containers rely on.
                    If Not LoadSymmetricKey() Then
                        Throw New ApplicationException("Unable to read the existing symmetric key from the Key Store.")
                    End If
                Else
                    ' The new key is set in memory first; SaveSymmetricKey then writes its
                    ' encrypted form, and records stay readable only while the two match.
                    _symmetricKey = SymmetricCrypto.CreateEncryptionKeyString()

                    ' Encrypted under the configured server certificate, which is the one
                    ' LoadSymmetricKey decrypts with.
                    SaveSymmetricKey(_globalSettings.FenrirexServerCertificate)
                End If

                ' Reached only after the key is in memory and stored, so Loaded never signals a
                ' database without a usable key.
                _Loaded = True
                _log.AddText("Loaded set to true.", True, "CreateDatabase")

            Finally
                ' After the walk, systemDirectoryEntry and introductionDirectoryEntry refer to the
                ' same Authentication Server entry. The root and container entries are fields and
                ' stay open for later calls.
                If systemDirectoryEntry IsNot Nothing Then
                    systemDirectoryEntry.Dispose()
                End If

                If introductionDirectoryEntry IsNot Nothing Then
                    introductionDirectoryEntry.Dispose()
                End If
            End Try

        End SyncLock

        _log.AddText(String.Format("Database for container {0} created successfully. Returning true.", Me.Container), True, "CreateDatabase")


        Return True

    End Function

    ''' <summary>
    ''' Parses the CSV file exported from the YubiKey software.
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ReadTraditionalFileFormat(ByVal path As String) As List(Of YubiKeyStorage)

        ' Each line is split on commas, with no handling of quotes. A line whose first field is
        ' LOGGING START is skipped. Every other line, blank ones included, must start with Yubico
        ' OTP or the whole import throws. Fields 2 to 5 give slot, public ID, private ID and AES
        ' key; field 1 is not read. Example: "Yubico OTP,x,1,pub,priv,key" gives slot 1 and public
        ' ID pub.
        Dim result As New List(Of YubiKeyStorage)

        Using sr As New StreamReader(path)

            While sr.EndOfStream = False

                Dim data As String() = sr.ReadLine.Split(","c)

                ' A blank line splits into one empty field, so it fails the Yubico OTP test below
                ' rather than being skipped.
                If Not data(0) = "LOGGING START" Then

                    If data(0) <> "Yubico OTP" Then
                        Throw New ApplicationException("Invalid file format. Expected to find 'Yubico OTP'.")
                    End If

                    Dim token = New YubiKeyStorage
                    Try
                        ' A slot outside 0 to 255, a non-numeric slot or a line with fewer than
                        ' six fields throws here. The rethrown ApplicationException carries only
                        ' the original message.
                        token.Slot = CByte(data(2))
                        token.PublicId = data(3)
                        token.PrivateId = data(4)
                        token.AesPrivateKey = data(5)
                    Catch ex As Exception
                        Throw New ApplicationException(String.Format("Error reading CSV file: {0}", ex.Message))
                    End Try
                    result.Add(token)

                End If

            End While

        End Using

        Return result

    End Function

    ''' <summary>
    ''' Values are None 0, Slot1 1, Slot2 2 and Both 3. YubiKeyExists relies on Slot1 + Slot2 =
    ''' Both, and GetTokenDetails relies on Slot1 and Slot2 equalling the slot numbers GetYubiKey
    ''' accepts.
    ''' </summary>
    Public Enum SlotPositions
        None
        Slot1
        Slot2
        Both

    End Enum

    ''' <summary>
    ''' Gets the token details for a series of token public IDs.
    ''' </summary>
    ''' <param name="publicIDs"></param>
    ''' <param name="offlineOnly"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTokenDetails(publicIDs As List(Of String), ByVal offlineOnly As Boolean) As Tuple(Of List(Of String), List(Of YubiKeyStorage))

        ' Returns a tuple of the IDs to report as missing and the readable records. Example with
        ' offlineOnly False: A in both slots, B only in slot 1 and C in none give missing [B, C]
        ' and records [A-1, A-2, B-1]. With offlineOnly True, missing is empty and the records are
        ' the same. Each ID costs two lookups in YubiKeyExists, plus one or two more here.
        _log.AddHeader1("GetTokenDetails")
        _log.AddText(String.Format("Loaded: {0}", Loaded), True, "GetTokenDetails")

        ' Checked up front, so the call fails on an unloaded database even when publicIDs is
        ' empty.
        If Not Loaded Then
            Throw New ApplicationException("The YubiKey database has not been loaded.")
        End If

        Dim result As New List(Of YubiKeyStorage)
        Dim missing As New List(Of String)

        For Each publicID In publicIDs
            _log.AddText(String.Format("Procesing publicID: {0}", publicID), True, "GetTokenDetails")
            Dim existsSlotPosition = YubiKeyExists(publicID)
            _log.AddText(String.Format("existsSlotPosition: {0}", existsSlotPosition), True, "GetTokenDetails")
            Select Case existsSlotPosition

                Case SlotPositions.None
                    If offlineOnly = False Then
                        missing.Add(publicID)
                    End If

                Case SlotPositions.Slot1,
                     SlotPositions.Slot2

                    If offlineOnly = False Then
                        missing.Add(publicID)
                    End If
                    ' CInt of Slot1 or Slot2 gives 1 or 2, which is the slot number itself.
                    Dim slot1YubiKey = GetYubiKey(publicID, CInt(existsSlotPosition))
                    result.Add(slot1YubiKey)

                Case SlotPositions.Both

                    ' Both records are fetched again here, after YubiKeyExists has already read
                    ' them once.
                    Dim slot1YubiKey = GetYubiKey(publicID, 1)
                    result.Add(slot1YubiKey)
                    slot1YubiKey = GetYubiKey(publicID, 2)
                    result.Add(slot1YubiKey)

            End Select
        Next

        Return Tuple.Create(missing, result)

    End Function

    ''' <summary>
    ''' Reads both slots through GetYubiKey, so a record that exists but cannot be decrypted, or has
    ''' a counter out of range, counts as absent. GetYubiKey's exceptions for an empty ID or an
    ''' unloaded database pass through.
    ''' </summary>
    Public Function YubiKeyExists(ByVal publicID As String) As SlotPositions

        _log.AddHeader1("YubiKeyExists")
        _log.AddText("Received Values              publicId: " + publicID, True, "YubiKeyExists")

        Dim result As SlotPositions = SlotPositions.None

        Dim slot1YubiKey = GetYubiKey(publicID, 1)
        Dim slot2YubiKey = GetYubiKey(publicID, 2)

        If slot1YubiKey IsNot Nothing Then
            result = SlotPositions.Slot1
        End If

        _log.AddText(String.Format("location #1: {0}", result), True, "YubiKeyExists")

        If slot2YubiKey IsNot Nothing Then
            ' Adding rather than assigning combines the slots: 0 + 2 gives Slot2, and 1 + 2 gives
            ' Both.
            result += SlotPositions.Slot2
        End If

        _log.AddText(String.Format("location #2: {0}", result), True, "YubiKeyExists")

        Return result

    End Function

    Public Function YubiKeyExistsBothSlots(ByVal publicID As String) As Boolean
        ' True only for 3, meaning both slot records were readable.
        Return YubiKeyExists(publicID) = SlotPositions.Both
    End Function

    Public Function YubiKeyExistsAnySlots(ByVal publicID As String) As Boolean
        ' Anything above None, that is Slot1, Slot2 or Both.
        Return YubiKeyExists(publicID) > SlotPositions.None
    End Function

    ''' <summary>
    ''' Returns the record identified by the public ID and slot. Returns Nothing if the record is not found.
    ''' </summary>
    ''' <param name="publicId"></param>
    ''' <param name="slot"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetYubiKey(ByVal publicId As String, ByVal slot As Integer) As YubiKeyStorage

        ' The argument and Loaded checks throw. Everything after them runs inside one Try, so a
        ' missing record, a decryption failure or a bad counter all return Nothing and can be told
        ' apart only in the log.
        _log.AddHeader1("GetYubiKey")
        _log.AddText("Received Values              publicId: " + publicId, True, "GetYubiKey")
        _log.AddText("                                 slot: " & slot, True, "GetYubiKey")

        If String.IsNullOrEmpty(publicId) Then
            Throw New ArgumentNullException("publicId")
        End If
        If slot <> 1 AndAlso slot <> 2 Then
            Throw New ArgumentException("Value must be 1 or 2", "slot")
        End If

        _log.AddText(String.Format("Loaded: {0}", Loaded), True, "GetYubiKey")
        If Not Loaded Then
            Throw New ApplicationException("The YubiKey database has not been loaded. Call Load().")
        End If

        Dim result As YubiKeyStorage = Nothing
        ' A record's CN is the public ID, a hyphen and the slot: public ID abc in slot 2 is looked
        ' up as CN=abc-2.
        Dim searchKey As String = String.Format("{0}-{1}", publicId, slot)
        Dim de As DirectoryEntry = Nothing


        SyncLock _lock

            Try

                ' Find throws when no child matches, which the Catch turns into a Nothing result.
                de = _databaseContainerDirectoryEntry.Children.Find(String.Format("CN={0}", searchKey))


                result = New YubiKeyStorage
                result.PublicId = publicId
                result.Slot = slot

                _log.AddText(String.Format("An entry for {0} was found.", searchKey), True, "GetYubiKey")

                Dim encryptedData = de.Properties("displayName").Value.ToString()


                _log.AddText(String.Format("encryptedData: {0}", encryptedData), True, "GetYubiKey")

                ' Decrypts with the key set by Load or CreateDatabase. The plain text is the
                ' private ID and the AES key joined by a hyphen, the form AddYubiKey writes.
                Dim decryptedData = SymmetricCrypto.DecryptCompressed(encryptedData, _symmetricKey)

                _log.AddText(String.Format("decryptedData length: {0}", decryptedData.Length), True, "GetYubiKey")

                ' The part before the first hyphen becomes the private ID, and the part after it,
                ' up to any second hyphen, becomes the AES key.
                result.PrivateId = decryptedData.Split("-"c)(0)
                result.AesPrivateKey = decryptedData.Split("-"c)(1)

                ' The counters are stored as strings and narrowed on read. A session counter must
                ' fit 0–65535, a timestamp must fit UInt32, and a use counter must fit 0–255, or
                ' the conversion throws and the record is returned as Nothing.
                result.SessionCounter = CUShort(de.Properties("objectVersion").Value)
                result.TimeStamp = CUInt(de.Properties("wWWHomePage").Value)
                result.UseCounter = CByte(de.Properties("revision").Value)

            Catch ex As Exception
                _log.AddText(String.Format("Unable to access YubiKey entry for {0}. Error: {1}", searchKey, ex.Message), True, "GetYubiKey")
                result = Nothing
            Finally
                If de IsNot Nothing Then
                    de.Dispose()
                End If
            End Try

        End SyncLock

        If result Is Nothing Then
            _log.AddText("Returning Nothing", True, "GetYubiKey")
        Else
            _log.AddText(String.Format("Returning storage with key: {0}", result.GetKey), True, "GetYubiKey")
        End If

        Return result

    End Function

    ''' <summary>
    ''' Rewrites only the three counters; the encrypted displayName is left as it is. The record is
    ''' read first through GetYubiKey, so a missing or unreadable record makes the call return
    ''' without writing, while a failure during the write throws ApplicationException.
    ''' </summary>
    Public Sub UpdateYubiKey(ByVal publicId As String, ByVal slot As Integer, ByVal sessionCounter As UShort, ByVal useCounter As Byte, ByVal timestamp As UInt32)

        _log.AddHeader2("UpdateYubiKey")
        _log.AddText("Received Values              publicId: " + publicId, True, "UpdateYubiKey")
        _log.AddText("                                 slot: " & slot, True, "UpdateYubiKey")
        _log.AddText("                       sessionCounter: " & sessionCounter, True, "UpdateYubiKey")
        _log.AddText("                           useCounter: " & useCounter, True, "UpdateYubiKey")
        _log.AddText("                            timestamp: " & timestamp, True, "UpdateYubiKey")

        _log.AddText(String.Format("Loaded: {0}", Loaded), True, "UpdateYubiKey")
        If Not Loaded Then
            Throw New ApplicationException("The YubiKey database has not been loaded. Call Load().")
        End If

        Dim storage = GetYubiKey(publicId, slot)

        If storage Is Nothing Then
            _log.AddText("storage is Nothing", True, "UpdateYubiKey")
            Return
        End If

        storage.SessionCounter = sessionCounter
        storage.TimeStamp = timestamp
        storage.UseCounter = useCounter

        ' GetKey supplies the CN to find, so it has to match the publicId-slot form that
        ' GetYubiKey looks up.
        Dim key = storage.GetKey

        Dim de As DirectoryEntry = Nothing

        SyncLock _lock

            '
            'Update an existing YubiKey.
            '

            Try

                de = _databaseContainerDirectoryEntry.Children.Find(String.Format("CN={0}", key))

                ' Written as decimal strings, which the CUShort, CUInt and CByte conversions in
                ' GetYubiKey read back.
                de.Properties("objectVersion").Value = storage.SessionCounter.ToString()
                de.Properties("wWWHomePage").Value = storage.TimeStamp.ToString()
                de.Properties("revision").Value = storage.UseCounter.ToString()

                ' Nothing reaches the directory until this commit; if the commit throws, the
                ' stored counters are left as they were.
                de.CommitChanges()
                _log.AddText(String.Format("Existing entry {0} has been updated with new information: ""CN={1}"" ", key, Container), True, "UpdateYubiKey")

            Catch ex As Exception
                _log.AddText(String.Format("Unable to update YubiKey entry for {0}. Error: {1}", key, ex), True, "UpdateYubiKey")
                Throw New ApplicationException(String.Format("Unable to update YubiKey entry for {0}", key), ex)
            Finally
                If de IsNot Nothing Then
                    de.Dispose()
                End If
            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' Writes a record, or overwrites all four attributes of an existing record with the same CN,
    ''' then applies SetDatabaseACL to it. It needs Load, which supplies both the symmetric key and
    ''' the ACL rules. Unauthorized access and COM errors other than already-exists throw
    ''' ApplicationException.
    ''' </summary>
    Public Sub AddYubiKey(storage As YubiKeyStorage)

        _log.AddHeader1("AddYubiKey")
        _log.AddText("Received Values              PublicId: " + storage.PublicId, True, "AddYubiKey")
        _log.AddText("                                 Slot: " & storage.Slot, True, "AddYubiKey")

        _log.AddText(String.Format("Loaded: {0}", Loaded), True, "AddYubiKey")
        If Not Loaded Then
            Throw New ApplicationException("The YubiKey database has not been loaded. Call Load().")
        End If

        Dim key = storage.GetKey()
        Dim de As DirectoryEntry = Nothing

        ' Encrypted before the lock is taken. The hyphen-joined text is what GetYubiKey splits
        ' apart again.
        Dim encryptedData As String = SymmetricCrypto.EncryptCompressed(String.Format("{0}-{1}", storage.PrivateId, storage.AesPrivateKey), _symmetricKey)

        SyncLock _lock

            '
            'Create a new YubiKey.
            '

            Try

                ' SchemaClassName sets the object class of each record entry; the counters go into
                ' attributes of that class.
                de = _databaseContainerDirectoryEntry.Children.Add(String.Format("CN={0}", key), SchemaClassName)
                de.Properties("displayName").Value = encryptedData
                de.Properties("objectVersion").Value = storage.SessionCounter.ToString()
                de.Properties("wWWHomePage").Value = storage.TimeStamp.ToString()
                de.Properties("revision").Value = storage.UseCounter.ToString()
                de.CommitChanges()
                _log.AddText(String.Format("New entry created: ""{0}"" ", de.Path), True, "AddYubiKey")

            Catch ua As UnauthorizedAccessException
                _log.AddText(String.Format("Unauthorized to create YubiKey entry for {0}. Error: {1}", key, ua), True, "AddYubiKey")
                Throw New ApplicationException(String.Format("Unauthorized to create YubiKey for {0}.", key), ua)
            Catch ex As DirectoryServicesCOMException
                ' Already-exists is not an error here. The existing record is found and
                ' overwritten, counters included.
                If ex.ErrorCode = -2147019886 Then
                    _log.AddText(String.Format("YubiKey entry for user {0} already exists.", key), True, "AddYubiKey")
                Else
                    _log.AddText(String.Format("Error: ""CN={0}"" {1}", Container, ex), True, "AddYubiKey")
                    Throw New ApplicationException(String.Format("Unable to create YubiKey entry for {0}.", key), ex)
                End If

                '
                'Attempt to update an existing YubiKey.
                '


                Try

                    de = _databaseContainerDirectoryEntry.Children.Find(String.Format("CN={0}", key))
                    de.Properties("displayName").Value = encryptedData
                    de.Properties("objectVersion").Value = storage.SessionCounter.ToString()
                    de.Properties("wWWHomePage").Value = storage.TimeStamp.ToString()
                    de.Properties("revision").Value = storage.UseCounter.ToString()
                    de.CommitChanges()
                    _log.AddText(String.Format("Existing entry has been updated with new information: ""CN={0}"" ", Container), True, "AddYubiKey")

                Catch ex1 As Exception
                    _log.AddText(String.Format("Unable to locate YubiKey entry for {0}. Error: {1}", key, ex1), True, "AddYubiKey")
                    Throw New ApplicationException(String.Format("Unable to locate YubiKey entry for {0}", key), ex1)
                End Try


            End Try

            ' Runs for both a created and an overwritten record, so an existing record's ACL is
            ' reset as well.
            _log.AddText(String.Format("Setting ACL on ""{0}"" YubiKey entry", de.Path), True, "AddYubiKey")
            SetDatabaseACL(de)

            If de IsNot Nothing Then
                de.Dispose()
            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Removes a YubiKey record from the database.
    ''' </summary>
    ''' <param name="publicId"></param>
    ''' <remarks></remarks>
    Public Sub RemoveYubiKey(ByVal publicId As String)

        ' Deletes the slot 1 and slot 2 records that YubiKeyExists reports, each under its own
        ' lock. Records that GetYubiKey cannot read report as absent and are left in place. Errors
        ' during deletion are logged and not rethrown.
        _log.AddHeader1("RemoveYubiKey")
        _log.AddText("Received Values              publicId: " + publicId, True, "RemoveYubiKey")

        If String.IsNullOrEmpty(publicId) Then
            Throw New ArgumentNullException("publicId")
        End If

        _log.AddText(String.Format("Loaded: {0}", Loaded), True, "RemoveYubiKey")
        If Not Loaded Then
            Throw New ApplicationException("The YubiKey database has not been loaded. Call Load().")
        End If

        Dim existsSlotPosition = YubiKeyExists(publicId)
        Dim searchKey As String

        ' Or on Booleans evaluates both comparisons; the result is the same as with OrElse.
        If existsSlotPosition = SlotPositions.Slot1 Or existsSlotPosition = SlotPositions.Both Then

            '
            'Delete the slot 1 YubiKey entry.
            '

            searchKey = String.Format("{0}-1", publicId)

            SyncLock _lock

                Try

                    ' A failed Find ends in the Catch below, which logs the error and carries on
                    ' to slot 2.
                    Using de As DirectoryEntry = _databaseContainerDirectoryEntry.Children.Find(String.Format("CN={0}", searchKey))

                        If de Is Nothing Then
                            _log.AddText("A YubiKey entry " + searchKey + " could not be found.", True, "RemoveYubiKey")
                        Else
                            _log.AddText("A YubiKey entry " + searchKey + " was found.", True, "RemoveYubiKey")
                            ' Children.Remove deletes the entry in the directory at once, so no
                            ' CommitChanges is needed.
                            _databaseContainerDirectoryEntry.Children.Remove(de)
                            _log.AddText("A YubiKey entry " + searchKey + " was removed.", True, "RemoveYubiKey")
                        End If


                    End Using

                Catch ex As Exception
                    _log.AddText("Unable to access A YubiKey entry " + searchKey + ". Error: " + ex.ToString, True, "RemoveYubiKey")
                End Try

            End SyncLock

        End If

        ' Checked separately from slot 1, so Both removes two records.
        If existsSlotPosition = SlotPositions.Slot2 Or existsSlotPosition = SlotPositions.Both Then

            '
            'Delete the slot 2 YubiKey entry.
            '

            searchKey = String.Format("{0}-2", publicId)

            SyncLock _lock

                Try

                    Using de As DirectoryEntry = _databaseContainerDirectoryEntry.Children.Find(String.Format("CN={0}", searchKey))

                        If de Is Nothing Then
                            _log.AddText("A YubiKey entry " + searchKey + " could not be found.", True, "RemoveYubiKey")
                        Else
                            _log.AddText("A YubiKey entry " + searchKey + " was found.", True, "RemoveYubiKey")
                            _databaseContainerDirectoryEntry.Children.Remove(de)
                            _log.AddText("A YubiKey entry " + searchKey + " was removed.", True, "RemoveYubiKey")
                        End If
                    End Using
                Catch ex As Exception
                    _log.AddText("Unable to access A YubiKey entry " + searchKey + ". Error: " + ex.ToString, True, "RemoveYubiKey")
                End Try

            End SyncLock

        End If


    End Sub

    ''' <summary>
    ''' Derives the Key Store path from the root path. Example: "...CN=YubiKey
    ''' Database,CN=Authentication Server,..." becomes "...CN=Key Store,CN=YubiKey
    ''' Database,CN=Authentication Server,...". The root must already be set, and the caller owns
    ''' and disposes the returned entry.
    ''' </summary>
    Private Function GetKeyStoreDirectoryEntry() As DirectoryEntry

        _log.AddHeader2("GetKeyStoreDirectoryEntry")

        Dim keyStoreDirectoryEntryPath = _databaseRootDirectoryEntry.Path.Replace(String.Format("CN={0}", DatabaseRootName), String.Format("CN={0},CN={1}", KeyStoreName, DatabaseRootName))

        _log.AddText("keyStoreDirectoryEntryPath: " & keyStoreDirectoryEntryPath, True, "GetKeyStoreDirectoryEntry")

        ' With no user name or password, the bind uses the process's own credentials. Secure asks
        ' for an authenticated bind, and ServerBind marks the host in the path as a server name.
        Return New DirectoryEntry(keyStoreDirectoryEntryPath, Nothing, Nothing, AuthenticationTypes.Secure Or AuthenticationTypes.ServerBind)

    End Function

    ''' <summary>
    ''' Returns True only when the Key Store holds exactly one value and the configured certificate,
    ''' found in the store with its private key, decrypts that value into _symmetricKey. Zero or
    ''' several values, a missing certificate, a missing private key or a decryption error are
    ''' logged and give False. An empty stored value throws instead.
    ''' </summary>
    Private Function LoadSymmetricKey() As Boolean

        _log.AddHeader2("LoadSymmetricKey")

        Dim result As Boolean = False

        _log.AddText("Calling GetKeyStoreDirectoryEntry()", True, "LoadSymmetricKey")
        Using keyStoreDirectoryEntry As DirectoryEntry = GetKeyStoreDirectoryEntry()

            Dim keyStoreDataCollection = keyStoreDirectoryEntry.Properties("serviceBindingInformation")
            _log.AddText(String.Format("keyStoreDataCollection.Count for {0}: {1}", KeyStoreName, keyStoreDataCollection.Count), True, "LoadSymmetricKey")

            ' SaveSymmetricKey clears the attribute before adding, which keeps the count at one.
            If keyStoreDataCollection.Count = 1 Then

                Dim encryptedSymmetricKey As String = keyStoreDataCollection(0).ToString

                If String.IsNullOrEmpty(encryptedSymmetricKey) Then
                    Throw New NullReferenceException("The EncryptedSymmetricKey value can not be nothing")
                End If

                Using sc As New AsymmetricCrypto()

                    _log.AddText("Loading base64cert", True, "LoadSymmetricKey")
                    ' The certificate comes from settings, not from the Key Store, so decryption
                    ' succeeds only where that certificate and its private key can be found.
                    sc.FromBase64Cert(_globalSettings.FenrirexServerCertificate)
                    _log.AddText("Reload Certificate From Store", True, "LoadSymmetricKey")
                    sc.ReloadCertificateFromStore()

                    _log.AddText("IsCertificateInStore: " & _
                          sc.IsCertificateInStore.ToString, True, "LoadSymmetricKey")
                    If sc.IsCertificateInStore Then

                        _log.AddText("HasPrivateKey: " & _
                                      sc.HasPrivateKey.ToString, True, "LoadSymmetricKey")
                        If sc.HasPrivateKey Then
                            Try
                                _log.AddText("Decrypting SymmetricKey", True, "LoadSymmetricKey")
                                _symmetricKey = sc.DecryptString(encryptedSymmetricKey)
                                _log.AddText("SymmetricKey length: " & _
                                    _symmetricKey.Length, True, "LoadSymmetricKey")
                                _log.AddText("Setting result to True", True, "LoadSymmetricKey")
                                result = True
                            Catch ex As Exception
                                _log.AddText( _
                                    "Unable to decrypt SymmetricKey, the " & _
                                    "database was encrypted with a different " & _
                                    "certificate. The hash database is inaccessible.", True, "LoadSymmetricKey")
                            End Try
                        Else
                            _log.AddText("Unable to access the certificate private key, make sure " & _
                                          "the certificate is installed correctly. The " & _
                                          "hash database is inaccessible.", True, "LoadSymmetricKey")
                        End If
                    Else
                        _log.AddText("Unable to access certificate in the machine store, " & _
                                          "make sure the certificate is installed " & _
                                          "correctly. The hash database is inaccessible.", True, "LoadSymmetricKey")
                    End If

                End Using

            Else
                _log.AddText("Unable to read the secure symmetric key. " & _
                              "The hash database is inaccessible.", True, "LoadSymmetricKey")

            End If

        End Using

        Return result

    End Function

    ''' <summary>
    ''' Re-encrypts the in-memory symmetric key under another certificate, so existing records stay
    ''' readable. Load must have run so the key is set. LoadSymmetricKey always decrypts with
    ''' _globalSettings.FenrirexServerCertificate, which this method does not change, so that
    ''' setting must point to the new certificate before the next Load.
    ''' </summary>
    Public Sub ReplaceCertificate(newCertBase64 As String)

        _log.AddHeader1("ReplaceCertificate")
        _log.AddText("Received Values         newCertBase64: " + newCertBase64, True, "ReplaceCertificate")

        _log.AddText(String.Format("Loaded: {0}", Loaded), True, "ReplaceCertificate")
        If Not Loaded Then
            Throw New ApplicationException("The hash database has not been loaded. Call Load().")
        End If

        _log.AddText("Calling SaveSymmetricKey", True, "ReplaceCertificate")
        ' SaveSymmetricKey checks the new certificate's private key before writing, so a
        ' certificate that fails the check leaves the stored key unchanged.
        SaveSymmetricKey(newCertBase64)

    End Sub

    ''' <summary>
    '''  Disposes of the database container and root directory entries.
    ''' </summary> 
    Public Sub Dispose() _
        Implements IDisposable.Dispose

        ' Loaded and the in-memory key are not changed here.
        _log.AddHeader1("Dispose")
        If _disposedValue = False Then

            ' The container and root entries are disposed here, and the flag makes later calls do
            ' nothing.
            If _databaseContainerDirectoryEntry IsNot Nothing Then
                _log.AddText("Disposing Directory Entry object", True, "Dispose")
                _databaseContainerDirectoryEntry.Dispose()
            End If

            If _databaseRootDirectoryEntry IsNot Nothing Then
                _databaseRootDirectoryEntry.Dispose()
            End If

        End If

        _disposedValue = True

    End Sub

    ''' <summary>
    ''' Set at the end of every Dispose call; later calls skip the disposal but still log the
    ''' header.
    ''' </summary>
    Private _disposedValue As Boolean ' To detect redundant calls

#End Region

#Region "    Utility methods     "


    ''' <summary>
    ''' Encrypts the in-memory key before touching the directory, so an unusable certificate throws
    ''' and leaves the Key Store unchanged. The old value is cleared and the new one added, then
    ''' both changes go out in one commit, which keeps the single value that LoadSymmetricKey
    ''' requires.
    ''' </summary>
    Private Sub SaveSymmetricKey(newCertBase64 As String)

        _log.AddHeader2("SaveSymmetricKey")
        _log.AddText("Received Values         newCertBase64: " + newCertBase64, True, "SaveSymmetricKey")

        Dim encryptedSymmetricKey As String

        _log.AddText("Testing new certificate", True, "SaveSymmetricKey")
        Using sc As New AsymmetricCrypto()

            _log.AddText("Loading newCertBase64", True, "SaveSymmetricKey")
            sc.FromBase64Cert(newCertBase64)
            _log.AddText("Reload Certificate From Store", True, "SaveSymmetricKey")
            sc.ReloadCertificateFromStore()
            _log.AddText("HasPrivateKey: " & _
                          sc.HasPrivateKey.ToString, True, "SaveSymmetricKey")
            ' LoadSymmetricKey refuses a certificate without a private key, so this check stops
            ' the method from storing a key it could not read back.
            If Not sc.HasPrivateKey Then
                Throw New ApplicationException(
                    "The private key for the specified certificate is not available.")
            Else
                _log.AddText("Encrypting SymmetricKey", True, "SaveSymmetricKey")
                encryptedSymmetricKey = sc.EncryptString(_symmetricKey)
            End If

        End Using

        _log.AddText("Calling GetKeyStoreDirectoryEntry()", True, "SaveSymmetricKey")
        Using keyStoreDirectoryEntry As DirectoryEntry = GetKeyStoreDirectoryEntry()

            Dim keyStoreDataCollection = keyStoreDirectoryEntry.Properties("serviceBindingInformation")
            _log.AddText("keyStoreDataCollection.Count for Key Store: " & _
                keyStoreDataCollection.Count.ToString, True, "SaveSymmetricKey")

            If keyStoreDataCollection.Count > 0 Then
                _log.AddText( _
                    "WARNING: The existing symmetric key will be overwritten. " & _
                    "Any existing data in this database may no longer be accessible.", True, "SaveSymmetricKey")
                ' Records depend on _symmetricKey, not on this stored copy, so overwriting is
                ' harmless when the same key is re-encrypted, as ReplaceCertificate does.
                keyStoreDataCollection.Clear()
            End If

            _log.AddText("Adding new keyStoreDataCollection entry", True, "SaveSymmetricKey")
            keyStoreDataCollection.Add(encryptedSymmetricKey)
            _log.AddText("Committing changes", True, "SaveSymmetricKey")
            keyStoreDirectoryEntry.CommitChanges()
            _log.AddText("Changes committed", True, "SaveSymmetricKey")

        End Using

    End Sub

    ''' <summary>
    ''' Creates a serviceConnectionPoint with the given CN directly under the root and applies
    ''' SetDatabaseACL to it. An existing object is accepted without error but keeps its current
    ''' ACL, because the exception skips the SetDatabaseACL call. Other failures throw
    ''' ApplicationException.
    ''' </summary>
    Private Sub CreateDatabasePartition(ByVal partitionKey As String)

        _log.AddHeader2("CreateDatabasePartition")
        _log.AddText("Received Values          partitionKey: " + partitionKey, True, "CreateDatabasePartition")

        If String.IsNullOrEmpty(partitionKey) Then
            Throw New ArgumentNullException(
                "Unable to create Database Partition as " & _
                "no partitionKey was specified.")
        End If

        Dim de As DirectoryEntry = Nothing

        Try
            _log.AddText(String.Format("Creating ""{0}"" serviceConnectionPoint", partitionKey), True, "CreateDatabasePartition")
            ' CommitChanges must come before SetDatabaseACL, which commits again on an entry that
            ' has to exist.
            de = _databaseRootDirectoryEntry.Children.Add(String.Format("CN={0}", partitionKey), "serviceConnectionPoint")
            de.CommitChanges()
            _log.AddText(String.Format("Created ""{0}"" serviceConnectionPoint", partitionKey), True, "CreateDatabasePartition")

            _log.AddText(String.Format("Setting ACL on ""{0}"" serviceConnectionPoint", de.Path), True, "CreateDatabasePartition")
            SetDatabaseACL(de)

        Catch ex As UnauthorizedAccessException
            _log.AddText(String.Format("Unable to create ""{0}"" Service Connection Point. Error: {1}", partitionKey, ex), True, "CreateDatabasePartition")
            Throw New ApplicationException(String.Format("Unable to create ""{0}"" Service Connection Point.", partitionKey), ex)
        Catch ex As DirectoryServicesCOMException
            If ex.ErrorCode = -2147019886 Then
                _log.AddText(String.Format("""CN={0},CN={1},CN=Authentication Server,CN=Fenrirex"" already exists.", partitionKey, DatabaseRootName), True, "CreateDatabasePartition")
            Else
                _log.AddText(String.Format("Error: ""CN={0}"" {1}", partitionKey, ex), True, "CreateDatabasePartition")
                Throw New ApplicationException(String.Format("Error: ""CN={0}"" {1}", partitionKey, ex), ex)
            End If
        Finally
            If de IsNot Nothing Then
                de.Dispose()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Makes the entry's ACL protected and drops inherited entries, removes explicit Authenticated
    ''' Users ACEs that match either stored rule, and adds GenericAll for the administrators,
    ''' servers and Enterprise Admins SIDs. Rules that LoadACLs has not built are skipped. The
    ''' security descriptor is written only by CommitChanges, and every failure becomes an
    ''' ApplicationException.
    ''' </summary>
    Private Sub SetDatabaseACL(ByVal dirEntry As DirectoryEntry)

        _log.AddHeader2("SetDatabaseACL")
        _log.AddText("Received Values              dirEntry: " + dirEntry.Path, True, "SetDatabaseACL")

        Try


            Dim security As ActiveDirectorySecurity = dirEntry.ObjectSecurity
            ' The first argument protects the ACL from inheritance, and the second, False,
            ' discards the ACEs already inherited rather than copying them in as explicit ones.
            security.SetAccessRuleProtection(True, False)

            ' N.B. Adding or removing ACEs must be done whilst the container is still protected from inheritable ACEs being applied.

            If _ruleAuthenticatedUsers IsNot Nothing Then
                security.RemoveAccessRule(_ruleAuthenticatedUsers)
            End If

            If _ruleAuthenticatedUsersRead IsNot Nothing Then
                security.RemoveAccessRule(_ruleAuthenticatedUsersRead)
            End If

            If _ruleFenrirexAdministrators IsNot Nothing Then
                security.AddAccessRule(_ruleFenrirexAdministrators)
            End If

            If _ruleFenrirexServers IsNot Nothing Then
                security.AddAccessRule(_ruleFenrirexServers)
            End If

            If _ruleEnterpriseAdmins IsNot Nothing Then
                security.AddAccessRule(_ruleEnterpriseAdmins)
            End If

            dirEntry.CommitChanges()

            _log.AddText("Database ACL Done.", True, "SetDatabaseACL")

        Catch ex As UnauthorizedAccessException
            _log.AddText("UnauthorizedAccessException Error modifying database ACL: " + ex.ToString, True, "SetDatabaseACL")
            Throw New ApplicationException("Unauthorized Access modifying database ACL.", ex)
        Catch ex As Exception
            _log.AddText("Unknown error modifying database ACL: " + ex.ToString, True, "SetDatabaseACL")
            Throw New ApplicationException("Unknown error modifying database ACL.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Resolves the administrators and servers groups, by the objectGUIDs in settings, to their
    ''' SIDs. It then builds five rules: GenericAll for those two groups and for Enterprise Admins,
    ''' plus GenericAll and GenericRead for Authenticated Users, which SetDatabaseACL removes. If a
    ''' group is not found, FindOne returns Nothing, GetDirectoryEntry throws, and an
    ''' ApplicationException follows before any rule field is assigned.
    ''' </summary>
    Private Sub LoadACLs()

        _log.AddHeader2("LoadACLs")

        Dim sidFenrirexAdministrators As SecurityIdentifier
        Dim sidFenrirexServers As SecurityIdentifier
        Dim sidAuthenticatedUsers As SecurityIdentifier

        _log.AddText("Getting root doamin searcher", True, "LoadACLs")

        Using searcher As DirectorySearcher = _domainControllerManager.GetDomainPrimarySearcher()

            searcher.SearchScope = SearchScope.Subtree
            searcher.PropertyNamesOnly = True
            _log.AddText("Searching for Fenrirex groups to retrieve SIDs.", True, "LoadACLs")

            Dim ba As Byte()

            Try
                ' The settings GUID is turned into filter text by ActiveDirectoryTools, so the
                ' group is matched on objectGUID rather than on its name.
                searcher.Filter = String.Format("(&(objectClass=group)(objectGUID={0}))", ActiveDirectoryTools.GetLDAPFilterStringFromGUID(New Guid(_globalSettings.GUIDAdministrators)))
                _log.AddText("Search Filter: " + searcher.Filter, True, "LoadACLs")

                Using administratorsDirectoryEntry As DirectoryEntry = searcher.FindOne().GetDirectoryEntry()
                    _log.AddText("Found directory entry: " + administratorsDirectoryEntry.Path, True, "LoadACLs")
                    ' objectSID is returned as the binary SID, which is read from offset 0.
                    ba = CType(administratorsDirectoryEntry.Properties("objectSID").Value, Byte())
                    sidFenrirexAdministrators = New SecurityIdentifier(ba, 0)
                End Using

            Catch ex As Exception
                _log.AddText("Unable to retrieve SID for " + DirectoryGroups.Administrators + " group.", True, "LoadACLs")
                Throw New ApplicationException("Unable to retrieve SID for " + DirectoryGroups.Administrators + " group.", ex)
            End Try

            Try
                searcher.Filter = String.Format("(&(objectClass=group)(objectGUID={0}))", ActiveDirectoryTools.GetLDAPFilterStringFromGUID(New Guid(_globalSettings.GUIDServers)))
                _log.AddText("Search Filter: " + searcher.Filter, True, "LoadACLs")

                Using serversDirectoryEntry As DirectoryEntry = searcher.FindOne().GetDirectoryEntry()
                    _log.AddText("Found directory entry: " + serversDirectoryEntry.Path, True, "LoadACLs")
                    ba = CType(serversDirectoryEntry.Properties("objectSID").Value, Byte())
                    sidFenrirexServers = New SecurityIdentifier(ba, 0)
                End Using

            Catch ex As Exception
                _log.AddText("Unable to retrieve SID for " + DirectoryGroups.Servers + " group.", True, "LoadACLs")
                Throw New ApplicationException("Unable to retrieve SID for " + DirectoryGroups.Servers + " group.", ex)
            End Try

        End Using

        '
        'Fenrirex Administrators
        '

        Try

            ' Allow rules without inheritance flags; SetDatabaseACL applies them to each object it
            ' is called on.
            _ruleFenrirexAdministrators = New ActiveDirectoryAccessRule(
                            sidFenrirexAdministrators,
                            ActiveDirectoryRights.GenericAll,
                            AccessControlType.Allow
            )

        Catch ex As Exception
            _log.AddText("Unable to create " + DirectoryGroups.Administrators + " ACL." & vbCrLf & "  Error: " + ex.ToString + vbCrLf, True, "LoadACLs")
            Throw New ApplicationException("Unable to create " + DirectoryGroups.Administrators + " ACL.", ex)
        End Try

        '
        'Fenrirex Servers
        '

        Try

            _ruleFenrirexServers = New ActiveDirectoryAccessRule(
                            sidFenrirexServers,
                            ActiveDirectoryRights.GenericAll,
                            AccessControlType.Allow
            )

        Catch ex As Exception
            _log.AddText("Unable to create " + DirectoryGroups.Servers + " ACL." & vbCrLf & "  Error: " + ex.ToString + vbCrLf, True, "LoadACLs")
            Throw New ApplicationException("Unable to create " + DirectoryGroups.Servers + " ACL.", ex)
        End Try

        '
        'Authenticated Users
        '

        sidAuthenticatedUsers = New SecurityIdentifier("S-1-5-11")

        ' Authenticated Users is a well-known SID. Both rules built from it are used only as
        ' patterns for SetDatabaseACL to remove matching ACEs.
        Try

            _ruleAuthenticatedUsers = New ActiveDirectoryAccessRule(
                            sidAuthenticatedUsers,
                            ActiveDirectoryRights.GenericAll,
                            AccessControlType.Allow
            )

        Catch ex As Exception
            _log.AddText("Unable to create Authenticated Users ACL." & vbCrLf & "  Error: " + ex.ToString + vbCrLf, True, "LoadACLs")
            Throw New ApplicationException("Unable to create Authenticated Users ACL.", ex)
        End Try

        '
        'Authenticated Users read only
        '

        Try

            _ruleAuthenticatedUsersRead = New ActiveDirectoryAccessRule(
                            sidAuthenticatedUsers,
                            ActiveDirectoryRights.GenericRead,
                            AccessControlType.Allow
            )

        Catch ex As Exception
            _log.AddText("Unable to create Authenticated Users readonly ACL." & vbCrLf & "  Error: " + ex.ToString + vbCrLf, True, "LoadACLs")
            Throw New ApplicationException("Unable to create Authenticated Users readonly ACL.", ex)
        End Try

        '
        ' Create the enterprise admins account.
        '

        Try

            ' Unlike Authenticated Users, this SID depends on the forest, so it is obtained
            ' through the shared connection instead of being built from a fixed string.
            Dim sidEnterpriseAdmins As SecurityIdentifier = Singleton.Instance().Connection.GetWellKnownSid(WellKnownSidType.AccountEnterpriseAdminsSid, "")

            _ruleEnterpriseAdmins = New ActiveDirectoryAccessRule(
                            sidEnterpriseAdmins,
                            ActiveDirectoryRights.GenericAll,
                            AccessControlType.Allow
            )
        Catch ex As Exception
            _log.AddText($"Unable to create Enterprise Admins Full Control ACL.{vbCrLf}  Error: {ex}{vbCrLf}", True, "LoadACLs")
            Throw New ApplicationException("Unable to create Enterprise Admins Full Control ACL.", ex)
        End Try

    End Sub


    ''' <summary>
    ''' Finds the root by CN and GUID displayName and caches it, then caches this instance's
    ''' container under it. If the root is not found, both fields keep their previous values. If the
    ''' root is found but the container is not, the container stays Nothing, which DatabaseExists
    ''' reports as False.
    ''' </summary>
    Private Sub LoadDatabaseDirectoryEntries()

        _log.AddHeader2("LoadDatabaseDirectoryEntries")

        SyncLock _lock

            Using searcher As DirectorySearcher = _domainControllerManager.GetDomainPrimarySearcher()

                searcher.PropertyNamesOnly = True
                searcher.Filter = String.Format("(&(objectClass=container)(CN={0})(displayName={1}))", DatabaseRootName, DatabaseRootGuid)
                _log.AddText(String.Format("Searcher Filter: {0}", searcher.Filter), True, "LoadDatabaseDirectoryEntries")

                _log.AddText("Searching for resource", True, "LoadDatabaseDirectoryEntries")
                Dim result As SearchResult = searcher.FindOne()
                _log.AddText("Search complete", True, "LoadDatabaseDirectoryEntries")
                If result Is Nothing Then
                    _log.AddText(String.Format("Unable to locate or access the Fenrirex {0} in Active Directory.", DatabaseRootName), True, "LoadDatabaseDirectoryEntries")
                Else

                    Try

                        _databaseRootDirectoryEntry = result.GetDirectoryEntry
                        ' Find throws when no child matches. The Catch absorbs that after the root
                        ' has already been cached, which CreateDatabasePartition and
                        ' GetKeyStoreDirectoryEntry can then use.
                        _databaseContainerDirectoryEntry = _databaseRootDirectoryEntry.Children.Find(String.Format("CN={0}", Container))

                    Catch ex As Exception
                        _log.AddText(String.Format("Unable to locate the {0} container. Error: {1}", DatabaseRootName, ex), True, "LoadDatabaseDirectoryEntries")
                    End Try

                End If

            End Using


        End SyncLock

    End Sub

#End Region

End Class
