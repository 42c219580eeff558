Imports System.DirectoryServices

''' <summary>
''' The password security hash database of one domain: the NTLM hash of each user's current
''' password, one directory object per user (CN = the account GUID) in a container named after the
''' domain, under the "Hash Database" root of the Fenrirex tree. The hashes are encrypted with a
''' symmetric key held in the root's Key Store, and that key with the server certificate, as in
''' YubiKeyDatabase. Load must succeed before the hashes can be read or written.
''' </summary>
Public Class HashDatabase
    Implements IDisposable

    ''' <summary>Marks the root container (in its displayName) as the hash database.</summary>
    Private Const DatabaseRootGuid As String = "5b0c2e61-8f3a-4c57-9d2e-1f6a7c3b9e40"
    Private Const DatabaseRootName As String = "Hash Database"
    Private Const KeyStoreName As String = "Key Store"
    Private Const SchemaClassName As String = "document"

    ''' <summary>The layout version this class writes; a container keeps its own in objectVersion.</summary>
    Public Const LatestVersion As Integer = 1

    Private Shared ReadOnly _lock As New Object()

    Private ReadOnly _log As Logfile
    Private ReadOnly _globalSettings As GlobalSettings
    Private ReadOnly _domainControllerManager As DomainControllerManager
    Private _symmetricKey As String
    Private _databaseRootDirectoryEntry As DirectoryEntry
    Private _databaseContainerDirectoryEntry As DirectoryEntry

    Public ReadOnly Property Loaded As Boolean
    ''' <summary>The DNS name of the domain whose hashes the database holds.</summary>
    Public ReadOnly Property Container As String

    Public Sub New(domainDns As String, log As Logfile)
        Me.New(domainDns, Singleton.Instance().GetGlobalSettings(), Singleton.Instance().GetDomainControllerManager(), log)
    End Sub

    Public Sub New(domainDns As String, globalSettings As GlobalSettings, domainControllerManager As DomainControllerManager, log As Logfile)
        If String.IsNullOrEmpty(domainDns) Then Throw New ArgumentNullException(NameOf(domainDns), "No domain name was specified.")
        If globalSettings Is Nothing Then Throw New ArgumentNullException(NameOf(globalSettings))
        If domainControllerManager Is Nothing Then Throw New ArgumentNullException(NameOf(domainControllerManager))
        If log Is Nothing Then Throw New ArgumentNullException(NameOf(log))
        _Container = domainDns.ToLower()
        _globalSettings = globalSettings
        _domainControllerManager = domainControllerManager
        _log = log
        If Not domainControllerManager.DomainMember Then Throw New ApplicationException("Unable to create Database instance on a workgroup based system.")
    End Sub

    ''' <summary>True when the container's layout version is the one this class writes.</summary>
    Public ReadOnly Property IsLatestVersion As Boolean
        Get
            If Not DatabaseExists() Then Return False
            Dim version = _databaseContainerDirectoryEntry.Properties("objectVersion").Value
            Return version IsNot Nothing AndAlso CInt(version) >= LatestVersion
        End Get
    End Property

    Public Function DatabaseExists() As Boolean
        _log.AddHeader1("HashDatabase.DatabaseExists")
        If _databaseContainerDirectoryEntry Is Nothing Then LoadDatabaseDirectoryEntries()
        _log.AddText($"Returning: {_databaseContainerDirectoryEntry IsNot Nothing}", True, "DatabaseExists")
        Return _databaseContainerDirectoryEntry IsNot Nothing
    End Function

    ''' <summary>Never throws: any failure is logged and leaves Loaded False.</summary>
    Public Sub Load()
        _log.AddHeader1("HashDatabase.Load")
        SyncLock _lock
            Try
                _Loaded = DatabaseExists() AndAlso LoadSymmetricKey()
            Catch ex As Exception
                _log.AddText($"Error: {ex}", True, "Load")
                _Loaded = False
            End Try
        End SyncLock
        _log.AddText($"Loaded: {Loaded}", True, "Load")
    End Sub

    ''' <summary>True when any user's stored hash is this one (a password that another account uses).</summary>
    Public Function HashExists(hash As String) As Boolean
        _log.AddHeader1("HashDatabase.HashExists")
        CheckLoaded()
        SyncLock _lock
            For Each entry As DirectoryEntry In _databaseContainerDirectoryEntry.Children
                Using entry
                    If String.Equals(DecryptHash(entry), hash, StringComparison.OrdinalIgnoreCase) Then Return True
                End Using
            Next
        End SyncLock
        Return False
    End Function

    ''' <summary>The user's stored hash, or an empty string where the user has none.</summary>
    Public Function GetUserHash(userGuid As String) As String
        _log.AddHeader1("HashDatabase.GetUserHash")
        CheckLoaded()
        SyncLock _lock
            Using entry = FindUserEntry(userGuid)
                Return If(entry Is Nothing, String.Empty, DecryptHash(entry))
            End Using
        End SyncLock
    End Function

    ''' <summary>Every stored hash, by user GUID (the server service's remediation reads them all).</summary>
    Public Function GetUserHashes() As Dictionary(Of String, String)
        _log.AddHeader1("HashDatabase.GetUserHashes")
        CheckLoaded()
        Dim hashes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        SyncLock _lock
            For Each entry As DirectoryEntry In _databaseContainerDirectoryEntry.Children
                Using entry
                    hashes(entry.Properties("cn").Value.ToString()) = DecryptHash(entry)
                End Using
            Next
        End SyncLock
        Return hashes
    End Function

    ''' <summary>Deletes the user's entry; False where the user has none.</summary>
    Public Function RemoveUserHash(userGuid As String) As Boolean
        _log.AddHeader1("HashDatabase.RemoveUserHash")
        _log.AddText($"Received Values              userGuid: {userGuid}", True, "RemoveUserHash")
        CheckLoaded()
        SyncLock _lock
            Using entry = FindUserEntry(userGuid)
                If entry Is Nothing Then Return False
                entry.DeleteTree()
            End Using
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Stores the user's hash. An existing entry is replaced only when replaceExisting is set;
    ''' otherwise it is kept and False returned.
    ''' </summary>
    Public Function AddUserHash(userGuid As String, hash As String, replaceExisting As Boolean) As Boolean
        _log.AddHeader1("HashDatabase.AddUserHash")
        _log.AddText($"Received Values              userGuid: {userGuid}", True, "AddUserHash")
        CheckLoaded()
        If String.IsNullOrEmpty(userGuid) Then Throw New ArgumentNullException(NameOf(userGuid))
        Dim encryptedHash As String = SymmetricCrypto.EncryptCompressed(hash, _symmetricKey)
        SyncLock _lock
            Dim entry As DirectoryEntry = FindUserEntry(userGuid)
            Try
                If entry Is Nothing Then
                    entry = _databaseContainerDirectoryEntry.Children.Add($"CN={userGuid}", SchemaClassName)
                ElseIf Not replaceExisting Then
                    _log.AddText("An entry exists and is kept.", True, "AddUserHash")
                    Return False
                End If
                entry.Properties("displayName").Value = encryptedHash
                entry.CommitChanges()
            Finally
                If entry IsNot Nothing Then entry.Dispose()
            End Try
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Encrypts the loaded symmetric key again with another certificate, so the stored hashes stay
    ''' readable once the global settings name that certificate.
    ''' </summary>
    Public Sub ReplaceCertificate(newCertBase64 As String)
        _log.AddHeader1("HashDatabase.ReplaceCertificate")
        CheckLoaded()
        Dim encryptedSymmetricKey As String
        Using sc As New AsymmetricCrypto()
            sc.FromBase64Cert(newCertBase64)
            sc.ReloadCertificateFromStore()
            If Not sc.HasPrivateKey Then Throw New ApplicationException("The private key for the specified certificate is not available.")
            encryptedSymmetricKey = sc.EncryptString(_symmetricKey)
        End Using
        Using keyStore = GetKeyStoreDirectoryEntry()
            Dim values = keyStore.Properties("serviceBindingInformation")
            values.Clear()
            values.Add(encryptedSymmetricKey)
            keyStore.CommitChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Makes the domain's container (objectVersion LatestVersion) under the "Hash Database" root of
    ''' the Fenrirex tree, and the root with its Key Store (a new symmetric key, encrypted with the
    ''' server certificate) where they are missing, then loads it. An existing container is kept
    ''' and False returned.
    ''' </summary>
    Public Function CreateDatabase() As Boolean
        _log.AddHeader1("HashDatabase.CreateDatabase")
        SyncLock _lock
            If DatabaseExists() Then Return False
            If _databaseRootDirectoryEntry Is Nothing Then
                Using searcher As DirectorySearcher = _domainControllerManager.GetDomainPrimarySearcher()
                    searcher.Filter = "(&(objectClass=container)(CN=Fenrirex))"
                    Dim result As SearchResult = searcher.FindOne()
                    If result Is Nothing Then Throw New ApplicationException("The Fenrirex container was not found. Configure the directory first.")
                    Using fenrirex As DirectoryEntry = result.GetDirectoryEntry()
                        _databaseRootDirectoryEntry = fenrirex.Children.Add($"CN={DatabaseRootName}", "container")
                        _databaseRootDirectoryEntry.Properties("displayName").Value = DatabaseRootGuid
                        _databaseRootDirectoryEntry.CommitChanges()
                    End Using
                End Using
                Using sc As New AsymmetricCrypto(), keyStore As DirectoryEntry = _databaseRootDirectoryEntry.Children.Add($"CN={KeyStoreName}", "serviceConnectionPoint")
                    sc.FromBase64Cert(_globalSettings.FenrirexServerCertificate)
                    sc.ReloadCertificateFromStore()
                    keyStore.Properties("serviceBindingInformation").Add(sc.EncryptString(SymmetricCrypto.CreateEncryptionKeyString()))
                    keyStore.CommitChanges()
                End Using
            End If
            _databaseContainerDirectoryEntry = _databaseRootDirectoryEntry.Children.Add($"CN={Container}", "container")
            _databaseContainerDirectoryEntry.Properties("objectVersion").Value = LatestVersion
            _databaseContainerDirectoryEntry.CommitChanges()
        End SyncLock
        Load()
        Return True
    End Function

    ''' <summary>Removes the domain's container with every hash in it; the root and Key Store stay.</summary>
    Public Sub DeleteDatabase()
        _log.AddHeader1("HashDatabase.DeleteDatabase")
        SyncLock _lock
            If DatabaseExists() Then
                _databaseContainerDirectoryEntry.DeleteTree()
                _databaseContainerDirectoryEntry.Dispose()
                _databaseContainerDirectoryEntry = Nothing
            End If
            _Loaded = False
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _databaseContainerDirectoryEntry IsNot Nothing Then _databaseContainerDirectoryEntry.Dispose()
        If _databaseRootDirectoryEntry IsNot Nothing Then _databaseRootDirectoryEntry.Dispose()
        _databaseContainerDirectoryEntry = Nothing
        _databaseRootDirectoryEntry = Nothing
    End Sub

    Private Sub CheckLoaded()
        If Not Loaded Then Throw New ApplicationException("The hash database has not been loaded. Call Load().")
    End Sub

    Private Function FindUserEntry(userGuid As String) As DirectoryEntry
        Try
            Return _databaseContainerDirectoryEntry.Children.Find($"CN={userGuid}")
        Catch ex As Exception
            ' Children.Find throws where no entry has this name.
            Return Nothing
        End Try
    End Function

    Private Function DecryptHash(entry As DirectoryEntry) As String
        Dim value = entry.Properties("displayName").Value
        Return If(value Is Nothing, String.Empty, SymmetricCrypto.DecryptCompressed(value.ToString(), _symmetricKey))
    End Function

    Private Function GetKeyStoreDirectoryEntry() As DirectoryEntry
        Return _databaseRootDirectoryEntry.Children.Find($"CN={KeyStoreName}")
    End Function

    ''' <summary>Decrypts the Key Store's key with the server certificate, which must be in the store with its private key.</summary>
    Private Function LoadSymmetricKey() As Boolean
        Using keyStore = GetKeyStoreDirectoryEntry()
            Dim values = keyStore.Properties("serviceBindingInformation")
            If values.Count <> 1 Then
                _log.AddText("Unable to read the secure symmetric key. The hash database is inaccessible.", True, "LoadSymmetricKey")
                Return False
            End If
            Using sc As New AsymmetricCrypto()
                sc.FromBase64Cert(_globalSettings.FenrirexServerCertificate)
                sc.ReloadCertificateFromStore()
                If Not (sc.IsCertificateInStore AndAlso sc.HasPrivateKey) Then
                    _log.AddText("The server certificate or its private key is not in the machine store. The hash database is inaccessible.", True, "LoadSymmetricKey")
                    Return False
                End If
                _symmetricKey = sc.DecryptString(values(0).ToString())
            End Using
        End Using
        Return True
    End Function

    Private Sub LoadDatabaseDirectoryEntries()
        SyncLock _lock
            Using searcher As DirectorySearcher = _domainControllerManager.GetDomainPrimarySearcher()
                searcher.PropertyNamesOnly = True
                searcher.Filter = $"(&(objectClass=container)(CN={DatabaseRootName})(displayName={DatabaseRootGuid}))"
                Dim result As SearchResult = searcher.FindOne()
                If result Is Nothing Then
                    _log.AddText($"Unable to locate or access the Fenrirex {DatabaseRootName} in Active Directory.", True, "LoadDatabaseDirectoryEntries")
                    Return
                End If
                _databaseRootDirectoryEntry = result.GetDirectoryEntry()
                Try
                    _databaseContainerDirectoryEntry = _databaseRootDirectoryEntry.Children.Find($"CN={Container}")
                Catch ex As Exception
                    _log.AddText($"No hash database for {Container}: {ex.Message}", True, "LoadDatabaseDirectoryEntries")
                End Try
            End Using
        End SyncLock
    End Sub

End Class
