' Represents one user of the desktop logon agent. It holds the account's identity, token, lockout
' and PinGrid/PinPhrase/PinPass settings, and keeps a local cache of such users in an XML DataSet
' that is encrypted and written to a file. A caller builds the object from an account string and
' calls Load, which reads the cached row or fetches the user from Active Directory or a web API,
' depending on server status and policy. The caller then uses the lockout, logon-hour, token-seed
' and login-recording methods. Most changes end in Save, which rewrites this user's row in the
' in-memory table and writes the whole table to disk unless offline logons are disabled. Lookups
' read cache rows by column position (0 account name, 1 UPN, 4 LDAP path, 5 realm), and a single
' lock shared by all instances serialises the table and file work.
Imports System.Text
Imports System.DirectoryServices
Imports Fenrirex.Core
Imports System.IO
Imports Fenrirex.PinGrid
Imports System.Xml

Public Class DLAUser

    ''' <summary>
    ''' File name of the cache database. NewCommon appends it directly to the program folder path
    ''' with no separator added, so that folder value must end in a path separator for the file to
    ''' sit inside the folder.
    ''' </summary>
    Private Const dbFileName As String = "Cache2.dat"
    ''' <summary>
    ''' Friendly name used to find the local certificate when global settings carry no trusted root
    ''' certificate chain. The certificate found this way encrypts and decrypts the vaulted AD
    ''' password and is sent to the web API to identify this agent.
    ''' </summary>
    Private Const FenrirexDesktopLogonAgentCert As String = "Fenrirex Desktop Logon Agent Cert"
    ''' <summary>
    ''' Set while UpdateGlobalSettingsAndUserCacheFromDirectory runs so that a second call returns
    ''' at once. It is an instance field, so it only stops a second run on the same DLAUser object,
    ''' not runs started from other instances.
    ''' </summary>
    Private _cacheUpdateInProgress As Boolean
    Private _programFolder As String
    ''' <summary>
    ''' Stays Nothing when the program folder is empty. File.Exists returns False for Nothing, so
    ''' Load's delete step and LoadXMLDatabase then behave as if there were no file.
    ''' </summary>
    Private _dbFilePath As String
    ''' <summary>
    ''' _dt is the single user table inside _ds. LoadXMLDatabase replaces both, CreateNewDBschema
    ''' and UpdateDBschema give _dt its columns, and SaveXMLDatabase only writes when _ds holds
    ''' exactly one table.
    ''' </summary>
    Private _dt As DataTable
    Private _ds As DataSet
    ''' <summary>
    ''' When True, Save never touches the cache, Load reads the user straight from the directory or
    ''' web API, and Load deletes any existing cache file. It comes from policy, or is forced on
    ''' when the program folder is empty or missing.
    ''' </summary>
    Private _disableOfflineLogons As Boolean
    ''' <summary>
    ''' Entries are 16-character UTC timestamps. RecordValidLogin parses only the first 12
    ''' characters, as year, month, day, hour and minute.
    ''' </summary>
    Private _lastLogins As String()
    Private _desktopLoginAgentPolicy As DesktopLoginAgentPolicy
    ''' <summary>
    ''' Shared across all instances, so every DLAUser in the process waits on the same lock. Monitor
    ''' locks are re-entrant, which lets UpdateUserInDB call LoadXMLDatabase and UpdateDBschema on
    ''' the same thread while it already holds the lock.
    ''' </summary>
    Private Shared ReadOnly _lockUser As New Object

#Region "Properties"

    Private _AccountName As String
    Public ReadOnly Property AccountName() As String
        Get
            Return _AccountName
        End Get
    End Property

    Private _UPN As String
    Public ReadOnly Property UPN() As String
        Get
            Return _UPN
        End Get
    End Property

    Private _FirstName As String
    Public ReadOnly Property FirstName() As String
        Get
            Return _FirstName
        End Get
    End Property

    Private _LastName As String
    Public ReadOnly Property LastName() As String
        Get
            Return _LastName
        End Get
    End Property

    Private _DirectPath As String
    Public ReadOnly Property DirectPath() As String
        Get
            Return _DirectPath
        End Get
    End Property

    Private _Realm As String
    Public ReadOnly Property Realm() As String
        Get
            Return _Realm
        End Get
    End Property

    Private _Exists As Boolean
    Public ReadOnly Property Exists() As Boolean
        Get
            Return _Exists
        End Get
    End Property

    Private _Loaded As Boolean
    Public ReadOnly Property Loaded() As Boolean
        Get
            Return _Loaded
        End Get
    End Property

    Private _Enabled As Boolean
    Public ReadOnly Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
    End Property

    ''' <summary>
    ''' Bit flags read by PinGridEnabled, PinPhraseEnabled and PinPassEnabled. They are cached as an
    ''' Int32 in the ApplicationProviders column.
    ''' </summary>
    Private _APL As Fenrirex.Core.ApplicationProviderLibraries
    Public ReadOnly Property APL() As Fenrirex.Core.ApplicationProviderLibraries
        Get
            Return _APL
        End Get
    End Property

    ''' <summary>
    ''' AppendBadLogins keeps this list sorted ascending and free of exact duplicates, so the last
    ''' element is the most recent failure. LockedOut uses that last element as the start of the
    ''' lockout.
    ''' </summary>
    Private _BadLogins As DateTime()
    Public ReadOnly Property BadLogins() As DateTime()
        Get
            Return _BadLogins
        End Get
    End Property

    Private _ValidFrom As Date
    Public ReadOnly Property ValidFrom() As Date
        Get
            Return _ValidFrom
        End Get
    End Property

    Private _ValidTo As Date
    Public ReadOnly Property ValidTo() As Date
        Get
            Return _ValidTo
        End Get
    End Property

    ''' <summary>
    ''' Each entry has the form enabled:type:serial, where enabled is an integer read as a Boolean
    ''' (zero means disabled) and type is a TokenTypes value. GetTokenSeeds and GetEnabledDeviceIds
    ''' strip spaces before splitting on the colons.
    ''' </summary>
    Private _TokenIDs As String()
    Public ReadOnly Property TokenIDs() As String()
        Get
            Return _TokenIDs
        End Get
    End Property

    ''' <summary>
    ''' Each usable entry contains a comma and is parsed by Yubikey.Offline.YubiKeyStorage. Both
    ''' readers of this array skip entries that are empty or have no comma.
    ''' </summary>
    Private _YubiKeyOfflineTokenIDs As String()
    Public ReadOnly Property YubiKeyOfflineTokenIDs() As String()
        Get
            Return _YubiKeyOfflineTokenIDs
        End Get
    End Property

    ''' <summary>
    ''' A user with an empty seed is never written to the cache by UpdateUserInDB. GetUserRemoteSeed
    ''' returns an empty string for such a user.
    ''' </summary>
    Private _UserSeed As String
    Public ReadOnly Property UserSeed() As String
        Get
            Return _UserSeed
        End Get
    End Property

    ''' <summary>
    ''' Salt for the PinGrid hash. LoadUserFromAD overwrites it with the global salt when one is
    ''' found, and UpgradeUsersSalt fills it in for cached rows that lack one.
    ''' </summary>
    Private _UserSalt As String
    Public ReadOnly Property UserSalt() As String
        Get
            Return _UserSalt
        End Get
    End Property

    ''' <summary>
    ''' GetTokenSeeds uses this flag. When True, each seeded token yields only its remote-seed
    ''' variant; when False, it also yields the plain seed.
    ''' </summary>
    Private _EnableRemoteSeed As Boolean
    Public ReadOnly Property EnableRemoteSeed() As Boolean
        Get
            Return _EnableRemoteSeed
        End Get
    End Property

    ''' <summary>
    ''' IsValidLogonHours expects 21 bytes: three per day starting with Sunday, each byte covering
    ''' eight hours with one bit per hour. Nothing means no restriction.
    ''' </summary>
    Private _LogonHours As Byte()
    Public ReadOnly Property LogonHours() As Byte()
        Get
            Return _LogonHours
        End Get
    End Property

    ''' <summary>
    ''' Loaded from the server's flag in the directory and web API paths. When read from the cache,
    ''' it is derived from whether a ciphertext is present.
    ''' </summary>
    Private _AdPasswordExistsInVault As Boolean
    Public ReadOnly Property AdPasswordExistsInVault() As Boolean
        Get
            Return _AdPasswordExistsInVault
        End Get
    End Property

    ''' <summary>
    ''' Ciphertext produced with the agent certificate in SetOfflineVaultAdPassword. An empty string
    ''' means no password is vaulted, and GetADpassword then returns an empty string.
    ''' </summary>
    Private _EncryptedADpassword As String
    Public ReadOnly Property EncryptedADpassword() As String
        Get
            Return _EncryptedADpassword
        End Get
    End Property

    ''' <summary>
    ''' Assigning replaces the whole list and persists it at once through Save. Each assignment
    ''' therefore costs a full rewrite of the cache file when offline logons are enabled.
    ''' </summary>
    Public Property LastLogins() As String()
        Get
            Return _lastLogins
        End Get
        Set(ByVal value As String())
            Log.AddHeader2("LastLogins Property Set")
            _lastLogins = value
            Log.AddText("Calling Save", True)
            Save()
            Log.AddLineBlank()
        End Set
    End Property

    ''' <summary>
    ''' Holds the salted hash produced in PinGridUpdateMIPinCache, not the pattern itself.
    ''' </summary>
    Private _PinGridMIP As String
    Public ReadOnly Property PinGridMIP() As String
        Get
            Return _PinGridMIP
        End Get
    End Property

    ''' <summary>
    ''' Set to local time by PinGridUpdateMIPinCache; PinGridMIPExpiryDate counts the maximum age
    ''' from it.
    ''' </summary>
    Private _PinGridMIPCreationDate As Date
    Public ReadOnly Property PinGridMIPCreationDate() As Date
        Get
            Return _PinGridMIPCreationDate
        End Get
    End Property

    Private _PinGridMatrixNumberOfSquares As Integer
    Public ReadOnly Property PinGridMatrixNumberOfSquares() As Integer
        Get
            Return _PinGridMatrixNumberOfSquares
        End Get
    End Property

    Private _PinGridMIPMustChange As Boolean
    Public ReadOnly Property PinGridMIPMustChange() As Boolean
        Get
            Return _PinGridMIPMustChange
        End Get
    End Property

    Private _PinGridMIPNeverExpires As Boolean
    Public ReadOnly Property PinGridMIPNeverExpires() As Boolean
        Get
            Return _PinGridMIPNeverExpires
        End Get
    End Property

    ''' <summary>
    ''' Derived rather than stored. With never-expires set it returns a far-future sentinel;
    ''' otherwise it returns the creation date plus PinGridMIPMaxAge days. For example, a 90-day
    ''' maximum gives creation date plus 90 days. Global settings are fetched from the singleton on
    ''' every read.
    ''' </summary>
    Public ReadOnly Property PinGridMIPExpiryDate() As Date
        Get
            If _PinGridMIPNeverExpires Then
                Return New Date(9999, 1, 1)
            Else
                Log.AddText("Fetching global settings from singleton.", True)
                Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings
                Return _PinGridMIPCreationDate.AddDays(globalSettings.PinGridMIPMaxAge)
            End If
        End Get
    End Property

    Private _PinGridRequire2FA As Boolean
    Public ReadOnly Property PinGridRequire2FA() As Boolean
        Get
            Return _PinGridRequire2FA
        End Get
    End Property

    Private _PinGridEnable2FA As Boolean
    Public ReadOnly Property PinGridEnable2FA() As Boolean
        Get
            Return _PinGridEnable2FA
        End Get
    End Property

    Private _PinGridDelivery As Fenrirex.Core.DeliveryMethods
    Public ReadOnly Property PinGridDelivery() As Fenrirex.Core.DeliveryMethods
        Get
            Return _PinGridDelivery
        End Get
    End Property

    Private _PinGridQueueType As Fenrirex.Core.QueueOptions
    Public ReadOnly Property PinGridQueueType() As Fenrirex.Core.QueueOptions
        Get
            Return _PinGridQueueType
        End Get
    End Property

    Private _PinPhraseAnswersMustChange As Boolean
    Public ReadOnly Property PinPhraseAnswersMustChange() As Boolean
        Get
            Return _PinPhraseAnswersMustChange
        End Get
    End Property

    Private _PinPhraseCodeLength As Integer
    Public ReadOnly Property PinPhraseCodeLength() As Integer
        Get
            Return _PinPhraseCodeLength
        End Get
    End Property

    Private _PinPhraseRequire2FA As Boolean
    Public ReadOnly Property PinPhraseRequire2FA() As Boolean
        Get
            Return _PinPhraseRequire2FA
        End Get
    End Property

    Private _PinPhraseEnable2FA As Boolean
    Public ReadOnly Property PinPhraseEnable2FA() As Boolean
        Get
            Return _PinPhraseEnable2FA
        End Get
    End Property

    Private _PinPhraseAnswers As String()
    Public ReadOnly Property PinPhraseAnswers() As String()
        Get
            Return _PinPhraseAnswers
        End Get
    End Property

    Private _PinPhraseDelivery As Fenrirex.Core.DeliveryMethods
    Public ReadOnly Property PinPhraseDelivery() As Fenrirex.Core.DeliveryMethods
        Get
            Return _PinPhraseDelivery
        End Get
    End Property

    Private _PinPhraseQueueType As Fenrirex.Core.QueueOptions
    Public ReadOnly Property PinPhraseQueueType() As Fenrirex.Core.QueueOptions
        Get
            Return _PinPhraseQueueType
        End Get
    End Property

    Private _PinPassPIN As String
    Public ReadOnly Property PinPassPIN() As String
        Get
            Return _PinPassPIN
        End Get
    End Property

    Private _PinPassPINMustChange As Boolean
    Public ReadOnly Property PinPassPINMustChange() As Boolean
        Get
            Return _PinPassPINMustChange
        End Get
    End Property

    ''' <summary>
    ''' Cached under the column name PinPassCodeLength, not under this property's name.
    ''' </summary>
    Private _PinPassOTPLength As Integer
    Public ReadOnly Property PinPassOTPLength() As Integer
        Get
            Return _PinPassOTPLength
        End Get
    End Property

    Private _PinPassPINisADpassword As Boolean
    Public ReadOnly Property PinPassPINisADpassword() As Boolean
        Get
            Return _PinPassPINisADpassword
        End Get
    End Property

    Private _PinPassDelivery As Fenrirex.Core.DeliveryMethods
    Public ReadOnly Property PinPassDelivery() As Fenrirex.Core.DeliveryMethods
        Get
            Return _PinPassDelivery
        End Get
    End Property

    Private _PinPassQueueType As Fenrirex.Core.QueueOptions
    Public ReadOnly Property PinPassQueueType() As Fenrirex.Core.QueueOptions
        Get
            Return _PinPassQueueType
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Loads no identity. Load then skips the user lookup and, when offline logons are allowed,
    ''' starts a background refresh of every cached user instead.
    ''' </summary>
    Public Sub New()
        NewCommon()
        Log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Classifies the account string by its shape. A case-insensitive LDAP: prefix is taken as the
    ''' directory path, a string containing @ as a UPN, and realm\account is split at the backslash;
    ''' anything else is a bare account name. The LDAP test comes first, so a path that contains @
    ''' is not mistaken for a UPN.
    ''' </summary>
    Public Sub New(ByVal accountName As String)

        NewCommon()

        If String.IsNullOrEmpty(accountName) Then
            ' NewCommon has already run here, so the event source and log exist even when this
            ' exception is thrown.
            Throw New ApplicationException("Unable to create user object as AccountName was not specified.")
        Else

            If UCase(Left(accountName, 5)) = "LDAP:" Then
                _DirectPath = accountName

            ElseIf InStr(accountName, "@", CompareMethod.Text) > 0 Then
                _UPN = accountName

            ElseIf InStr(accountName, "\", CompareMethod.Text) > 0 Then
                _Realm = Split(accountName, "\", , CompareMethod.Text)(0)
                _AccountName = Split(accountName, "\", , CompareMethod.Text)(1)

            Else
                _AccountName = accountName

            End If

        End If

        Log.AddLineBlank()

    End Sub

    ''' <summary>
    ''' Shared setup for both constructors. It makes sure the event source exists, starts the log,
    ''' and reads the program folder and logon-agent policy from the singleton; these decide where
    ''' the cache lives and whether it is used at all.
    ''' </summary>
    Private Sub NewCommon(Optional ByVal userAccountName As String = "")

        ' Check to see if the event source exists
        If Not EventLog.SourceExists("Fenrirex Windows Desktop Logon Agent") Then
            ' Create the event source if it does not exist.
            EventLog.CreateEventSource("Fenrirex Windows Desktop Logon Agent", "Application")
        End If

        InitialiseLog()

        If String.IsNullOrEmpty(userAccountName) Then
            Log.AddHeader2("NewCommon")
        Else
            Log.AddHeader2(String.Format("NewCommon (accountName: {0})", userAccountName))
        End If

        _programFolder = Singleton.Instance.GetProgramFolder
        Log.AddText(String.Format("_programFolder: {0}", _programFolder), True)

        _desktopLoginAgentPolicy = Singleton.Instance().GetDesktopLoginAgentPolicyValues

        ' With no program folder there is nowhere to keep the cache, so offline logons are
        ' switched off regardless of policy and no file path is built.
        If String.IsNullOrEmpty(_programFolder) Then
            _disableOfflineLogons = True
        Else
            _disableOfflineLogons = _desktopLoginAgentPolicy.DisableOfflineLogons
            ' The cache path is built only here. Load, Save, LoadXMLDatabase and SaveXMLDatabase
            ' all use this one value.
            _dbFilePath = _programFolder & dbFileName
        End If

        Log.AddText(String.Format("_disableOfflineLogons: {0}", _disableOfflineLogons), True)

    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' APL is a bit set: 1 is PinGrid, 2 is PinPhrase and 4 is PinPass. A value of 5 enables
    ''' PinGrid and PinPass but not PinPhrase.
    ''' </summary>
    Public Function PinGridEnabled() As Boolean
        Return ((CInt(APL) And 1) = 1)
    End Function

    Public Function PinPhraseEnabled() As Boolean
        Return ((CInt(APL) And 2) = 2)
    End Function

    Public Function PinPassEnabled() As Boolean
        Return ((CInt(APL) And 4) = 4)
    End Function

    ''' <summary>
    ''' Returns the GUID of the global settings directory entry as text, for use as the user salt.
    ''' It returns an empty string when that entry is not found, in which case LoadUserFromAD keeps
    ''' the previous salt. Any directory error is written to the event log and rethrown as an
    ''' ApplicationException.
    ''' </summary>
    Private Function GetGlobalSaltFromAD() As String
        ' This function will retrieve the GlobalSettings Salt value from Active Directory

        Log.AddHeader2("GetGlobalSaltFromAD")

        Dim globalsettingsDirectoryEntry As DirectoryEntry
        Dim salt As String = String.Empty

        Try

            ' This code block needs to be in a thread lock to stop other threads altering the state during execution.
            SyncLock _lockUser

                Log.AddText("Get Global Settings Directory Entry", True)
                globalsettingsDirectoryEntry = ADGlobalSettingsReadOnly.GetGlobalSettingsDirectoryEntry
                If globalsettingsDirectoryEntry Is Nothing Then
                    Log.AddText("globalsettingsDirectoryEntry Is Nothing", True)
                Else
                    Log.AddText("Getting Salt from Guid", True)
                    ' Guid.ToString gives the standard hyphenated form, so every machine reading
                    ' the same directory entry derives the same salt text.
                    salt = globalsettingsDirectoryEntry.Guid.ToString
                End If

            End SyncLock

        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexAD, _
                String.Format("Unable to load GlobalSalt value.{0}{1}", vbCrLf, ex.Message), _
                EventLogEntryType.Error, 3857)
            Log.AddText(String.Format("Error: {0}", ex), True)
            Log.AddText("Throwing ApplicationException", True)
            Log.AddLineBlank()
            Throw New ApplicationException(String.Format("Unable to load GlobalSalt value.{0}{1}", vbCrLf, ex))
        End Try

        Log.AddText(String.Format("GlobalSalt: {0}", salt), True)
        Log.AddLineBlank()
        Return salt

    End Function

    ''' <summary>
    ''' Keeps only logins that fall inside the tolerance window, adds the new login message,
    ''' replaces the stored list with the result and saves it. Pruning on every call stops the list
    ''' from growing without bound.
    ''' </summary>
    Public Sub RecordValidLogin(ByVal loginMessage As String)

        Log.AddHeader1("RecordValidLogin")

        Log.AddText("Received values          loginMessage: " & loginMessage, True)

        Log.AddText("Fetching global settings from singleton.", True)
        Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings
        ' The window in minutes is ToleranceLevel times TolerancePeriod. A level of 3 and a period
        ' of 10 give 30 minutes.
        Dim toleranceTotal As Integer = globalSettings.ToleranceLevel * globalSettings.TolerancePeriod

        ' Create a collection to store logins within the tolerance period
        Dim validLogins As New List(Of String)
        Dim parsedLastLogin As Date

        If _lastLogins Is Nothing Then
            Log.AddText("LastLogins is Nothing", True)
        Else
            Log.AddText("LastLogins count: " & _lastLogins.Count, True)
        End If

        ' Check to see if any of the previous logins fall outside of the tolerance period and remove them if so
        For Each lastlogin In If(_lastLogins, New String() {})
            ' The loop treats a Nothing list as empty through the If operator. Empty entries are
            ' skipped, and they appear whenever the cached column was blank.
            If String.IsNullOrEmpty(lastlogin) Then
                Continue For
            End If
            Log.AddText("Processing lastLogin : " & lastlogin, True)
            ' Entries of any other length are dropped. Only yyyyMMddHHmm is parsed, with seconds
            ' set to zero. A 16-character entry that is not a valid date makes the Date
            ' constructor throw, and that exception leaves this method.
            If lastlogin.Length = 16 Then
                parsedLastLogin = New Date(Left(lastlogin, 4), Mid(lastlogin, 5, 2), Mid(lastlogin, 7, 2), Mid(lastlogin, 9, 2), Mid(lastlogin, 11, 2), 0)
                ' Math.Abs keeps entries up to the window on either side of now. With a 30-minute
                ' window, an entry 25 minutes old is kept and one 31 minutes old is dropped.
                ' Repeated entries are stored once.
                If (Math.Abs(DateDiff(DateInterval.Minute, parsedLastLogin, Date.UtcNow()))) <= toleranceTotal And Not validLogins.Contains(lastlogin) Then
                    validLogins.Add(lastlogin)
                End If
            End If
        Next

        ' If the last login message does not already exist in the collection, add it
        If Not validLogins.Contains(loginMessage) Then
            ' The new message is added whatever its format or age; only later calls apply the
            ' length and window rules to it.
            Log.AddText("Adding " & loginMessage & " to LastLogins.", True)
            validLogins.Add(loginMessage)
        End If

        ' Update the array
        Log.AddText("Updating LastLogins value.", True)
        ' The filtered list replaces the stored one completely, so entries dropped above are lost
        ' once Save writes the row.
        _lastLogins = validLogins.ToArray

        Log.AddText("Calling Save", True)
        Save()

        Log.AddLineBlank()

    End Sub

    ''' <summary>
    ''' Rewrites the offline YubiKey list, replacing the entry whose key matches updatedStorage with
    ''' its new state. Other well-formed entries are re-serialised unchanged and malformed ones are
    ''' dropped. An updatedStorage whose key matches no existing entry is not added.
    ''' </summary>
    Public Sub RecordYubiKeyOfflineLogin(ByVal updatedStorage As Yubikey.Offline.YubiKeyStorage)
        ' This method gets executed by the Desktop Logon Service, which then takes further security actions on the workstation level.

        Log.AddHeader1("RecordYubiKeyOfflineLogin")

        Dim updatedStorageCollection As New List(Of String)
        Dim existingYubiKeyStorage As Yubikey.Offline.YubiKeyStorage

        For Each storage In YubiKeyOfflineTokenIDs
            If String.IsNullOrEmpty(storage) Then
                Continue For
            End If
            If storage.Contains(",") = False Then
                Continue For
            End If
            existingYubiKeyStorage = New Yubikey.Offline.YubiKeyStorage(storage)
            ' Entries are matched by GetKey only. The stored text of every kept entry becomes
            ' whatever YubiKeyStorage.ToString produces.
            If existingYubiKeyStorage.GetKey = updatedStorage.GetKey Then
                Log.AddText(String.Format("Updating entry: {0}", existingYubiKeyStorage.GetKey()), True)
                updatedStorageCollection.Add(updatedStorage.ToString)
            Else
                Log.AddText(String.Format("Retaining entry: {0}", existingYubiKeyStorage.GetKey), True)
                updatedStorageCollection.Add(existingYubiKeyStorage.ToString)
            End If
        Next

        Log.AddText("Storing new array", True)
        _YubiKeyOfflineTokenIDs = updatedStorageCollection.ToArray()

        Log.AddText("Calling Save", True)
        Save()

        Log.AddLineBlank()

    End Sub

    ''' <summary>
    ''' Normalises the new grid pattern and stores only its salted hash, with the grid size and a
    ''' fresh creation date. It then clears the must-change flag and saves.
    ''' </summary>
    Public Sub PinGridUpdateMIPinCache(ByVal gridSize As Integer, ByVal MIP As String)

        Log.AddHeader1("PinGridUpdateMIPinCache")

        Log.AddText("Received Values        gridSize: " & gridSize.ToString, True)
        Log.AddText("                            MIP: " & Logfile.FormatPassword(MIP, "WinDLA"), True)

        ' Retrieve values from singleton
        Log.AddText("Fetching global settings from singleton.", True)
        Dim globalSettings As DLAGlobalSettings
        globalSettings = Singleton.Instance().GetGlobalSettings

        ' Remove any spaces from the new MIP
        MIP = MIP.Replace(" ", "")

        ' Remove the last comma if exists
        If MIP.EndsWith(",") Then
            ' Together with the space removal above, this makes equivalent inputs hash the same:
            ' "1, 5, 9," becomes "1,5,9". Only one trailing comma is removed.
            MIP = MIP.Remove(MIP.Length - 1, 1)
        End If

        ' Create hash of MIP
        Dim strEncodedMIP As String
        ' The hash uses this user's salt and the global hash level, so a change to either makes
        ' stored hashes stop matching new input.
        strEncodedMIP = Engine.GetMIPHash(MIP, UserSalt, globalSettings.PinGridHASHLevel, Log)

        Log.AddText("strEncodedMIP: " & strEncodedMIP, True)

        Log.AddText("Setting property values", True)
        _PinGridMatrixNumberOfSquares = gridSize
        _PinGridMIP = strEncodedMIP
        ' Now is local time, and PinGridMIPExpiryDate adds the maximum age to this value.
        _PinGridMIPCreationDate = Now()
        _PinGridMIPMustChange = False

        Log.AddText("Calling Save", True)
        Save()

        Log.AddLineBlank()

    End Sub

    ''' <summary>
    ''' Opens the cache file and gives every row with an empty UserSalt the supplied salt, leaving
    ''' rows that already have one alone, then writes the file back. It works on every row, not just
    ''' this user, and does nothing when the file cannot be opened.
    ''' </summary>
    <Obsolete("This method is designed to cater for upgrading v3.3 based user cache databases.")>
    Protected Friend Sub UpgradeUsersSalt(ByVal salt As String)

        Log.AddHeader2(String.Format("UpgradeUsersSalt (salt: {0})", salt))

        Dim dbOpened As Boolean = LoadXMLDatabase()
        Log.AddText(String.Format("userDbOpened: {0}", dbOpened), True)
        If dbOpened Then

            For Each dr As DataRow In _dt.Rows
                ' Position 4 of a row is the DirectPath column.
                Log.AddText(String.Format("Processing entry: {0}", dr.ItemArray.GetValue(4)), True)
                If String.IsNullOrEmpty(dr.Item("UserSalt").ToString) Then
                    Log.AddText("Updating UserSalt Value", True)
                    dr.Item("UserSalt") = salt
                Else
                    Log.AddText(String.Format("UserSalt Value already exists: {0}", dr.Item("UserSalt")), True)
                End If
            Next

            Log.AddText("Calling SaveXMLDatabase", True)
            Dim SavedDbResult As Boolean = SaveXMLDatabase()
            Log.AddText(String.Format("SavedDbResult: {0}", SavedDbResult), True)

        End If

        Log.AddText("UpgradeUserSalt Complete", True)
        Log.AddLineBlank()

    End Sub

    ''' <summary>
    ''' Builds the list of token seeds to verify against, but only when PinGrid with 2FA, or
    ''' PinPass, is enabled, and only for enabled tokens whose type carries a seed. With remote
    ''' seeding off, each token contributes two seeds: one plain and one combined with the
    ''' remote-seed hash. With it on, only the combined one is added. Two seeded tokens with
    ''' EnableRemoteSeed False therefore yield four entries.
    ''' </summary>
    Public Function GetTokenSeeds(ByVal AuthProvider As Fenrirex.Core.ApplicationProviderLibraries) As Byte()()

        Log.AddHeader1(String.Format("GetTokenSeeds (AuthProvider: {0})", AuthProvider))

        Dim results As New List(Of Byte())
        Dim tokenEnabled As Boolean
        Dim tokenType As TokenTypes
        Dim tokenSerial As String

        ' Computed once before the loop. It is empty when the user has no seed, and an error from
        ' the hash call is thrown out of this method before any seed is gathered.
        Dim rSeed As String = GetUserRemoteSeed()

        Log.AddText("pinGridEnabled: " & PinGridEnabled.ToString, True)
        Log.AddText("pinPhraseEnabled: " & PinPhraseEnabled.ToString, True)
        Log.AddText("pinPassEnabled: " & PinPassEnabled.ToString, True)
        Log.AddText("remoteSeed length: " & rSeed.Length.ToString, True)
        Log.AddText("EnableRemoteSeed: " & EnableRemoteSeed.ToString, True)

        ' Check to see if the PinGrid Library is enabled
        If (PinGridEnabled() And PinGridEnable2FA = True) Or PinPassEnabled() Then

            ' Loop through tokenIDs and retrieve seeds
            For Each tID As String In TokenIDs

                ' Process tokens data
                Log.AddText("tokenIDentry: " & tID, True)
                If String.IsNullOrEmpty(tID) Then
                    Continue For
                End If
                tID = tID.Replace(" ", "")
                ' The first field is converted through Integer to Boolean, so 0 means disabled and
                ' any other number means enabled.
                tokenEnabled = CInt(tID.Split(":")(0))
                tokenType = CInt(tID.Split(":")(1))
                If tokenEnabled = True AndAlso Token.TokenTypeHasSeed(tokenType) = True Then
                    tokenSerial = tID.Split(":")(2)
                    If EnableRemoteSeed = False Then
                        results.Add(Token.GetSeed(tokenType, tokenSerial, ""))
                    End If
                    results.Add(Token.GetSeed(tokenType, tokenSerial, rSeed))
                End If

            Next

        End If

        Log.AddText("Returning items: " & results.ToArray.Count.ToString, True)
        Log.AddLineBlank()
        Return results.ToArray

    End Function

    ''' <summary>
    ''' Returns the serials of enabled tokens of the requested type, in the order they appear in
    ''' TokenIDs. Empty strings and entries with any other field count are skipped.
    ''' </summary>
    Public Function GetEnabledDeviceIds(ByVal type As TokenTypes) As String()

        Log.AddHeader1("GetEnabledDeviceIds (type: " & type.ToString & ")")

        Dim newTokenIds As New List(Of String)
        Dim tokenEnabled As Boolean
        Dim tokenType As TokenTypes
        Dim tokenSerial As String

        Log.AddText("TokenIDs Count: " & TokenIDs.Count, True)
        For Each tID As String In TokenIDs

            ' Process tokens data
            Log.AddText("Processing token: " & tID, True)

            ' An entry that does not split into exactly three colon-separated fields is skipped.
            ' Stripping spaces afterwards cannot change that count.
            If tID.Split(":").Count <> 3 Then
                Log.AddText("Skipping invalid entry.", True)
                Continue For
            End If

            tID = tID.Replace(" ", "")
            tokenEnabled = CInt(tID.Split(":")(0))
            tokenType = CInt(tID.Split(":")(1))

            Log.AddText("tokenEnabled: " & tokenEnabled.ToString, True)
            Log.AddText("tokenType: " & tokenType.ToString, True)

            If tokenEnabled AndAlso tokenType = type Then
                tokenSerial = tID.Split(":")(2)
                newTokenIds.Add(tokenSerial)
            End If

        Next

        ' Return newTokenIds
        Log.AddText("Returning newTokenIds count: " & newTokenIds.Count, True)
        Log.AddLineBlank()

        Return newTokenIds.ToArray

    End Function

    ''' <summary>
    ''' Parses every usable offline YubiKey entry into a storage object. It applies the same empty
    ''' and no-comma filters as RecordYubiKeyOfflineLogin, so both methods see the same set of
    ''' entries.
    ''' </summary>
    Public Function GetYubiKeyOfflineTokens() As List(Of Yubikey.Offline.YubiKeyStorage)

        Log.AddHeader1("GetYubiKeyOfflineTokens")

        Dim yubiKeyOfflineTokens As New List(Of Yubikey.Offline.YubiKeyStorage)
        For Each storage In YubiKeyOfflineTokenIDs
            If String.IsNullOrEmpty(storage) Then
                Continue For
            End If
            If storage.Contains(",") = False Then
                Continue For
            End If
            Dim tokenStorage As New Yubikey.Offline.YubiKeyStorage(storage)
            Log.AddText(String.Format("Procesing entry: {0}", tokenStorage.GetKey), True)
            yubiKeyOfflineTokens.Add(tokenStorage)
        Next

        Log.AddText(String.Format("Returning offlineTokenValues count: {0}", yubiKeyOfflineTokens.Count), True)
        Log.AddLineBlank()

        Return yubiKeyOfflineTokens

    End Function

    ''' <summary>
    ''' Adds a failure timestamp in UTC and saves, unless the account is unknown or already locked
    ''' out. Skipping the record during a lockout matters because LockedOut measures the lockout
    ''' from the newest failure, so recording it would push the unlock time further out.
    ''' </summary>
    Public Sub RecordBadLogin()

        Log.AddHeader1("RecordBadLogin")

        If Not Exists Then
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "The user account " & ToString() & " does Not exist And a bad logon can Not be recorded.", EventLogEntryType.Warning, 2877)
            Log.AddText("User does Not exist, exiting sub.", True)
            Exit Sub
        End If

        ' LockedOut may itself prune or clear the bad logins and save before this branch runs.
        If LockedOut() Then
            Log.AddText("Currently Locked Out: True", True)
            Log.AddText("Not recording this entry", True)
        Else
            Log.AddText("Currently Locked Out: False", True)
            Log.AddText("Calling AppendBadLogins", True)
            AppendBadLogins(Date.UtcNow)
            Log.AddText("Calling Save", True)
            Save()
        End If

        Log.AddLineBlank()

    End Sub

    ''' <summary>
    ''' Decides whether the account is locked out from the stored failure times and the global
    ''' threshold, duration and reset settings. As a side effect it tidies the failure list and
    ''' saves whenever it changes it. Unknown accounts, a threshold of zero and an empty list all
    ''' give False.
    ''' </summary>
    Public Function LockedOut() As Boolean

        Log.AddHeader1("LockedOut")

        Log.AddText("Fetching global settings from singleton.", True)
        Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()
        Log.AddText("LockoutThreshold: " & globalSettings.LockoutThreshold.ToString, True)
        Log.AddText("LockoutReset: " & globalSettings.LockoutReset.ToString, True)
        Log.AddText("LockoutDuration: " & globalSettings.LockoutDuration.ToString, True)

        Dim isLockedOut As Boolean = False

        If Not Exists Then
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "The user account " & ToString() & " does Not exist And can Not be locked out.", EventLogEntryType.Warning, 2878)
            Log.AddText("User does Not exist And can Not be locked ou.", True)
        ElseIf globalSettings.LockoutThreshold = 0 Then

            ' Account lockout is disabled if lockoutThreshold is zero.
            Log.AddText("Account lockout have been disabled as LockoutThreshold Is 0.", True)

        ElseIf _BadLogins Is Nothing Then
            Log.AddText("BadLogings Is nothing", True)
        ElseIf _BadLogins.Count = 0 Then
            Log.AddText("BadLogings count: " & _BadLogins.Count.ToString, True)
        Else

            Log.AddText("BadLogings count: " & _BadLogins.Count.ToString, True)
            ' At or above the threshold the reset window is not applied. With LockoutDuration 0
            ' the account stays locked as far as this method goes; otherwise it stays locked until
            ' the duration has passed since the newest failure.
            If _BadLogins.Count >= globalSettings.LockoutThreshold Then

                ' The bad logon threshold has been reached.
                If globalSettings.LockoutDuration = 0 Then

                    ' The account needs to be unlocked by Administrative intervention
                    EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "The account " & ToString() & " has been locked out due to " & _BadLogins.Count.ToString & " bad login attempts And must be unlocked by an Administrator.", EventLogEntryType.Warning, 2882)
                    Log.AddText("Number of bad logons within the reset period has been reached. The account " & ToString() & " Is locked out due to " & _BadLogins.Count.ToString & " bad login attempts And must be unlocked by an Administrator.", True)
                    isLockedOut = True

                Else

                    ' The account will resolve after a certain period.
                    Dim lockedOutDateTime As Date = _BadLogins(_BadLogins.Count - 1)
                    ' The list is sorted ascending, so the last element is the newest failure.
                    Log.AddText("lockedOutDateTime: " & lockedOutDateTime.ToShortTimeString, True)

                    Dim lockedOutPeriod As Integer = DateDiff(DateInterval.Minute, lockedOutDateTime, Date.UtcNow)
                    Log.AddText("lockedOutPeriod: " & lockedOutPeriod.ToString, True)

                    ' With a 30-minute duration and a newest failure 10 minutes ago, 20 minutes
                    ' remain and the account is locked. Once 30 or more minutes have passed, the
                    ' value is zero or negative and the account unlocks.
                    Dim lockedOutRemaining As Integer = globalSettings.LockoutDuration - lockedOutPeriod
                    Log.AddText("lockedOutRemaining: " & lockedOutRemaining.ToString, True)
                    If lockedOutRemaining > 0 Then
                        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "The account " & ToString() & " has been locked out due to " & _BadLogins.Count.ToString & " bad login attempts." & vbCrLf & "The account with automatically unlock in " & lockedOutRemaining.ToString & " minutes.", EventLogEntryType.Warning, 2872)
                        Log.AddText("Number of bad logons within the reset period has been reached. The account " & ToString() & " Is locked out due to " & _BadLogins.Count.ToString & " bad login attempts." & vbCrLf & "The account with automatically unlock in " & lockedOutRemaining.ToString & " minutes.", True)
                        isLockedOut = True

                    Else
                        ' Reset lockout and clear bad logins
                        _BadLogins = Nothing
                        ' The whole list was cleared above, so after this unlock the next failure
                        ' starts counting from one again.
                        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "The account " & ToString() & " has been automatically unlocked.", EventLogEntryType.Information, 1875)
                        Log.AddText("The account " & ToString() & " has been automatically unlocked.", True)
                        Log.AddText("Calling Save.", True)
                        Save()

                    End If

                End If

                Log.AddText("LockoutThreshold: " & globalSettings.LockoutThreshold.ToString, True)

            Else

                ' Check to see if bad logins fall outside of the reset point and remove them if so
                Dim badLoginsWithinResetPeriod As New List(Of DateTime)
                ' Below the threshold, failures at least LockoutReset minutes old stop counting.
                ' With a 15-minute reset, a failure 20 minutes old is dropped, and so is one
                ' exactly 15 minutes old, because the test is strictly less-than.
                For Each badlogin As DateTime In _BadLogins
                    If DateDiff(DateInterval.Minute, badlogin, Date.UtcNow) < globalSettings.LockoutReset Then
                        badLoginsWithinResetPeriod.Add(badlogin)
                        Log.AddText("Retained existing valid entry: " & badlogin.ToString, True)
                    End If
                Next

                Log.AddText("badLoginsWithinResetPeriod Count: " & badLoginsWithinResetPeriod.Count.ToString, True)

                ' The counts differ only when something was dropped, so the file is rewritten only
                ' when the list actually shrank.
                If _BadLogins.Count <> badLoginsWithinResetPeriod.Count Then
                    _BadLogins = badLoginsWithinResetPeriod.ToArray
                    Log.AddText("Calling Save", True)
                    Save()
                End If

            End If

        End If

        Log.AddText("Returning " & isLockedOut.ToString, True)
        Log.AddLineBlank()
        Return isLockedOut

    End Function

    ''' <summary>
    ''' Reports whether the current local time falls inside the user's permitted logon hours. No
    ''' stored hours means always permitted. Any problem with the data, including a wrong length,
    ''' denies the logon and writes an error event.
    ''' </summary>
    Public Function IsValidLogonHours() As Boolean

        Log.AddHeader1("IsValidLogonHours")

        If _LogonHours Is Nothing Then
            Log.AddText("Returng: True", True)
            Log.AddLineBlank()
            Return True
        End If

        Try

            ' Confirm we have the required 21 byte values.
            If _LogonHours.Length <> 21 Then
                Throw New ApplicationException("Invalid data found for AD Logon Times. The format must be a byte array of 21 elements.")
            End If

            ' The byte index is the day number (Sunday 0 through Saturday 6) times three, plus the
            ' eight-hour block of the day. Monday at 10:00 selects index 4, and Saturday at 23:00
            ' selects index 20.
            Dim hour As Integer
            Dim currentDay As DayOfWeek = Now.DayOfWeek
            Dim currentHour As Integer = Now.Hour
            Select Case currentDay
                Case DayOfWeek.Sunday
                    Select Case currentHour
                        Case Is < 8
                            hour = 0
                        Case Is < 16
                            hour = 1
                        Case Is < 24
                            hour = 2
                    End Select
                Case DayOfWeek.Monday
                    Select Case currentHour
                        Case Is < 8
                            hour = 3
                        Case Is < 16
                            hour = 4
                        Case Is < 24
                            hour = 5
                    End Select
                Case DayOfWeek.Tuesday
                    Select Case currentHour
                        Case Is < 8
                            hour = 6
                        Case Is < 16
                            hour = 7
                        Case Is < 24
                            hour = 8
                    End Select
                Case DayOfWeek.Wednesday
                    Select Case currentHour
                        Case Is < 8
                            hour = 9
                        Case Is < 16
                            hour = 10
                        Case Is < 24
                            hour = 11
                    End Select
                Case DayOfWeek.Thursday
                    Select Case currentHour
                        Case Is < 8
                            hour = 12
                        Case Is < 16
                            hour = 13
                        Case Is < 24
                            hour = 14
                    End Select
                Case DayOfWeek.Friday
                    Select Case currentHour
                        Case Is < 8
                            hour = 15
                        Case Is < 16
                            hour = 16
                        Case Is < 24
                            hour = 17
                    End Select
                Case DayOfWeek.Saturday
                    Select Case currentHour
                        Case Is < 8
                            hour = 18
                        Case Is < 16
                            hour = 19
                        Case Is < 24
                            hour = 20
                    End Select
            End Select
            ' The byte is widened to Integer so the additions below can go past 255 without
            ' overflow.
            Dim hourValue As Integer = Convert.ToInt32(_LogonHours(hour))
            If hourValue > 255 Or hourValue < 0 Then
                Throw New ApplicationException("Invalid Logon Time value of " & hourValue.ToString & " at position " & hour.ToString & ". Values should be between 0 And 255.")
            End If

            ' Calculate bits
            Dim hr0 As Boolean
            Dim m As Boolean
            Dim t As Boolean
            Dim w As Boolean
            Dim th As Boolean
            Dim f As Boolean
            Dim s As Boolean
            Dim su As Boolean

            ' Each step tests one bit, from bit 7 down to bit 0, by comparing against a threshold
            ' that assumes all higher bits are already on. When the bit is clear it forces it on
            ' and marks the flag True, so a flag is True exactly when its bit is 0. For a byte of
            ' 4 only bit 2 is set, so t stays False and every other flag becomes True.
            If hourValue < 128 Then hourValue += 128 : su = True
            If hourValue < 192 Then hourValue += 64 : s = True
            If hourValue < 224 Then hourValue += 32 : f = True
            If hourValue < 240 Then hourValue += 16 : th = True
            If hourValue < 248 Then hourValue += 8 : w = True
            If hourValue < 252 Then hourValue += 4 : t = True
            If hourValue < 254 Then hourValue += 2 : m = True
            If hourValue < 255 Then hourValue += 1 : hr0 = True

            ' Check to see if user has access to logon at current time
            Select Case currentHour
                ' The hour within the eight-hour block picks the bit: hours 0, 8 and 16 use bit 0,
                ' and hours 7, 15 and 23 use bit 7. A clear bit means the hour is not permitted.
                ' In the example, Monday at 10:00 reads bit 2 of byte 4, which is set, so the
                ' logon is allowed.
                Case 0, 8, 16
                    If hr0 Then Return False
                Case 1, 9, 17
                    If m Then Return False
                Case 2, 10, 18
                    If t Then Return False
                Case 3, 11, 19
                    If w Then Return False
                Case 4, 12, 20
                    If th Then Return False
                Case 5, 13, 21
                    If f Then Return False
                Case 6, 14, 22
                    If s Then Return False
                Case 7, 15, 23
                    If su Then Return False
            End Select

            Log.AddText("Returng: True", True)
            Log.AddLineBlank()
            Return True

        Catch ex As Exception
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "An error occurred while checking the Active Directory logon hours for " & ToString() & "." & ex.Message, EventLogEntryType.Error, 3885)
            Log.AddText("Returng: False", True)
            Log.AddLineBlank()
            Return False
        End Try

    End Function

#End Region

#Region "Data Functions"

    ''' <summary>
    ''' Fills the object for the account given at construction. With offline logons off, it reads
    ''' the user straight from Active Directory or the web API and never from the cache. With them
    ''' on, it opens the cache, reads the matching row and refreshes from the directory when no row
    ''' is found. When no account was given it only starts a background refresh of the whole cache,
    ''' and it loads nothing while global settings are unavailable.
    ''' </summary>
    Public Sub Load()

        Log.AddHeader1("User Load")

        Log.AddText("DirectPath: " & DirectPath, True)
        Log.AddText("UPN: " & UPN, True)
        Log.AddText("AccountName: " & AccountName, True)
        Log.AddText("Domain: " & Realm, True)

        ' An account counts as provided when the name, UPN or LDAP path was set; a realm alone is
        ' not enough.
        Dim accountProvided As Boolean = (Not String.IsNullOrEmpty(AccountName)) OrElse (Not String.IsNullOrEmpty(UPN)) OrElse (Not String.IsNullOrEmpty(DirectPath))

        If accountProvided Then
            Log.AddText(String.Format("Using Account: {0}", ToString), True)
        Else
            Log.AddText("An Account has Not been specified in the New.", True)
        End If

        ' NewCommon only checks that the folder value is non-empty. This also checks that the
        ' folder exists, and turns off offline use for this object when it does not.
        If String.IsNullOrEmpty(_programFolder) OrElse Not System.IO.Directory.Exists(_programFolder) Then
            Log.AddText("The Program Folder folder does Not exist Or cannot be accessed: " & _programFolder, True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "The Program Folder folder does Not exist Or cannot be accessed: " & _programFolder & vbCrLf & "Offline logons have been temporarily disabled.", EventLogEntryType.Error, 3881)
            _disableOfflineLogons = True
        End If

        ' Check to see if global settings are available
        Log.AddText("Fetching global settings from singleton.", True)
        ' Without global settings the method leaves with Loaded False and skips both the cache
        ' deletion and the background refresh below.
        If Singleton.Instance().GetGlobalSettings.Loaded Then

            Log.AddText("Global Settings Loaded", True)

            If accountProvided Then

                ' Get current server status
                Dim currentStatus = Singleton.Instance().GetAuthenticationServerStatus
                Log.AddText(String.Format("currentStatus: {0}", currentStatus), True)

                Log.AddText(String.Format("disableOfflineLogons: {0}", _disableOfflineLogons), True)
                If _disableOfflineLogons Then

                    ' Offline with no cache there is no source to load from, so the user stays
                    ' unloaded.
                    If currentStatus = AuthenticationServerStatus.OfflineAuthentication Then

                        Log.AddText("Working Offline with no cache. Unable to load user.", True)

                    Else

                        ' With legacy servers the user can only be read from the local Active
                        ' Directory. Through a legacy remote server there is no user source, so
                        ' the user stays unloaded.
                        If _desktopLoginAgentPolicy.UseLegacyFenrirexServers Then

                            If currentStatus = AuthenticationServerStatus.LocalActiveDirectoryRuntime Then
                                ' We are working directly with ADUserReadOnly
                                Log.AddText("Calling LoadUserFromAD", True)
                                LoadUserFromAD()

                            ElseIf currentStatus = AuthenticationServerStatus.RemoteWebApiRuntime Then
                                Log.AddText("Using Legacy Fenrirex External Access Server with no cache. Unable to load user.", True)
                            End If

                        Else

                            Log.AddText("Calling LoadUserFromWebAPI", True)
                            ' The asynchronous web call is waited on synchronously.
                            ' GetAwaiter.GetResult rethrows the original exception rather than an
                            ' AggregateException, so errors from it leave Load directly.
                            LoadUserFromWebAPI.GetAwaiter.GetResult()

                        End If

                        Log.AddText("User loaded: " & Loaded.ToString, True)
                        Log.AddText("User exists: " & Exists.ToString, True)

                    End If

                Else

                    Log.AddText("Calling LoadXMLDatabase", True)
                    Dim dbOpened As Boolean = LoadXMLDatabase()
                    Log.AddText("dbOpened: " & dbOpened.ToString, True)
                    ' A False result means the file was missing, unreadable or deleted as corrupt.
                    ' LoadXMLDatabase has already replaced _ds and _dt with empty objects, so the
                    ' schema is built on those.
                    If dbOpened Then

                        ' Load the user from the cache
                        Log.AddText("Calling LoadUserFromCache", True)
                        LoadUserFromCache()

                    Else

                        ' Create the database structure

                        Log.AddText("Calling CreateNewDBschema", True)
                        CreateNewDBschema()

                    End If

                    Log.AddText("User Loaded: " & Loaded.ToString, True)

                    If Loaded Then
                        ' A cached user is refreshed from the directory anyway when policy forbids
                        ' offline device-less OTP while such a provider is configured. Under that
                        ' policy UpdateUserInDB leaves the seed out of the cache, so the row read
                        ' here carries none.
                        If (_desktopLoginAgentPolicy.DisableOfflineDevicelessOtpAuth) AndAlso (_desktopLoginAgentPolicy.DevicelessOtpAuthProvider <> DevicelessOtpAuthProviders.Off) Then
                            Log.AddText("This system Is configured to use " & CType(_desktopLoginAgentPolicy.DevicelessOtpAuthProvider, DevicelessOtpAuthProviders).ToString() & " for device-less OTP authentication however offline device-less OTP authentication has been disabled by Group Policy.", True)
                            Log.AddText("Calling UpdateCacheEntryFromDirectory()", True)
                            UpdateCacheEntryFromDirectory()
                            ' Offline, UpdateCacheEntryFromDirectory returns without loading, so
                            ' only this information event records the situation.
                            If currentStatus = AuthenticationServerStatus.OfflineAuthentication Then
                                EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", _
                                                    String.Format("The user account {0} was found In the user cache but the system policy has disabled device-less OTP logins When working offline.", Me), _
                                                    EventLogEntryType.Information, 1884) ' Information - None
                            End If
                        End If
                    Else
                        ' The user is not in the cache. This tries the directory or web API and,
                        ' on success, adds the user to the cache; offline, the warning below is
                        ' all that happens.
                        Log.AddText("Calling UpdateCacheEntryFromDirectory()", True)
                        UpdateCacheEntryFromDirectory()
                        If currentStatus = AuthenticationServerStatus.OfflineAuthentication Then
                            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", _
                                                String.Format("The user account {0} was Not found In the user cache And an Authentication Server Is currently unavailable.", Me), _
                                                EventLogEntryType.Warning, 2876)
                        End If
                    End If

                End If

            End If

        Else

            ' Global Settings could not be loaded. The primary reason is that the domain hasn't been contactable.
            _Loaded = False
            Log.AddText("Global Settings still Not loaded. Can't load user either.", True)
            Log.AddLineBlank()
            Exit Sub

        End If

        ' With offline logons off, any cache file left from earlier is removed, so cached user
        ' data is not kept on disk against policy. A failure to delete is only reported.
        If _disableOfflineLogons Then

            ' All existing cached user data will be removed
            If File.Exists(_dbFilePath) Then
                Try
                    File.Delete(_dbFilePath)
                    Log.AddText("The User cache database has been removed based on policy.", True)
                    EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "The User cache database has been removed based on policy.", EventLogEntryType.Information, 1878)
                Catch ex As Exception
                    Log.AddText("Error: " & ex.Message, True)
                    EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "An error occurred trying to remove the User cache database: " & ex.Message, EventLogEntryType.Error, 3882)
                End Try
            End If

        ElseIf Not accountProvided Then

            ' Only the parameterless form reaches this branch. The refresh runs on a thread-pool
            ' task that is not awaited, so Load returns before the refresh finishes.
            Log.AddText("Executing UpdateGlobalSettingsAndUserCacheFromAD on a seperate thread.", True)
            Task.Run(Sub()
                         UpdateGlobalSettingsAndUserCacheFromDirectory()
                     End Sub)

        End If

        Log.AddText("Loaded: " & _Loaded.ToString, True)
        Log.AddText("Load complete.", True)
        Log.AddLineBlank()

    End Sub

    ''' <summary>
    ''' Encrypts the plain-text AD password with the agent certificate, stores the ciphertext for
    ''' offline use, and saves. An empty password, a disabled vault, a user that cannot be loaded,
    ''' or any encryption error sets the field to an empty string instead, which clears a previously
    ''' vaulted password.
    ''' </summary>
    Public Sub SetOfflineVaultAdPassword(ByVal plainTextPassword As String)

        Log.AddHeader1("SetOfflineVaultAdPassword")

        Log.AddText("                       password: " & Logfile.FormatPassword(plainTextPassword, "WinDLA"), True)

        If String.IsNullOrEmpty(plainTextPassword) Then

            Log.AddText("Setting an empty password", True)
            _EncryptedADpassword = String.Empty

        Else

            ' Retrieve values from singleton
            Log.AddText("Fetching global settings from singleton.", True)
            Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings

            Log.AddText("Password Vault Enabled: " & globalSettings.PasswordVaultEnabled.ToString, True)

            ' Check if the password vault feature is enabled
            If globalSettings.PasswordVaultEnabled = True Then

                Log.AddText("User Loaded: " & Loaded.ToString, True)

                ' The password can only be saved against a cached row, so an unloaded object first
                ' tries to load itself from the cache.
                If Loaded = False Then
                    ' Load the user from the database

                    Log.AddText("Calling LoadXMLDatabase", True)
                    Dim DBopened As Boolean = LoadXMLDatabase()
                    Log.AddText("dbOpened: " & DBopened.ToString, True)

                    If DBopened Then

                        ' Load the user from the cache
                        Log.AddText("Calling LoadUserFromCache", True)
                        LoadUserFromCache()

                    End If

                    Log.AddText("User Loaded: " & Loaded.ToString, True)

                End If

                If Loaded = True Then
                    ' Encrypt the password

                    Try

                        Using certCrypto As New AsymmetricCrypto()

                            Log.AddText("Loading Desktop Logon Agent Certificate", True)
                            ' The certificate comes from the configured trusted root chain when
                            ' global settings carry one, and otherwise from the friendly name.
                            ' GetADpassword and LoadUserFromWebAPI choose it the same way, so all
                            ' three use the same key pair.
                            If String.IsNullOrEmpty(globalSettings.FenrirexServerTrustedRootCertificate) Then
                                certCrypto.FromFriendlyName(FenrirexDesktopLogonAgentCert)
                            Else
                                certCrypto.FromBase64RootCertChain(globalSettings.FenrirexServerTrustedRootCertificate)
                            End If

                            Log.AddText("Encrypting password", True)
                            _EncryptedADpassword = certCrypto.EncryptString(plainTextPassword)
                            Log.AddText("Encrypted password: " & _EncryptedADpassword, True)

                        End Using

                    Catch ex As Exception
                        Log.AddText("Error: " & ex.Message, True)
                        ' An encryption failure stores an empty value, which GetADpassword and
                        ' LoadUserFromCache treat as no vaulted password.
                        _EncryptedADpassword = String.Empty
                    End Try

                Else

                    ' User could not be loaded
                    _EncryptedADpassword = String.Empty

                End If

            Else

                ' The password vault is disabled
                _EncryptedADpassword = String.Empty

            End If

        End If

        Log.AddText("Calling Save", True)
        ' Save runs on every path, including those that cleared the ciphertext. It only writes a
        ' row when the user is loaded and has a seed.
        Save()

        Log.AddLineBlank()

    End Sub

    ''' <summary>
    ''' Overwrites this object's fields with a fresh copy from the directory or web API and, when
    ''' that load succeeds, writes it to the cache. Offline it does nothing, and with legacy servers
    ''' it can only use the local Active Directory.
    ''' </summary>
    Public Sub UpdateCacheEntryFromDirectory()

        Log.AddHeader1("UpdateCacheEntryFromDirectory")

        ' Get current server status
        Dim currentStatus = Singleton.Instance().GetAuthenticationServerStatus
        Log.AddText(String.Format("currentStatus: {0}", currentStatus), True)

        If currentStatus = AuthenticationServerStatus.OfflineAuthentication Then

            Log.AddText("Working Offline", True)
            Log.AddText("Unable to update cache when offline", True)

        Else

            If _desktopLoginAgentPolicy.UseLegacyFenrirexServers Then

                If currentStatus = AuthenticationServerStatus.LocalActiveDirectoryRuntime Then
                    Log.AddText("Calling LoadUserFromAD", True)
                    LoadUserFromAD()

                ElseIf currentStatus = AuthenticationServerStatus.RemoteWebApiRuntime Then
                    Log.AddText("Using Legacy Fenrirex External Access Server with no cache. Unable to load user.", True)
                End If
            Else
                Log.AddText("Calling LoadUserFromWebAPI", True)
                LoadUserFromWebAPI.GetAwaiter.GetResult()
            End If

            Log.AddText("User loaded: " & Loaded.ToString, True)
            Log.AddText("User exists: " & Exists.ToString, True)

            ' A failed load leaves Loaded False, so the existing cache row is not replaced.
            If Loaded Then
                Log.AddText("Calling Save", True)
                Save()
            End If

        End If

        Log.AddLineBlank()

    End Sub

    ''' <summary>
    ''' Decrypts the vaulted password with the agent certificate. An empty ciphertext or any failure
    ''' gives an empty string, so callers cannot tell a missing password from one that could not be
    ''' decrypted.
    ''' </summary>
    Public Function GetADpassword() As String

        Log.AddHeader1("GetADpassword")

        Dim result As String = String.Empty

        Log.AddText("OfflineVaultPassword: " & EncryptedADpassword, True)
        If String.IsNullOrEmpty(EncryptedADpassword) Then
            Log.AddText("Returning empty string", True)
        Else

            Try

                ' Retrieve values from singleton
                Log.AddText("Fetching global settings from singleton.", True)
                Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings

                Log.AddText("Attempting to decrypt password from Offline Vault", True)

                Using certCrypto As New AsymmetricCrypto()

                    Log.AddText("Loading Desktop Logon Agent Certificate", True)
                    If String.IsNullOrEmpty(globalSettings.FenrirexServerTrustedRootCertificate) Then
                        certCrypto.FromFriendlyName(FenrirexDesktopLogonAgentCert)
                    Else
                        certCrypto.FromBase64RootCertChain(globalSettings.FenrirexServerTrustedRootCertificate)
                    End If

                    Log.AddText("Reload Certificate From Store", True)
                    certCrypto.ReloadCertificateFromStore()

                    Log.AddText("Decrypting password", True)
                    result = certCrypto.DecryptString(EncryptedADpassword)

                End Using

            Catch ex As Exception
                Log.AddText("Error: " & ex.Message, True)
            End Try

        End If

        Log.AddLineBlank()
        Return result

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Writes this user into the in-memory table, then writes the whole table to disk. If updating
    ''' the row throws, every table is discarded, a fresh empty schema is built and the update is
    ''' tried once more. In that case the file written afterwards holds only this user.
    ''' </summary>
    Private Sub Save()

        Log.AddHeader2("User Save")

        If _disableOfflineLogons = False Then

            Log.AddText("Calling UpdateUserInDB", True)
            Try

                UpdateUserInDB()

            Catch ex As Exception

                ' Remove any remaining tables from the database
                _ds.Tables.Clear()

                ' Create the database structure
                _dt = New DataTable

                Log.AddText("Calling CreateNewDBschema", True)
                CreateNewDBschema()

                Try

                    Log.AddText("Calling UpdateUserInDB again", True)
                    ' A second failure is only logged. The file is still written below with
                    ' whatever the rebuilt table holds.
                    UpdateUserInDB()

                Catch exc As Exception
                    Log.AddText("Error during UpdateUserInDB: " & exc.Message, True)
                End Try

            End Try

            Log.AddText("Calling SaveXMLDatabase", True)
            ' The file is written even when no row was changed, for example when the user has no
            ' seed.
            SaveXMLDatabase()

        End If

        Log.AddLineBlank()

    End Sub

    ''' <summary>
    ''' Returns the remote-seed hash of this user's seed, which GetTokenSeeds combines with each
    ''' token seed. An empty seed gives an empty string, and a failure of the hash call becomes an
    ''' ApplicationException.
    ''' </summary>
    Private Function GetUserRemoteSeed() As String

        Log.AddHeader2("GetUserRemoteSeed")

        ' Check to see if we have fetched a UserSeed from Active Directory
        If String.IsNullOrEmpty(UserSeed) Then
            Log.AddText("Error: UserSeed is Null or Empty", True)
            Log.AddLineBlank()
            Return String.Empty
        End If

        ' Retrieve the hash from the current server
        Dim strHashPattern As String
        Try
            strHashPattern = SymmetricCrypto.GetRemoteSeedHash(UserSeed)
        Catch ex As Exception
            Log.AddText("Error: " & ex.Message, True)
            Log.AddLineBlank()
            Throw New ApplicationException("Unable to generate a remote seed. " & ex.Message)
        End Try

        Log.AddText("hashPattern length: " & strHashPattern.Length.ToString, True)
        Log.AddLineBlank()

        Return strHashPattern

    End Function

    ''' <summary>
    ''' Combines the cached last-login list with the one just read. Existing entries are kept as
    ''' they are, including any duplicates or empty strings. New non-empty entries are appended if
    ''' not already present, and Nothing on both sides gives an empty array.
    ''' </summary>
    Private Function MergeLastLogins(ByVal existingLastLogins As String(), ByVal newLastLogins As String()) As String()

        Log.AddHeader2("MergeLastLogins")

        Dim resultCollection As New List(Of String)
        Dim index As Integer

        ' Get existing LastLogins
        If existingLastLogins Is Nothing Then
            Log.AddText("existingLastLogins is Nothing", True)
        Else
            index = 0
            For Each lastlogin In existingLastLogins
                index = index + 1
                Log.AddText("existingLastLogins " & index & ": " & lastlogin, True)
            Next

            resultCollection.AddRange(existingLastLogins)
            Log.AddText("resultCollection count: " & resultCollection.Count, True)
        End If

        ' Add new LastLogins
        If newLastLogins Is Nothing Then
            Log.AddText("newLastLogins is Nothing", True)
        Else

            index = 0
            For Each lastlogin In newLastLogins
                index = index + 1
                Log.AddText("newLastLogins " & index & ": " & lastlogin, True)
            Next

            For Each lastlogin In newLastLogins
                If String.IsNullOrEmpty(lastlogin) Then
                    Continue For
                End If
                ' Contains compares whole strings, so the same timestamp arriving from both
                ' sources is kept once.
                If Not resultCollection.Contains(lastlogin) Then
                    Log.AddText("Adding newLastLogins entry : " & lastlogin, True)
                    resultCollection.Add(lastlogin)
                End If
            Next
            Log.AddText("resultCollection count after newLastLogins: " & resultCollection.Count, True)

        End If

        ' Remove any Win95 default entries created with a poorly configured LastLogon field in AD.
        If resultCollection.Contains("1970010100000000") Then
            Log.AddText("Removing 1970010100000000 entry...", True)
            ' List.Remove deletes only the first occurrence, so a second copy of this entry
            ' already in the existing list would remain.
            resultCollection.Remove("1970010100000000")
        End If

        index = 0
        For Each lastLogin In resultCollection
            index = index + 1
            Log.AddText("resultCollection " & index & ": " & lastLogin, True)
        Next

        Log.AddText("Returning array size: " & resultCollection.Count, True)
        Log.AddLineBlank()

        Return resultCollection.ToArray

    End Function

    ''' <summary>
    ''' Brings a table read from an older cache file up to the current columns. New columns are
    ''' appended at the end of the table, and existing rows get DBNull in each new column unless a
    ''' value is migrated into it.
    ''' </summary>
    Private Sub UpdateDBschema()

        Log.AddHeader2("UpdateDBschema")

        Log.AddText("dt is Nothing: " & (_dt Is Nothing).ToString, True)

        ' Without a table there is nothing to migrate; callers that need one create it through
        ' LoadXMLDatabase or CreateNewDBschema.
        If _dt IsNot Nothing Then

            ' Do not execute any new changes to the database until it is confirmed that there are no active loads underway.
            SyncLock _lockUser

                ' The new column must be filled before the two older columns are removed below,
                ' because its value is the OR of those two. Reversing the order would lose the old
                ' settings.
                If Not _dt.Columns.Contains("EnableRemoteSeed") Then

                    ' Populate the new value with values for PinGridRequireRemoteSeed and PinPassRequireRemoteSeed policy settings.
                    _dt.Columns.Add(New DataColumn("EnableRemoteSeed", System.Type.GetType("System.Boolean")))
                    Log.AddText("Added column: EnableRemoteSeed", True)
                    For Each dr As DataRow In _dt.Rows
                        ' A row with either old flag set gets True.
                        dr.Item("EnableRemoteSeed") = CBool(dr("PinGridRequireRemoteSeed")) Or CBool(dr("PinPassRequireRemoteSeed"))
                        Log.AddText("Migrated EnableRemoteSeed value for account """ & dr("AccountName").ToString & """: " & dr.Item("EnableRemoteSeed").ToString, True)
                    Next

                End If

                If _dt.Columns.Contains("PinGridRequireRemoteSeed") Then
                    _dt.Columns.Remove("PinGridRequireRemoteSeed")
                    Log.AddText("Removed column: PinGridRequireRemoteSeed", True)
                End If

                If _dt.Columns.Contains("PinPassRequireRemoteSeed") Then
                    _dt.Columns.Remove("PinPassRequireRemoteSeed")
                    Log.AddText("Removed column: PinPassRequireRemoteSeed", True)
                End If

                ' Columns added here without migration start as DBNull. LoadUserFromCache reads
                ' the string ones as empty strings through ToString.
                If Not _dt.Columns.Contains("YubiKeyOfflineTokenIDs") Then
                    _dt.Columns.Add(New DataColumn("YubiKeyOfflineTokenIDs", System.Type.GetType("System.String")))
                End If

                If Not _dt.Columns.Contains("UserSalt") Then
                    _dt.Columns.Add(New DataColumn("UserSalt", System.Type.GetType("System.String")))
                End If

                If Not _dt.Columns.Contains("LastLogins") Then
                    _dt.Columns.Add(New DataColumn("LastLogins", System.Type.GetType("System.String")))
                    Log.AddText("Added column: LastLogins", True)
                End If

                If _dt.Columns.Contains("PinGridLastLogins") Then
                    _dt.Columns.Remove("PinGridLastLogins")
                    Log.AddText("Removed column: PinGridLastLogins", True)
                End If

                If _dt.Columns.Contains("PinPhraseLastLogins") Then
                    _dt.Columns.Remove("PinPhraseLastLogins")
                    Log.AddText("Removed column: PinPhraseLastLogins", True)
                End If

                If _dt.Columns.Contains("PinPassLastLogins") Then
                    _dt.Columns.Remove("PinPassLastLogins")
                    Log.AddText("Removed column: PinPassLastLogins", True)
                End If

                If _dt.Columns.Contains("PinGridPIN") Then
                    _dt.Columns.Remove("PinGridPIN")
                    Log.AddText("Removed column: PinGridPIN", True)
                End If

                If Not _dt.Columns.Contains("LogonHours") Then
                    _dt.Columns.Add(New DataColumn("LogonHours", System.Type.GetType("System.String")))
                    Log.AddText("Added column: LogonHours", True)
                End If

                If Not _dt.Columns.Contains("EncryptedADpassword") Then
                    _dt.Columns.Add(New DataColumn("EncryptedADpassword", System.Type.GetType("System.String")))
                    Log.AddText("Added column: EncryptedADpassword", True)
                End If

            End SyncLock

        End If

        Log.AddLineBlank()

    End Sub

    ''' <summary>
    ''' Adds the full column set to _dt, names the table and adds it to _ds. The order matters
    ''' because other methods read rows by position: 0 account name, 1 UPN, 4 DirectPath, 5 realm.
    ''' _dt and _ds must already exist, and _dt must not already have these columns, because adding
    ''' a duplicate name throws.
    ''' </summary>
    Private Sub CreateNewDBschema()

        Log.AddHeader2("CreateNewDBschema")

        _dt.Columns.Add(New DataColumn("AccountName", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("UPN", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("FirstName", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("LastName", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("DirectPath", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("Realm", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("Exists", System.Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("Enabled", System.Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("ApplicationProviders", System.Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("BadLogins", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("ValidFrom", System.Type.GetType("System.DateTime")))
        _dt.Columns.Add(New DataColumn("ValidTo", System.Type.GetType("System.DateTime")))
        _dt.Columns.Add(New DataColumn("TokenIDs", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("YubiKeyOfflineTokenIDs", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("UserSeed", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("UserSalt", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("EnableRemoteSeed", System.Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("LogonHours", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("EncryptedADpassword", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("LastLogins", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("PinGridMIP", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("PinGridMIPCreationDate", System.Type.GetType("System.DateTime")))
        _dt.Columns.Add(New DataColumn("PinGridMatrixNumberOfSquares", System.Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("PinGridMIPMustChange", System.Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinGridMIPNeverExpires", System.Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinGridRequire2FA", System.Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinGridEnable2FA", System.Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinGridDelivery", System.Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("PinGridQueueType", System.Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("PinPhraseAnswersMustChange", System.Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinPhraseCodeLength", System.Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("PinPhraseRequire2FA", System.Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinPhraseEnable2FA", System.Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinPhraseAnswers", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("PinPhraseDelivery", System.Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("PinPhraseQueueType", System.Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("PinPassPIN", System.Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("PinPassPINMustChange", System.Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinPassCodeLength", System.Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("PinPassPINisADpassword", System.Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinPassDelivery", System.Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("PinPassQueueType", System.Type.GetType("System.Int32")))

        ' LoadXMLDatabase accepts a file only if its decrypted text contains this table name.
        _dt.TableName = "FenrirexWinDLA-Data"

        _ds.DataSetName = "FenrirexWinDLA-Schema"
        _ds.Tables.Add(_dt)

        Log.AddText("Done.", True)
        Log.AddLineBlank()

    End Sub

    ''' <summary>
    ''' Replaces this user's row in the in-memory table with the current field values, creating or
    ''' migrating the table first. Nothing is written when the user is not loaded or has no seed. An
    ''' error while building the row is logged and swallowed before the old row is touched.
    ''' </summary>
    Private Sub UpdateUserInDB()

        Log.AddHeader2("UpdateUserInDB")

        ' These activities must not be executed on the same thread while it's still executing.
        SyncLock _lockUser

            ' On first use the table is loaded from disk, or built empty when there is no usable
            ' file; otherwise the existing table is migrated.
            If _dt Is Nothing Then

                ' Clear the contents of the database file
                Log.AddText("dt is Nothing", True)
                If Not LoadXMLDatabase() Then
                    Log.AddText("Calling CreateNewDBschema", True)
                    CreateNewDBschema()
                End If

            Else
                UpdateDBschema()
            End If

            Log.AddText("Loaded: " & Loaded.ToString, True)
            If Loaded Then

                ' A user without a seed is never written to the cache; only this warning is
                ' logged.
                If String.IsNullOrEmpty(UserSeed) Then

                    Log.AddText("Warning: User NOT added to cache DB as the account does not have a seed.", True)

                Else

                    Try

                        Log.AddText("Creating new Data Row...", True)
                        ' NewRow creates a detached row with this table's columns; it joins the
                        ' table only at the Add below.
                        Dim dr As DataRow = _dt.NewRow()
                        Log.AddText("New Data Row created.", True)

                        Log.AddText("Storing AccountName: " & AccountName, True)
                        dr.Item("AccountName") = AccountName

                        Log.AddText("Storing UPN: " & UPN, True)
                        dr.Item("UPN") = UPN

                        Log.AddText("Storing FirstName: " & FirstName, True)
                        dr.Item("FirstName") = FirstName

                        Log.AddText("Storing LastName: " & LastName, True)
                        dr.Item("LastName") = LastName

                        Log.AddText("Storing DirectPath: " & DirectPath, True)
                        ' The path is stored with any DNS server part stripped, and stored paths
                        ' are stripped again before the comparison below.
                        dr.Item("DirectPath") = ActiveDirectoryTools.RemoveDNSFromLDAPPath(DirectPath)

                        Log.AddText("Storing Realm: " & Realm, True)
                        dr.Item("Realm") = Realm

                        Log.AddText("Storing Exists: " & Exists, True)
                        dr.Item("Exists") = Exists

                        Log.AddText("Storing Enabled: " & Enabled, True)
                        dr.Item("Enabled") = Enabled

                        Log.AddText("Storing APL: " & CInt(APL), True)
                        ' The enum is stored as its integer value in the Int32 column, and
                        ' LoadUserFromCache casts it back.
                        dr.Item("ApplicationProviders") = APL

                        If BadLogins IsNot Nothing Then
                            Log.AddText("BadLogins Length: " & BadLogins.Length, True)
                        End If
                        ' Dates go through the Date() overload of ArrayToString, which writes each
                        ' one with its time to the second, so LockedOut can later measure minutes
                        ' from them.
                        dr.Item("BadLogins") = ArrayToString(BadLogins)

                        Log.AddText("Storing ValidFrom: " & ValidFrom, True)
                        dr.Item("ValidFrom") = ValidFrom

                        Log.AddText("Storing ValidTo: " & ValidTo, True)
                        dr.Item("ValidTo") = ValidTo

                        Log.AddText("Storing TokenIDs: " & ArrayToString(TokenIDs), True)
                        ' ArrayToString drops empty entries, so blank token strings read from the
                        ' cache are not written back.
                        dr.Item("TokenIDs") = ArrayToString(TokenIDs)

                        Log.AddText("Storing YubiKeyOfflineTokenIDs: " & ArrayToString(YubiKeyOfflineTokenIDs), True)
                        dr.Item("YubiKeyOfflineTokenIDs") = ArrayToString(YubiKeyOfflineTokenIDs)

                        ' Under this policy the seed column is left as DBNull, which
                        ' LoadUserFromCache reads back as an empty string.
                        If _desktopLoginAgentPolicy.DisableOfflineDevicelessOtpAuth Then
                            Log.AddText("Skipping UserSeed due to policy (DisableOfflineDevicelessOtpAuth: True).", True)
                        Else
                            Log.AddText("Storing UserSeed (length): " & UserSeed.Length, True)
                            dr.Item("UserSeed") = UserSeed
                        End If

                        Log.AddText("Storing UserSalt: " & UserSalt, True)
                        dr.Item("UserSalt") = UserSalt

                        Log.AddText("Storing EnableRemoteSeed: " & EnableRemoteSeed, True)
                        dr.Item("EnableRemoteSeed") = EnableRemoteSeed

                        Log.AddText("Storing LogonHours: " & LogonHoursByteArrayToString(_LogonHours), True)
                        ' Logon hours are stored as space-separated decimal bytes, not as the
                        ' Base64 used in the web API XML.
                        dr.Item("LogonHours") = LogonHoursByteArrayToString(_LogonHours)

                        Log.AddText("Storing LastLogins: " & ArrayToString(_lastLogins), True)
                        dr.Item("LastLogins") = ArrayToString(_lastLogins)

                        Log.AddText("Storing EncryptedADpassword: " & _EncryptedADpassword, True)
                        dr.Item("EncryptedADpassword") = _EncryptedADpassword

                        Log.AddText("Storing PinGridMIP: " & PinGridMIP, True)
                        dr.Item("PinGridMIP") = PinGridMIP

                        Log.AddText("Storing PinGridMIPCreationDate: " & PinGridMIPCreationDate, True)
                        dr.Item("PinGridMIPCreationDate") = PinGridMIPCreationDate

                        Log.AddText("Storing PinGridMatrixNumberOfSquares: " & PinGridMatrixNumberOfSquares, True)
                        dr.Item("PinGridMatrixNumberOfSquares") = PinGridMatrixNumberOfSquares

                        Log.AddText("Storing PinGridMIPMustChange: " & PinGridMIPMustChange, True)
                        dr.Item("PinGridMIPMustChange") = PinGridMIPMustChange

                        Log.AddText("Storing PinGridMIPNeverExpires: " & PinGridMIPNeverExpires, True)
                        dr.Item("PinGridMIPNeverExpires") = PinGridMIPNeverExpires

                        Log.AddText("Storing PinGridRequire2FA: " & PinGridRequire2FA, True)
                        dr.Item("PinGridRequire2FA") = PinGridRequire2FA

                        Log.AddText("Storing PinGridEnable2FA: " & PinGridEnable2FA, True)
                        dr.Item("PinGridEnable2FA") = PinGridEnable2FA

                        Log.AddText("Storing PinGridDelivery: " & CInt(PinGridDelivery), True)
                        dr.Item("PinGridDelivery") = CInt(PinGridDelivery)

                        Log.AddText("Storing PinGridQueueType: " & CInt(PinGridQueueType), True)
                        dr.Item("PinGridQueueType") = CInt(PinGridQueueType)

                        Log.AddText("Storing PinPhraseAnswersMustChange: " & PinPhraseAnswersMustChange, True)
                        dr.Item("PinPhraseAnswersMustChange") = PinPhraseAnswersMustChange

                        Log.AddText("Storing PinPhraseCodeLength: " & PinPhraseCodeLength, True)
                        dr.Item("PinPhraseCodeLength") = PinPhraseCodeLength

                        Log.AddText("Storing PinPhraseRequire2FA: " & PinPhraseRequire2FA, True)
                        dr.Item("PinPhraseRequire2FA") = PinPhraseRequire2FA

                        Log.AddText("Storing PinPhraseEnable2FA: " & PinPhraseEnable2FA, True)
                        dr.Item("PinPhraseEnable2FA") = PinPhraseEnable2FA

                        Log.AddText("Storing PinPhraseAnswers: " & ArrayToString(PinPhraseAnswers), True)
                        dr.Item("PinPhraseAnswers") = ArrayToString(PinPhraseAnswers)

                        Log.AddText("Storing PinPhraseDelivery: " & CInt(PinPhraseDelivery), True)
                        dr.Item("PinPhraseDelivery") = CInt(PinPhraseDelivery)

                        Log.AddText("Storing PinPhraseQueueType: " & CInt(PinPhraseQueueType), True)
                        dr.Item("PinPhraseQueueType") = CInt(PinPhraseQueueType)

                        Log.AddText("Storing PinPassPIN (length): " & Len(PinPassPIN), True)
                        dr.Item("PinPassPIN") = PinPassPIN

                        Log.AddText("Storing PinPassPINMustChange: " & PinPassPINMustChange, True)
                        dr.Item("PinPassPINMustChange") = PinPassPINMustChange

                        Log.AddText("Storing PinPassCodeLength: " & PinPassOTPLength, True)
                        dr.Item("PinPassCodeLength") = PinPassOTPLength

                        Log.AddText("Storing PinPassPINisADpassword: " & PinPassPINisADpassword, True)
                        dr.Item("PinPassPINisADpassword") = PinPassPINisADpassword

                        Log.AddText("Storing PinPassDelivery: " & CInt(PinPassDelivery), True)
                        dr.Item("PinPassDelivery") = CInt(PinPassDelivery)

                        Log.AddText("Storing PinPassQueueType: " & CInt(PinPassQueueType), True)
                        dr.Item("PinPassQueueType") = CInt(PinPassQueueType)

                        ' Need to check first to see if a previous entry exists and remove that first
                        Dim recFound As Boolean = False
                        Dim index As Integer
                        Log.AddText(String.Format("Rows count: {0}", _dt.Rows.Count), True)
                        ' Finds the first row whose stored path equals this user's path, so that
                        ' re-saving a user replaces its row instead of adding a second one. index
                        ' counts the rows passed before the match. The comparison is
                        ' case-sensitive, unlike the lookups in LoadUserFromCache.
                        For Each dr2 As DataRow In _dt.Rows
                            If ActiveDirectoryTools.RemoveDNSFromLDAPPath(dr2.ItemArray(4).ToString) = DirectPath Then
                                Log.AddText(String.Format("Existing entry found: {0}", DirectPath), True)
                                recFound = True
                                Exit For
                            End If
                            index = index + 1
                        Next

                        Log.AddText(String.Format("found: {0}", recFound), True)
                        If recFound = True Then
                            ' Delete removes a row added in this session at once. A row read from
                            ' the file is marked deleted instead, and WriteXml leaves it out.
                            _dt.Rows(index).Delete()
                            Log.AddText("Existing DB row entry removed.", True)
                        End If

                        ' The new row is appended, so a re-saved user moves to the end of the
                        ' table.
                        _dt.Rows.Add(dr)
                        Log.AddText("New DB row added.", True)

                    Catch ex As Exception
                        Log.AddText(String.Format("Error updating user in DB: {0}", ex.Message), True)
                    End Try

                End If

            Else

                Log.AddText("User NOT added to cache DB as the account has not been loaded.", True)

            End If

            Log.AddLineBlank()

        End SyncLock

    End Sub

    ''' <summary>
    ''' Serialises the whole DataSet with its schema and, when a cache key exists, encrypts and
    ''' compresses it; otherwise the XML is written as clear text. It returns True only when the
    ''' file was written. A sharing or lock violation is reported as a warning and other errors as
    ''' errors.
    ''' </summary>
    Private Function SaveXMLDatabase() As Boolean

        Log.AddHeader2("SaveXMLDatabase")

        Dim saveResult As Boolean = False

        ' These activities must not be executed on the same thread while it's still executing.
        SyncLock _lockUser

            Dim textWriter As New System.IO.StringWriter()
            Dim cleartextData As String
            Dim encryptedData As String

            Dim cacheKey As String = GetCacheKey()

            Log.AddText(String.Format("Table count: {0}", _ds.Tables.Count), True)
            ' With zero tables, as after an unreadable file, or with more than one, nothing is
            ' written and the method returns False.
            If _ds.Tables.Count = 1 Then

                Log.AddText("Users in database to save...", True)
                For Each dr As DataRow In _dt.Rows
                    Log.AddText(String.Format("DB entry: {0}", dr.ItemArray.GetValue(4)), True)
                Next

                ' WriteSchema embeds the column definitions, which LoadXMLDatabase reads back with
                ' ReadSchema, so column types and order survive the round trip.
                _ds.WriteXml(textWriter, XmlWriteMode.WriteSchema)

                cleartextData = textWriter.ToString()
                Log.AddText(String.Format("Content length: {0}", cleartextData.Length), True)

                Try

                    Dim writer As StreamWriter
                    ' File.CreateText truncates an existing file, so the previous contents are
                    ' gone once this call succeeds.
                    writer = File.CreateText(_dbFilePath)

                    ' An empty key means clear XML on disk. LoadXMLDatabase mirrors this and reads
                    ' clear text when the key is empty.
                    If String.IsNullOrEmpty(cacheKey) Then
                        encryptedData = cleartextData
                        Log.AddText(String.Format("Clear text data length: {0}", encryptedData.Length), True)
                    Else
                        encryptedData = SymmetricCrypto.EncryptCompressed(cleartextData, cacheKey)
                        Log.AddText(String.Format("Encrypted Data length: {0}", encryptedData.Length), True)
                    End If

                    writer.WriteLine(encryptedData)
                    writer.Flush()
                    writer.Close()
                    saveResult = True

                    Log.AddText("User Cache Database Closed", True)

                Catch ex As Exception
                    If IsFileLocked(ex) Then
                        Log.AddText("User cache database is locked for use.", True)
                        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "The User cache database is currently being used by another process and cannot be updated at this time.", EventLogEntryType.Warning, 2881)
                    Else
                        Log.AddText("Error: " & ex.Message, True)
                        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "An error occurred writing to the User cache database: " & ex.Message, EventLogEntryType.Error, 3877)
                    End If
                End Try

            End If

            Log.AddLineBlank()

        End SyncLock

        Return saveResult

    End Function

    ''' <summary>
    ''' Takes the low 16 bits of the exception's HRESULT, where I/O errors carry the Win32 code.
    ''' 0x80070020 gives 32 (sharing violation) and 0x80070021 gives 33 (lock violation).
    ''' </summary>
    Private Function IsFileLocked(ByVal exception As Exception) As Boolean
        ' Check to see if error message indicates a locked file
        Const errorSharingViolation As Integer = 32
        Const errorLockViolation As Integer = 33
        Dim errorCode As Integer = System.Runtime.InteropServices.Marshal.GetHRForException(exception) And ((1 << 16) - 1)
        Return errorCode = errorSharingViolation OrElse errorCode = errorLockViolation
    End Function

    ''' <summary>
    ''' Replaces _ds and _dt with fresh objects. If the cache file exists, it reads and decrypts the
    ''' file, checks that it contains the table name, loads it with its schema and migrates older
    ''' layouts. It returns True only in that last case; a file that cannot be decrypted or lacks
    ''' the table name is deleted.
    ''' </summary>
    Private Function LoadXMLDatabase() As Boolean

        Log.AddHeader2("LoadXMLDatabase")

        Dim result As Boolean = False

        ' These activities must not be executed on the same thread while it's still executing.
        SyncLock _lockUser

            ' The reset happens before any check, so on every False return the previous in-memory
            ' table is gone and callers must rebuild the schema.
            _ds = New DataSet()
            _dt = New DataTable()

            ' Check to see if DB file exists
            If File.Exists(_dbFilePath) Then

                Dim fileData As String = String.Empty
                Dim cleartextData As String = String.Empty

                Dim cacheKey As String = GetCacheKey()

                Try
                    ' If the file is held by another process or cannot be read, the method returns
                    ' False without deleting it.
                    fileData = File.ReadAllText(_dbFilePath)
                    Log.AddText(String.Format("Read content length {0} from file: {1}", fileData.Length, _dbFilePath), True)
                Catch ex As Exception
                    ' File is locked
                    EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", _
                                        String.Format("The User cache database could not be opened.{0}Error: {1}", vbCrLf, ex.Message), _
                                        EventLogEntryType.Error, 3869)
                    Log.AddText(String.Format("Error: {0}", ex), True)
                    Log.AddText("Return False", True)
                    Log.AddLineBlank()
                    Return False
                End Try

                Try
                    Log.AddText(String.Format("Database content length: {0}", fileData.Length), True)

                    If String.IsNullOrEmpty(cacheKey) Then
                        cleartextData = fileData
                        Log.AddText(String.Format("Clear text data length: {0}", cleartextData.Length), True)
                    Else
                        ' The compressed format is tried first. If it throws or yields nothing,
                        ' the same text is decrypted as the uncompressed format, so files in
                        ' either form can be read.
                        Try
                            cleartextData = SymmetricCrypto.DecryptCompressed(fileData, cacheKey)
                        Catch ex As Exception
                            Log.AddText("Failed to decrypt with GZip.", True)
                        End Try
                        If String.IsNullOrEmpty(cleartextData) Then
                            Log.AddText("Decrypting without GZip.", True)
                            cleartextData = SymmetricCrypto.Decrypt(fileData, cacheKey)
                        End If
                        Log.AddText("Decrypted data length: " & cleartextData.Length.ToString, True)
                    End If

                Catch ex As Exception
                    ' If both decryptions fail, the text becomes empty, fails the marker check
                    ' below, and the file is deleted.
                    EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", _
                                        "The User cache database could not be deciphered." & vbCrLf & "Error: " & ex.Message, _
                                        EventLogEntryType.Error, 3868)
                    Log.AddText("Error: " & ex.Message, True)
                    cleartextData = String.Empty
                End Try

                ' Check to see if "<FenrirexWinDLA-Data>" is in the XML to validate it's an Fenrirex file.
                If cleartextData.Contains("FenrirexWinDLA-Data") Then

                    Log.AddText("The ""<FenrirexWinDLA-Data>"" tag was found.", True)

                    ' Connect DB to ds and dt
                    Dim reader As New StringReader(cleartextData)
                    ' ReadSchema takes the column names and types from the schema that
                    ' SaveXMLDatabase wrote.
                    _ds.ReadXml(reader, XmlReadMode.ReadSchema)
                    Log.AddText(String.Format("Table Count: {0}", _ds.Tables.Count), True)

                    ' A file with the marker but no table gets a fresh schema; otherwise the first
                    ' table becomes _dt and is migrated.
                    If _ds.Tables.Count = 0 Then
                        CreateNewDBschema()
                    Else
                        _dt = _ds.Tables(0)
                        UpdateDBschema()
                    End If

                    result = True

                Else

                    Log.AddText("The ""<FenrirexWinDLA-Data>"" tag was NOT found.", True)

                    ' This file is completely corrupt and needs to be removed
                    Try
                        ' After deletion the next Save starts an empty cache, so every user
                        ' previously cached is lost.
                        File.Delete(_dbFilePath)
                        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", _
                                            "The User cache database was inaccessible and has been removed.", _
                                            EventLogEntryType.Warning, 2871)
                    Catch ex As Exception
                        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", _
                                            "An error occurred trying to remove the User cache database: " & ex.Message, _
                                            EventLogEntryType.Error, 3878)
                    End Try

                End If

            Else

                ' Load responds to this False result by building a fresh schema, while the
                ' background refresh reports the cache as unavailable.
                Log.AddText(String.Format("Error: The database file could not be found at: {0}", _dbFilePath), True)

            End If

            Log.AddText(String.Format("result: {0}", result), True)
            Log.AddLineBlank()

        End SyncLock

        Return result

    End Function

    ''' <summary>
    ''' Refreshes every cached user in the background. It first reloads the global settings from the
    ''' directory and caches them. It then opens the cache, takes each distinct DirectPath, reloads
    ''' that user from its row, merges in the directory or web API data and rewrites the row. The
    ''' file is written once at the end, and this object's own identity fields serve as the working
    ''' copy for each user.
    ''' </summary>
    Private Sub UpdateGlobalSettingsAndUserCacheFromDirectory()

        Log.AddHeader2("UpdateGlobalSettingsAndUserCacheFromDirectory")

        If _disableOfflineLogons Then
            Log.AddText("disableOfflineLogons: " & _disableOfflineLogons.ToString, True)
            Log.AddText("Exiting Sub", True)
            Log.AddLineBlank()
            Exit Sub
        End If

        ' Get current server status
        Dim currentStatus = Singleton.Instance().GetAuthenticationServerStatus
        Log.AddText(String.Format("currentStatus: {0}", currentStatus), True)

        If currentStatus = AuthenticationServerStatus.OfflineAuthentication Then

            Log.AddText("Unable to update cache when offline", True)
            Log.AddText("Exiting sub", True)
            Log.AddLineBlank()
            Exit Sub

        ElseIf currentStatus = AuthenticationServerStatus.RemoteWebApiRuntime AndAlso _desktopLoginAgentPolicy.UseLegacyFenrirexServers Then

            ' A legacy remote server offers no user source, so nothing is refreshed.
            Log.AddText("Unable to update cache using Legacy Fenrirex External Access Server.", True)
            Log.AddText("Exiting sub", True)
            Log.AddLineBlank()
            Exit Sub

        End If

        ' Once set below, the flag is cleared again on both return paths, including the one where
        ' global settings fail to load.
        If _cacheUpdateInProgress Then
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", _
                                "A cache database update is already in progress. Only one update task may run concurrently.", _
                                EventLogEntryType.Information, 1885)
            Log.AddText("User cache update already in progress.", True)
            Log.AddLineBlank()
            Exit Sub
        End If

        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", _
                            "A cache database update has been started.", _
                            EventLogEntryType.Information, 1886)
        _cacheUpdateInProgress = True
        Log.AddText("Setting cacheUpdateInProgress = True", True)
        Log.AddLineBlank()

        ' Fetch a fresh copy of the Global Settings from Active Directory.
        Log.AddText("Fetching global settings from singleton.", True)
        Dim gs As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings

        Log.AddText("Loading Global Settings from Directory", True)
        ' A fresh read from the directory is forced before any user is refreshed, and the result
        ' is cached only when that read succeeds.
        gs.LoadFromDirectory()

        Log.AddText("DLASettings.Loaded: " & gs.Loaded.ToString, True)
        If gs.Loaded Then
            Log.AddText("Calling SaveGlobalSettingsToCache", True)
            gs.SaveGlobalSettingsToCache()
        Else
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", _
                                "DLA Global Settings not Loaded. A cache update can not continue.", _
                                EventLogEntryType.Warning, 2879)
            Log.AddText("DLA Global Settings not Loaded. A cache update can not continue.", True)
            Log.AddText("Setting cacheUpdateInProgress = False", True)
            _cacheUpdateInProgress = False
            Log.AddText("Calling Load()", True)
            ' After a failed directory read, gs.Load is called before returning, and no user is
            ' refreshed.
            gs.Load()
            Log.AddLineBlank()
            Exit Sub
        End If

        Dim users As New List(Of String)
        Dim SavedDbResult As Boolean

        ' Reopening the file discards whatever table this object held in memory and works from the
        ' file's current contents.
        Dim userDbOpened As Boolean = LoadXMLDatabase()
        Log.AddText(String.Format("userDbOpened: {0}", userDbOpened), True)

        If userDbOpened Then
            ' Start Enumerate over existing users database to build queue

            ' Load and preserve the _DirectPath for later use.
            Dim preservedDirectPath As String = DirectPath

            ' The loop below overwrites _DirectPath and the other identity fields for each cached
            ' user, so the path held before the refresh is kept to restore afterwards.
            For Each dr As DataRow In _dt.Rows
                ' Rows are keyed by position 4, the DirectPath column; duplicate paths are
                ' refreshed once.
                If users.Contains(dr.ItemArray.GetValue(4).ToString) Then
                    Log.AddText("User already exisits in collection, skipping: " & dr.ItemArray.GetValue(4).ToString, True)
                Else
                    Log.AddText("Adding user cached LDAP path to collection: " & dr.ItemArray.GetValue(4).ToString, True)
                    users.Add(dr.ItemArray.GetValue(4).ToString)
                End If
            Next
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", _
                                "Number of user accounts in the cache database to be updated: " & users.Count.ToString, _
                                EventLogEntryType.Information, 1869)
            Log.AddText("Users in database: " & users.Count.ToString, True)

            If users.Count > 0 Then
                ' Process queue
                For Each user In users
                    Log.AddText("Refreshing LDAP entry: " & user, True)
                    ' The loaders below merge bad logins rather than replace them, so the list is
                    ' cleared for each user to stop one user's failures carrying over to the next.
                    _DirectPath = user

                    ' Clear old BadLogins
                    _BadLogins = Nothing

                    ' Load and save each user in the database to the cache

                    Try

                        Log.AddText("Calling LoadUserFromCache", True)
                        ' Loading the cached row first keeps the data that the later load merges
                        ' into, such as bad logins and the last logins that LoadUserFromXML
                        ' merges. If the directory load then fails, Loaded is False and
                        ' UpdateUserInDB leaves the row as it was.
                        LoadUserFromCache()

                        If _desktopLoginAgentPolicy.UseLegacyFenrirexServers Then

                            Log.AddText("Calling LoadUserFromAD", True)
                            LoadUserFromAD()

                        Else
                            Log.AddText("Calling LoadUserFromWebAPI", True)
                            LoadUserFromWebAPI.GetAwaiter.GetResult()
                        End If

                        Log.AddText("Calling UpdateUserInDB", True)
                        ' UpdateUserInDB rewrites the row only when Loaded is True and the user
                        ' has a seed.
                        UpdateUserInDB()
                    Catch ex As Exception
                        Log.AddText("Error during user cache refresh for user " & user & " : " & ex.Message, True)
                    End Try

                    Log.AddText("Completed refreshing LDAP entry: " & user, True)
                    Log.AddLineBlank()

                Next

                Log.AddText("Calling SaveXMLDatabase", True)
                ' The file is written once after all users are processed. Errors for single users
                ' are caught inside the loop, so the rows refreshed before a failure are still
                ' saved.
                SavedDbResult = SaveXMLDatabase()
                Log.AddText("SavedDbResult: " & SavedDbResult.ToString, True)
            Else
                Log.AddText("No users found in cache.", True)
                ' This is required to prevent the reset cache attempt notice being sent
                SavedDbResult = True
                Log.AddText("SavedDbResult: True", True)
            End If

            ' Finally restore the _DirectPath and reload the original user.
            If Not String.IsNullOrEmpty(preservedDirectPath) AndAlso _DirectPath <> preservedDirectPath Then
                ' The object is switched back and reloaded from the cache only when it started
                ' with a path. An object created without an account, which is how Load starts this
                ' refresh, keeps the fields of the last user processed.
                Log.AddText("Reverting to orginal user data at path: " & preservedDirectPath, True)
                _DirectPath = preservedDirectPath
                Log.AddText("Calling LoadUserFromCache", True)
                LoadUserFromCache()
            End If

            If SavedDbResult Then
                Log.AddText("The User cache update was completed successfully.", True)
                EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", _
                                    "The User cache update was completed successfully.", _
                                    EventLogEntryType.Information, 1876)
            Else
                Log.AddText("The User cache was unable to be updated at this time.", True)
                EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", _
                                    "The User cache was unable to be updated at this time.", _
                                    EventLogEntryType.Warning, 2868)
            End If

        Else
            Log.AddText("The User cache was unable to be opened at this time.", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", _
                                "The User cache either does not exist or could not be opened at this time.", _
                                EventLogEntryType.Warning, 2869)
        End If

        Log.AddText("Setting cacheUpdateInProgress = False", True)
        _cacheUpdateInProgress = False
        Log.AddLineBlank()

    End Sub

    ''' <summary>
    ''' Finds this user's row in the loaded table and copies every column into the fields, setting
    ''' Loaded True only when all of them read successfully. The table must already be loaded. The
    ''' lookup tries, in order and case-insensitively, the LDAP path, the UPN, realm plus account
    ''' name, and the account name alone. The first matching row of the first successful pass wins,
    ''' so the last pass may pick a same-named account from another realm.
    ''' </summary>
    Private Sub LoadUserFromCache()

        Log.AddHeader2("LoadUserFromCache")

        ' These activities must not be executed on the same thread while it's still executing.
        SyncLock _lockUser

            Log.AddText("Initialise Loaded = False", True)
            ' Cleared first, so a missing row or a failed read leaves the object marked unloaded.
            _Loaded = False

            ' Check to see if the db schema needs updating
            UpdateDBschema()

            ' Load the user from the user cache

            ' 1. Attempt to lookup user via directPath
            ' 2. Attempt to lookup user via UPN
            ' 3. Attempt to lookup user via Realm and AccountName
            ' 4. Attempt to lookup user via AccountName

            Log.AddText(String.Format("DirectPath: {0}", DirectPath), True)
            Log.AddText(String.Format("UPN: {0}", UPN), True)
            Log.AddText(String.Format("Realm: {0}", Realm), True)
            Log.AddText(String.Format("AccountName: {0}", AccountName), True)

            Dim index As Integer
            Dim recFound As Boolean = False

            ' Attempt to lookup user via directPath
            Log.AddText(String.Format("Rows count: {0}", _dt.Rows.Count), True)
            For Each dr As DataRow In _dt.Rows
                ' Column 4 is DirectPath; String.Compare with ignoreCase True makes the match
                ' case-insensitive.
                If String.Compare(DirectPath, dr.ItemArray(4).ToString, True) = 0 Then
                    recFound = True
                    Exit For
                End If
                index = index + 1
            Next
            Log.AddText(String.Format("found in DirectPath: {0}", recFound), True)

            ' Attempt to lookup user via UPN
            If Not recFound Then
                index = 0
                For Each dr As DataRow In _dt.Rows
                    If String.Compare(UPN, dr.ItemArray(1).ToString, True) = 0 Then
                        recFound = True
                        Exit For
                    End If
                    index = index + 1
                Next
                Log.AddText(String.Format("found in UPN: {0}", recFound), True)
            End If

            ' Attempt to lookup user via Realm and AccountName
            If Not recFound Then
                index = 0
                For Each dr As DataRow In _dt.Rows
                    ' Columns 0 and 5 are the account name and the realm.
                    If String.Compare(AccountName, dr.ItemArray(0).ToString, True) = 0 AndAlso String.Compare(Realm, dr.ItemArray(5).ToString, True) = 0 Then
                        recFound = True
                        Exit For
                    End If
                    index = index + 1
                Next
                Log.AddText(String.Format("found in Realm and AccountName: {0}", recFound), True)
            End If

            ' Attempt to lookup user via AccountName only
            If Not recFound Then
                index = 0
                For Each dr As DataRow In _dt.Rows
                    If String.Compare(AccountName, dr.ItemArray(0).ToString, True) = 0 Then
                        recFound = True
                        Exit For
                    End If
                    index = index + 1
                Next
                Log.AddText(String.Format("found in AccountName: {0}", recFound), True)
            End If

            Log.AddText(String.Format("found: {0}", recFound), True)
            If recFound = True Then

                Try

                    Log.AddText("Updating datarow.", True)
                    ' index counts the rows passed before the match in the pass that found it, and
                    ' it is reset to 0 before each later pass, so it addresses the matching row.
                    Dim dr As DataRow = _dt.Rows(index)

                    _AccountName = dr.Item("AccountName").ToString
                    Log.AddText(String.Format("AccountName: {0}", AccountName), True)

                    _UPN = dr.Item("UPN").ToString
                    Log.AddText(String.Format("UPN: {0}", UPN), True)
                    _FirstName = dr.Item("FirstName").ToString
                    Log.AddText(String.Format("FirstName: {0}", FirstName), True)
                    _LastName = dr.Item("LastName").ToString
                    Log.AddText(String.Format("LastName: {0}", LastName), True)
                    _DirectPath = dr.Item("DirectPath").ToString
                    Log.AddText(String.Format("DirectPath: {0}", DirectPath), True)

                    _Realm = dr.Item("Realm").ToString
                    Log.AddText(String.Format("Realm: {0}", Realm), True)

                    ' Boolean, Date and Integer columns are assigned directly. A DBNull in any of
                    ' them throws, which the Catch turns into Loaded False.
                    _Exists = dr.Item("Exists")
                    Log.AddText(String.Format("Exists: {0}", Exists), True)

                    _Enabled = dr.Item("Enabled")
                    Log.AddText(String.Format("Enabled: {0}", Enabled), True)

                    _APL = CType(dr.Item("ApplicationProviders"), ApplicationProviderLibraries)
                    Log.AddText(String.Format("APL: {0}", CInt(APL)), True)

                    ' Bad logins from the row are merged into whatever the object already holds
                    ' rather than replacing it.
                    AppendBadLogins(ToDateArray(dr.Item("BadLogins").ToString))

                    _ValidFrom = dr.Item("ValidFrom")
                    Log.AddText(String.Format("ValidFrom: {0}", ValidFrom.ToLongDateString), True)

                    _ValidTo = dr.Item("ValidTo")
                    Log.AddText(String.Format("ValidTo: {0}", ValidTo.ToLongDateString), True)

                    ' VB Split of an empty string returns one empty element, so empty columns come
                    ' back as a one-element array holding an empty string rather than Nothing.
                    ' Readers of these arrays skip empty entries.
                    _TokenIDs = ToStringArray(dr.Item("TokenIDs").ToString)
                    Log.AddText(String.Format("TokenIDs Count: {0}", IIf(TokenIDs Is Nothing, "Nothing", TokenIDs.Count())), True)

                    _YubiKeyOfflineTokenIDs = ToStringArray(dr.Item("YubiKeyOfflineTokenIDs").ToString)
                    Log.AddText(String.Format("YubiKeyOfflineTokenIDs Count: {0}", If(YubiKeyOfflineTokenIDs Is Nothing, "Nothing", YubiKeyOfflineTokenIDs.Count().ToString())), True)

                    ' A DBNull seed, written under the offline device-less OTP policy, becomes an
                    ' empty string here.
                    _UserSeed = dr.Item("UserSeed").ToString

                    _UserSalt = dr.Item("UserSalt").ToString
                    Log.AddText(String.Format("UserSalt: {0}", UserSalt), True)

                    _EnableRemoteSeed = dr.Item("EnableRemoteSeed")
                    Log.AddText(String.Format("EnableRemoteSeed: {0}", EnableRemoteSeed), True)

                    _LogonHours = LogonHoursStringToByteArray(dr.Item("LogonHours").ToString)

                    ' Last logins are replaced from the row; the web API path later merges its own
                    ' entries into this list.
                    _lastLogins = ToStringArray(dr.Item("LastLogins").ToString)
                    Log.AddText(String.Format("LastLogins Count: {0}", If(LastLogins Is Nothing, "Nothing", LastLogins.Count.ToString())), True)

                    _EncryptedADpassword = dr.Item("EncryptedADpassword").ToString
                    Log.AddText(String.Format("EncryptedADpassword: {0}", EncryptedADpassword), True)

                    ' Any non-empty ciphertext counts as a vaulted password.
                    _AdPasswordExistsInVault = Not String.IsNullOrEmpty(_EncryptedADpassword)
                    Log.AddText(String.Format("AdPasswordExistsInVault: {0}", AdPasswordExistsInVault), True)

                    _PinGridMIP = dr.Item("PinGridMIP").ToString

                    _PinGridMIPCreationDate = dr.Item("PinGridMIPCreationDate")
                    Log.AddText(String.Format("PinGridMIPCreationDate: {0}", PinGridMIPCreationDate.ToLongDateString), True)

                    _PinGridMatrixNumberOfSquares = dr.Item("PinGridMatrixNumberOfSquares")
                    Log.AddText(String.Format("PinGridMatrixNumberOfSquares: {0}", PinGridMatrixNumberOfSquares), True)

                    _PinGridMIPMustChange = dr.Item("PinGridMIPMustChange")
                    Log.AddText(String.Format("PinGridMIPMustChange: {0}", PinGridMIPMustChange), True)

                    _PinGridMIPNeverExpires = dr.Item("PinGridMIPNeverExpires")
                    Log.AddText(String.Format("PinGridMIPNeverExpires: {0}", PinGridMIPNeverExpires), True)

                    _PinGridRequire2FA = dr.Item("PinGridRequire2FA")
                    Log.AddText(String.Format("PinGridRequire2FA: {0}", PinGridRequire2FA), True)

                    _PinGridEnable2FA = dr.Item("PinGridEnable2FA")
                    Log.AddText(String.Format("PinGridEnable2FA: {0}", PinGridEnable2FA), True)

                    _PinGridDelivery = dr.Item("PinGridDelivery")
                    Log.AddText(String.Format("PinGridDelivery: {0}", PinGridDelivery), True)

                    _PinGridQueueType = dr.Item("PinGridQueueType")
                    Log.AddText(String.Format("PinGridQueueType: {0}", PinGridQueueType), True)

                    _PinPhraseAnswersMustChange = dr.Item("PinPhraseAnswersMustChange")
                    Log.AddText(String.Format("PinPhraseAnswersMustChange: {0}", PinPhraseAnswersMustChange), True)

                    _PinPhraseCodeLength = dr.Item("PinPhraseCodeLength")
                    Log.AddText(String.Format("PinPhraseCodeLength: {0}", PinPhraseCodeLength), True)

                    _PinPhraseRequire2FA = dr.Item("PinPhraseRequire2FA")
                    Log.AddText(String.Format("PinPhraseRequire2FA: {0}", PinPhraseRequire2FA), True)

                    _PinPhraseEnable2FA = dr.Item("PinPhraseEnable2FA")
                    Log.AddText(String.Format("PinPhraseEnable2FA: {0}", PinPhraseEnable2FA), True)

                    _PinPhraseAnswers = ToStringArray(dr.Item("PinPhraseAnswers").ToString)
                    Log.AddText(String.Format("PinPhraseAnswers Count: {0}", If(PinPhraseAnswers Is Nothing, "Nothing", PinPhraseAnswers.Count().ToString())), True)

                    _PinPhraseDelivery = dr.Item("PinPhraseDelivery")
                    Log.AddText(String.Format("PinPhraseDelivery: {0}", PinPhraseDelivery), True)

                    _PinPhraseQueueType = dr.Item("PinPhraseQueueType")
                    Log.AddText(String.Format("PinPhraseQueueType: {0}", PinPhraseQueueType), True)

                    _PinPassPIN = dr.Item("PinPassPIN").ToString
                    Log.AddText(String.Format("PinPassPIN Length: {0}", PinPassPIN.Length), True)

                    _PinPassPINMustChange = dr.Item("PinPassPINMustChange")
                    Log.AddText(String.Format("PinPassPINMustChange: {0}", PinPassPINMustChange), True)

                    _PinPassOTPLength = dr.Item("PinPassCodeLength")
                    Log.AddText(String.Format("PinPassOTPLength: {0}", PinPassOTPLength), True)

                    _PinPassPINisADpassword = dr.Item("PinPassPINisADpassword")
                    Log.AddText(String.Format("PinPassPINisADpassword: {0}", PinPassPINisADpassword), True)

                    _PinPassDelivery = dr.Item("PinPassDelivery")
                    Log.AddText(String.Format("PinPassDelivery: {0}", PinPassDelivery), True)

                    _PinPassQueueType = dr.Item("PinPassQueueType")
                    Log.AddText(String.Format("PinPassQueueType: {0}", PinPassQueueType), True)

                    Log.AddText("Cached user properties load complete.", True)
                    Log.AddText("Setting Loaded = True", True)
                    _Loaded = True

                Catch ex As Exception
                    Log.AddText(String.Format("Cached user properties could not be updated: {0}", ex.Message), True)
                    Log.AddText("Setting Loaded = False", True)
                    _Loaded = False
                End Try

            Else

                Log.AddText("Cached user could not be loaded.", True)
                Log.AddText("Setting Loaded = False", True)
                _Loaded = False

            End If

        End SyncLock

        Log.AddLineBlank()

    End Sub

    ''' <summary>
    ''' Parses space-separated decimal bytes, so "255 0 12" gives {255, 0, 12}. An empty or
    ''' malformed string makes CByte throw and the result is Nothing, which IsValidLogonHours treats
    ''' as no restriction.
    ''' </summary>
    Private Function LogonHoursStringToByteArray(ByVal logonHoursText As String) As Byte()

        Dim result As New List(Of Byte)
        Try
            For Each logonHour In logonHoursText.Split(" ")
                result.Add(CByte(logonHour))
            Next

            Return result.ToArray

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Formats the bytes as space-separated decimals and drops the trailing space, so {255, 0}
    ''' gives "255 0". Nothing or an empty array gives an empty string.
    ''' </summary>
    Private Function LogonHoursByteArrayToString(ByVal logonHoursBytes As Byte()) As String

        If logonHoursBytes Is Nothing Then
            Return String.Empty
        End If

        Dim result As String = String.Empty

        Try
            For Each logonHour In logonHoursBytes
                result = result & logonHour.ToString & " "
            Next

            If Not String.IsNullOrEmpty(result) AndAlso result.Length > 1 Then
                result = result.Remove(result.Length - 1, 1)
            End If

            Return result

        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Copies the user described by the web API XML into the fields. Text nodes are read with
    ''' XPath. String and date values fall back to empty or Date.MinValue when their node is
    ''' missing, but the Boolean and numeric nodes are required: a missing one makes .Value on
    ''' Nothing throw. Every error during parsing leaves as an ApplicationException, and fields set
    ''' before the failing node keep their new values.
    ''' </summary>
    Private Sub LoadUserFromXML(ByVal XMLString As String)

        Log.AddHeader2("LoadUserFromXML")

        If String.IsNullOrEmpty(XMLString) Then
            ' Empty or Nothing input is rejected before parsing, outside the Try, so this
            ' exception is not wrapped.
            Throw New ArgumentNullException(XMLString, "No XML data was provided.")
        End If

        Log.AddText("Loading user properties", True)

        Try

            Using sr As New StringReader(XMLString)

                Dim adXML As New XmlDocument
                ' Clearing the resolver stops the load from fetching external entities or DTDs.
                adXML.XmlResolver = Nothing
                adXML.Load(sr)

                If adXML IsNot Nothing Then

                    Dim node As XmlNode

                    node = adXML.SelectSingleNode("//AccountName/node()")
                    ' A missing node gives an empty string, not Nothing.
                    _AccountName = If(node Is Nothing, String.Empty, node.Value)
                    Log.AddText(String.Format("AccountName: {0}", AccountName), True)

                    node = adXML.SelectSingleNode("//UPN/node()")
                    _UPN = If(node Is Nothing, String.Empty, node.Value)
                    Log.AddText(String.Format("UPN: {0}", UPN), True)

                    node = adXML.SelectSingleNode("//FirstName/node()")
                    _FirstName = If(node Is Nothing, String.Empty, node.Value)
                    Log.AddText(String.Format("FirstName: {0}", FirstName), True)

                    node = adXML.SelectSingleNode("//LastName/node()")
                    _LastName = If(node Is Nothing, String.Empty, node.Value)
                    Log.AddText(String.Format("LastName: {0}", LastName), True)

                    node = adXML.SelectSingleNode("//DirectPath/node()")
                    _DirectPath = If(node Is Nothing, String.Empty, node.Value)
                    Log.AddText(String.Format("DirectPath: {0}", DirectPath), True)

                    node = adXML.SelectSingleNode("//Realm/node()")
                    _Realm = If(node Is Nothing, String.Empty, node.Value)
                    Log.AddText(String.Format("Realm: {0}", Realm), True)

                    ' The text True or False is turned into a Boolean by implicit conversion; any
                    ' other text throws.
                    _Exists = adXML.SelectSingleNode("//Exists/node()").Value
                    Log.AddText(String.Format("Exists: {0}", Exists), True)

                    _Enabled = adXML.SelectSingleNode("//Enabled/node()").Value
                    Log.AddText(String.Format("Enabled: {0}", Enabled), True)

                    _APL = CInt(adXML.SelectSingleNode("//APL/node()").Value)
                    Log.AddText(String.Format("APL: {0}", CInt(APL)), True)

                    Dim nodes As XmlNodeList

                    ' Repeated BadLogins elements inside a BadLogins parent each hold one date.
                    ' They are merged into the existing list rather than replacing it.
                    nodes = adXML.SelectNodes("//BadLogins/BadLogins")
                    Dim badLoginDates As New List(Of Date)
                    If nodes.Count > 0 Then
                        For Each n As XmlNode In nodes
                            badLoginDates.Add(Fenrirex.Core.Common.GetDateFromString(n.InnerText))
                        Next
                        AppendBadLogins(badLoginDates.ToArray)
                    End If

                    node = adXML.SelectSingleNode("//ValidFrom/node()")
                    _ValidFrom = If(node Is Nothing, Date.MinValue, Fenrirex.Core.Common.GetDateFromString(node.Value))
                    Log.AddText(String.Format("ValidFrom: {0}", ValidFrom.ToLongDateString), True)

                    node = adXML.SelectSingleNode("//ValidTo/node()")
                    _ValidTo = If(node Is Nothing, Date.MinValue, Fenrirex.Core.Common.GetDateFromString(node.Value))
                    Log.AddText(String.Format("ValidTo: {0}", ValidTo.ToLongDateString), True)

                    nodes = adXML.SelectNodes("//TokenIDs/TokenIDs")
                    Dim tokens As New List(Of String)
                    If nodes.Count > 0 Then
                        For Each n As XmlNode In nodes
                            tokens.Add(n.InnerText)
                            Log.AddText(String.Format("TokenID: {0}", n.InnerText), True)
                        Next
                    End If
                    ' An empty node list gives a zero-length array, never Nothing, so callers can
                    ' iterate it without a check.
                    _TokenIDs = tokens.ToArray
                    Log.AddText(String.Format("TokenIDs count: {0}", TokenIDs.Count()), True)

                    nodes = adXML.SelectNodes("//YubiKeyOfflineTokenIDs/YubiKeyOfflineTokenIDs")
                    Dim yubiKeyOfflineTokens As New List(Of String)
                    If nodes.Count > 0 Then
                        For Each n As XmlNode In nodes
                            yubiKeyOfflineTokens.Add(n.InnerText)
                            Log.AddText(String.Format("YubiKeyOfflineTokenID: {0}", n.InnerText), True)
                        Next
                    End If
                    _YubiKeyOfflineTokenIDs = yubiKeyOfflineTokens.ToArray
                    Log.AddText(String.Format("YubiKeyOfflineTokenIDs count: {0}", YubiKeyOfflineTokenIDs.Count()), True)

                    node = adXML.SelectSingleNode("//UserSeed/node()")
                    _UserSeed = If(node Is Nothing, String.Empty, node.Value)

                    node = adXML.SelectSingleNode("//UserSalt/node()")
                    _UserSalt = If(node Is Nothing, String.Empty, node.Value)
                    Log.AddText(String.Format("UserSalt: {0}", UserSalt), True)

                    _EnableRemoteSeed = adXML.SelectSingleNode("//EnableRemoteSeed/node()").Value
                    Log.AddText(String.Format("EnableRemoteSeed: {0}", EnableRemoteSeed), True)

                    node = adXML.SelectSingleNode("//LogonHours/node()")
                    ' Here logon hours arrive as Base64, unlike the space-separated form used in
                    ' the cache.
                    _LogonHours = If(node Is Nothing, Nothing, Convert.FromBase64String(node.Value))

                    ' The last logins read here are merged into the list already held, usually the
                    ' one from the cache row, so entries recorded locally survive a refresh from
                    ' the server.
                    nodes = adXML.SelectNodes("//LastLogins/LastLogins")
                    Dim newLastLogins As New List(Of String)
                    If nodes.Count > 0 Then
                        For Each n As XmlNode In nodes
                            newLastLogins.Add(n.InnerText)
                            Log.AddText(String.Format("LastLogin: {0}", n.InnerText), True)
                        Next
                    End If
                    ' Add new LastLogins to the existing ones
                    _lastLogins = MergeLastLogins(_lastLogins, newLastLogins.ToArray)
                    Log.AddText(String.Format("LastLogins count: {0}", LastLogins.Count), True)

                    ' Only the presence flag comes from the server. This method never sets
                    ' _EncryptedADpassword, so the ciphertext already held, for example from the
                    ' cache row, is kept.
                    _AdPasswordExistsInVault = adXML.SelectSingleNode("//PasswordExistsInVault/node()").Value
                    Log.AddText(String.Format("AdPasswordExistsInVault: {0}", AdPasswordExistsInVault), True)

                    node = adXML.SelectSingleNode("//PinGridMIP/node()")
                    _PinGridMIP = If(node Is Nothing, String.Empty, node.Value)

                    node = adXML.SelectSingleNode("//PinGridMIPCreationDate/node()")
                    _PinGridMIPCreationDate = If(node Is Nothing, Date.MinValue, Fenrirex.Core.Common.GetDateFromString(node.Value))
                    Log.AddText(String.Format("PinGridMIPCreationDate: {0}", PinGridMIPCreationDate.ToLongDateString), True)

                    _PinGridMatrixNumberOfSquares = adXML.SelectSingleNode("//PinGridMatrixNumberOfSquares/node()").Value
                    Log.AddText(String.Format("PinGridMatrixNumberOfSquares: {0}", PinGridMatrixNumberOfSquares), True)

                    _PinGridMIPMustChange = adXML.SelectSingleNode("//PinGridMIPMustChange/node()").Value
                    Log.AddText(String.Format("PinGridMIPMustChange: {0}", PinGridMIPMustChange), True)

                    _PinGridMIPNeverExpires = adXML.SelectSingleNode("//PinGridMIPNeverExpires/node()").Value
                    Log.AddText(String.Format("PinGridMIPNeverExpires: {0}", PinGridMIPNeverExpires), True)

                    _PinGridRequire2FA = adXML.SelectSingleNode("//PinGridRequire2FA/node()").Value
                    Log.AddText(String.Format("PinGridRequire2FA: {0}", PinGridRequire2FA), True)

                    _PinGridEnable2FA = adXML.SelectSingleNode("//PinGridEnable2FA/node()").Value
                    Log.AddText(String.Format("PinGridEnable2FA: {0}", PinGridEnable2FA), True)

                    _PinGridDelivery = CInt(adXML.SelectSingleNode("//PinGridDelivery/node()").Value)
                    Log.AddText(String.Format("PinGridDelivery: {0}", PinGridDelivery), True)

                    _PinGridQueueType = CInt(adXML.SelectSingleNode("//PinGridQueueType/node()").Value)
                    Log.AddText(String.Format("PinGridQueueType: {0}", PinGridQueueType), True)

                    _PinPhraseAnswersMustChange = adXML.SelectSingleNode("//PinPhraseAnswersMustChange/node()").Value
                    Log.AddText(String.Format("PinPhraseAnswersMustChange: {0}", PinPhraseAnswersMustChange), True)

                    _PinPhraseCodeLength = adXML.SelectSingleNode("//PinPhraseCodeLength/node()").Value
                    Log.AddText(String.Format("PinPhraseCodeLength: {0}", PinPhraseCodeLength), True)

                    _PinPhraseRequire2FA = adXML.SelectSingleNode("//PinPhraseRequire2FA/node()").Value
                    Log.AddText(String.Format("PinPhraseRequire2FA: {0}", PinPhraseRequire2FA), True)

                    _PinPhraseEnable2FA = adXML.SelectSingleNode("//PinPhraseEnable2FA/node()").Value
                    Log.AddText(String.Format("PinPhraseEnable2FA: {0}", PinPhraseEnable2FA), True)

                    nodes = adXML.SelectNodes("//PinPhraseAnswers/PinPhraseAnswers")
                    Dim answers As New List(Of String)
                    If nodes.Count > 0 Then
                        For Each n As XmlNode In nodes
                            answers.Add(n.InnerText)
                            Log.AddText(String.Format("PinPhraseAnswer: {0}", n.InnerText), True)
                        Next
                    End If
                    _PinPhraseAnswers = answers.ToArray()
                    Log.AddText(String.Format("PinPhraseAnswers count: {0}", PinPhraseAnswers.Count()), True)

                    _PinPhraseDelivery = CInt(adXML.SelectSingleNode("//PinPhraseDelivery/node()").Value)
                    Log.AddText(String.Format("PinPhraseDelivery: {0}", PinPhraseDelivery), True)

                    _PinPhraseQueueType = CInt(adXML.SelectSingleNode("//PinPhraseQueueType/node()").Value)
                    Log.AddText(String.Format("PinPhraseQueueType: {0}", PinPhraseQueueType), True)

                    node = adXML.SelectSingleNode("//PinPassPIN/node()")
                    _PinPassPIN = If(node Is Nothing, String.Empty, node.Value)
                    Log.AddText(String.Format("PinPassPIN Length: {0}", PinPassPIN.Length), True)

                    _PinPassPINMustChange = adXML.SelectSingleNode("//PinPassPINMustChange/node()").Value
                    Log.AddText(String.Format("PinPassPINMustChange: {0}", PinPassPINMustChange), True)

                    _PinPassOTPLength = adXML.SelectSingleNode("//PinPassOTPLength/node()").Value
                    Log.AddText(String.Format("PinPassOTPLength: {0}", PinPassOTPLength), True)

                    _PinPassPINisADpassword = adXML.SelectSingleNode("//PinPassPINisADpassword/node()").Value
                    Log.AddText(String.Format("PinPassPINisADpassword: {0}", PinPassPINisADpassword), True)

                    _PinPassDelivery = CInt(adXML.SelectSingleNode("//PinPassDelivery/node()").Value)
                    Log.AddText(String.Format("PinPassDelivery: {0}", PinPassDelivery), True)

                    _PinPassQueueType = CInt(adXML.SelectSingleNode("//PinPassQueueType/node()").Value)
                    Log.AddText(String.Format("PinPassQueueType: {0}", PinPassQueueType), True)

                End If

            End Using

        Catch ex As Exception
            Throw New ApplicationException(String.Format("Error processing XML properties: {0}", ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Reads the user directly from Active Directory and copies its properties into the fields. The
    ''' lookup uses the first identity available: LDAP path, then UPN, then realm with account name,
    ''' then account name alone. Loaded becomes True only after every property has been copied; a
    ''' failure to create, load or copy leaves it False.
    ''' </summary>
    Private Sub LoadUserFromAD()

        Log.AddHeader2("LoadUserFromAD")

        Log.AddText("Initialise Loaded = False", True)
        _Loaded = False

        ' Retrieve values from singleton
        Log.AddText("Fetching global settings from singleton.", True)
        Dim globalSettings As DLAGlobalSettings
        globalSettings = Singleton.Instance().GetGlobalSettings

        Dim user As ADUserReadOnly

        Try

            If Not String.IsNullOrEmpty(DirectPath) Then

                ' Create user from localised LDAP path
                Log.AddText(String.Format("Creating user from DirectPath: {0}", DirectPath), True)
                ' The custom username attribute from global settings is passed to every
                ' constructor form.
                user = New ADUserReadOnly(DirectPath, globalSettings.ADUsernameCustomAttribute)

            ElseIf Not String.IsNullOrEmpty(UPN) Then

                ' Create user from bestguess LDAP path
                Log.AddText(String.Format("Creating user from UPN: {0}", UPN), True)
                user = New ADUserReadOnly(UPN, globalSettings.ADUsernameCustomAttribute)

            ElseIf Not String.IsNullOrEmpty(Realm) Then

                ' Creating a new user from a Domain and AccountName
                Log.AddText(String.Format("Creating user from AccountName & Realm: {0}\{1}", Realm, AccountName), True)
                user = New ADUserReadOnly(AccountName, Realm, globalSettings.ADUsernameCustomAttribute)

            Else

                ' Creating a new user from accountname only.
                Log.AddText(String.Format("Creating user from AccountName: {0}", AccountName), True)
                user = New ADUserReadOnly(AccountName, globalSettings.ADUsernameCustomAttribute)

            End If

        Catch ex As Exception

            ' An error occured while creating the object
            Log.AddText(String.Format("Error creating AD user: {0}", ex.Message), True)
            Log.AddText("Unable to continue, exiting LoadUserFromAD.", True)
            Log.AddText("Setting Loaded = False", True)
            _Loaded = False
            Log.AddLineBlank()
            Exit Sub

        End Try

        Dim ADloaded As Boolean

        Try
            Log.AddText("Loading AD User...", True)
            ' The load is given the global settings keys. Any error leaves ADloaded False and
            ' every field untouched.
            user.Load(globalSettings.Keys)
            Log.AddText("AD User load complete.", True)
            Log.AddText("Setting ADLoaded = True", True)
            ADloaded = True

        Catch ex As Exception

            Log.AddText(String.Format("Error loading AD user: {0}", ex.Message), True)
            Log.AddText("Setting ADLoaded = False", True)
            ADloaded = False

        End Try

        If ADloaded Then

            Try

                Log.AddText("Loading user properties", True)

                _AccountName = user.AccountName
                _UPN = user.UPN
                _FirstName = user.FirstName
                _LastName = user.LastName
                ' The path is stored with any DNS part stripped, matching how UpdateUserInDB
                ' writes paths.
                _DirectPath = ActiveDirectoryTools.RemoveDNSFromLDAPPath(user.DirectPath)
                _Realm = user.Realm
                _Exists = user.Exists
                _Enabled = user.Enabled
                _APL = user.APL
                ' Bad logins are merged with those already held, but the last logins below are
                ' replaced outright, unlike in the web API path.
                AppendBadLogins(user.BadLogins)

                _ValidFrom = user.ValidFrom
                Log.AddText("ValidFrom: " & _ValidFrom.ToLongDateString, True)

                _ValidTo = user.ValidTo
                Log.AddText("ValidTo: " & _ValidTo.ToLongDateString, True)
                _TokenIDs = user.TokenIDs

                _UserSeed = user.UserSeed
                ' Get the global salt value
                Dim globalSalt As String = GetGlobalSaltFromAD()
                ' The salt is replaced only when the global settings entry yields one. If that
                ' lookup throws, the Catch marks the user unloaded.
                If Not String.IsNullOrEmpty(globalSalt) Then
                    _UserSalt = globalSalt
                End If

                _EnableRemoteSeed = user.EnableRemoteSeed
                _LogonHours = user.LogonHours

                _lastLogins = user.LastLogins

                _AdPasswordExistsInVault = user.AdPasswordExistsInVault

                _PinGridMIP = user.PinGridMIP
                _PinGridMIPCreationDate = user.PinGridMIPCreationDate
                _PinGridMatrixNumberOfSquares = user.PinGridMatrixNumberOfSquares
                _PinGridMIPMustChange = user.PinGridMIPMustChange
                _PinGridMIPNeverExpires = user.PinGridMIPNeverExpires
                _PinGridRequire2FA = user.PinGridRequire2FA
                _PinGridEnable2FA = user.PinGridEnable2FA
                _PinGridDelivery = user.PinGridDelivery
                _PinGridQueueType = user.PinGridQueueType

                _PinPhraseAnswersMustChange = user.PinPhraseAnswersMustChange
                _PinPhraseCodeLength = user.PinPhraseCodeLength
                _PinPhraseRequire2FA = user.PinPhraseRequire2FA
                _PinPhraseEnable2FA = user.PinPhraseEnable2FA
                _PinPhraseAnswers = user.PinPhraseAnswers
                _PinPhraseDelivery = user.PinPhraseDelivery
                _PinPhraseQueueType = user.PinPhraseQueueType

                _PinPassPIN = user.PinPassPIN
                _PinPassPINMustChange = user.PinPassPINMustChange
                _PinPassOTPLength = user.PinPassOTPLength
                _PinPassPINisADpassword = user.PinPassPINisADpassword
                _PinPassDelivery = user.PinPassDelivery
                _PinPassQueueType = user.PinPassQueueType

                Log.AddText("AD user properties load complete.", True)
                Log.AddText("User Loaded = True", True)
                _Loaded = True

            Catch ex As Exception

                Log.AddText(String.Format("AD user properties could not be loaded. {0}", ex.Message), True)
                Log.AddText("User Loaded = False", True)
                _Loaded = False

            End Try

        Else

            Log.AddText("AD User could not be loaded.", True)
            Log.AddText("User Loaded = False", True)
            _Loaded = False

        End If

        Log.AddLineBlank()

    End Sub

    Private Sub AppendBadLogins(ByVal newBadLoginsEntry As Date)

        Log.AddHeader2("AppendBadLogins")
        Log.AddText("Adding new entry: " & newBadLoginsEntry.ToShortTimeString, True)

        ' Wraps a single timestamp for the array overload.
        Dim entries() As Date = {newBadLoginsEntry}
        Log.AddText("Calling AppendBadLogins", True)
        AppendBadLogins(entries)

    End Sub

    ''' <summary>
    ''' Merges new failure times into _BadLogins, skipping exact duplicates, and sorts the result
    ''' ascending so the newest failure is last. Nothing or an empty array leaves the list
    ''' untouched, so callers can pass ToDateArray's Nothing for an empty column.
    ''' </summary>
    Private Sub AppendBadLogins(ByVal newBadLoginsEntry As Date())

        Log.AddHeader2("AppendBadLogins()")

        If newBadLoginsEntry Is Nothing Then
            Log.AddText("New BadLogins provided is nothing, exiting sub.", True)
            Log.AddLineBlank()
            Exit Sub
        ElseIf newBadLoginsEntry.Length = 0 Then
            Log.AddText("New BadLogins provided is empty, exiting sub.", True)
            Log.AddLineBlank()
            Exit Sub
        Else
            Log.AddText("New BadLogins provided count: " & newBadLoginsEntry.Count.ToString, True)
        End If

        Dim resultCollection As New List(Of Date)

        If _BadLogins Is Nothing Then
            Log.AddText("Existing BadLogins is nothing.", True)
        ElseIf _BadLogins.Length = 0 Then
            Log.AddText("Existing BadLogins is empty.", True)
        Else
            Log.AddText("Existing BadLogins count: " & _BadLogins.Count.ToString, True)
            resultCollection.AddRange(_BadLogins)
        End If

        If newBadLoginsEntry IsNot Nothing Then
            For Each entry In newBadLoginsEntry
                ' Date equality is exact, so a failure recorded again with the same value is
                ' stored once, while values one second apart count as two failures.
                If resultCollection.Contains(entry) = False Then
                    Log.AddText("Adding new entry: " & entry.ToLongDateString & " " & entry.ToLongTimeString, True)
                    resultCollection.Add(entry)
                End If
            Next
        End If

        resultCollection.Sort()
        _BadLogins = resultCollection.ToArray()

        Log.AddText("Resulting BadLogins count: " & BadLogins.Count.ToString, True)

        Log.AddLineBlank()

    End Sub

#End Region

#Region "Common Methods"

    Public Overrides Function ToString() As String

        ' Return the user in domain\account (upn) format
        Dim AccountNameString As New StringBuilder

        If Not String.IsNullOrEmpty(Realm) Then
            AccountNameString.Append(Realm)
            AccountNameString.Append("\")
        End If

        AccountNameString.Append(AccountName)

        If Not String.IsNullOrEmpty(UPN) Then
            AccountNameString.Append(" (")
            AccountNameString.Append(UPN)
            AccountNameString.Append(")")
        End If

        Return AccountNameString.ToString

    End Function

#Region "String Functions"

    ''' <summary>
    ''' Uses Microsoft.VisualBasic Split on the four-character separator, which returns a single
    ''' empty element for empty input.
    ''' </summary>
    Private Function ToStringArray(ByVal inputString As String) As String()
        ' Takes a <--> seperated string value and outputs a string() value.
        Return Split(inputString, "<-->", , CompareMethod.Text)
    End Function

    ''' <summary>
    ''' Empty input gives Nothing, which AppendBadLogins ignores. Each part is parsed by
    ''' Common.GetDateFromString, the same parser the web API XML uses for its dates.
    ''' </summary>
    Private Function ToDateArray(ByVal inputString As String) As DateTime()
        ' Takes a <--> seperated string value and outputs a date() value.
        If String.IsNullOrEmpty(inputString) Then
            Return Nothing
        Else

            Dim datesList As New List(Of Date)

            For Each datestring As String In ToStringArray(inputString)
                datesList.Add(Fenrirex.Core.Common.GetDateFromString(datestring))
            Next

            Return datesList.ToArray()

        End If
    End Function

    ''' <summary>
    ''' Joins the non-empty entries by prefixing each with the separator, then removes the first
    ''' four characters. {"a", "", "b"} builds "&lt;--&gt;a&lt;--&gt;b" and returns "a&lt;--&gt;b";
    ''' all-empty input stays an empty string.
    ''' </summary>
    Private Function ArrayToString(ByVal inputArray As String()) As String
        ' Takes a string() value and outputs a <--> seperated string value.
        ' Nothing gives an empty string, as in the Date() overload (a user read from the directory
        ' has no YubiKey offline tokens).
        If inputArray Is Nothing Then Return String.Empty
        Dim result As String = ""
        For Each line In inputArray
            If Not String.IsNullOrEmpty(line) Then
                result = result & "<-->" & line
            End If
        Next
        If Not String.IsNullOrEmpty(result) Then
            result = result.Remove(0, 4)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Formats a date as dd/MM/yyyy, adding HH:mm:ss when IncludeTime is True, with single-digit
    ''' parts zero-padded. Day 5, month 3 at 9:07:03 gives "05/03/", then the year, then "
    ''' 09:07:03". This is the form ArrayToString stores for bad logins.
    ''' </summary>
    Friend Function GetStringFromDate(ByVal datDate As Date, ByVal IncludeTime As Boolean) As String
        Dim strDay As String = datDate.Day.ToString
        If strDay.Length = 1 Then strDay = "0" & strDay
        Dim strMonth As String = datDate.Month.ToString
        If strMonth.Length = 1 Then strMonth = "0" & strMonth
        Dim strYear As String = datDate.Year.ToString
        If strYear.Length = 2 Then strYear = ("20" & strYear)

        If IncludeTime Then
            Dim strHour As String = datDate.Hour.ToString
            If strHour.Length = 1 Then strHour = "0" & strHour
            Dim strMinute As String = datDate.Minute.ToString
            If strMinute.Length = 1 Then strMinute = "0" & strMinute
            Dim strSecond As String = datDate.Second.ToString
            If strSecond.Length = 1 Then strSecond = "0" & strSecond
            Return strDay & "/" & strMonth & "/" & strYear & " " & strHour & ":" & strMinute & ":" & strSecond
        Else
            Return strDay & "/" & strMonth & "/" & strYear
        End If
    End Function

    ''' <summary>
    ''' Bad-login dates are stored with their time, so LockedOut can measure the minutes between
    ''' them and now.
    ''' </summary>
    Private Function ArrayToString(ByVal inputArray As Date()) As String
        ' Takes a Date() value and outputs a <--> seperated string value.

        If inputArray Is Nothing Then
            Return String.Empty
        End If

        Dim datesList As New List(Of String)

        For Each datestring As Date In inputArray
            datesList.Add(GetStringFromDate(datestring, True))
        Next

        Return ArrayToString(datesList.ToArray)

    End Function

#End Region

    ''' <summary>
    ''' Loads the user from the authentication server's web API. It sends the account identifier and
    ''' this agent's public certificate. The reply carries a symmetric key encrypted to that
    ''' certificate and the user XML, compressed and encrypted under that key; the XML then goes
    ''' through LoadUserFromXML. Loaded is True only when that parse succeeds.
    ''' </summary>
    Private Async Function LoadUserFromWebAPI() As Task

        Log.AddHeader2("LoadUserFromWebAPI")

        Log.AddText("Initialise Loaded = False", True)
        ' Cleared first, so every early return leaves the user marked unloaded.
        _Loaded = False

        Dim base64cert As String = String.Empty
        ' The certificate object must live for the whole exchange, because the reply's key is
        ' decrypted with it later inside the same block.
        Using aSymetricCrypt As New AsymmetricCrypto()

            'get global settings from singleton
            Log.AddText("Fetching global settings from singleton.", True)
            Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()

            Log.AddText("Loading Desktop Logon Agent Cert", True)

            Try
                If String.IsNullOrEmpty(globalSettings.FenrirexServerTrustedRootCertificate) Then
                    Log.AddText("Fenrirex Server Trusted Root Certificate NOT specified", True)
                    aSymetricCrypt.FromFriendlyName(FenrirexDesktopLogonAgentCert)
                Else
                    Log.AddText("Fenrirex Server Trusted Root Certificate IS specified", True)
                    aSymetricCrypt.FromBase64RootCertChain(globalSettings.FenrirexServerTrustedRootCertificate)
                End If

                Log.AddText("Reload Certificate From Store", True)
                aSymetricCrypt.ReloadCertificateFromStore()

                Log.AddText("Certificate reloaded", True)

                ' Only the public part is exported (X509ContentType.Cert); the reply's key is
                ' later decrypted here with the matching private key. An empty export is treated
                ' like a missing certificate.
                base64cert = aSymetricCrypt.GetBase64Cert(Security.Cryptography.X509Certificates.X509ContentType.Cert)
                If String.IsNullOrEmpty(base64cert) Then
                    Log.AddText("Base64 certificate not available.", True)
                    Log.AddLineBlank()
                    Throw New ApplicationException("Base64 certificate not available.")
                End If
            Catch ex As Exception
                Log.AddText(String.Format("Error: {0}", ex.Message), True)
                Log.AddText("User could not be loaded from WebAPI as the local certificate could not be found.", True)
                Log.AddText("Setting Loaded = False", True)
                _Loaded = False
                Log.AddLineBlank()
                ' Exit Function inside the Using still disposes the certificate object.
                Exit Function
            End Try

            Log.AddText("Getting Authentication Server Manager from Singleton.", True)
            Dim aServer As Fenrirex.Core.AuthenticationServerManager = Singleton.Instance.GetAuthenticationServerManager

            Dim formValues As New Dictionary(Of String, String)

            Log.AddText("Building form Values...", True)
            ' The identifier follows the same preference as LoadUserFromAD: LDAP path, then UPN,
            ' then realm\account, then account name alone.
            If Not String.IsNullOrEmpty(Me.DirectPath) Then
                formValues.Add("accountName", Me.DirectPath)
            ElseIf Not String.IsNullOrEmpty(Me.UPN) Then
                formValues.Add("accountName", Me.UPN)
            ElseIf Not String.IsNullOrEmpty(Me.Realm) Then
                formValues.Add("accountName", Me.Realm & "\" & Me.AccountName)
            Else
                formValues.Add("accountName", Me.AccountName)
            End If

            formValues.Add("base64Cert", base64cert)

            Dim Response As ServerResponse = Await aServer.PostDataToServerAsync("GetUser", formValues)
            Log.AddText(String.Format("Post data to url returned {0}", Response), True)

            If Response.Success = True Then

                ' The result is split at commas into the encrypted key and the compressed
                ' ciphertext. Errors in splitting or decrypting happen outside the inner Try, so
                ' they propagate to the caller with Loaded still False.
                Dim str2Split As String = Response.ParseResult

                Dim symmetricKeyString As String = str2Split.Split(",")(0)
                Dim compressedStr As String = str2Split.Split(",")(1)
                ' Only the private key of the certificate loaded above can recover the symmetric
                ' key.
                Dim symmetricKey As String = aSymetricCrypt.DecryptString(symmetricKeyString)
                Log.AddText(String.Format("symmetricKey length: {0}", symmetricKey.Length), True)
                Dim plainXML = SymmetricCrypto.DecryptCompressed(compressedStr, symmetricKey)
                Log.AddText(String.Format("plainXML length: {0}", plainXML.Length), True)

                Try

                    ' Parse errors are caught here and only mark the user unloaded.
                    LoadUserFromXML(plainXML)

                    Log.AddText("WebAPI User properties load complete.", True)
                    Log.AddText("WebAPI Loaded = True", True)
                    _Loaded = True

                Catch ex As Exception
                    Log.AddText(String.Format("Error: {0}", ex), True)
                    Log.AddText("User Properties failed to load.", True)
                    Log.AddText("User Loaded = False", True)
                    _Loaded = False
                End Try

            Else
                Log.AddText("User could not be loaded as WebAPI return was invalid.", True)
                Log.AddText("User Loaded = False", True)
                _Loaded = False
            End If

        End Using

        Log.AddLineBlank()

    End Function
#End Region

End Class
