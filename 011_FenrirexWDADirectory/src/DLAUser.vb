Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml
Imports Fenrirex.Common
Imports Fenrirex.Core
Imports Fenrirex.Core.Models
Imports Fenrirex.PinPass
Imports Fenrirex.PinGrid
Imports Fenrirex.Yubikey
Imports Fenrirex.Yubikey.Offline
Imports Newtonsoft.Json

Public Class DLAUser
    ''' <summary>
    ''' File name joined directly onto the program folder in the constructor. LoadXMLDatabase,
    ''' SaveXMLDatabase and the policy cleanup in Load all work on the resulting path, so changing
    ''' it moves the cache for every instance.
    ''' </summary>
    Private Const dbFileName As String = "Cache2.dat"
    ''' <summary>
    ''' Shared by every instance, so two DLAUser objects cannot read, rebuild or write the cache
    ''' table at the same time. SyncLock uses Monitor, which is re-entrant on one thread. That is
    ''' why methods holding it can call UpdateDBschema or LoadXMLDatabase, which take it again.
    ''' </summary>
    Private Shared ReadOnly _lockUser As New Object
    ''' <summary>
    ''' Set for the run of SyncGlobalSettingsAndUserCacheFromDirectory and checked at its start. It
    ''' is an instance field, so it only stops a second sync on the same object. Every exit path
    ''' after it is set clears it again.
    ''' </summary>
    Private _cacheUpdateInProgress As Boolean
    Private _programFolder As String
    Private _dbFilePath As String
    ''' <summary>
    ''' _dt is the single cache table and _ds the data set that owns it. LoadXMLDatabase replaces
    ''' both with new objects on every call, so unsaved row changes in the previous table are
    ''' dropped whenever the file is re-read.
    ''' </summary>
    Private _dt As DataTable
    Private _ds As DataSet
    ''' <summary>
    ''' When true, Save writes nothing and Load deletes the cache file, so the profile lives only in
    ''' this object. It is forced true when no program folder is known, or when the folder is
    ''' missing at Load time, whatever the policy says.
    ''' </summary>
    Private _disableOfflineLogons As Boolean
    ''' <summary>
    ''' Recent successful logon messages, each normally a 16-character numeric string starting with
    ''' year, month, day, hour and minute. RecordValidLogin trims it to a time window; the cache
    ''' stores it joined with the &lt;--&gt; separator.
    ''' </summary>
    Private _lastLogins() As String
    Private _desktopLoginAgentPolicy As DesktopLoginAgentPolicy
    ''' <summary>
    ''' Legacy device list: each entry is enabled flag, device type and device id separated by
    ''' colons. GetDevices parses it only when no JSON device list was loaded into _devices.
    ''' </summary>
    Private _tokenDetails() As String
    Private _tokenIDs() As String
    ''' <summary>
    ''' Offline YubiKey records as strings. Only entries containing a comma are parsed into
    ''' YubiKeyStorage objects; others are ignored when read and dropped when
    ''' RecordYubiKeyOfflineLogin rebuilds the array.
    ''' </summary>
    Private _yubiKeyOfflineTokenIDs() As String
    ''' <summary>
    ''' Device list deserialized from the Devices JSON column or the server XML. When set,
    ''' GetDevices returns this same list object, so changes made to its devices are persisted by
    ''' the next Save.
    ''' </summary>
    Private _devices As List(Of Device)
    ''' <summary>
    ''' Mixed credential list deserialized with type names, so subclasses such as FIDO2 credentials
    ''' keep their runtime type. GetFidoCredentials filters it by that type, and
    ''' UpdateCredentialOffline replaces entries in place.
    ''' </summary>
    Private _credentials As List(Of Credential)
    Private _MobileNumber As String
    Private _MailAddress As String
    Private _MailAddress2 As String
    ''' <summary>
    ''' Hashed PinGrid pattern, set by PinGridUpdateMIPinCache from the user salt and the global
    ''' hash level, or copied from the cache row or the server XML. The plain pattern is not kept in
    ''' this object.
    ''' </summary>
    Private _PinGridMIP As String
    Private _PinGridMIPCreationDate As DateTime
    Private _PinGridMatrixNumberOfSquares As Integer
    Private _PinGridMIPMustChange As Boolean
    Private _PinGridMIPNeverExpires As Boolean
    Private _PinGridRequire2FA As Boolean
    Private _PinGridEnable2FA As Boolean
    Private _PinGridDelivery As DeliveryMethods
    Private _PinGridQueueType As QueueOptions
    Private _PinPhraseAnswersMustChange As Boolean
    Private _PinPhraseCodeLength As Integer
    Private _PinPhraseRequire2FA As Boolean
    Private _PinPhraseEnable2FA As Boolean
    Private _PinPhraseAnswers() As String
    Private _PinPhraseDelivery As DeliveryMethods
    Private _PinPhraseQueueType As QueueOptions
    ''' <summary>
    ''' Kept and cached exactly as read from the cache row or the server XML; this class applies no
    ''' hashing or transformation to it before saving.
    ''' </summary>
    Private _PinPassPIN As String
    Private _PinPassPINMustChange As Boolean
    Private _PinPassOTPLength As Integer
    Private _PinPassPINisADpassword As Boolean
    Private _PinPassDelivery As DeliveryMethods
    Private _PinPassQueueType As QueueOptions
    Private _YubiKeyOtpPin As String
    Private _YubiKeyOtpPinMustChange As Boolean
    Private _YubiKeyOtpPinIsAdPassword As Boolean


#Region " Properties "

    ''' <summary>
    ''' Backing field _AccountName is set by the constructor and both loaders.
    ''' SyncGlobalSettingsAndUserCacheFromDirectory also overwrites it temporarily while it walks
    ''' the cached accounts.
    ''' </summary>
    Public ReadOnly Property AccountName As String


    Public ReadOnly Property UPN As String

    Public ReadOnly Property FirstName As String

    Public ReadOnly Property LastName As String

    ''' <summary>
    ''' Preferred key when UpdateUserInDB looks for an existing row to replace. An empty GUID makes
    ''' that lookup fall back to Realm plus AccountName.
    ''' </summary>
    Public ReadOnly Property AccountGuid As String

    Public ReadOnly Property Realm As String

    ''' <summary>
    ''' False when the server answered without this user or no cache row matched. Loaded can still
    ''' be True in the first case, so callers must check both.
    ''' </summary>
    Public ReadOnly Property Exists As Boolean

    ''' <summary>
    ''' Reset to False at the start of each load attempt. It becomes True only after every field was
    ''' read, so a partial read leaves the object unloaded and UpdateUserInDB refuses to write it.
    ''' </summary>
    Public ReadOnly Property Loaded As Boolean

    Public ReadOnly Property Enabled As Boolean

    ''' <summary>
    ''' Bit flags of the authentication providers enabled for this user. It is stored in the cache
    ''' as an integer and tested by the provider check functions below.
    ''' </summary>
    Public ReadOnly Property APL As ApplicationProviderLibraries

    ''' <summary>
    ''' Failed logon times, kept sorted ascending by AppendBadLogins so the last element is the most
    ''' recent. LockedOut relies on that order to time the lockout.
    ''' </summary>
    Public ReadOnly Property BadLogins As DateTime()

    Public ReadOnly Property ValidFrom As DateTime

    Public ReadOnly Property ValidTo As DateTime

    Public ReadOnly Property UserSeed As String

    Public ReadOnly Property UserSalt As String

    ''' <summary>
    ''' When true, GetDevices gives every legacy-parsed device the single seed from
    ''' GetUserRemoteSeed instead of an empty string. For old caches UpdateDBschema fills it from
    ''' two per-provider columns.
    ''' </summary>
    <Obsolete("This method is deprecated, use remote seeds for each device instead.")>
    Public ReadOnly Property EnableRemoteSeed As Boolean

    ''' <summary>
    ''' Expected to be 21 bytes, one per 8-hour block of the week starting Sunday. Nothing means no
    ''' restriction, which IsValidLogonHours treats as allowed.
    ''' </summary>
    Public ReadOnly Property LogonHours As Byte()

    ''' <summary>
    ''' When read from the cache it is derived from whether EncryptedADpassword is non-empty. When
    ''' read from the server XML it comes from its own required element.
    ''' </summary>
    Public ReadOnly Property AdPasswordExistsInVault As Boolean

    ''' <summary>
    ''' Set only by SetOfflineVaultAdPassword or from the cache row; the server XML never sets it.
    ''' GetADpassword decrypts it using the same certificate selection that was used to encrypt it.
    ''' </summary>
    Public ReadOnly Property EncryptedADpassword As String

    ''' <summary>
    ''' The cache reader falls back to Date.MaxValue when the stored value is not a date, and so
    ''' does the server XML reader when the element is absent.
    ''' </summary>
    Public ReadOnly Property AccountExpiresAD As Date

    ''' <summary>
    ''' The cache reader falls back to Date.MaxValue when the stored value is not a date. The server
    ''' XML reader falls back to Date.MinValue when the element is absent.
    ''' </summary>
    Public ReadOnly Property PasswordExpiryDateAD As Date

#Region " Mobile Properties "

    Public ReadOnly Property MobileNumber As String
        Get
            Return _MobileNumber
        End Get
    End Property
    Public ReadOnly Property MailAddress As String
        Get
            Return _MailAddress
        End Get
    End Property
    Public ReadOnly Property MailAddress2 As String
        Get
            Return _MailAddress2
        End Get
    End Property
    ''' <summary>
    ''' Returns the internal array itself, not a copy, so changing its elements changes what the
    ''' next Save writes.
    ''' </summary>
    Public ReadOnly Property LastLogins As String()
        Get
            Return _lastLogins
        End Get
    End Property

#End Region

#Region " PinGrid Properties "

    Public ReadOnly Property PinGridMIP As String
        Get
            Return _PinGridMIP
        End Get
    End Property

    Public ReadOnly Property PinGridMIPCreationDate As DateTime
        Get
            Return _PinGridMIPCreationDate
        End Get
    End Property
    Public ReadOnly Property PinGridMatrixNumberOfSquares As Integer
        Get
            Return _PinGridMatrixNumberOfSquares
        End Get
    End Property
    Public ReadOnly Property PinGridMIPMustChange As Boolean
        Get
            Return _PinGridMIPMustChange
        End Get
    End Property
    Public ReadOnly Property PinGridMIPNeverExpires As Boolean
        Get
            Return _PinGridMIPNeverExpires
        End Get
    End Property
    ''' <summary>
    ''' Computed on each read. With NeverExpires it returns a fixed far-future date; otherwise it
    ''' adds the global PinGridMIPMaxAge, in days, to the creation date. For example, a max age of
    ''' 90 gives a date 90 days after creation, in local time, because PinGridUpdateMIPinCache
    ''' stamps the creation with Now.
    ''' </summary>
    Public ReadOnly Property PinGridMIPExpiryDate As DateTime
        Get
            If _PinGridMIPNeverExpires Then
                Return New Date(9999, 1, 1)
            Else
                Log.AddText("Fetching global settings from singleton.", True, "PinGridMIPExpiryDate")
                Dim dlaSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()
                Return _PinGridMIPCreationDate.AddDays(dlaSettings.PinGridMIPMaxAge)
            End If
        End Get
    End Property
    Public ReadOnly Property PinGridRequire2FA As Boolean
        Get
            Return _PinGridRequire2FA
        End Get
    End Property
    Public ReadOnly Property PinGridEnable2FA As Boolean
        Get
            Return _PinGridEnable2FA
        End Get
    End Property
    Public ReadOnly Property PinGridDelivery As DeliveryMethods
        Get
            Return _PinGridDelivery
        End Get
    End Property
    Public ReadOnly Property PinGridQueueType As QueueOptions
        Get
            Return _PinGridQueueType
        End Get
    End Property

#End Region

#Region " PinPhrase Properties "

    Public ReadOnly Property PinPhraseAnswersMustChange As Boolean
        Get
            Return _PinPhraseAnswersMustChange
        End Get
    End Property
    Public ReadOnly Property PinPhraseCodeLength As Integer
        Get
            Return _PinPhraseCodeLength
        End Get
    End Property
    Public ReadOnly Property PinPhraseRequire2FA As Boolean
        Get
            Return _PinPhraseRequire2FA
        End Get
    End Property
    Public ReadOnly Property PinPhraseEnable2FA As Boolean
        Get
            Return _PinPhraseEnable2FA
        End Get
    End Property
    Public ReadOnly Property PinPhraseAnswers As String()
        Get
            Return _PinPhraseAnswers
        End Get
    End Property
    Public ReadOnly Property PinPhraseDelivery As DeliveryMethods
        Get
            Return _PinPhraseDelivery
        End Get
    End Property
    Public ReadOnly Property PinPhraseQueueType As QueueOptions
        Get
            Return _PinPhraseQueueType
        End Get
    End Property

#End Region

#Region " PinPass Properties "

    Public ReadOnly Property PinPassPIN As String
        Get
            Return _PinPassPIN
        End Get
    End Property
    Public ReadOnly Property PinPassPINMustChange As Boolean
        Get
            Return _PinPassPINMustChange
        End Get
    End Property
    Public ReadOnly Property PinPassOTPLength As Integer
        Get
            Return _PinPassOTPLength
        End Get
    End Property
    Public ReadOnly Property PinPassPINisADpassword As Boolean
        Get
            Return _PinPassPINisADpassword
        End Get
    End Property
    Public ReadOnly Property PinPassDelivery As DeliveryMethods
        Get
            Return _PinPassDelivery
        End Get
    End Property
    Public ReadOnly Property PinPassQueueType As QueueOptions
        Get
            Return _PinPassQueueType
        End Get
    End Property

#End Region

#Region " YubiKey Properties "

    Public ReadOnly Property YubiKeyOtpPin As String
        Get
            Return _YubiKeyOtpPin
        End Get
    End Property
    Public ReadOnly Property YubiKeyOtpPinMustChange As Boolean
        Get
            Return _YubiKeyOtpPinMustChange
        End Get
    End Property
    Public ReadOnly Property YubiKeyOtpPinIsAdPassword As Boolean
        Get
            Return _YubiKeyOtpPinIsAdPassword
        End Get
    End Property

#End Region

#End Region

#Region " Sub New "

    ''' <summary>
    ''' Runs once before the type is first used. It registers the event log source that every
    ''' EventLog.WriteEntry call in this class names, because writing to an unregistered source
    ''' fails. Creating a source needs rights to the event log registry, so a restricted account can
    ''' fail here.
    ''' </summary>
    Shared Sub New()

        If Not EventLog.SourceExists("Fenrirex Windows Desktop Agent") Then
            EventLog.CreateEventSource("Fenrirex Windows Desktop Agent", "Application")
        End If

        InitialiseLog()
    End Sub

    ''' <summary>
    ''' Reads only machine-wide values from the singleton and does not touch the cache file, so
    ''' building an instance is cheap. Load, ExistsInCache or the record methods do the actual file
    ''' work later.
    ''' </summary>
    Public Sub New()

        Log.AddHeader2("New")

        _programFolder = Singleton.Instance().GetProgramFolder()
        Log.AddText($"_programFolder: {_programFolder}", True, ".ctor")

        _desktopLoginAgentPolicy = Singleton.Instance().GetDesktopLoginAgentPolicyValues()

        ' Without a program folder there is nowhere to keep the cache. Offline logons are
        ' therefore switched off regardless of policy, and _dbFilePath stays Nothing.
        If String.IsNullOrEmpty(_programFolder) Then
            _disableOfflineLogons = True
        Else
            _disableOfflineLogons = _desktopLoginAgentPolicy.DisableOfflineLogons
            ' Plain string concatenation: the folder value must already end with a path separator,
            ' otherwise the file name is glued onto the folder's own name.
            _dbFilePath = _programFolder & dbFileName
        End If

        Log.AddText($"_disableOfflineLogons: {_disableOfflineLogons}", True, ".ctor")

    End Sub

    ''' <summary>
    ''' Accepts a domain-qualified name with a backslash, a UPN containing '@', or a bare account
    ''' name. Only the identity fields named here are filled; everything else arrives when Load
    ''' finds the user.
    ''' </summary>
    Public Sub New(ByVal accountName As String)

        Me.New()

        Log.AddText($"Got accountname: {accountName})", True, ".ctor")

        If String.IsNullOrEmpty(accountName) Then
            Throw New ApplicationException("Unable to create user object as AccountName was not specified.")
        ElseIf InStr(accountName, "@", CompareMethod.Text) > 0 Then
            ' Any '@' makes the whole input the UPN, and this test comes before the backslash
            ' test. So an input with both characters is kept as a UPN with Realm and AccountName
            ' left empty.
            _UPN = accountName
        ElseIf InStr(accountName, "\", CompareMethod.Text) > 0 Then
            _Realm = Split(accountName, "\", -1, CompareMethod.Text)(0)
            _AccountName = Split(accountName, "\", -1, CompareMethod.Text)(1)
        Else
            _AccountName = accountName
        End If

    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Masks APL with one provider flag and compares the result to a literal. The four checks below
    ''' follow the same pattern, so each literal must equal the value of the flag it masks, or the
    ''' check is always False.
    ''' </summary>
    Public Function PinGridEnabled() As Boolean
        Return (APL And ApplicationProviderLibraries.PinGrid) = 1
    End Function

    Public Function PinPhraseEnabled() As Boolean
        Return (APL And ApplicationProviderLibraries.PinPhrase) = 2
    End Function

    Public Function PinPassEnabled() As Boolean
        Return (APL And ApplicationProviderLibraries.PinPass) = 4
    End Function

    Public Function PushEnabled() As Boolean
        Return (APL And ApplicationProviderLibraries.Push) = 16
    End Function

    Public Function YubiKeyOtpEnabled() As Boolean
        Return (APL And ApplicationProviderLibraries.YubiKeyOTP) = 8
    End Function

    ''' <summary>
    ''' Keeps only logons inside the tolerance window. Earlier entries are normalised to the
    ''' 16-character form; unreadable or out-of-window ones are dropped and duplicates collapsed.
    ''' The new message is then appended and the whole list saved, so the stored list stays short
    ''' and recent.
    ''' </summary>
    Public Sub RecordValidLogin(ByVal loginMessage As String)

        Log.AddHeader1("RecordValidLogin")
        Log.AddText("Received values          loginMessage: " & loginMessage, True, "RecordValidLogin")

        Log.AddText("Fetching global settings from singleton.", True, "RecordValidLogin")
        Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings

        ' The window in minutes is ToleranceLevel multiplied by TolerancePeriod; for example 3 and
        ' 5 give 15 minutes. A zero in either setting keeps only entries whose minute difference
        ' from now is zero.
        Dim toleranceMinutes As Integer = globalSettings.ToleranceLevel * globalSettings.TolerancePeriod

        Dim newLastLogins As New List(Of String)
        If _lastLogins Is Nothing Then
            Log.AddText("LastLogins is Nothing", True, "RecordValidLogin")
        Else
            Log.AddText($"LastLogins count: {_lastLogins.Count}", True, "RecordValidLogin")
            Dim logonDateTime As DateTime
            Dim loginMsg As String

            For Each lastLogin As String In _lastLogins

                If Not String.IsNullOrEmpty(lastLogin) Then

                    Log.AddText("Processing lastLogin : " & lastLogin, True, "RecordValidLogin")

                    ' Non-numeric entries are taken as hex-encoded messages and converted to the
                    ' standard form. A conversion failure skips only that entry, so one damaged
                    ' value cannot block recording the new login.
                    If Not IsNumeric(lastLogin) Then
                        Try
                            lastLogin = PinPass.Engine.ConvertPinPassHexMessageToStandardMessage(lastLogin, 60)
                        Catch ex As Exception
                            Log.AddText("Error converting ConvertPinPassHexMessageToStandardMessage. Skipping. ", True, "RecordValidLogin")
                            Continue For
                        End Try
                    End If

                    ' Only 16-character messages are parsed. Characters 1-4 are the year, 5-6 the
                    ' month, 7-8 the day, 9-10 the hour and 11-12 the minute; seconds are set to
                    ' zero, and the last four characters are not read here.
                    If lastLogin.Length = 16 Then
                        loginMsg = lastLogin
                        logonDateTime = New Date(CInt(Left(loginMsg, 4)),
                                                 CInt(Mid(loginMsg, 5, 2)),
                                                 CInt(Mid(loginMsg, 7, 2)),
                                                 CInt(Mid(loginMsg, 9, 2)),
                                                 CInt(Mid(loginMsg, 11, 2)), 0)

                        ' Absolute minute distance from the current UTC time, so stamps are read
                        ' as UTC and entries in the future count like past ones. With a 15-minute
                        ' window, an entry 10 minutes old is kept and one 20 minutes old is
                        ' dropped.
                        Dim logonDuration As Long = Math.Abs(DateDiff(DateInterval.Minute, logonDateTime, Date.UtcNow))

                        If logonDuration <= toleranceMinutes And Not newLastLogins.Contains(lastLogin) Then
                            newLastLogins.Add(lastLogin)
                        End If

                    End If

                End If

            Next
        End If

        ' The new message is added without the age check, so it is stored even if its own stamp
        ' lies outside the window. An identical message already kept is not added a second time.
        If Not newLastLogins.Contains(loginMessage) Then
            Log.AddText($"Adding {loginMessage} to LastLogins.", True, "RecordValidLogin")
            newLastLogins.Add(loginMessage)
        End If

        Log.AddText("Updating LastLogins value.", True, "RecordValidLogin")
        _lastLogins = newLastLogins.ToArray

        Log.AddText("Calling Save", True, "RecordValidLogin")
        ' Save writes nothing when offline logons are disabled, so the trimmed list then exists
        ' only in this object until it is discarded.
        Me.Save()

    End Sub

    ''' <summary>
    ''' Rebuilds the offline YubiKey list, putting updatedStorage in place of the entry with the
    ''' same key. If no stored entry has that key nothing is added, so this only updates records
    ''' that already exist. Entries without a comma are left out of the rebuilt array.
    ''' </summary>
    Public Sub RecordYubiKeyOfflineLogin(ByVal updatedStorage As YubiKeyStorage)

        Log.AddHeader1("RecordYubiKeyOfflineLogin")
        Dim newOfflineTokens As New List(Of String)

        For Each stringEntry As String In _yubiKeyOfflineTokenIDs

            If Not String.IsNullOrEmpty(stringEntry) AndAlso stringEntry.Contains(",") Then

                Dim keyValuePair As New YubiKeyStorage(stringEntry)

                ' Matching is by key only; every other entry is re-serialised through
                ' YubiKeyStorage.ToString, so its stored text takes that method's format after the
                ' rebuild.
                If keyValuePair.GetKey = updatedStorage.GetKey Then
                    Log.AddText($"Updating entry: {keyValuePair.GetKey()}", True, "RecordYubiKeyOfflineLogin")
                    newOfflineTokens.Add(updatedStorage.ToString)
                Else
                    Log.AddText($"Retaining entry: {keyValuePair.GetKey()}", True, "RecordYubiKeyOfflineLogin")
                    newOfflineTokens.Add(keyValuePair.ToString)
                End If

            End If

        Next

        Log.AddText("Storing new array", True, "RecordYubiKeyOfflineLogin")
        _yubiKeyOfflineTokenIDs = newOfflineTokens.ToArray


        Log.AddText("Calling Save", True, "RecordYubiKeyOfflineLogin")
        Me.Save()

    End Sub

    ''' <summary>
    ''' Stores a new PinGrid pattern hash and clears the must-change flag. The input is first
    ''' normalised by removing all spaces and one trailing comma; for example '3, 7, 12,' becomes
    ''' '3,7,12'. A stored hash therefore only matches input that is normalised the same way before
    ''' hashing.
    ''' </summary>
    Public Sub PinGridUpdateMIPinCache(ByVal gridSize As Integer, ByVal mip As String)

        Log.AddHeader1("PinGridUpdateMIPinCache")
        Log.AddText("Received Values        gridSize: " & gridSize.ToString, True, "PinGridUpdateMIPinCache")
        Log.AddText("                            MIP: " & Logfile.FormatPassword(mip, ""), True, "PinGridUpdateMIPinCache")

        Log.AddText("Fetching global settings from singleton.", True, "PinGridUpdateMIPinCache")
        Dim dlaSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings

        mip = mip.Replace(" ", "")
        If mip.EndsWith(",") Then mip = mip.Remove(mip.Length - 1, 1)

        ' The salt comes from the loaded profile, so this must run after Load has filled UserSalt.
        ' The hash level is read from the global settings at the time of the call.
        Dim strEncodedMip As String = PinGrid.Engine.GetMIPHash(mip, UserSalt, dlaSettings.PinGridHASHLevel, Log)
        Log.AddText("strEncodedMIP: " & strEncodedMip, True, "PinGridUpdateMIPinCache")

        Log.AddText("Setting property values", True, "PinGridUpdateMIPinCache")
        _PinGridMatrixNumberOfSquares = gridSize
        _PinGridMIP = strEncodedMip
        ' Local time. PinGridMIPExpiryDate adds the global max age to this value, so a new pattern
        ' always starts a full expiry period.
        _PinGridMIPCreationDate = Now()
        _PinGridMIPMustChange = False

        Log.AddText("Calling Save", True, "PinGridUpdateMIPinCache")
        Save()

    End Sub

    ''' <summary>
    ''' Returns one seed per enabled seed-bearing device, but only when PinGrid with 2FA, PinPass or
    ''' Push is enabled; otherwise the array is empty. For Push each device gives an approve and a
    ''' deny seed. For other providers it gives one seed, plus a second biometric seed for
    ''' fingerprint or iris devices, so one enabled fingerprint device yields two.
    ''' </summary>
    Public Function GetTokenSeeds(ByVal authProvider As ApplicationProviderLibraries) As Byte()()

        Log.AddHeader1($"GetTokenSeeds (authProvider: {authProvider})")

        Dim tokenSeeds As New List(Of Byte())

        Log.AddText($"pinGridEnabled: {PinGridEnabled()}, pinPhraseEnabled: {PinPhraseEnabled()}, pinPassEnabled: {PinPassEnabled()}, pushEnabled: {PushEnabled()}", True, "GetTokenSeeds")


        ' Non-short-circuit And/Or, so every provider check runs. The authProvider argument does
        ' not affect this gate; it only decides which kind of seed is produced below.
        If (PinGridEnabled() And PinGridEnable2FA) Or PinPassEnabled() Or PushEnabled() Then

            For Each device As Device In GetDevices()

                Dim deviceEnabled As Boolean = device.Enabled
                Dim tokenType As DeviceTypes = device.DeviceType
                Dim hasBiometrics As Boolean = tokenType = DeviceTypes.BiometricFingerPrint Or tokenType = DeviceTypes.BiometricIris

                If deviceEnabled AndAlso Token.TokenTypeHasSeed(tokenType) Then

                    Dim newTokenId As String = device.DeviceId

                    If authProvider = ApplicationProviderLibraries.Push Then
                        ' Approve and deny seeds are added in that order for each device, so the
                        ' array holds pairs in device order.
                        tokenSeeds.Add(Token.GetPushSeed(PushTokenTypes.Approve, device.DeviceId, device.RemoteSeed))
                        tokenSeeds.Add(Token.GetPushSeed(PushTokenTypes.Deny, device.DeviceId, device.RemoteSeed))
                    Else
                        Log.AddText($"Getting token seed with device remote seed {Logfile.FormatPassword(device.RemoteSeed, "")}", True, "GetTokenSeeds")
                        tokenSeeds.Add(Token.GetSeed(tokenType, newTokenId, False, device.RemoteSeed))

                        If hasBiometrics Then
                            Log.AddText($"Getting biometric token seed with device remote seed {Logfile.FormatPassword(device.RemoteSeed, "")}", True, "GetTokenSeeds")
                            tokenSeeds.Add(Token.GetSeed(tokenType, newTokenId, True, device.RemoteSeed))
                        End If
                    End If

                End If
            Next

        End If

        Log.AddText($"Returning items: {tokenSeeds.ToArray.Count}", True, "GetTokenSeeds")

        Return tokenSeeds.ToArray

    End Function
    ''' <summary>
    ''' Decodes the remote seed of each enabled OATH password device into bytes, in GetDevices
    ''' order. Devices are only consulted when PinPass is enabled; otherwise the result is empty.
    ''' </summary>
    Public Function GetOathSeeds() As Byte()()

        Dim tokenSeeds As New List(Of Byte())

        If PinPassEnabled() Then
            For Each device As Device In GetDevices()

                If device.Enabled AndAlso device.DeviceType = DeviceTypes.OathPassword Then
                    Dim tokenBytes As Byte() = Oath.Engine.ConvertSecretToBytes(device.RemoteSeed, True)
                    tokenSeeds.Add(tokenBytes)
                End If

            Next
        End If

        Return tokenSeeds.ToArray

    End Function

    ''' <summary>
    ''' Filters GetDevices by exact device type and enabled flag and returns the ids in list order.
    ''' The array is empty when nothing matches, including when the user has no devices.
    ''' </summary>
    Public Function GetEnabledDeviceIds(ByVal type As DeviceTypes) As String()

        Log.AddHeader1($"GetEnabledDeviceIds (type: {type})")

        Dim newTokenIds As New List(Of String)

        Dim tokenEnabled As Boolean
        Dim tokenType As DeviceTypes
        Dim devices As List(Of Device) = GetDevices()

        Log.AddText("Devices Count: " & devices.Count, True, "GetEnabledDeviceIds")

        For Each device As Device In devices

            Log.AddText($"Processing device: {device}", True, "GetEnabledDeviceIds")

            tokenEnabled = device.Enabled
            tokenType = device.DeviceType

            Log.AddText("tokenEnabled: " & tokenEnabled.ToString, True, "GetEnabledDeviceIds")
            Log.AddText("tokenType: " & tokenType.ToString, True, "GetEnabledDeviceIds")

            If tokenEnabled AndAlso tokenType = type Then
                newTokenIds.Add(device.DeviceId)
            End If
        Next

        Log.AddText("Returning newTokenIds count: " & newTokenIds.Count, True, "GetEnabledDeviceIds")

        Return newTokenIds.ToArray

    End Function
    ''' <summary>
    ''' Parses each comma-containing offline entry into a YubiKeyStorage. A parse failure is logged
    ''' and only that entry is skipped, so one damaged record does not hide the rest. A new list is
    ''' returned on every call; adding to it does not change the stored array, which only
    ''' RecordYubiKeyOfflineLogin rewrites.
    ''' </summary>
    Public Function GetYubiKeyOfflineTokens() As List(Of YubiKeyStorage)

        Log.AddHeader1("GetYubiKeyOfflineTokens")
        Log.AddText("Declaring yubiKeyOfflineTokens list", True, "GetYubiKeyOfflineTokens")

        Dim offlineTokenValues As New List(Of YubiKeyStorage)
        Log.AddText($"yubiKeyOfflineTokens list declared. Count = {offlineTokenValues.Count}", True, "GetYubiKeyOfflineTokens")

        Log.AddText($"_YubiKeyOfflineTokenIDs : {_yubiKeyOfflineTokenIDs Is Nothing}", True, "GetYubiKeyOfflineTokens")

        For Each stringEntry As String In _yubiKeyOfflineTokenIDs

            Log.AddText($"stringEntry : {stringEntry Is Nothing}", True, "GetYubiKeyOfflineTokens")

            If Not String.IsNullOrEmpty(stringEntry) AndAlso stringEntry.Contains(",") Then

                Try
                    Log.AddText($"String entry: {stringEntry}", True, "GetYubiKeyOfflineTokens")
                    Dim keyValuePair As New YubiKeyStorage(stringEntry)
                    Log.AddText($"Processing entry: {keyValuePair.GetKey()}", True, "GetYubiKeyOfflineTokens")
                    offlineTokenValues.Add(keyValuePair)
                Catch ex As Exception
                    Log.AddText($"Error. Unexpected error occurred processing offline yubikey entry {Environment.NewLine}{ex}", True, "GetYubiKeyOfflineTokens")
                End Try

            End If

        Next

        Log.AddText($"Returning offlineTokenValues count: {offlineTokenValues.Count}", True, "GetYubiKeyOfflineTokens")
        Return offlineTokenValues

    End Function

    ''' <summary>
    ''' Prefers the JSON device list. When that is absent, it builds devices from the legacy
    ''' colon-separated entries instead. That legacy list is rebuilt on every call and not stored,
    ''' so changes to its Device objects are lost, whereas changes to the JSON list persist through
    ''' Save.
    ''' </summary>
    Public Function GetDevices() As List(Of Device)

        Log.AddHeader1("GetDevices")

        If _devices IsNot Nothing Then Return _devices

        Dim newDeviceList As New List(Of Device)

        If _tokenDetails IsNot Nothing Then

            ' All legacy devices share one seed: the old per-user remote seed when
            ' EnableRemoteSeed is set, otherwise an empty string. GetUserRemoteSeed can throw, and
            ' that exception leaves this method.
            Dim remoteSeed As String = If(EnableRemoteSeed, GetUserRemoteSeed, String.Empty)

            For Each detailsEntry As String In _tokenDetails

                Dim newDevice As New Device
                Dim elements As String() = detailsEntry.Split(":"c)

                ' An entry needs exactly three colon-separated parts and a middle part that parses
                ' as DeviceTypes, by name or number; anything else is skipped without logging. So
                ' a device id containing a colon cannot be represented here. A first part of '1'
                ' means enabled; any other value gives a disabled device.
                If elements.Length = 3 Then

                    Dim parsedDeviceType As DeviceTypes

                    If [Enum].TryParse(elements(1), parsedDeviceType) Then

                        newDevice.Enabled = elements(0) = "1"
                        newDevice.DeviceType = parsedDeviceType
                        newDevice.DeviceId = elements(2)
                        newDevice.RemoteSeed = remoteSeed

                        newDeviceList.Add(newDevice)
                    End If
                End If
            Next
        End If

        Return newDeviceList

    End Function

    ''' <summary>
    ''' Returns a new list holding the FIDO2 entries of _credentials in stored order. The entries
    ''' are the same objects, not copies, which is what lets UpdateCredentialOffline locate them by
    ''' reference.
    ''' </summary>
    Public Function GetFidoCredentials() As List(Of Fido2.FidoCredential)
        Log.AddHeader1("GetCredentials")

        Dim credentials As New List(Of Fido2.FidoCredential)()

        If _credentials IsNot Nothing Then
            For Each credential In _credentials
                If TypeOf credential Is Fido2.FidoCredential Then
                    credentials.Add(CType(credential, Fido2.FidoCredential))
                End If
            Next
        End If

        Log.AddText($"Returning {credentials.Count} fido2 credentials.", True, "GetFidoCredentials")
        Return credentials
    End Function

    ''' <summary>
    ''' Replaces the stored FIDO2 credential whose id bytes equal the id of value, keeping its
    ''' position in _credentials, and then saves. Throws ApplicationException when no stored
    ''' credential has that id.
    ''' </summary>
    Public Sub UpdateCredentialOffline(ByVal value As Fido2.FidoCredential)
        Log.AddHeader1("UpdateCredentialOffline")

        Dim fidoCredentials As List(Of Fido2.FidoCredential) = Me.GetFidoCredentials()

        Dim credentialFound As Credential = Nothing
        Dim index As Integer

        For index = 0 To fidoCredentials.Count - 1
            ' Ids are compared byte by byte with SequenceEqual; comparing the arrays themselves
            ' would only test whether they are the same object.
            If (fidoCredentials(index).GetId().SequenceEqual(value.GetId())) Then
                credentialFound = fidoCredentials.Item(index)
                Exit For
            End If
        Next

        If (credentialFound Is Nothing) Then
            Throw New System.ApplicationException($"Credential {value} was not found in user.")
        End If

        ' IndexOf searches the full mixed list by the object found above, which works because
        ' GetFidoCredentials returned the very same instances.
        Dim credentialIndex As Integer = _credentials.IndexOf(credentialFound)
        _credentials(credentialIndex) = value

        Log.AddText("Calling Save", True, "UpdateCredentialOffline")
        Me.Save()
    End Sub

    ''' <summary>
    ''' Adds the current UTC time as a failed logon and saves. Nothing is recorded for a user that
    ''' does not exist or while the account is already locked out.
    ''' </summary>
    Public Sub RecordBadLogin()

        Log.AddHeader1("RecordBadLogin")

        If Not Exists Then
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                $"The user account {Me} does not exist and a bad logon can not be recorded.",
                                EventLogEntryType.Warning, 2877)
            Log.AddText("User does not exist, exiting sub.", True, "RecordBadLogin")
            Exit Sub
        End If

        ' Skipping while locked out keeps the lockout clock fixed: LockedOut measures the duration
        ' from the newest entry, so adding one would restart the countdown. LockedOut itself may
        ' prune old entries or end an expired lockout and save before this method continues.
        If LockedOut() Then
            Log.AddText("Currently Locked Out: True", True, "RecordBadLogin")
            Log.AddText("Not recording this entry", True, "RecordBadLogin")
            Exit Sub
        Else
            Log.AddText("Currently Locked Out: False", True, "RecordBadLogin")
        End If

        Log.AddText("Calling AppendBadLogins", True, "RecordBadLogin")
        AppendBadLogins(Date.UtcNow)

        Log.AddText("Calling Save", True, "RecordBadLogin")
        Save()

    End Sub

    ''' <summary>
    ''' Decides lockout from the stored failures and the global LockoutThreshold, LockoutDuration
    ''' and LockoutReset, and may change and save the list as a side effect. A threshold of 0
    ''' disables lockout, and a duration of 0 keeps the account locked until the list is cleared
    ''' elsewhere. Below the threshold, failures older than LockoutReset minutes are pruned.
    ''' </summary>
    Public Function LockedOut() As Boolean

        Log.AddHeader1("LockedOut")

        Log.AddText("Fetching global settings from singleton.", True, "LockedOut")
        Dim dlaSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()

        Log.AddText("LockoutThreshold: " & dlaSettings.LockoutThreshold.ToString, True, "LockedOut")
        Log.AddText("LockoutReset: " & dlaSettings.LockoutReset.ToString, True, "LockedOut")
        Log.AddText("LockoutDuration: " & dlaSettings.LockoutDuration.ToString, True, "LockedOut")

        Dim lockedOutByBadLogins As Boolean = False

        If Not Exists Then

            EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                $"The user account {Me} does Not exist And can Not be locked out.",
                                EventLogEntryType.Warning, 2878)

            Log.AddText("User does Not exist And can Not be locked ou.", True, "LockedOut")

        ElseIf dlaSettings.LockoutThreshold = 0 Then

            Log.AddText("Account lockout have been disabled as LockoutThreshold Is 0.", True, "LockedOut")

        ElseIf _BadLogins Is Nothing Then

            Log.AddText("BadLogings Is nothing", True, "LockedOut")

        ElseIf _BadLogins.Count = 0 Then

            Log.AddText("BadLogings count: " & _BadLogins.Count.ToString, True, "LockedOut")

        Else

            Log.AddText("BadLogings count: " & _BadLogins.Count.ToString, True, "LockedOut")

            ' At or above the threshold the list is not pruned, so old failures still count toward
            ' the lockout until it ends.
            If _BadLogins.Count >= dlaSettings.LockoutThreshold Then
                'Locked out

                If dlaSettings.LockoutDuration = 0 Then
                    'Remain locked out until an Admin manually unlocks the account.

                    EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                        $"The account {Me} has been locked out due to {_BadLogins.Count} bad login attempts And must be unlocked by an Administrator.",
                                        EventLogEntryType.Warning, 2882)

                    Log.AddText($"Number of bad logons within the reset period has been reached. The account {Me} Is locked out due to {_BadLogins.Count} bad login attempts And must be unlocked by an Administrator.", True, "LockedOut")

                    lockedOutByBadLogins = True

                Else
                    'Remain locked out for a predefined period.
                    Dim lockedOutDateTime As DateTime = _BadLogins((_BadLogins.Count - 1))
                    Log.AddText("lockedOutDateTime: " & lockedOutDateTime.ToShortTimeString, True, "LockedOut")

                    ' The list is sorted ascending, so the element read above is the newest
                    ' failure, and the lockout runs LockoutDuration minutes from it. With a
                    ' duration of 30 and the last failure 10 minutes ago, 20 minutes remain and
                    ' the result is locked; at 30 minutes or more the list is cleared and the
                    ' account unlocks.
                    Dim lockedOutPeriod As Integer = DateDiff(DateInterval.Minute, lockedOutDateTime, Date.UtcNow)
                    Log.AddText("lockedOutPeriod: " & lockedOutPeriod.ToString, True, "LockedOut")

                    Dim lockedOutRemaining As Integer = dlaSettings.LockoutDuration - lockedOutPeriod
                    Log.AddText("lockedOutRemaining: " & lockedOutRemaining.ToString, True, "LockedOut")

                    If lockedOutRemaining > 0 Then
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                            $"The account {Me} has been locked out due to {_BadLogins.Count} bad login attempts." & vbNewLine &
                                            "The account with automatically unlock in " & lockedOutRemaining.ToString & " minutes.",
                                            EventLogEntryType.Warning, 2872)

                        Log.AddText($"Number of bad logons within the reset period has been reached. The account {Me} Is locked out due to {_BadLogins.Count} bad login attempts." & vbNewLine &
                                    $"The account with automatically unlock in {lockedOutRemaining} minutes.", True, "LockedOut")

                        lockedOutByBadLogins = True

                    Else
                        'The account has being automatically unlocked.
                        _BadLogins = Nothing

                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                            $"The account {Me} has been automatically unlocked.",
                                            EventLogEntryType.Information, 1875)

                        Log.AddText($"The account {Me} has been automatically unlocked.", True, "LockedOut")

                        Log.AddText("Calling Save.", True, "LockedOut")
                        ' Saving persists the cleared list, so the next check, which re-reads the
                        ' cache, does not find the old failures and lock the account again.
                        Save()

                    End If
                End If
                Log.AddText("LockoutThreshold: " & dlaSettings.LockoutThreshold.ToString, True, "LockedOut")
            Else
                'Prune list to remove entries outside of the LockoutReset (Normally producing a very small array)
                Dim newBadLogins As New List(Of DateTime)
                ' DateDiff counts whole minute boundaries from each failure to the current UTC
                ' time. With LockoutReset 15, a failure 14 minutes old is kept and one 15 minutes
                ' old is dropped.
                For Each badLogin As Date In _BadLogins
                    If DateDiff(DateInterval.Minute, badLogin, Date.UtcNow) < dlaSettings.LockoutReset Then
                        newBadLogins.Add(badLogin)
                        Log.AddText("Retained existing valid entry: " & badLogin.ToString, True, "LockedOut")
                    End If
                Next
                Log.AddText("badLoginsWithinResetPeriod Count: " & newBadLogins.Count.ToString, True, "LockedOut")

                ' Saves only when something was pruned, so a routine check does not rewrite the
                ' cache file.
                If _BadLogins.Count <> newBadLogins.Count Then
                    _BadLogins = newBadLogins.ToArray
                    Log.AddText("Calling Save", True, "LockedOut")
                    Save()
                End If

            End If
        End If

        Log.AddText("Returning " & lockedOutByBadLogins.ToString, True, "LockedOut")
        Return lockedOutByBadLogins

    End Function

    ''' <summary>
    ''' Checks the current local day and hour against the 21-byte LogonHours array. The day and
    ''' 8-hour block select one byte, the hour within that block selects one bit, and a clear bit
    ''' denies logon. Nothing allows logon; a wrong length or any exception is logged to the event
    ''' log and denies it.
    ''' </summary>
    Public Function IsValidLogonHours() As Boolean

        Log.AddHeader1("IsValidLogonHours")

        If _LogonHours Is Nothing Then
            Log.AddText("Returning: True", True, "IsValidLogonHours")
            Return True
        End If

        Try
            If _LogonHours.Length <> 21 Then
                Throw New ApplicationException("Invalid data found for AD Logon Times. The format must be a byte array of 21 elements.")
            End If

            ' The chosen byte is day index times 3 plus the block index. For example, Monday at
            ' 09:00 is day 1, block 1 (hours 8-15), so byte 4; the nested Select Case spells out
            ' all 21 combinations.
            Dim offsetPosition As Integer
            Dim currentDay As DayOfWeek = Now.DayOfWeek
            Dim hour As Integer = Now.Hour
            Select Case currentDay
                Case DayOfWeek.Sunday
                    Select Case hour
                        Case Is < 8
                            offsetPosition = 0
                        Case Is < 16
                            offsetPosition = 1
                        Case Is < 24
                            offsetPosition = 2
                    End Select
                Case DayOfWeek.Monday
                    Select Case hour
                        Case Is < 8
                            offsetPosition = 3
                        Case Is < 16
                            offsetPosition = 4
                        Case Is < 24
                            offsetPosition = 5
                    End Select
                Case DayOfWeek.Tuesday
                    Select Case hour
                        Case Is < 8
                            offsetPosition = 6
                        Case Is < 16
                            offsetPosition = 7
                        Case Is < 24
                            offsetPosition = 8
                    End Select
                Case DayOfWeek.Wednesday
                    Select Case hour
                        Case Is < 8
                            offsetPosition = 9
                        Case Is < 16
                            offsetPosition = 10
                        Case Is < 24
                            offsetPosition = 11
                    End Select
                Case DayOfWeek.Thursday
                    Select Case hour
                        Case Is < 8
                            offsetPosition = 12
                        Case Is < 16
                            offsetPosition = 13
                        Case Is < 24
                            offsetPosition = 14
                    End Select
                Case DayOfWeek.Friday
                    Select Case hour
                        Case Is < 8
                            offsetPosition = 15
                        Case Is < 16
                            offsetPosition = 16
                        Case Is < 24
                            offsetPosition = 17
                    End Select
                Case DayOfWeek.Saturday
                    Select Case hour
                        Case Is < 8
                            offsetPosition = 18
                        Case Is < 16
                            offsetPosition = 19
                        Case Is < 24
                            offsetPosition = 20
                    End Select
            End Select

            Dim logonHourIndicator As Integer = _LogonHours(offsetPosition)

            If logonHourIndicator > 255 Or logonHourIndicator < 0 Then
                Throw New ApplicationException("Invalid Logon Time value of " & logonHourIndicator.ToString & " at position " & offsetPosition.ToString & ". Values should be between 0 And 255.")
            End If

            Dim sunday12amTo8am As Boolean
            Dim sunday8amTo4pm As Boolean
            Dim sunday4pmTo12pm As Boolean
            Dim monday12amTo8am As Boolean
            Dim monday8amTo4pm As Boolean
            Dim monday4pmTo12pm As Boolean
            Dim tuesday12amTo8am As Boolean
            Dim tuesday8amTo4pm As Boolean

            ' Tests the bits from high to low, adding each bit's value once it is found clear, so
            ' each flag ends true exactly when its bit is 0. Despite their names, the eight flags
            ' stand for bit positions 7 down to 0 of the selected byte, whatever the day. For
            ' example, 254 (only bit 0 clear) sets only sunday12amTo8am, and 127 sets only
            ' tuesday8amTo4pm.
            If logonHourIndicator < 128 Then
                logonHourIndicator += 128
                tuesday8amTo4pm = True
            End If
            If logonHourIndicator < 192 Then
                logonHourIndicator += 64
                tuesday12amTo8am = True
            End If
            If logonHourIndicator < 224 Then
                logonHourIndicator += 32
                monday4pmTo12pm = True
            End If
            If logonHourIndicator < 240 Then
                logonHourIndicator += 16
                monday8amTo4pm = True
            End If
            If logonHourIndicator < 248 Then
                logonHourIndicator += 8
                monday12amTo8am = True
            End If
            If logonHourIndicator < 252 Then
                logonHourIndicator += 4
                sunday4pmTo12pm = True
            End If
            If logonHourIndicator < 254 Then
                logonHourIndicator += 2
                sunday8amTo4pm = True
            End If
            If logonHourIndicator < 255 Then
                logonHourIndicator += 1
                sunday12amTo8am = True
            End If

            ' The hour modulo 8 selects the bit: hours 0, 8 and 16 test bit 0, up to hours 7, 15
            ' and 23 testing bit 7. So when the selected byte is 254, only the first hour of its
            ' 8-hour block is refused and the other seven are allowed.
            Select Case hour
                Case 0, 8, 16
                    If sunday12amTo8am Then Return False
                Case 1, 9, 17
                    If sunday8amTo4pm Then Return False
                Case 2, 10, 18
                    If sunday4pmTo12pm Then Return False
                Case 3, 11, 19
                    If monday12amTo8am Then Return False
                Case 4, 12, 20
                    If monday8amTo4pm Then Return False
                Case 5, 13, 21
                    If monday4pmTo12pm Then Return False
                Case 6, 14, 22
                    If tuesday12amTo8am Then Return False
                Case 7, 15, 23
                    If tuesday8amTo4pm Then Return False
            End Select

            Log.AddText("Returning: True", True, "IsValidLogonHours")
            Return True

        Catch ex As Exception
            ' Any failure, including the length check above, denies logon rather than allowing it,
            ' and the event log entry carries the exception message.
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                $"An error occurred while checking the Active Directory logon hours for {Me}." & ex.Message,
                                EventLogEntryType.Error, 3885)

            Log.AddText("Returning:  False", True, "IsValidLogonHours")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Re-reads the cache file and reports whether any row matches this object's AccountName and
    ''' Realm, case-insensitively. UPN and AccountGuid only decide whether an identity was given at
    ''' all; they are not used for matching. Returns False when no folder or no readable cache
    ''' exists.
    ''' </summary>
    Public Function ExistsInCache() As Boolean

        Log.AddHeader1("User ExistsInCache")

        If String.IsNullOrEmpty(AccountName) AndAlso String.IsNullOrEmpty(UPN) AndAlso String.IsNullOrEmpty(AccountGuid) Then
            Log.AddText("An Account has Not been specified in the New. Returning false.", True, "ExistsInCache")
            Return False
        End If

        If String.IsNullOrEmpty(_programFolder) OrElse Not System.IO.Directory.Exists(_programFolder) Then
            Log.AddText($"The Program Folder folder does Not exist Or cannot be accessed: {_programFolder}. Returning false.", True, "ExistsInCache")
            Return False
        End If

        ' LoadXMLDatabase replaces _ds and _dt, so any unsaved row changes this object held are
        ' discarded by this check.
        If Not LoadXMLDatabase() Then
            Log.AddText("User cache database not found. Returning false.", True, "ExistsInCache")
            Return False
        End If

        Dim found As Boolean

        SyncLock _lockUser

            Log.AddText("Initialise Loaded = False", True, "ExistsInCache")

            UpdateDBschema()

            Log.AddText($"Entries in cache: {_dt.Rows.Count}", True, "ExistsInCache")

            Log.AddText($"AccountName: {AccountName}", True, "ExistsInCache")
            Log.AddText($"Realm: {Realm}", True, "ExistsInCache")
            Log.AddText($"UPN: {UPN}", True, "ExistsInCache")
            Log.AddText($"AccountGuid: {AccountGuid}", True, "ExistsInCache")

            For Each row As DataRow In _dt.Rows

                If String.Compare(AccountName, row("AccountName").ToString, True) = 0 _
                    AndAlso String.Compare(Realm, row("Realm").ToString, True) = 0 Then

                    found = True
                    Exit For

                End If

            Next

            Log.AddText($"found in Realm and AccountName: {found}", True, "ExistsInCache")

        End SyncLock

        Return found

    End Function

    ''' <summary>
    ''' Fills the object by a policy-dependent path. With offline logons disabled it asks the server
    ''' directly and deletes any cache file afterwards. Otherwise it reads the cache and refreshes
    ''' from the server when the user is missing or offline device-less OTP is barred. When no
    ''' account was given, it resyncs the global settings and every cached user instead. Nothing
    ''' happens until the global settings have loaded.
    ''' </summary>
    Public Sub Load()

        Log.AddHeader1("User Load")

        Log.AddText("Received values                 UPN: " & UPN, True, "Load")
        Log.AddText("                        AccountName: " & AccountName, True, "Load")
        Log.AddText("                             Domain: " & Realm, True, "Load")
        Log.AddText("                        AccountGuid: " & AccountGuid, True, "Load")

        ' Only checks that some identity was supplied; it does not mean the user was found
        ' anywhere.
        Dim foundUser As Boolean = (Not String.IsNullOrEmpty(AccountName)) OrElse
                                   (Not String.IsNullOrEmpty(UPN)) OrElse
                                   (Not String.IsNullOrEmpty(AccountGuid))

        If foundUser Then
            Log.AddText($"Using Account: {Me}", True, "Load")
        Else
            Log.AddText("An Account has Not been specified in the New.", True, "Load")
        End If

        If String.IsNullOrEmpty(_programFolder) OrElse Not System.IO.Directory.Exists(_programFolder) Then
            Log.AddText($"The Program Folder folder does Not exist Or cannot be accessed: {_programFolder}", True, "Load")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                $"The Program Folder folder does Not exist Or cannot be accessed: {_programFolder}" & vbNewLine &
                                "Offline logons have been temporarily disabled.",
                                EventLogEntryType.Error, 3881)
            _disableOfflineLogons = True
        End If

        Log.AddText("Fetching global settings from singleton.", True, "Load")
        If Singleton.Instance().GetGlobalSettings().Loaded Then

            Log.AddText("Global Settings Loaded", True, "Load")

            If foundUser Then

                Dim currentStatus As AuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus()

                Log.AddText($"currentStatus: {currentStatus}", True, "Load")
                Log.AddText($"disableOfflineLogons: {_disableOfflineLogons}", True, "Load")

                If _disableOfflineLogons Then
                    'Working online only
                    If currentStatus = AuthenticationServerStatus.Offline Then
                        Log.AddText("Working Offline with no cache. Unable to load user.", True, "Load")
                    Else
                        Log.AddText("Calling LoadUserFromWebAPI", True, "Load")
                        ' The async server call is waited on synchronously, so Load blocks the
                        ' calling thread until the request completes or fails.
                        LoadUserFromWebAPI().GetAwaiter().GetResult()
                        Log.AddText($"User loaded: {Loaded}", True, "Load")
                        Log.AddText($"User exists: {Exists}", True, "Load")
                    End If
                Else
                    ' Working Online or offline.
                    ' Open the database and Search the cache.

                    Log.AddText("Calling LoadXMLDatabase", True, "Load")
                    ' False can mean no file, an unreadable file, or one that failed to decrypt
                    ' and was just deleted. In those cases a fresh empty schema is built so a
                    ' later Save can write a new file, and Loaded stays False.
                    Dim dbOpened As Boolean = LoadXMLDatabase()

                    Log.AddText($"dbOpened: {dbOpened}", True, "Load")

                    If dbOpened Then
                        Log.AddText("Calling LoadUserFromCache", True, "Load")
                        LoadUserFromCache()
                    Else
                        Log.AddText("Calling CreateNewDBschema", True, "Load")
                        CreateNewDBschema()
                    End If

                    Log.AddText($"User Loaded: {Loaded}", True, "Load")

                    If Loaded Then

                        ' When policy bars offline device-less OTP, the cached profile is
                        ' refreshed from the server even though the user was found. UpdateUserInDB
                        ' leaves the user seed out of the row under the same policy.
                        If _desktopLoginAgentPolicy.DisableOfflineDevicelessOtpAuth AndAlso _desktopLoginAgentPolicy.DevicelessOtpAuthProvider <> DevicelessOtpAuthProviders.None Then

                            Log.AddText("This system Is configured to use " & CType(_desktopLoginAgentPolicy.DevicelessOtpAuthProvider, DevicelessOtpAuthProviders).ToString() & " for device-less OTP authentication however offline device-less OTP authentication has been disabled by Group Policy.",
                                        True, "Load")

                            Log.AddText("Calling UpdateCacheEntryFromDirectory()", True, "Load")
                            UpdateCacheEntryFromDirectory()

                            If currentStatus = AuthenticationServerStatus.Offline Then
                                EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                                    $"The user account {Me} was found In the user cache but the system policy has disabled device-less OTP logins When working offline.",
                                                    EventLogEntryType.Information, 1884)
                            End If

                        End If
                    Else
                        'User was not found in the cache - try the Web API.
                        Log.AddText("Calling UpdateCacheEntryFromDirectory()", True, "Load")
                        ' Not found in the cache, so the server is tried.
                        ' UpdateCacheEntryFromDirectory makes no request while the status is
                        ' Offline, leaving Loaded False.
                        UpdateCacheEntryFromDirectory()
                        If currentStatus = AuthenticationServerStatus.Offline Then
                            EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                                $"The user account {Me} was Not found In the user cache And an Authentication Server Is currently unavailable.",
                                                EventLogEntryType.Warning, 2876)
                        End If
                    End If
                End If
            End If

        Else
            ' Leaving here also skips the housekeeping below, so the cache file is neither deleted
            ' nor resynced while the settings are unknown.
            _Loaded = False
            Log.AddText("Global Settings still Not loaded. Can't load user either.", True, "Load")
            Exit Sub
        End If

        ' CleanUp - Housekeeping after load.

        If _disableOfflineLogons Then
            'Removing any existing database is policy is set to disableOfflineLogons
            If File.Exists(_dbFilePath) Then
                Try
                    ' Policy forbids offline logons, so an existing cache file, which holds the
                    ' profiles of every cached user, is removed. A failure is reported to the
                    ' event log and Load carries on.
                    File.Delete(_dbFilePath)
                    Log.AddText("The User cache database has been removed based on policy.", True, "Load")
                    EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                        "The User cache database has been removed based on policy.",
                                        EventLogEntryType.Information, 1878)
                Catch ex As Exception
                    Log.AddText($"Error: {ex.Message}", True, "Load")
                    EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                        $"An error occurred trying to remove the User cache database: {ex.Message}",
                                        EventLogEntryType.Error, 3882)
                End Try
            End If
        Else
            ' A Load without an account refreshes the global settings and every cached user from
            ' the server instead of loading one user.
            If Not foundUser Then
                Log.AddText("Calling UpdateGlobalSettingsAndUserCacheFromDirectory.", True, "Load")
                SyncGlobalSettingsAndUserCacheFromDirectory()
            End If
        End If

        Log.AddText($"Loaded: {_Loaded}. Load complete.", True, "Load")

    End Sub

    ''' <summary>
    ''' Encrypts the plain AD password with the agent certificate, stores it for offline use, and
    ''' saves. It is stored only when the vault is enabled, the user is loaded (from the cache if
    ''' needed) and encryption succeeds. Every other case sets the stored value to empty, so a call
    ''' can also wipe a previously saved password.
    ''' </summary>
    Public Sub SetOfflineVaultAdPassword(ByVal plainTextPassword As String)

        Log.AddHeader1("SetOfflineVaultAdPassword")
        Log.AddText("                       password: " & Logfile.FormatPassword(plainTextPassword, "Windows Desktop Agent"), True, "SetOfflineVaultAdPassword")

        If String.IsNullOrEmpty(plainTextPassword) Then
            Log.AddText("Setting an empty password", True, "SetOfflineVaultAdPassword")
            _EncryptedADpassword = String.Empty

        Else

            Log.AddText("Fetching global settings from singleton.", True, "SetOfflineVaultAdPassword")
            Dim dlaSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()
            Log.AddText($"Password Vault Enabled: {dlaSettings.PasswordVaultEnabled}", True, "SetOfflineVaultAdPassword")

            If dlaSettings.PasswordVaultEnabled Then

                Log.AddText($"User Loaded: {Loaded}", True, "SetOfflineVaultAdPassword")

                ' A profile that was never loaded is read from the cache here, because
                ' UpdateUserInDB writes nothing for an unloaded user and the encrypted value would
                ' be lost.
                If Not Loaded Then

                    Log.AddText("Calling LoadXMLDatabase", True, "SetOfflineVaultAdPassword")
                    Dim dbOpened As Boolean = LoadXMLDatabase()

                    Log.AddText($"dbOpened: {dbOpened}", True, "SetOfflineVaultAdPassword")


                    If dbOpened Then
                        Log.AddText("Calling LoadUserFromCache", True, "SetOfflineVaultAdPassword")
                        LoadUserFromCache()
                    End If
                    Log.AddText($"User Loaded: {Loaded}", True, "SetOfflineVaultAdPassword")

                End If

                If Loaded Then
                    Try
                        ' Certificate selection mirrors GetADpassword and LoadUserFromWebAPI: the
                        ' configured root chain when present, otherwise the certificate found by
                        ' friendly name. A value encrypted under one choice is expected to be
                        ' decrypted under the same one.
                        Using crypto As New AsymmetricCrypto
                            Log.AddText("Loading Windows Desktop Agent Certificate", True, "SetOfflineVaultAdPassword")
                            If String.IsNullOrEmpty(dlaSettings.FenrirexServerTrustedRootCertificate) Then
                                Log.AddText("Online Vault Trusted Root Certificate NOT specified", True, "SetOfflineVaultAdPassword")
                                LoadCertFromFriendlyName(crypto)
                            Else
                                Log.AddText("Fenrirex Server Trusted Root Certificate IS specified", True, "SetOfflineVaultAdPassword")
                                crypto.FromBase64RootCertChain(dlaSettings.FenrirexServerTrustedRootCertificate)
                            End If

                            Log.AddText("Encrypting password", True, "SetOfflineVaultAdPassword")
                            _EncryptedADpassword = crypto.EncryptString(plainTextPassword)
                            Log.AddText("Encrypted password: " & _EncryptedADpassword, True, "SetOfflineVaultAdPassword")

                        End Using

                    Catch ex As Exception
                        Log.AddText("Error: " & ex.Message, True, "SetOfflineVaultAdPassword")
                        ' An encryption failure stores an empty value rather than the plain
                        ' password.
                        _EncryptedADpassword = String.Empty
                    End Try
                Else
                    ' The user could not be loaded. Don't save the ADpassword
                    _EncryptedADpassword = String.Empty
                End If

            Else
                ' No Offline Vault encryption - don't save the ADpassword
                _EncryptedADpassword = String.Empty
            End If
        End If

        Log.AddText("Calling Save", True, "SetOfflineVaultAdPassword")
        Save()

    End Sub

    ''' <summary>
    ''' Refreshes this user from the server and writes the result to the cache. While the status is
    ''' Offline nothing changes; a failed request leaves Loaded False and skips the save.
    ''' </summary>
    Public Sub UpdateCacheEntryFromDirectory()

        Log.AddHeader1("UpdateCacheEntryFromDirectory")

        Dim currentStatus As AuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus()
        Log.AddText($"currentStatus: {currentStatus}", True, "UpdateCacheEntryFromDirectory")

        If currentStatus = AuthenticationServerStatus.Offline Then
            Log.AddText("Working Offline", True, "UpdateCacheEntryFromDirectory")
            Log.AddText("Unable to update cache when offline", True, "UpdateCacheEntryFromDirectory")
        Else

            Log.AddText("Calling LoadUserFromWebAPI", True, "UpdateCacheEntryFromDirectory")
            LoadUserFromWebAPI().GetAwaiter().GetResult()
            Log.AddText($"User loaded: {Loaded}", True, "UpdateCacheEntryFromDirectory")
            Log.AddText($"User exists: {Exists}", True, "UpdateCacheEntryFromDirectory")

            If Loaded Then
                Log.AddText("Calling Save", True, "UpdateCacheEntryFromDirectory")
                Save()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the decrypted vault password, or an empty string when none is stored or decryption
    ''' fails. The error is only written to the log, so callers cannot tell the two cases apart.
    ''' </summary>
    Public Function GetADpassword() As String

        Log.AddHeader1("GetADpassword")
        Dim password As String = String.Empty

        Log.AddText($"OfflineVaultPassword: {EncryptedADpassword}", True, "GetADpassword")

        If String.IsNullOrEmpty(EncryptedADpassword) Then
            'Not found in the offline vault cache
            Log.AddText("Returning empty string", True, "GetADpassword")

        Else
            Try

                Log.AddText("Fetching global settings from singleton.", True, "GetADpassword")
                Dim dlaSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()

                Log.AddText("Attempting to decrypt password from Offline Vault", True, "GetADpassword")

                'Decrypt from Offline Vault before returning the ADpassword
                Using crypto As New AsymmetricCrypto
                    Log.AddText("Loading Windows Desktop Agent Certificate", True, "GetADpassword")
                    If String.IsNullOrEmpty(dlaSettings.FenrirexServerTrustedRootCertificate) Then
                        Log.AddText("Online Vault Trusted Root Certificate NOT specified", True, "GetADpassword")
                        LoadCertFromFriendlyName(crypto)
                    Else
                        Log.AddText("Fenrirex Server Trusted Root Certificate IS specified", True, "GetADpassword")
                        crypto.FromBase64RootCertChain(dlaSettings.FenrirexServerTrustedRootCertificate)
                    End If
                    Log.AddText("Reload Certificate From Store", True, "GetADpassword")
                    ' Decryption is preceded by a reload from the certificate store, as in
                    ' LoadUserFromWebAPI; SetOfflineVaultAdPassword encrypts without this step.
                    crypto.ReloadCertificateFromStore()
                    Log.AddText("Decrypting password", True, "GetADpassword")
                    password = crypto.DecryptString(EncryptedADpassword)
                End Using
            Catch ex As Exception
                Log.AddText($"Error: {ex.Message}", True, "GetADpassword")
            End Try
        End If

        Return password

    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Writes this user into the table and the table to disk, unless offline logons are disabled.
    ''' If UpdateUserInDB throws, the whole table is dropped and rebuilt with only this user, so
    ''' every other cached user is missing from the file written below.
    ''' </summary>
    Private Sub Save()

        Log.AddHeader2("User Save")

        If Not _disableOfflineLogons Then

            Log.AddText("Calling UpdateUserInDB", True, "Save")
            Try
                UpdateUserInDB()
            Catch ex As Exception

                _ds.Tables.Clear()
                _dt = New DataTable

                Log.AddText("Calling CreateNewDBschema", True, "Save")
                CreateNewDBschema()

                Try
                    Log.AddText("Calling UpdateUserInDB again", True, "Save")
                    UpdateUserInDB()
                Catch ex2 As Exception
                    Log.AddText($"Error during UpdateUserInDB: {ex2.Message}", True, "Save")

                End Try
            End Try

            Log.AddText("Calling SaveXMLDatabase", True, "Save")
            ' Runs even when both row updates failed. SaveXMLDatabase writes only when the data
            ' set holds exactly one table.
            SaveXMLDatabase()
        End If
    End Sub

    ''' <summary>
    ''' Derives the legacy per-user remote seed by hashing UserSeed. Returns an empty string when
    ''' there is no seed and rethrows hashing failures as ApplicationException, which also
    ''' propagates out of GetDevices.
    ''' </summary>
    <Obsolete("This fetches the legacy remote seed calculated in product versions < 4.2")>
    Public Function GetUserRemoteSeed() As String

        Log.AddHeader2("GetUserRemoteSeed")

        If String.IsNullOrEmpty(UserSeed) Then
            Log.AddText("Error: UserSeed is Null or Empty", True, "GetUserRemoteSeed")
            Return String.Empty
        End If

        Dim hashPattern As String
        Try
            hashPattern = SymmetricCrypto.GetRemoteSeedHash(UserSeed)
        Catch ex As Exception
            Log.AddText($"Error: {ex.Message}", True, "GetUserRemoteSeed")
            Throw New ApplicationException($"Unable to generate a remote seed. {ex.Message}")
        End Try

        Log.AddText($"hashPattern length: {hashPattern.Length}", True, "GetUserRemoteSeed")
        Return hashPattern

    End Function

    ''' <summary>
    ''' Returns the existing entries, in order and including empty or duplicate ones, followed by
    ''' each non-empty new entry not yet present. For example {A, B} merged with [B, C, ''] gives
    ''' {A, B, C}. One occurrence of a specific literal entry is then removed. Either input may be
    ''' Nothing.
    ''' </summary>
    Private Function MergeLastLogins(ByVal existingLastLogins As String(), ByVal newLastLogins As List(Of String)) As String()

        Log.AddHeader2("MergeLastLogins")

        Dim resultCollection As New List(Of String)

        If existingLastLogins Is Nothing Then
            Log.AddText("existingLastLogins is Nothing", True, "MergeLastLogins")
        Else
            Dim index As Integer = 0
            For Each lastLogin As String In existingLastLogins
                index += 1
                Log.AddText($"existingLastLogins {index}: {lastLogin}", True, "MergeLastLogins")
            Next
            resultCollection.AddRange(existingLastLogins)
            Log.AddText($"resultCollection count: {resultCollection.Count}", True, "MergeLastLogins")
        End If

        If newLastLogins Is Nothing Then
            Log.AddText("newLastLogins is Nothing", True, "MergeLastLogins")
        Else
            Dim index = 0
            For Each lastLogin As String In newLastLogins
                index += 1
                Log.AddText($"newLastLogins {index}: {lastLogin}", True, "MergeLastLogins")
            Next

            For Each lastLogin As String In newLastLogins
                If Not String.IsNullOrEmpty(lastLogin) AndAlso Not resultCollection.Contains(lastLogin) Then
                    Log.AddText($"Adding newLastLogins entry: {lastLogin}", True, "MergeLastLogins")
                    resultCollection.Add(lastLogin)
                End If
            Next

            Log.AddText($"resultCollection count after newLastLogins: {resultCollection.Count}", True, "MergeLastLogins")
        End If

        ' List.Remove deletes only the first occurrence, so a literal repeated in the existing
        ' array survives once.
        If resultCollection.Contains("1970010100000000") Then
            Log.AddText("Removing 1970010100000000 entry...", True, "MergeLastLogins")
            resultCollection.Remove("1970010100000000")
        End If


        Dim i As Integer = 0
        For Each str As String In resultCollection
            i += 1
            Log.AddText($"resultCollection {i}: {str}", True, "MergeLastLogins")
        Next

        Log.AddText($"Returning array size: {resultCollection.Count}", True, "MergeLastLogins")
        Return resultCollection.ToArray

    End Function

    ''' <summary>
    ''' Upgrades a table loaded from an older cache in place. It adds columns newer code reads,
    ''' drops unused ones, and migrates data where a column was replaced. It runs before rows are
    ''' read or written, so LoadUserFromCache and UpdateUserInDB can assume the current column set.
    ''' Nothing happens when no table exists.
    ''' </summary>
    Private Sub UpdateDBschema()

        Log.AddHeader2("UpdateDBschema")

        Log.AddText($"dt is Nothing: {_dt Is Nothing}", True, "UpdateDBschema")

        If _dt IsNot Nothing Then

            SyncLock _lockUser

                If Not _dt.Columns.Contains("Credentials") Then
                    _dt.Columns.Add(New DataColumn("Credentials", Type.GetType("System.String")))
                    Log.AddText("Added column: Credentials", True, "UpdateDBschema")
                End If

                If Not _dt.Columns.Contains("YubiKeyOtpPin") Then
                    _dt.Columns.Add(New DataColumn("YubiKeyOtpPin", Type.GetType("System.String")))
                    Log.AddText("Added column: YubiKeyOtpPin", True, "UpdateDBschema")
                End If

                If Not _dt.Columns.Contains("YubiKeyOtpPinMustChange") Then
                    _dt.Columns.Add(New DataColumn("YubiKeyOtpPinMustChange", Type.GetType("System.Boolean")))
                    Log.AddText("Added column: YubiKeyOtpPinMustChange", True, "UpdateDBschema")
                End If

                If Not _dt.Columns.Contains("YubiKeyOtpPinIsADpassword") Then
                    _dt.Columns.Add(New DataColumn("YubiKeyOtpPinIsADpassword", Type.GetType("System.Boolean")))
                    Log.AddText("Added column: YubiKeyOtpPinIsADpassword", True, "UpdateDBschema")
                End If

                If Not _dt.Columns.Contains("Devices") Then
                    _dt.Columns.Add(New DataColumn("Devices", Type.GetType("System.String")))
                    Log.AddText("Added column: Devices", True, "UpdateDBschema")
                End If

                If _dt.Columns.Contains("Exists") Then
                    _dt.Columns.Remove("Exists")
                    Log.AddText("Removed column: Exists", True, "UpdateDBschema")
                End If

                If _dt.Columns.Contains("DirectPath") Then
                    _dt.Columns.Remove("DirectPath")
                    Log.AddText("Removed column: DirectPath", True, "UpdateDBschema")
                End If

                If Not _dt.Columns.Contains("AccountGuid") Then
                    _dt.Columns.Add(New DataColumn("AccountGuid", Type.GetType("System.String")))
                    Log.AddText("Added column: AccountGuid", True, "UpdateDBschema")
                End If

                If Not _dt.Columns.Contains("MobileNumber") Then
                    _dt.Columns.Add(New DataColumn("MobileNumber", Type.GetType("System.String")))
                    Log.AddText("Added column: MobileNumber", True, "UpdateDBschema")
                End If
                If Not _dt.Columns.Contains("MailAddress") Then
                    _dt.Columns.Add(New DataColumn("MailAddress", Type.GetType("System.String")))
                    Log.AddText("Added column: MailAddress", True, "UpdateDBschema")
                End If
                If Not _dt.Columns.Contains("MailAddress2") Then
                    _dt.Columns.Add(New DataColumn("MailAddress2", Type.GetType("System.String")))
                    Log.AddText("Added column: MailAddress2", True, "UpdateDBschema")
                End If
                If Not _dt.Columns.Contains("PasswordExpiryDateAD") Then
                    _dt.Columns.Add(New DataColumn("PasswordExpiryDateAD", Type.GetType("System.DateTime")))
                    Log.AddText("Added column: PasswordExpiryDateAD", True, "UpdateDBschema")
                End If
                If Not _dt.Columns.Contains("AccountExpiresAD") Then
                    _dt.Columns.Add(New DataColumn("AccountExpiresAD", Type.GetType("System.DateTime")))
                    Log.AddText("Added column: AccountExpiresAD", True, "UpdateDBschema")
                End If

                If Not _dt.Columns.Contains("TokenDetails") Then
                    _dt.Columns.Add(New DataColumn("TokenDetails", Type.GetType("System.String")))
                End If

                ' The new column is filled by OR-ing the two legacy per-provider flags. Those
                ' legacy columns are removed just below, so this block must stay ahead of the
                ' removals.
                If Not _dt.Columns.Contains("EnableRemoteSeed") Then
                    _dt.Columns.Add(New DataColumn("EnableRemoteSeed", Type.GetType("System.Boolean")))
                    Log.AddText("Added column: EnableRemoteSeed", True, "UpdateDBschema")
                    'Migration of EnableRemoteSeed Values
                    For Each row As DataRow In _dt.Rows
                        Dim enableRemoteSeed As Boolean = CBool(row("PinGridRequireRemoteSeed")) Or CBool(row("PinPassRequireRemoteSeed"))
                        row("EnableRemoteSeed") = enableRemoteSeed
                        Log.AddText("Migrated EnableRemoteSeed value for account """ & row("AccountName").ToString & """: " & row("EnableRemoteSeed").ToString, True, "UpdateDBschema")
                    Next
                End If

                If _dt.Columns.Contains("PinGridRequireRemoteSeed") Then
                    _dt.Columns.Remove("PinGridRequireRemoteSeed")
                    Log.AddText("Removed column: PinGridRequireRemoteSeed", True, "UpdateDBschema")
                End If

                If _dt.Columns.Contains("PinPassRequireRemoteSeed") Then
                    _dt.Columns.Remove("PinPassRequireRemoteSeed")
                    Log.AddText("Removed column: PinPassRequireRemoteSeed", True, "UpdateDBschema")
                End If

                If Not _dt.Columns.Contains("YubiKeyOfflineTokenIDs") Then
                    _dt.Columns.Add(New DataColumn("YubiKeyOfflineTokenIDs", Type.GetType("System.String")))
                End If

                If Not _dt.Columns.Contains("UserSalt") Then
                    _dt.Columns.Add(New DataColumn("UserSalt", Type.GetType("System.String")))
                End If

                If Not _dt.Columns.Contains("LastLogins") Then
                    _dt.Columns.Add(New DataColumn("LastLogins", Type.GetType("System.String")))
                    Log.AddText("Added column: LastLogins", True, "UpdateDBschema")
                End If

                If _dt.Columns.Contains("PinGridLastLogins") Then
                    _dt.Columns.Remove("PinGridLastLogins")
                    Log.AddText("Removed column: PinGridLastLogins", True, "UpdateDBschema")
                End If

                If _dt.Columns.Contains("PinPhraseLastLogins") Then
                    _dt.Columns.Remove("PinPhraseLastLogins")
                    Log.AddText("Removed column: PinPhraseLastLogins", True, "UpdateDBschema")
                End If

                If _dt.Columns.Contains("PinPassLastLogins") Then
                    _dt.Columns.Remove("PinPassLastLogins")
                    Log.AddText("Removed column: PinPassLastLogins", True, "UpdateDBschema")
                End If

                If _dt.Columns.Contains("PinGridPIN") Then
                    _dt.Columns.Remove("PinGridPIN")
                    Log.AddText("Removed column: PinGridPIN", True, "UpdateDBschema")
                End If

                If Not _dt.Columns.Contains("LogonHours") Then
                    _dt.Columns.Add(New DataColumn("LogonHours", Type.GetType("System.String")))
                    Log.AddText("Added column: LogonHours", True, "UpdateDBschema")
                End If

                If Not _dt.Columns.Contains("EncryptedADpassword") Then
                    _dt.Columns.Add(New DataColumn("EncryptedADpassword", Type.GetType("System.String")))
                    Log.AddText("Added column: EncryptedADpassword", True, "UpdateDBschema")
                End If
            End SyncLock


        End If

    End Sub

    ''' <summary>
    ''' Defines every column of a fresh cache table, names the table and data set, and attaches the
    ''' table to _ds. It expects _dt to be a new table without columns and not yet in _ds, as
    ''' LoadXMLDatabase and Save's recovery path provide. On a table that already has these columns,
    ''' adding them again fails.
    ''' </summary>
    Private Sub CreateNewDBschema()

        Log.AddHeader2("CreateNewDBschema")

        _dt.Columns.Add(New DataColumn("AccountName", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("UPN", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("FirstName", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("LastName", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("AccountGuid", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("Realm", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("Enabled", Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("ApplicationProviders", Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("BadLogins", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("ValidFrom", Type.GetType("System.DateTime")))
        _dt.Columns.Add(New DataColumn("ValidTo", Type.GetType("System.DateTime")))
        _dt.Columns.Add(New DataColumn("TokenIDs", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("TokenDetails", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("YubiKeyOfflineTokenIDs", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("Devices", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("Credentials", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("UserSeed", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("UserSalt", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("EnableRemoteSeed", Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("LogonHours", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("EncryptedADpassword", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("LastLogins", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("AccountExpiresAD", Type.GetType("System.DateTime")))
        _dt.Columns.Add(New DataColumn("PasswordExpiryDateAD", Type.GetType("System.DateTime")))
        _dt.Columns.Add(New DataColumn("MobileNumber", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("MailAddress", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("MailAddress2", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("PinGridMIP", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("PinGridMIPCreationDate", Type.GetType("System.DateTime")))
        _dt.Columns.Add(New DataColumn("PinGridMatrixNumberOfSquares", Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("PinGridMIPMustChange", Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinGridMIPNeverExpires", Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinGridRequire2FA", Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinGridEnable2FA", Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinGridDelivery", Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("PinGridQueueType", Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("PinPhraseAnswersMustChange", Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinPhraseCodeLength", Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("PinPhraseRequire2FA", Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinPhraseEnable2FA", Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinPhraseAnswers", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("PinPhraseDelivery", Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("PinPhraseQueueType", Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("PinPassPIN", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("PinPassPINMustChange", Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinPassCodeLength", Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("PinPassPINisADpassword", Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("PinPassDelivery", Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("PinPassQueueType", Type.GetType("System.Int32")))
        _dt.Columns.Add(New DataColumn("YubiKeyOtpPin", Type.GetType("System.String")))
        _dt.Columns.Add(New DataColumn("YubiKeyOtpPinMustChange", Type.GetType("System.Boolean")))
        _dt.Columns.Add(New DataColumn("YubiKeyOtpPinIsADpassword", Type.GetType("System.Boolean")))

        ' This name must stay equal to one of the tags LoadXMLDatabase searches for; otherwise
        ' every saved cache would be deleted as unrecognised on the next read.
        _dt.TableName = "FenrirexWDA-Data"
        _ds.DataSetName = "FenrirexWDA-Schema"
        _ds.Tables.Add(_dt)

        Log.AddText("Done.", True, "CreateNewDBschema")

    End Sub

    ''' <summary>
    ''' Marks the first row matching Realm and AccountName, case-insensitively, as deleted. The
    ''' change reaches disk only when SaveXMLDatabase later writes the table. A table is loaded or
    ''' created first if none is held.
    ''' </summary>
    Private Sub RemoveUserFromDB()

        Log.AddHeader2("RemoveUserFromDB")

        SyncLock _lockUser

            If _dt Is Nothing Then

                Log.AddText("dt is Nothing", True, "RemoveUserFromDB")
                Dim dbOpened As Boolean = LoadXMLDatabase()

                If Not dbOpened Then
                    Log.AddText("Calling CreateNewDBschema", True, "RemoveUserFromDB")
                    CreateNewDBschema()
                End If
            Else
                UpdateDBschema()
            End If

            Dim counter As Integer
            Dim found As Boolean

            Log.AddText($"Rows count: {_dt.Rows.Count}", True, "RemoveUserFromDB")

            For Each row As DataRow In _dt.Rows

                If String.Compare(AccountName, row("AccountName").ToString, True) = 0 _
                    AndAlso String.Compare(Realm, row("Realm").ToString, True) = 0 Then

                    found = True
                    Exit For
                End If

                ' counter ends as the matched row's index because it is incremented only for rows
                ' that did not match.
                counter += 1
            Next

            Log.AddText($"found in Realm and AccountName: {found}", True, "RemoveUserFromDB")

            If found Then
                _dt.Rows(counter).Delete()
                Log.AddText("Existing DB row entry removed.", True, "RemoveUserFromDB")
            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Replaces this user's row with a fresh one built from the current properties. The old row is
    ''' found by AccountGuid or by Realm and AccountName, marked deleted, and the new row added.
    ''' Nothing is written unless the user is Loaded and has a UserSeed. Errors while building or
    ''' adding the row are only logged.
    ''' </summary>
    Private Sub UpdateUserInDB()

        Log.AddHeader2("UpdateUserInDB")

        SyncLock _lockUser

            If _dt Is Nothing Then
                Log.AddText("dt is Nothing", True, "UpdateUserInDB")

                Dim dbOpened As Boolean = LoadXMLDatabase()

                If Not dbOpened Then
                    Log.AddText("Calling CreateNewDBschema", True, "UpdateUserInDB")
                    CreateNewDBschema()
                End If
            Else
                UpdateDBschema()
            End If

            Log.AddText($"Loaded: {Loaded}", True, "UpdateUserInDB")

            If Loaded Then

                ' A user without a seed is not cached at all, even though the seed value itself
                ' may be left out of the row further down by policy.
                If String.IsNullOrEmpty(UserSeed) Then
                    Log.AddText("Warning: User NOT added to cache DB as the account does not have a seed.", True, "UpdateUserInDB")
                    Exit Sub
                End If

                Try
                    Dim newRow As DataRow

                    Log.AddText("Creating new Data Row...", True, "UpdateUserInDB")
                    newRow = _dt.NewRow()
                    Log.AddText("New Data Row created.", True, "UpdateUserInDB")

                    Log.AddText("Storing AccountName: " & AccountName, True, "UpdateUserInDB")
                    newRow("AccountName") = AccountName

                    Log.AddText("Storing UPN: " & UPN, True, "UpdateUserInDB")
                    newRow("UPN") = UPN

                    Log.AddText("Storing UPN: " & AccountGuid, True, "UpdateUserInDB")
                    newRow("AccountGuid") = AccountGuid

                    Log.AddText("Storing FirstName: " & FirstName, True, "UpdateUserInDB")
                    newRow("FirstName") = FirstName
                    Log.AddText("Storing LastName: " & LastName, True, "UpdateUserInDB")
                    newRow("LastName") = LastName
                    Log.AddText("Storing Realm: " & Realm, True, "UpdateUserInDB")
                    newRow("Realm") = Realm
                    Log.AddText("Storing Enabled: " & Enabled, True, "UpdateUserInDB")
                    newRow("Enabled") = Enabled
                    Log.AddText("Storing APL: " & APL, True, "UpdateUserInDB")
                    newRow("ApplicationProviders") = APL

                    If BadLogins IsNot Nothing Then Log.AddText("BadLogins Length: " & BadLogins.Length, True, "UpdateUserInDB")
                    ' Arrays are flattened into <-->-joined strings, and LoadUserFromCache splits
                    ' them back with ToStringArray, so entries must not contain that separator.
                    newRow("BadLogins") = ArrayToString(BadLogins)

                    Log.AddText("Storing ValidFrom: " & ValidFrom, True, "UpdateUserInDB")
                    newRow("ValidFrom") = ValidFrom
                    Log.AddText("Storing ValidTo: " & ValidTo, True, "UpdateUserInDB")
                    newRow("ValidTo") = ValidTo
                    Log.AddText("Storing TokenIDs: " & ArrayToString(_tokenIDs), True, "UpdateUserInDB")
                    newRow("TokenIDs") = ArrayToString(_tokenIDs)
                    Log.AddText("Storing YubiKeyOfflineTokenIDs: " & ArrayToString(_yubiKeyOfflineTokenIDs), True, "UpdateUserInDB")
                    newRow("YubiKeyOfflineTokenIDs") = ArrayToString(_yubiKeyOfflineTokenIDs)
                    Log.AddText("Storing TokenDetails: " & ArrayToString(_tokenDetails), True, "UpdateUserInDB")
                    newRow("TokenDetails") = ArrayToString(_tokenDetails)

                    ' When _devices or _credentials is Nothing the column stays DBNull.
                    ' LoadUserFromCache reads that as an empty string and keeps whatever list it
                    ' already had.
                    If _devices IsNot Nothing Then
                        Log.AddText("Storing Devices as JSON.", True, "UpdateUserInDB")
                        newRow("Devices") = JsonConvert.SerializeObject(_devices)
                    End If

                    If _credentials IsNot Nothing Then
                        Log.AddText("Storing Credentials as JSON.", True, "UpdateUserInDB")
                        ' Type names are written with the JSON so the reader can rebuild FIDO2 and
                        ' other Credential subclasses; both readers pass the same settings.
                        newRow("Credentials") = JsonConvert.SerializeObject(_credentials, JsonSerializerAddTypeNames)
                    End If

                    ' With offline device-less OTP disabled by policy the seed is left out of the
                    ' row, so a later cache-only load has an empty UserSeed and a following Save
                    ' skips the user.
                    If _desktopLoginAgentPolicy.DisableOfflineDevicelessOtpAuth Then
                        Log.AddText($"Skipping UserSeed due to policy (DisableOfflineDevicelessOtpAuth: True).", True, "UpdateUserInDB")
                    Else
                        Log.AddText($"Storing UserSeed (length): {UserSeed.Length}", True, "UpdateUserInDB")
                        newRow("UserSeed") = UserSeed
                    End If

                    Log.AddText("Storing UserSalt: " & UserSalt, True, "UpdateUserInDB")
                    newRow("UserSalt") = UserSalt
                    Log.AddText("Storing EnableRemoteSeed: " & EnableRemoteSeed, True, "UpdateUserInDB")
                    newRow("EnableRemoteSeed") = EnableRemoteSeed
                    Log.AddText("Storing LogonHours: " & LogonHoursByteArrayToString(LogonHours), True, "UpdateUserInDB")
                    newRow("LogonHours") = LogonHoursByteArrayToString(LogonHours)

                    Log.AddText("Storing LastLogins: " & ArrayToString(LastLogins), True, "UpdateUserInDB")
                    newRow("LastLogins") = ArrayToString(LastLogins)

                    Log.AddText("Storing EncryptedADpassword: " & _EncryptedADpassword, True, "UpdateUserInDB")
                    newRow("EncryptedADpassword") = _EncryptedADpassword

                    Log.AddText("Storing AccountExpiresAD: " & AccountExpiresAD, True, "UpdateUserInDB")
                    newRow("AccountExpiresAD") = AccountExpiresAD
                    Log.AddText("Storing PasswordExpiryDateAD: " & PasswordExpiryDateAD, True, "UpdateUserInDB")
                    newRow("PasswordExpiryDateAD") = PasswordExpiryDateAD

                    Log.AddText("Storing MobileNumber: " & MobileNumber, True, "UpdateUserInDB")
                    newRow("MobileNumber") = MobileNumber
                    Log.AddText("Storing MailAddress: " & MailAddress, True, "UpdateUserInDB")
                    newRow("MailAddress") = MailAddress
                    Log.AddText("Storing MailAddress2: " & MailAddress2, True, "UpdateUserInDB")
                    newRow("MailAddress2") = MailAddress2
                    Log.AddText("Storing PinGridMIP: " & PinGridMIP, True, "UpdateUserInDB")
                    newRow("PinGridMIP") = PinGridMIP
                    Log.AddText("Storing PinGridMIPCreationDate: " & PinGridMIPCreationDate, True, "UpdateUserInDB")
                    newRow("PinGridMIPCreationDate") = PinGridMIPCreationDate
                    Log.AddText("Storing PinGridMatrixNumberOfSquares: " & PinGridMatrixNumberOfSquares, True, "UpdateUserInDB")
                    newRow("PinGridMatrixNumberOfSquares") = PinGridMatrixNumberOfSquares
                    Log.AddText("Storing PinGridMIPMustChange: " & PinGridMIPMustChange, True, "UpdateUserInDB")
                    newRow("PinGridMIPMustChange") = PinGridMIPMustChange
                    Log.AddText("Storing PinGridMIPNeverExpires: " & PinGridMIPNeverExpires, True, "UpdateUserInDB")
                    newRow("PinGridMIPNeverExpires") = PinGridMIPNeverExpires
                    Log.AddText("Storing PinGridRequire2FA: " & PinGridRequire2FA, True, "UpdateUserInDB")
                    newRow("PinGridRequire2FA") = PinGridRequire2FA
                    Log.AddText("Storing PinGridEnable2FA: " & PinGridEnable2FA, True, "UpdateUserInDB")
                    newRow("PinGridEnable2FA") = PinGridEnable2FA
                    Log.AddText("Storing PinGridDelivery: " & PinGridDelivery, True, "UpdateUserInDB")
                    newRow("PinGridDelivery") = CInt(PinGridDelivery)
                    Log.AddText("Storing PinGridQueueType: " & PinGridQueueType, True, "UpdateUserInDB")
                    newRow("PinGridQueueType") = CInt(PinGridQueueType)
                    Log.AddText("Storing PinPhraseAnswersMustChange: " & PinPhraseAnswersMustChange, True, "UpdateUserInDB")
                    newRow("PinPhraseAnswersMustChange") = PinPhraseAnswersMustChange
                    Log.AddText("Storing PinPhraseCodeLength: " & PinPhraseCodeLength, True, "UpdateUserInDB")
                    newRow("PinPhraseCodeLength") = PinPhraseCodeLength
                    Log.AddText("Storing PinPhraseRequire2FA: " & PinPhraseRequire2FA, True, "UpdateUserInDB")
                    newRow("PinPhraseRequire2FA") = PinPhraseRequire2FA
                    Log.AddText("Storing PinPhraseEnable2FA: " & PinPhraseEnable2FA, True, "UpdateUserInDB")
                    newRow("PinPhraseEnable2FA") = PinPhraseEnable2FA
                    Log.AddText("Storing PinPhraseAnswers: " & ArrayToString(PinPhraseAnswers), True, "UpdateUserInDB")
                    newRow("PinPhraseAnswers") = ArrayToString(PinPhraseAnswers)
                    Log.AddText("Storing PinPhraseDelivery: " & PinPhraseDelivery, True, "UpdateUserInDB")
                    newRow("PinPhraseDelivery") = CInt(PinPhraseDelivery)
                    Log.AddText("Storing PinPhraseQueueType: " & PinPhraseQueueType, True, "UpdateUserInDB")
                    newRow("PinPhraseQueueType") = CInt(PinPhraseQueueType)
                    Log.AddText("Storing PinPassPIN: " & _PinPassPIN, True, "UpdateUserInDB")
                    newRow("PinPassPIN") = _PinPassPIN
                    Log.AddText("Storing PinPassPINMustChange: " & PinPassPINMustChange, True, "UpdateUserInDB")
                    newRow("PinPassPINMustChange") = PinPassPINMustChange
                    Log.AddText("Storing PinPassCodeLength: " & PinPassOTPLength, True, "UpdateUserInDB")
                    newRow("PinPassCodeLength") = PinPassOTPLength
                    Log.AddText("Storing PinPassPINisADpassword: " & PinPassPINisADpassword, True, "UpdateUserInDB")
                    newRow("PinPassPINisADpassword") = PinPassPINisADpassword
                    Log.AddText("Storing PinPassDelivery: " & PinPassDelivery, True, "UpdateUserInDB")
                    newRow("PinPassDelivery") = CInt(PinPassDelivery)
                    Log.AddText("Storing PinPassQueueType: " & PinPassQueueType, True, "UpdateUserInDB")
                    newRow("PinPassQueueType") = CInt(PinPassQueueType)
                    Log.AddText("Storing YubiKeyOtpPin: " & _YubiKeyOtpPin, True, "UpdateUserInDB")
                    newRow("YubiKeyOtpPin") = _YubiKeyOtpPin
                    Log.AddText("Storing YubiKeyOtpPinMustChange: " & YubiKeyOtpPinMustChange, True, "UpdateUserInDB")
                    newRow("YubiKeyOtpPinMustChange") = YubiKeyOtpPinMustChange
                    Log.AddText("Storing YubiKeyOtpPinIsAdPassword: " & YubiKeyOtpPinIsAdPassword, True, "UpdateUserInDB")
                    newRow("YubiKeyOtpPinIsAdPassword") = YubiKeyOtpPinIsAdPassword

                    Dim counter As Integer
                    Dim found As Boolean

                    Log.AddText($"Rows count: {_dt.Rows.Count}", True, "UpdateUserInDB")

                    ' Rows are checked in order and the loop stops at the first hit. A row
                    ' matching by GUID wins only if it comes before a row matching by Realm and
                    ' AccountName.
                    For Each row As DataRow In _dt.Rows

                        ' Look for the record with the same user name.
                        If Not String.IsNullOrEmpty(AccountGuid) AndAlso
                           String.Compare(AccountGuid, row("AccountGuid").ToString, True) = 0 Then

                            Log.AddText($"Existing entry found: {AccountGuid}", True, "UpdateUserInDB")
                            found = True
                            Exit For

                        ElseIf String.Compare(AccountName, row("AccountName").ToString, True) = 0 _
                            AndAlso String.Compare(Realm, row("Realm").ToString, True) = 0 _
                            Then

                            Log.AddText($"Existing entry found: {Realm}\{AccountName}", True, "UpdateUserInDB")
                            found = True
                            Exit For
                        End If

                        counter += 1
                    Next

                    Log.AddText($"found: {found}", True, "UpdateUserInDB")

                    If found Then
                        _dt.Rows(counter).Delete()
                        Log.AddText("Existing DB row entry removed.", True, "UpdateUserInDB")
                    End If

                    _dt.Rows.Add(newRow)

                    Log.AddText("New DB row added.", True, "UpdateUserInDB")

                Catch ex As Exception
                    Log.AddText($"Error updating user in DB: {ex.Message}", True, "UpdateUserInDB")
                End Try

            Else

                Log.AddText("User NOT added to cache DB as the account has not been loaded.", True, "UpdateUserInDB")

            End If
        End SyncLock


    End Sub

    ''' <summary>
    ''' Serialises the data set with its schema to XML and overwrites the cache file. The XML is
    ''' encrypted and compressed with the cache key, or written as is when GetCacheKey returns an
    ''' empty string. Nothing is written unless _ds holds exactly one table. Returns True only after
    ''' a successful write; a locked file or other error goes to the event log instead of being
    ''' thrown.
    ''' </summary>
    Private Function SaveXMLDatabase() As Boolean

        Log.AddHeader2("SaveXMLDatabase")

        Dim result As Boolean = False

        SyncLock _lockUser

            Dim cleartextData As String
            Dim encryptedData As String

            Dim cacheKey As String = GetCacheKey()

            Log.AddText($"Table count: {_ds.Tables.Count}", True, "SaveXMLDatabase")

            If _ds.Tables.Count = 1 Then

                Log.AddText("Users in database to save...", True, "SaveXMLDatabase")

                For Each row As DataRow In _dt.Rows
                    Log.AddText($"DB entry: {row("Realm")}\{row("AccountName")}", True, "SaveXMLDatabase")
                Next

                ' WriteSchema stores the column types with the data, so LoadXMLDatabase can read
                ' them back with ReadSchema and get typed columns.
                Using sw As New StringWriter()
                    _ds.WriteXml(sw, XmlWriteMode.WriteSchema)
                    cleartextData = sw.ToString
                End Using

                Log.AddText($"Content length: {cleartextData.Length}", True, "SaveXMLDatabase")

                Try

                    Using sw As StreamWriter = File.CreateText(_dbFilePath)

                        If String.IsNullOrEmpty(cacheKey) Then
                            encryptedData = cleartextData
                            Log.AddText($"Clear text data length: {encryptedData.Length}", True, "SaveXMLDatabase")

                        Else
                            encryptedData = SymmetricCrypto.EncryptCompressed(cleartextData, cacheKey)
                            Log.AddText($"Encrypted Data length: {encryptedData.Length}", True, "SaveXMLDatabase")
                        End If

                        sw.WriteLine(encryptedData)
                        sw.Flush()
                        sw.Close()

                    End Using

                    result = True

                    Log.AddText("User Cache Database Closed", True, "SaveXMLDatabase")

                Catch ex As Exception

                    ' A file held by another process gets a warning rather than an error entry,
                    ' since a later save can still succeed.
                    If ex.IsFileLocked Then
                        Log.AddText("User cache database is locked for use.", True, "SaveXMLDatabase")
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                            "The User cache database is currently being used by another process and cannot be updated at this time.",
                                            EventLogEntryType.Warning, 2881)
                    Else
                        Log.AddText($"Error: {ex.Message}", True, "SaveXMLDatabase")
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                            $"An error occurred writing to the User cache database: {ex.Message}",
                                            EventLogEntryType.Error, 3877)
                    End If

                End Try
            End If
        End SyncLock

        Return result

    End Function

    ''' <summary>
    ''' Always starts from a new empty data set and table, then reads, decrypts and parses the cache
    ''' file if it exists. Returns True when the text held a data tag; _dt is then the stored table
    ''' after UpdateDBschema, or a fresh schema if the XML had no tables. A file that cannot be read
    ''' returns False and is kept; one that yields nothing recognisable is deleted.
    ''' </summary>
    Private Function LoadXMLDatabase() As Boolean

        Log.AddHeader2("LoadXMLDatabase")

        Dim result As Boolean = False

        SyncLock _lockUser
            _ds = New DataSet
            _dt = New DataTable

            If File.Exists(_dbFilePath) Then

                Dim encryptedData As String = ""
                Dim cleartextData As String = ""

                Dim cacheKey As String = GetCacheKey()

                Try
                    encryptedData = File.ReadAllText(_dbFilePath)
                    Log.AddText($"Read content length {encryptedData.Length} from file: {_dbFilePath}", True, "LoadXMLDatabase")

                Catch ex As Exception
                    EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                        $"The User cache database could not be opened.{vbNewLine}Error: {ex.Message}",
                                        EventLogEntryType.Error, 3869)

                    Log.AddText($"Error: {ex}", True, "LoadXMLDatabase")
                    Log.AddText("Return False", True, "LoadXMLDatabase")
                    Return False
                End Try

                Try
                    Log.AddText($"Database content length: {encryptedData.Length}", True, "LoadXMLDatabase")

                    If String.IsNullOrEmpty(cacheKey) Then
                        cleartextData = encryptedData
                        Log.AddText($"Clear text data length: {cleartextData.Length}", True, "LoadXMLDatabase")
                    Else
                        ' A decryption error is swallowed and leaves the text empty. The tag check
                        ' below then fails and the file is deleted.
                        Try
                            cleartextData = SymmetricCrypto.DecryptCompressed(encryptedData, cacheKey)
                        Catch ex As Exception
                            Log.AddText("Failed to decrypt with GZip.", True, "LoadXMLDatabase")
                        End Try
                        Log.AddText($"Decrypted data length: {cleartextData.Length}", True, "LoadXMLDatabase")
                    End If

                Catch ex As Exception
                    EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                        $"The User cache database could not be deciphered.{vbNewLine}Error: {ex.Message}",
                                        EventLogEntryType.Error, 3868)

                    Log.AddText($"Error: {ex.Message}", True, "LoadXMLDatabase")
                    cleartextData = String.Empty
                End Try

                ' Either the current table name or an older one counts as proof the text is a
                ' cache; the test is a plain substring search over the whole document.
                If cleartextData.Contains("FenrirexWDA-Data") OrElse cleartextData.Contains("FenrirexWinDLA-Data") Then

                    Log.AddText("The Fenrirex Data tag was found.", True, "LoadXMLDatabase")

                    Dim sr As New StringReader(cleartextData)
                    ' ReadSchema restores the column types written by SaveXMLDatabase, so boolean,
                    ' integer and date columns come back typed rather than as strings.
                    _ds.ReadXml(sr, XmlReadMode.ReadSchema)

                    Log.AddText($"Table Count: {_ds.Tables.Count}", True, "LoadXMLDatabase")

                    If _ds.Tables.Count = 0 Then
                        CreateNewDBschema()
                    Else
                        _dt = _ds.Tables(0)
                        UpdateDBschema()
                    End If

                    result = True
                Else
                    ' Anything else, including an empty or undecryptable file, is removed so the
                    ' next Save starts a new cache. A delete failure is only reported, and the
                    ' method still returns False.
                    Log.AddText("The Fenrirex Data tag was NOT found.", True, "LoadXMLDatabase")
                    Try
                        File.Delete(_dbFilePath)
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                            "The User cache database was inaccessible and has been removed.",
                                            EventLogEntryType.Warning, 2871)
                    Catch ex As Exception
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                            $"An error occurred trying to remove the User cache database: {ex.Message}",
                                            EventLogEntryType.Error, 3878)
                    End Try
                End If
            Else
                Log.AddText($"Error: The database file could not be found at: {_dbFilePath}", True, "LoadXMLDatabase")
            End If

            Log.AddText($"result: {result}", True, "LoadXMLDatabase")

        End SyncLock

        Return result

    End Function

    ''' <summary>
    ''' Refreshes the cached global settings and every cached user from the server, removes users
    ''' the server no longer knows, then writes the cache once. It reuses this object to load each
    ''' user in turn, overwriting its identity and properties, and afterwards tries to reload the
    ''' original user. Skipped when offline logons are disabled, the server is Offline, or a sync is
    ''' already running on this object.
    ''' </summary>
    Private Sub SyncGlobalSettingsAndUserCacheFromDirectory()

        Log.AddHeader2("SyncGlobalSettingsAndUserCacheFromDirectory")

        If _disableOfflineLogons Then
            Log.AddText($"disableOfflineLogons: {_disableOfflineLogons}", True, "SyncGlobalSettingsAndUserCacheFromDirectory")

            Log.AddText("Exiting Sub", True, "SyncGlobalSettingsAndUserCacheFromDirectory")

            Exit Sub
        End If

        Dim savedDbResult As Boolean

        Dim currentStatus As AuthenticationServerStatus = Singleton.Instance.GetAuthenticationServerStatus()
        Log.AddText($"currentStatus: {currentStatus}", True, "SyncGlobalSettingsAndUserCacheFromDirectory")

        If currentStatus = AuthenticationServerStatus.Offline Then
            'Working Offline
            Log.AddText("Unable to update cache when offline. Exiting sub", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
            Exit Sub
        End If

        ' Checked after the Offline test, so an offline attempt returns without ever setting the
        ' flag.
        If _cacheUpdateInProgress Then

            EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                "A cache database update is already in progress. Only one update task may run concurrently.",
                                EventLogEntryType.Information, 1885)

            Log.AddText("User cache update already in progress.", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
            Exit Sub
        Else

            EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                "A cache database update has been started.", EventLogEntryType.Information, 1886)
            _cacheUpdateInProgress = True
            Log.AddText("Setting cacheUpdateInProgress = True", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
        End If

        ' Update the global settings in the cache DB and refresh the existing user entries.

        Log.AddText("Fetching global settings from singleton.", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
        Dim dlaSettings As DLAGlobalSettings = Singleton.Instance.GetGlobalSettings()

        Log.AddText("Loading Global Settings from Directory", True, "SyncGlobalSettingsAndUserCacheFromDirectory")

        ' If the settings cannot be loaded from the server, the flag is cleared and the settings
        ' are reloaded with Load before leaving, so the user cache is left untouched.
        dlaSettings.LoadFromDirectory()

        Log.AddText($"DLASettings.Loaded: {dlaSettings.Loaded}", True, "SyncGlobalSettingsAndUserCacheFromDirectory")

        If dlaSettings.Loaded Then
            Log.AddText("Calling SaveGlobalSettingsToCache", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
            dlaSettings.SaveGlobalSettingsToCache()
        Else

            EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                "DLA Global Settings not Loaded. A cache update can not continue.",
                                EventLogEntryType.Warning, 2879)

            Log.AddText("DLA Global Settings not Loaded. A cache update can not continue.", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
            Log.AddText("Setting cacheUpdateInProgress = False", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
            _cacheUpdateInProgress = False

            Log.AddText("Calling Load()", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
            dlaSettings.Load()
            Exit Sub
        End If

        ' Open the Users DB and identify the current user.

        Dim userAccountTracker As String
        ' Account names are copied out first because the refresh loop deletes and adds rows in
        ' _dt, which cannot happen while its Rows collection is being enumerated.
        Dim dbAccountList As New List(Of Tuple(Of String, String))
        Dim userDbOpened As Boolean = LoadXMLDatabase()
        Log.AddText($"userDbOpened: {userDbOpened}", True, "SyncGlobalSettingsAndUserCacheFromDirectory")

        If userDbOpened Then

            ' Remembers who this object was before the loop: Realm\AccountName when there is no
            ' GUID but both name parts exist, otherwise the GUID, which may be empty.
            If String.IsNullOrEmpty(AccountGuid) AndAlso Not String.IsNullOrEmpty(Realm) AndAlso Not String.IsNullOrEmpty(AccountName) Then
                userAccountTracker = $"{Realm}\{AccountName}"
            Else
                userAccountTracker = AccountGuid
            End If

            Log.AddText($"userAccountTracker: {userAccountTracker}", True, "SyncGlobalSettingsAndUserCacheFromDirectory")

            For Each row As DataRow In _dt.Rows
                Log.AddText($"Adding user cached account to collection: {row("Realm")}\{row("AccountName")}", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
                dbAccountList.Add(New Tuple(Of String, String)(row("Realm").ToString, row("AccountName").ToString))
            Next

            EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                $"Number of user accounts in the cache database to be updated: {dbAccountList.Count}",
                                EventLogEntryType.Information, 1869)

            Log.AddText($"Users in database: {dbAccountList.Count}", True, "SyncGlobalSettingsAndUserCacheFromDirectory")

            If dbAccountList.Count > 0 Then

                For Each account As Tuple(Of String, String) In dbAccountList

                    Log.AddText($"Refreshing cache entry for user account: {account.Item1}\{account.Item2}", True, "SyncGlobalSettingsAndUserCacheFromDirectory")

                    ' The identity fields are overwritten so that LoadUserFromCache finds this
                    ' cached row; every other property follows from that load.
                    _Realm = account.Item1
                    _AccountName = account.Item2

                    ' Cleanup LockedOut flag.
                    _BadLogins = Nothing

                    ' Load user and refresh cache entry from Directory  
                    Try
                        Log.AddText("Calling LoadUserFromCache", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
                        ' AppendBadLogins merges with whatever _BadLogins already holds, which is
                        ' why the list was cleared just above; otherwise the previous account's
                        ' failures would be carried into this one.
                        LoadUserFromCache()

                        Log.AddText("Calling LoadUserFromWebAPI", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
                        ' The server copy overwrites the cached values, except LastLogins and
                        ' BadLogins, which are merged with what the cache load just supplied.
                        LoadUserFromWebAPI().GetAwaiter().GetResult()

                        Log.AddText($"Loaded: {Loaded}", True, "SyncGlobalSettingsAndUserCacheFromDirectory")

                        If Loaded Then

                            Log.AddText($"Exists: {Exists}", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
                            ' Exists False after a successful load means the server answered
                            ' without this user, so the cached row is removed.
                            If Exists Then
                                Log.AddText("Calling UpdateUserInDB", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
                                UpdateUserInDB()
                            Else
                                Log.AddText("Calling RemoveUserFromDB", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
                                RemoveUserFromDB()
                            End If

                        End If

                    Catch ex As Exception
                        Log.AddText($"Error during user cache refresh for user {account.Item1}\{account.Item2} : {ex.Message}", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
                    End Try

                    Log.AddText($"Completed cache refresh for user: {account.Item1}\{account.Item2}", True, "SyncGlobalSettingsAndUserCacheFromDirectory")

                Next

                ' Saving the updated cache here so users previously removed from the cache are not picked up by subsequent logons.
                Log.AddText("Calling SaveXMLDatabase", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
                ' One write after all refreshes. Failed refreshes only log, so the file is
                ' rewritten even when none of them succeeded.
                savedDbResult = SaveXMLDatabase()
                Log.AddText($"SavedDbResult: {savedDbResult}", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
            Else
                Log.AddText("No users found in cache.", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
                savedDbResult = True
                Log.AddText("SavedDbResult: True", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
            End If

            Log.AddText($"userAccountTracker: {userAccountTracker}", True, "SyncGlobalSettingsAndUserCacheFromDirectory")

            If Not String.IsNullOrEmpty(userAccountTracker) Then
                ' True when the loop left this object on an account other than the tracked one,
                ' which is the normal case whenever more than one user was refreshed.
                Dim mustReload As Boolean = If(userAccountTracker.Contains("\"),
                                               (Realm <> userAccountTracker.Split("\"c)(0) OrElse
                                                AccountName <> userAccountTracker.Split("\"c)(1)),
                                               (AccountGuid <> userAccountTracker))

                Log.AddText($"mustReload: {mustReload}", True, "SyncGlobalSettingsAndUserCacheFromDirectory")

                If mustReload Then

                    Log.AddText($"Reverting to orginal user data: {userAccountTracker}", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
                    _AccountGuid = userAccountTracker
                    Log.AddText("Calling LoadUserFromCache", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
                    LoadUserFromCache()

                End If
            End If

            If savedDbResult Then

                Log.AddText("The User cache update was completed successfully.", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
                EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                    "The User cache update was completed successfully.",
                                    EventLogEntryType.Information, 1876)
            Else
                Log.AddText("The User cache was unable to be updated at this time.", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
                EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                    "The User cache was unable to be updated at this time.",
                                    EventLogEntryType.Warning, 2868)
            End If
        Else
            Log.AddText("The User cache was unable to be opened at this time.", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent",
                                "The User cache either does not exist or could not be opened at this time.",
                                EventLogEntryType.Warning, 2869)
        End If

        Log.AddText("Setting cacheUpdateInProgress = False", True, "SyncGlobalSettingsAndUserCacheFromDirectory")
        _cacheUpdateInProgress = False
    End Sub

    ''' <summary>
    ''' Finds this user's row in _dt and copies every column into the fields; _dt must already be
    ''' loaded. The row is searched by Realm plus AccountName, then UPN, then AccountGuid, then
    ''' AccountName alone, each case-insensitive, and the first hit wins. Loaded becomes True only
    ''' if all columns convert; a missing row sets both Loaded and Exists to False.
    ''' </summary>
    Private Sub LoadUserFromCache()

        Log.AddHeader2("LoadUserFromCache")

        Dim rowCount As Integer = 0
        Dim found As Boolean

        SyncLock _lockUser

            Log.AddText("Initialise Loaded = False", True, "LoadUserFromCache")
            _Loaded = False
            UpdateDBschema()

            Log.AddText($"Entries in cache: {_dt.Rows.Count}", True, "LoadUserFromCache")

            Log.AddText($"AccountName: {AccountName}", True, "LoadUserFromCache")
            Log.AddText($"Realm: {Realm}", True, "LoadUserFromCache")
            Log.AddText($"UPN: {UPN}", True, "LoadUserFromCache")
            Log.AddText($"AccountGuid: {AccountGuid}", True, "LoadUserFromCache")

            ' Search by realm (domain) and username.
            For Each row As DataRow In _dt.Rows
                If String.Compare(AccountName, row("AccountName").ToString, True) = 0 _
                    AndAlso String.Compare(Realm, row("Realm").ToString, True) = 0 Then
                    found = True
                    Exit For
                End If
                rowCount += 1
            Next

            Log.AddText($"found in Realm and AccountName: {found}", True, "LoadUserFromCache")

            If Not found Then
                ' Search by UPN
                ' Reset row count to allow new search.
                rowCount = 0
                For Each row As DataRow In _dt.Rows
                    If String.Compare(UPN, row("UPN").ToString, True) = 0 Then
                        found = True
                        Exit For
                    End If
                    rowCount += 1
                Next
                Log.AddText($"found in UPN: {found}", True, "LoadUserFromCache")
            End If

            If Not found Then
                ' Search by AccountGuid
                ' Reset row count to allow new search.
                rowCount = 0
                For Each row As DataRow In _dt.Rows
                    If String.Compare(AccountGuid, row("AccountGuid").ToString, True) = 0 Then
                        found = True
                        Exit For
                    End If
                    rowCount += 1
                Next
                Log.AddText($"found in AccountGuid: {found}", True, "LoadUserFromCache")
            End If

            If Not found Then
                ' Search by AccountName
                ' Reset row count to allow new search.
                rowCount = 0
                For Each row As DataRow In _dt.Rows
                    If String.Compare(AccountName, row("AccountName").ToString, True) = 0 Then
                        found = True
                        Exit For
                    End If
                    rowCount += 1
                Next
                Log.AddText($"found in AccountName: {found}", True, "LoadUserFromCache")
            End If

            Log.AddText($"found: {found}", True, "LoadUserFromCache")

            If found Then

                ' The user has been found in the cache.

                Log.AddText($"found in data row: {rowCount}", True, "LoadUserFromCache")
                ' Exists is set as soon as a row matches, so it stays True even when a column
                ' fails to convert below and Loaded ends False.
                _Exists = True

                Log.AddText($"Exists: {Exists}", True, "LoadUserFromCache")

                Dim row As DataRow
                Try

                    ' Get the row data for the relevant user.
                    Log.AddText("Updating datarow.", True, "LoadUserFromCache")

                    row = _dt.Rows(rowCount)

                    _AccountName = row("AccountName").ToString
                    Log.AddText($"AccountName: {AccountName}", True, "LoadUserFromCache")

                    _UPN = row("UPN").ToString
                    Log.AddText($"UPN: {UPN}", True, "LoadUserFromCache")

                    _FirstName = row("FirstName").ToString
                    Log.AddText($"FirstName: {FirstName}", True, "LoadUserFromCache")

                    _LastName = row("LastName").ToString
                    Log.AddText($"LastName: {LastName}", True, "LoadUserFromCache")

                    _AccountGuid = row("AccountGuid").ToString
                    Log.AddText($"AccountGuid: {AccountGuid}", True, "LoadUserFromCache")

                    _Realm = row("Realm").ToString
                    Log.AddText($"Realm: {Realm}", True, "LoadUserFromCache")

                    _Enabled = CType(row("Enabled"), Boolean)
                    Log.AddText($"Enabled: {Enabled}", True, "LoadUserFromCache")

                    _APL = CType(CType(row("ApplicationProviders"), Integer), ApplicationProviderLibraries)
                    Log.AddText($"APL: {CInt(APL)}", True, "LoadUserFromCache")

                    ' Bad logins from the row are merged into any already held rather than
                    ' replacing them.
                    AppendBadLogins(ToDateArray(row("BadLogins").ToString))

                    ' Non-date values give MinValue for ValidFrom and MaxValue for ValidTo, so a
                    ' missing range does not restrict the account.
                    _ValidFrom = If(IsDate(row("ValidFrom")), CType(row("ValidFrom"), Date), Date.MinValue)
                    Log.AddText($"ValidFrom: {ValidFrom.ToLongDateString()}", True, "LoadUserFromCache")

                    _ValidTo = If(IsDate(row("ValidTo")), CType(row("ValidTo"), Date), Date.MaxValue)
                    Log.AddText($"ValidTo: {ValidTo.ToLongDateString()}", True, "LoadUserFromCache")

                    ' TokenID value is stored when the connected Authentication server is synced with Directory.
                    _tokenIDs = ToStringArray(row("TokenIDs").ToString)
                    Log.AddText($"TokenIDs Count: {IIf(_tokenIDs Is Nothing, "Nothing", _tokenIDs.Count())}", True, "LoadUserFromCache")

                    _yubiKeyOfflineTokenIDs = ToStringArray(row("YubiKeyOfflineTokenIDs").ToString)
                    Log.AddText($"YubiKeyOfflineTokenIDs Count: {If(_yubiKeyOfflineTokenIDs Is Nothing, "Nothing", _yubiKeyOfflineTokenIDs.Count.ToString)}", True, "LoadUserFromCache")

                    ' Details provided by UpdateDB from the Authentication server.
                    _tokenDetails = ToStringArray(row("TokenDetails").ToString)
                    Log.AddText($"TokenDetails Count: {If(_tokenDetails Is Nothing, "Nothing", _tokenDetails.Count.ToString)}", True, "LoadUserFromCache")

                    ' DBNull and empty JSON leave the previous _devices value in place rather than
                    ' clearing it, and the same holds for credentials below.
                    Dim devicesString As String = row("Devices").ToString
                    If Not String.IsNullOrEmpty(devicesString) Then
                        _devices = JsonConvert.DeserializeObject(Of List(Of Device))(devicesString)
                        Log.AddText($"Devices count: {_devices.Count}", True, "LoadUserFromCache")
                    End If

                    Dim credentialsString As String = row("Credentials").ToString
                    If Not String.IsNullOrEmpty(credentialsString) Then
                        _credentials = JsonConvert.DeserializeObject(Of List(Of Credential))(credentialsString, JsonSerializerAddTypeNames)
                        Log.AddText($"Credentials count: {_credentials.Count}", True, "LoadUserFromCache")
                    End If

                    _UserSeed = row("UserSeed").ToString

                    _UserSalt = row("UserSalt").ToString
                    Log.AddText($"UserSalt: {UserSalt}", True, "LoadUserFromCache")

                    _EnableRemoteSeed = CType(row("EnableRemoteSeed"), Boolean)
                    Log.AddText($"EnableRemoteSeed: {EnableRemoteSeed}", True, "LoadUserFromCache")

                    ' The cache form is space-separated decimal bytes. An empty column converts to
                    ' Nothing, which IsValidLogonHours treats as no restriction.
                    _LogonHours = LogonHoursStringToByteArray(row("LogonHours").ToString)

                    _EncryptedADpassword = row("EncryptedADpassword").ToString
                    Log.AddText($"EncryptedADpassword: {EncryptedADpassword}", True, "LoadUserFromCache")

                    ' Derived from the row rather than stored, so it follows whether a ciphertext
                    ' is present.
                    _AdPasswordExistsInVault = Not String.IsNullOrEmpty(EncryptedADpassword)
                    Log.AddText($"AdPasswordExistsInVault: {AdPasswordExistsInVault}", True, "LoadUserFromCache")

                    _lastLogins = ToStringArray(row("LastLogins").ToString)
                    Log.AddText($"LastLogins Count: {If(LastLogins Is Nothing, "Nothing", LastLogins.Count.ToString)}", True, "LoadUserFromCache")

                    _AccountExpiresAD = If(IsDate(row("AccountExpiresAD")), CType(row("AccountExpiresAD"), Date), Date.MaxValue)
                    Log.AddText($"AccountExpiresAD: {AccountExpiresAD.ToLongDateString()}", True, "LoadUserFromCache")

                    _PasswordExpiryDateAD = If(IsDate(row("PasswordExpiryDateAD")), CType(row("PasswordExpiryDateAD"), Date), Date.MaxValue)
                    Log.AddText($"PasswordExpiryDateAD: {PasswordExpiryDateAD.ToLongDateString()}", True, "LoadUserFromCache")

                    _MobileNumber = row("MobileNumber").ToString
                    Log.AddText($"MobileNumber: {MobileNumber}", True, "LoadUserFromCache")
                    _MailAddress = row("MailAddress").ToString
                    Log.AddText($"MailAddress: {MailAddress}", True, "LoadUserFromCache")
                    _MailAddress2 = row("MailAddress2").ToString
                    Log.AddText($"MailAddress2: {MailAddress2}", True, "LoadUserFromCache")
                    _PinGridMIP = row("PinGridMIP").ToString
                    _PinGridMIPCreationDate = If(IsDate(row("PinGridMIPCreationDate")), CType(row("PinGridMIPCreationDate"), Date), Date.MinValue)
                    Log.AddText($"PinGridMIPCreationDate: {PinGridMIPCreationDate.ToLongDateString()}", True, "LoadUserFromCache")

                    ' The CType conversions throw on DBNull. Such an exception goes to the Catch
                    ' below and leaves Loaded False, while fields assigned before it keep their
                    ' new values.
                    _PinGridMatrixNumberOfSquares = CType(row("PinGridMatrixNumberOfSquares"), Integer)
                    Log.AddText($"PinGridMatrixNumberOfSquares: {PinGridMatrixNumberOfSquares}", True, "LoadUserFromCache")

                    _PinGridMIPMustChange = CType(row("PinGridMIPMustChange"), Boolean)
                    Log.AddText($"PinGridMIPMustChange: {PinGridMIPMustChange}", True, "LoadUserFromCache")
                    _PinGridMIPNeverExpires = CType(row("PinGridMIPNeverExpires"), Boolean)
                    Log.AddText($"PinGridMIPNeverExpires: {PinGridMIPNeverExpires}", True, "LoadUserFromCache")
                    _PinGridRequire2FA = CType(row("PinGridRequire2FA"), Boolean)
                    Log.AddText($"PinGridRequire2FA: {PinGridRequire2FA}", True, "LoadUserFromCache")
                    _PinGridEnable2FA = CType(row("PinGridEnable2FA"), Boolean)
                    Log.AddText($"PinGridEnable2FA: {PinGridEnable2FA}", True, "LoadUserFromCache")
                    _PinGridDelivery = CType(CType(row("PinGridDelivery"), Integer), DeliveryMethods)
                    Log.AddText($"PinGridDelivery: {PinGridDelivery}", True, "LoadUserFromCache")
                    _PinGridQueueType = CType(CType(row("PinGridQueueType"), Integer), QueueOptions)
                    Log.AddText($"PinGridQueueType: {PinGridQueueType}", True, "LoadUserFromCache")

                    _PinPhraseAnswersMustChange = CType(row("PinPhraseAnswersMustChange"), Boolean)
                    Log.AddText($"PinPhraseAnswersMustChange: {PinPhraseAnswersMustChange}", True, "LoadUserFromCache")
                    _PinPhraseCodeLength = CType(row("PinPhraseCodeLength"), Integer)
                    Log.AddText($"PinPhraseCodeLength: {PinPhraseCodeLength}", True, "LoadUserFromCache")
                    _PinPhraseRequire2FA = CType(row("PinPhraseRequire2FA"), Boolean)
                    Log.AddText($"PinPhraseRequire2FA: {PinPhraseRequire2FA}", True, "LoadUserFromCache")
                    _PinPhraseEnable2FA = CType(row("PinPhraseEnable2FA"), Boolean)
                    Log.AddText($"PinPhraseEnable2FA: {PinPhraseEnable2FA}", True, "LoadUserFromCache")
                    _PinPhraseAnswers = ToStringArray(row("PinPhraseAnswers").ToString)
                    Log.AddText($"PinPhraseAnswers Count: {If(PinPhraseAnswers Is Nothing, "Nothing", PinPhraseAnswers.Count.ToString)}", True, "LoadUserFromCache")
                    _PinPhraseDelivery = CType(CType(row("PinPhraseDelivery"), Integer), DeliveryMethods)
                    Log.AddText($"PinPhraseDelivery: {PinPhraseDelivery}", True, "LoadUserFromCache")
                    _PinPhraseQueueType = CType(CType(row("PinPhraseQueueType"), Integer), QueueOptions)
                    Log.AddText($"PinPhraseQueueType: {PinPhraseQueueType}", True, "LoadUserFromCache")

                    _PinPassPIN = row("PinPassPIN").ToString
                    Log.AddText($"PinPassPIN Length: {PinPassPIN.Length}", True, "LoadUserFromCache")
                    _PinPassPINMustChange = CType(row("PinPassPINMustChange"), Boolean)
                    Log.AddText($"PinPassPINMustChange: {PinPassPINMustChange}", True, "LoadUserFromCache")
                    _PinPassOTPLength = CType(row("PinPassCodeLength"), Integer)
                    Log.AddText($"PinPassOTPLength: {PinPassOTPLength}", True, "LoadUserFromCache")
                    _PinPassPINisADpassword = CType(row("PinPassPINisADpassword"), Boolean)
                    Log.AddText($"PinPassPINisADpassword: {PinPassPINisADpassword}", True, "LoadUserFromCache")
                    _PinPassDelivery = CType(CType(row("PinPassDelivery"), Integer), DeliveryMethods)
                    Log.AddText($"PinPassDelivery: {PinPassDelivery}", True, "LoadUserFromCache")
                    _PinPassQueueType = CType(CType(row("PinPassQueueType"), Integer), QueueOptions)
                    Log.AddText($"PinPassQueueType: {PinPassQueueType}", True, "LoadUserFromCache")

                    _YubiKeyOtpPin = row("YubiKeyOtpPin").ToString
                    Log.AddText($"YubiKeyOtpPin Length: {YubiKeyOtpPin.Length}", True, "LoadUserFromCache")
                    ' IsDBNull is tested first because UpdateDBschema adds this column to older
                    ' tables without values in existing rows, and CType on DBNull would abort the
                    ' whole load.
                    _YubiKeyOtpPinMustChange = Not IsDBNull(row("YubiKeyOtpPinMustChange")) AndAlso CType(row("YubiKeyOtpPinMustChange"), Boolean)
                    Log.AddText($"YubiKeyOtpPinMustChange: {YubiKeyOtpPinMustChange}", True, "LoadUserFromCache")
                    _YubiKeyOtpPinIsAdPassword = Not IsDBNull(row("YubiKeyOtpPinIsAdPassword")) AndAlso CType(row("YubiKeyOtpPinIsAdPassword"), Boolean)
                    Log.AddText($"YubiKeyOtpPinIsAdPassword: {YubiKeyOtpPinIsAdPassword}", True, "LoadUserFromCache")

                    Log.AddText("Cached user properties load complete. Setting Loaded = True", True, "LoadUserFromCache")
                    _Loaded = True

                Catch ex As Exception
                    Log.AddText($"Cached user properties could not be updated: {ex.Message}", True, "LoadUserFromCache")

                    Log.AddText("Setting Loaded = False", True, "LoadUserFromCache")
                    _Loaded = False

                End Try
            Else

                Log.AddText("Cached user could not be loaded.", True, "LoadUserFromCache")

                Log.AddText("Setting Loaded = False", True, "LoadUserFromCache")
                _Loaded = False

                Log.AddText("Setting Exists = False", True, "LoadUserFromCache")
                _Exists = False

            End If
        End SyncLock


    End Sub

    ''' <summary>
    ''' Splits on single spaces and converts each piece to a Byte. A piece that is empty,
    ''' non-numeric or above 255 makes the whole result Nothing. For example '0 255 12' gives {0,
    ''' 255, 12}, while '' and '0  1' (double space) give Nothing.
    ''' </summary>
    Private Function LogonHoursStringToByteArray(ByVal logonHours As String) As Byte()

        Dim logonHoursCollection As New List(Of Byte)
        Try
            For Each element As String In logonHours.Split(" "c)
                logonHoursCollection.Add(element)
            Next
            Return logonHoursCollection.ToArray

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes each byte in decimal separated by single spaces, for example {0, 255, 12} becomes '0
    ''' 255 12'. Nothing or an empty array gives an empty string.
    ''' </summary>
    Private Function LogonHoursByteArrayToString(ByVal logonHours As Byte()) As String

        If logonHours Is Nothing Then
            Return String.Empty
        End If

        Dim hoursString As String = String.Empty
        Try

            For Each element As Byte In logonHours
                hoursString = hoursString & element.ToString & " "
            Next

            If Not String.IsNullOrEmpty(hoursString) AndAlso hoursString.Length > 1 Then
                hoursString = hoursString.Remove(hoursString.Length - 1, 1)
            End If

            Return hoursString

        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Reads the user profile from the decrypted server XML with XPath, taking the first text node
    ''' of each element. Optional string and date elements fall back to empty strings or fixed dates
    ''' when absent. The boolean, integer and enum elements are required: a missing one throws.
    ''' Every exception is rethrown as ApplicationException, and fields read before the failure stay
    ''' changed.
    ''' </summary>
    Private Sub LoadUserFromXml(ByVal xmlString As String)

        Log.AddHeader2("LoadUserFromXml")

        If String.IsNullOrEmpty(xmlString) Then
            Throw New ArgumentNullException(xmlString, "No XML data was provided.")
        End If

        Log.AddText("Loading user properties", True, "LoadUserFromXml")

        Try
            Using sr As StringReader = New StringReader(xmlString)

                Dim xDoc As XmlDocument

                xDoc = New XmlDocument()
                xDoc.Load(sr)

                If xDoc IsNot Nothing Then
                    Dim xNode As XmlNode

                    xNode = xDoc.SelectSingleNode("//AccountName/node()")
                    _AccountName = If(xNode Is Nothing, String.Empty, xNode.Value)
                    Log.AddText($"AccountName: {AccountName}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//UPN/node()")
                    _UPN = If(xNode Is Nothing, String.Empty, xNode.Value)
                    Log.AddText($"UPN: {UPN}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//FirstName/node()")
                    _FirstName = If(xNode Is Nothing, String.Empty, xNode.Value)
                    Log.AddText($"FirstName: {FirstName}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//LastName/node()")
                    _LastName = If(xNode Is Nothing, String.Empty, xNode.Value)
                    Log.AddText($"LastName: {LastName}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//AccountGuid/node()")
                    _AccountGuid = If(xNode Is Nothing, String.Empty, xNode.Value)
                    Log.AddText($"AccountGuid: {AccountGuid}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//Realm/node()")
                    _Realm = If(xNode Is Nothing, String.Empty, xNode.Value)
                    Log.AddText($"Realm: {Realm}", True, "LoadUserFromXml")

                    ' A missing element makes SelectSingleNode return Nothing, and reading Value
                    ' from it throws, which the outer Catch turns into an ApplicationException.
                    _Exists = CType(xDoc.SelectSingleNode("//Exists/node()").Value, Boolean)
                    Log.AddText($"Exists: {Exists}", True, "LoadUserFromXml")

                    _Enabled = CType(xDoc.SelectSingleNode("//Enabled/node()").Value, Boolean)
                    Log.AddText($"Enabled: {Enabled}", True, "LoadUserFromXml")

                    _APL = CType(xDoc.SelectSingleNode("//APL/node()").Value, ApplicationProviderLibraries)
                    Log.AddText($"APL: {CInt(APL)}", True, "LoadUserFromXml")

                    Dim xNodeList As XmlNodeList
                    ' List values are child elements that repeat the container's name, one per
                    ' value, and each bad logon text is parsed with GetDateFromString.
                    xNodeList = xDoc.SelectNodes("//BadLogins/BadLogins")
                    Dim tmpBadLogins As New List(Of Date)

                    If xNodeList.Count > 0 Then
                        Dim index As Integer = 1

                        For Each node As XmlNode In xNodeList
                            Dim badLogin As Date = GetDateFromString(node.InnerText)
                            tmpBadLogins.Add(badLogin)
                            Log.AddText($"BadLogins #{index}: {badLogin.ToLongDateString} {badLogin.ToLongTimeString}", True, "LoadUserFromXml")
                            index = index + 1
                        Next

                        ' Merged, not replaced, so failures recorded locally survive a server
                        ' refresh.
                        AppendBadLogins(tmpBadLogins.ToArray)
                    End If

                    xNode = xDoc.SelectSingleNode("//ValidFrom/node()")
                    _ValidFrom = If(xNode Is Nothing, Date.MinValue, GetDateFromString(xNode.Value))
                    Log.AddText($"ValidFrom: {ValidFrom.ToLongDateString()}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//ValidTo/node()")
                    ' An absent ValidTo gives MinValue here, while the cache reader uses MaxValue
                    ' for a non-date value.
                    _ValidTo = If(xNode Is Nothing, Date.MinValue, GetDateFromString(xNode.Value))
                    Log.AddText($"ValidTo: {ValidTo.ToLongDateString()}", True, "LoadUserFromXml")

                    xNodeList = xDoc.SelectNodes("//TokenIDs/TokenIDs")
                    Dim tmpTokenIDs As New List(Of String)

                    If xNodeList.Count > 0 Then
                        For Each node As XmlNode In xNodeList
                            tmpTokenIDs.Add(node.InnerText)
                            Log.AddText($"TokenID: {node.InnerText}", True, "LoadUserFromXml")
                        Next
                    End If

                    _tokenIDs = tmpTokenIDs.ToArray
                    Log.AddText($"TokenIDs count: {_tokenIDs.Count}", True, "LoadUserFromXml")

                    xNodeList = xDoc.SelectNodes("//YubiKeyOfflineTokenIDs/YubiKeyOfflineTokenIDs")
                    Dim tmpYubiKeyOfflineTokenIDs As New List(Of String)

                    If xNodeList.Count > 0 Then
                        For Each node As XmlNode In xNodeList
                            tmpYubiKeyOfflineTokenIDs.Add(node.InnerText)
                            Log.AddText($"YubiKeyOfflineTokenID: {node.InnerText}", True, "LoadUserFromXml")
                        Next
                    End If

                    _yubiKeyOfflineTokenIDs = tmpYubiKeyOfflineTokenIDs.ToArray
                    Log.AddText($"YubiKeyOfflineTokenIDs count: {_yubiKeyOfflineTokenIDs.Count}", True, "LoadUserFromXml")

                    xNodeList = xDoc.SelectNodes("//TokenDetails/TokenDetails")

                    Dim tmpTokenDetails As New List(Of String)

                    If xNodeList.Count > 0 Then

                        For Each node As XmlNode In xNodeList
                            tmpTokenDetails.Add(node.InnerText)
                            Log.AddText($"TokenDetail: {node.InnerText}", True, "LoadUserFromXml")
                        Next
                    End If

                    _tokenDetails = tmpTokenDetails.ToArray
                    Log.AddText($"TokenDetails count: {_tokenDetails.Count}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//Devices/node()")
                    If xNode IsNot Nothing Then
                        Log.AddText($"Got devices json: {xNode}", True, "LoadUserFromXml")
                        ' Device and credential lists arrive as JSON in the element text; the
                        ' credentials use the same type-name settings as UpdateUserInDB.
                        _devices = JsonConvert.DeserializeObject(Of List(Of Device))(xNode.Value)
                    End If

                    xNode = xDoc.SelectSingleNode("//Credentials/node()")
                    If xNode IsNot Nothing Then
                        Log.AddText($"Got credentials json: {xNode}", True, "LoadUserFromXml")
                        _credentials = JsonConvert.DeserializeObject(Of List(Of Credential))(xNode.Value, JsonSerializerAddTypeNames)
                    End If

                    xNode = xDoc.SelectSingleNode("//UserSeed/node()")
                    _UserSeed = If(xNode Is Nothing, String.Empty, xNode.Value)

                    xNode = xDoc.SelectSingleNode("//UserSalt/node()")
                    _UserSalt = If(xNode Is Nothing, String.Empty, xNode.Value)
                    Log.AddText($"UserSalt: {UserSalt}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//EnableRemoteSeed/node()")
                    _EnableRemoteSeed = xNode IsNot Nothing AndAlso CType(xNode.Value, Boolean)
                    Log.AddText($"EnableRemoteSeed: {EnableRemoteSeed}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//LogonHours/node()")
                    ' The server sends LogonHours as Base64, unlike the space-separated decimal
                    ' form the cache uses; an invalid Base64 value throws.
                    _LogonHours = If(xNode Is Nothing, Nothing, Convert.FromBase64String(xNode.Value))

                    xNodeList = xDoc.SelectNodes("//LastLogins/LastLogins")
                    Dim tmpLastLogins As New List(Of String)

                    If xNodeList.Count > 0 Then
                        Dim index As Integer = 1

                        For Each node As XmlNode In xNodeList
                            tmpLastLogins.Add(node.InnerText)
                            Log.AddText($"LastLogin #{index}: {node.InnerText}", True, "LoadUserFromXml")
                            index = index + 1
                        Next
                    End If

                    ' Server entries are appended to the list already held, so logons recorded
                    ' locally are kept.
                    _lastLogins = MergeLastLogins(_lastLogins, tmpLastLogins)
                    Log.AddText($"LastLogins count: {LastLogins.Count}", True, "LoadUserFromXml")

                    ' Required element. The server's flag is taken directly, and
                    ' EncryptedADpassword is not read from this XML, so a locally stored
                    ' ciphertext survives the refresh.
                    _AdPasswordExistsInVault = CType(xDoc.SelectSingleNode("//PasswordExistsInVault/node()").Value, Boolean)

                    Log.AddText($"AdPasswordExistsInVault: {AdPasswordExistsInVault}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//AccountExpiresAD/node()")
                    _AccountExpiresAD = If(xNode Is Nothing, Date.MaxValue, GetDateFromString(xNode.Value))
                    Log.AddText($"AccountExpiresAD: {AccountExpiresAD.ToLongDateString()}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//PasswordExpiryDateAD/node()")
                    _PasswordExpiryDateAD = If(xNode Is Nothing, Date.MinValue, GetDateFromString(xNode.Value))
                    Log.AddText($"PasswordExpiryDateAD: {PasswordExpiryDateAD.ToLongDateString()}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//MobileNumber/node()")
                    _MobileNumber = If(xNode Is Nothing, String.Empty, xNode.Value)
                    Log.AddText($"MobileNumber: {MobileNumber}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//MailAddress/node()")
                    _MailAddress = If(xNode Is Nothing, String.Empty, xNode.Value)
                    Log.AddText($"MailAddress: {MailAddress}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//MailAddress2/node()")
                    _MailAddress2 = If(xNode Is Nothing, String.Empty, xNode.Value)
                    Log.AddText($"MailAddress2: {MailAddress2}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//PinGridMIP/node()")
                    _PinGridMIP = If(xNode Is Nothing, String.Empty, xNode.Value)

                    xNode = xDoc.SelectSingleNode("//PinGridMIPCreationDate/node()")
                    _PinGridMIPCreationDate = If(xNode Is Nothing, Date.MinValue, GetDateFromString(xNode.Value))
                    Log.AddText($"PinGridMIPCreationDate: {PinGridMIPCreationDate.ToLongDateString()}", True, "LoadUserFromXml")

                    _PinGridMatrixNumberOfSquares = CType(xDoc.SelectSingleNode("//PinGridMatrixNumberOfSquares/node()").Value, Integer)
                    Log.AddText($"PinGridMatrixNumberOfSquares: {PinGridMatrixNumberOfSquares}", True, "LoadUserFromXml")

                    _PinGridMIPMustChange = CType(xDoc.SelectSingleNode("//PinGridMIPMustChange/node()").Value, Boolean)
                    Log.AddText($"PinGridMIPMustChange: {PinGridMIPMustChange}", True, "LoadUserFromXml")

                    _PinGridMIPNeverExpires = CType(xDoc.SelectSingleNode("//PinGridMIPNeverExpires/node()").Value, Boolean)
                    Log.AddText($"PinGridMIPNeverExpires: {PinGridMIPNeverExpires}", True, "LoadUserFromXml")

                    _PinGridRequire2FA = CType(xDoc.SelectSingleNode("//PinGridRequire2FA/node()").Value, Boolean)
                    Log.AddText($"PinGridRequire2FA: {PinGridRequire2FA}", True, "LoadUserFromXml")

                    _PinGridEnable2FA = CType(xDoc.SelectSingleNode("//PinGridEnable2FA/node()").Value, Boolean)
                    Log.AddText($"PinGridEnable2FA: {PinGridEnable2FA}", True, "LoadUserFromXml")

                    _PinGridDelivery = CType(xDoc.SelectSingleNode("//PinGridDelivery/node()").Value, DeliveryMethods)
                    Log.AddText($"PinGridDelivery: {PinGridDelivery}", True, "LoadUserFromXml")

                    _PinGridQueueType = CType(xDoc.SelectSingleNode("//PinGridQueueType/node()").Value, QueueOptions)
                    Log.AddText($"PinGridQueueType: {PinGridQueueType}", True, "LoadUserFromXml")

                    _PinPhraseAnswersMustChange = CType(xDoc.SelectSingleNode("//PinPhraseAnswersMustChange/node()").Value, Boolean)
                    Log.AddText($"PinPhraseAnswersMustChange: {PinPhraseAnswersMustChange}", True, "LoadUserFromXml")

                    _PinPhraseCodeLength = CType(xDoc.SelectSingleNode("//PinPhraseCodeLength/node()").Value, Integer)
                    Log.AddText($"PinPhraseCodeLength: {PinPhraseCodeLength}", True, "LoadUserFromXml")

                    _PinPhraseRequire2FA = CType(xDoc.SelectSingleNode("//PinPhraseRequire2FA/node()").Value, Boolean)
                    Log.AddText($"PinPhraseRequire2FA: {PinPhraseRequire2FA}", True, "LoadUserFromXml")

                    _PinPhraseEnable2FA = CType(xDoc.SelectSingleNode("//PinPhraseEnable2FA/node()").Value, Boolean)
                    Log.AddText($"PinPhraseEnable2FA: {PinPhraseEnable2FA}", True, "LoadUserFromXml")

                    xNodeList = xDoc.SelectNodes("//PinPhraseAnswers/PinPhraseAnswers")
                    Dim tmpPinPhraseAnswers As New List(Of String)
                    If xNodeList.Count > 0 Then
                        Dim index As Integer = 1
                        For Each node As XmlNode In xNodeList
                            tmpPinPhraseAnswers.Add(node.InnerText)
                            Log.AddText($"PinPhraseAnswer #{index}: {node.InnerText}", True, "LoadUserFromXml")
                            index = index + 1
                        Next
                    End If

                    _PinPhraseAnswers = tmpPinPhraseAnswers.ToArray
                    Log.AddText($"PinPhraseAnswers count: {PinPhraseAnswers.Count}", True, "LoadUserFromXml")

                    _PinPhraseDelivery = CType(xDoc.SelectSingleNode("//PinPhraseDelivery/node()").Value, DeliveryMethods)
                    Log.AddText($"PinPhraseDelivery: {PinPhraseDelivery}", True, "LoadUserFromXml")

                    _PinPhraseQueueType = CType(xDoc.SelectSingleNode("//PinPhraseQueueType/node()").Value, QueueOptions)
                    Log.AddText($"PinPhraseQueueType: {PinPhraseQueueType}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//PinPassPIN/node()")
                    _PinPassPIN = If(xNode Is Nothing, String.Empty, xNode.Value)
                    Log.AddText($"PinPassPIN Length: {PinPassPIN.Length}", True, "LoadUserFromXml")

                    _PinPassPINMustChange = CType(xDoc.SelectSingleNode("//PinPassPINMustChange/node()").Value, Boolean)
                    Log.AddText($"PinPassPINMustChange: {PinPassPINMustChange}", True, "LoadUserFromXml")

                    ' The XML element is PinPassOTPLength while the cache column is
                    ' PinPassCodeLength; both feed the same field.
                    _PinPassOTPLength = CType(xDoc.SelectSingleNode("//PinPassOTPLength/node()").Value, Integer)
                    Log.AddText($"PinPassOTPLength: {PinPassOTPLength}", True, "LoadUserFromXml")

                    _PinPassPINisADpassword = CType(xDoc.SelectSingleNode("//PinPassPINisADpassword/node()").Value, Boolean)
                    Log.AddText($"PinPassPINisADpassword: {PinPassPINisADpassword}", True, "LoadUserFromXml")

                    _PinPassDelivery = CType(xDoc.SelectSingleNode("//PinPassDelivery/node()").Value, DeliveryMethods)
                    Log.AddText($"PinPassDelivery: {PinPassDelivery}", True, "LoadUserFromXml")

                    _PinPassQueueType = CType(xDoc.SelectSingleNode("//PinPassQueueType/node()").Value, QueueOptions)
                    Log.AddText($"PinPassQueueType: {PinPassQueueType}", True, "LoadUserFromXml")

                    xNode = xDoc.SelectSingleNode("//YubiKeyOtpPin/node()")
                    _YubiKeyOtpPin = If(xNode Is Nothing, String.Empty, xNode.Value)
                    Log.AddText($"YubiKeyOtpPin Length: {YubiKeyOtpPin.Length}", True, "LoadUserFromXml")

                    _YubiKeyOtpPinMustChange = CType(xDoc.SelectSingleNode("//YubiKeyOtpPinMustChange/node()").Value, Boolean)
                    Log.AddText($"YubiKeyOtpPinMustChange: {YubiKeyOtpPinMustChange}", True, "LoadUserFromXml")

                    _YubiKeyOtpPinIsAdPassword = CType(xDoc.SelectSingleNode("//YubiKeyOtpPinIsAdPassword/node()").Value, Boolean)
                    Log.AddText($"YubiKeyOtpPinIsAdPassword: {YubiKeyOtpPinIsAdPassword}", True, "LoadUserFromXml")

                End If
            End Using
        Catch ex As Exception
            ' Only the message is carried over; the inner exception and its stack trace are not
            ' attached.
            Throw New ApplicationException($"Error processing XML properties: {ex.Message}")
        End Try

    End Sub

    ''' <summary>
    ''' Adds a new bad logon attempt.
    ''' </summary>
    ''' <param name="newBadLoginsEntry">Date and time of new bad logon, only one value should be provided.</param>
    Private Sub AppendBadLogins(ByVal newBadLoginsEntry As Date)

        Log.AddHeader2("AppendBadLogins")
        Log.AddText("Adding new entry: " & newBadLoginsEntry.ToShortTimeString, True, "AppendBadLogins")
        ' The single time is wrapped in a one-element array so the merging overload handles
        ' duplicates and ordering the same way for both entry points.
        Dim newEntries As Date() = {newBadLoginsEntry}
        Log.AddText("Calling AppendBadLogins", True, "AppendBadLogins")
        AppendBadLogins(newEntries)
    End Sub

    ''' <summary>
    ''' Merge existing BadLogins with provided dates that have not been recorded previously.
    ''' </summary>
    ''' <param name="newBadLoginsEntry">Array of new bad logon attempts</param>
    Private Sub AppendBadLogins(ByVal newBadLoginsEntry() As Date)

        ' Exact duplicate times are dropped and the merged list is sorted ascending. For example,
        ' existing {10:05} plus {10:01, 10:05} gives {10:01, 10:05}. Nothing or an empty input
        ' returns before the list is touched.
        Log.AddHeader2("AppendBadLogins()")
        If newBadLoginsEntry Is Nothing Then
            Log.AddText("New BadLogins provided is nothing. Exiting sub.", True, "AppendBadLogins")
            Exit Sub
        ElseIf newBadLoginsEntry.Length = 0 Then
            Log.AddText("New BadLogins provided is empty. Exiting sub.", True, "AppendBadLogins")
            Exit Sub
        Else
            Log.AddText("New BadLogins provided count: " & newBadLoginsEntry.Count.ToString, True, "AppendBadLogins")
        End If

        Dim result As New List(Of DateTime)

        If _BadLogins Is Nothing Then
            Log.AddText("Existing BadLogins is nothing.", True, "AppendBadLogins")
        ElseIf _BadLogins.Length = 0 Then
            Log.AddText("Existing BadLogins is empty.", True, "AppendBadLogins")
        Else
            Log.AddText("Existing BadLogins count: " & _BadLogins.Count.ToString, True, "AppendBadLogins")
            result.AddRange(_BadLogins)
        End If

        If newBadLoginsEntry IsNot Nothing Then
            For Each newEntry As Date In newBadLoginsEntry
                If Not result.Contains(newEntry) Then
                    Log.AddText("Adding new entry: " & newEntry.ToLongDateString & " " & newEntry.ToLongTimeString, True, "AppendBadLogins")
                    result.Add(newEntry)
                End If
            Next
        End If

        ' Sorting keeps the newest failure last, which LockedOut reads as the start of the lockout
        ' period.
        result.Sort()

        _BadLogins = result.ToArray

        Log.AddText("Resulting BadLogins count: " & _BadLogins.Count.ToString, True, "AppendBadLogins")

    End Sub

    ''' <summary>
    ''' Returns a string representation of the object.
    ''' </summary>
    ''' <returns>Realm\AccountName, followed by the UPN when available.</returns>
    Public Overrides Function ToString() As String

        Dim value As New StringBuilder

        If Not String.IsNullOrEmpty(Realm) Then
            value.Append(Realm)
            value.Append("\")
        End If

        value.Append(AccountName)

        If Not String.IsNullOrEmpty(UPN) Then
            value.Append(" (")
            value.Append(UPN)
            value.Append(")")
        End If

        Return value.ToString()
    End Function

    Public Function ToSubject() As String

        Dim subject As New StringBuilder

        If Not String.IsNullOrEmpty(Realm) Then
            subject.Append(Realm)
            subject.Append("\"c)
        End If

        subject.Append(AccountName)

        Return subject.ToString
    End Function

    ''' <summary>
    ''' Splits on the &lt;--&gt; separator written by ArrayToString. An empty input yields a
    ''' one-element array holding an empty string rather than an empty array, which is why readers
    ''' skip empty entries.
    ''' </summary>
    Private Function ToStringArray(ByVal inputString As String) As String()

        Return Split(inputString, "<-->", -1, CompareMethod.Text)

    End Function

    ''' <summary>
    ''' Nothing for an empty column, so AppendBadLogins leaves the list alone. Each piece is parsed
    ''' with GetDateFromString.
    ''' </summary>
    Private Function ToDateArray(ByVal inputString As String) As DateTime()

        If String.IsNullOrEmpty(inputString) Then Return Nothing

        Dim result As New List(Of Date)

        For Each element As String In ToStringArray(inputString)
            result.Add(GetDateFromString(element))
        Next

        Return result.ToArray

    End Function

    ''' <summary>
    ''' Joins the non-empty elements with &lt;--&gt;, for example {'a', '', 'b'} gives
    ''' 'a&lt;--&gt;b'. A Nothing array ends in the swallowed exception and returns an empty string.
    ''' </summary>
    Private Function ArrayToString(ByVal inputArray As String()) As String

        Dim result As String = ""

        Try
            For Each element As String In inputArray
                If Not String.IsNullOrEmpty(element) Then
                    result = result & "<-->" & element
                End If
            Next
            If Not String.IsNullOrEmpty(result) Then
                ' Every element was prefixed with the 4-character separator, so removing the first
                ' four characters leaves only separators between elements.
                result = result.Remove(0, 4)
            End If
        Catch ex As Exception
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Each date is formatted with GetStringFromDate and later parsed by ToDateArray with
    ''' GetDateFromString, so the two formats must stay compatible.
    ''' </summary>
    Private Function ArrayToString(ByVal inputArray As Date()) As String

        If inputArray Is Nothing Then Return String.Empty

        Dim stringArray As New List(Of String)
        For Each element As Date In inputArray
            stringArray.Add(GetStringFromDate(element, True))
        Next

        Return ArrayToString(stringArray.ToArray)

    End Function

    ''' <summary>
    ''' Fetches the user profile from the authentication server. It sends the account name and the
    ''' agent certificate, and receives a symmetric key encrypted for that certificate plus the
    ''' compressed, encrypted profile XML. It decrypts both and loads the XML. Loaded ends True on
    ''' success, and also when the server returns an empty result, which marks the user as not
    ''' existing.
    ''' </summary>
    Private Async Function LoadUserFromWebAPI() As Task

        Log.AddHeader2("LoadUserFromWebAPI")
        Log.AddText("Initialise Loaded = False", True, "LoadUserFromWebAPI")
        _Loaded = False

        Dim base64Cert As String = String.Empty

        Using crypto As New AsymmetricCrypto

            Log.AddText("Fetching global settings from singleton.", True, "LoadUserFromWebAPI")
            Dim dlaSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()

            Log.AddText("Getting Authentication Server Manager from Singleton.", True, "LoadUserFromWebAPI")
            Dim authServerManager As AuthenticationServerManager = Singleton.Instance().GetAuthenticationServerManager

            Log.AddText("Loading Windows Desktop Agent Cert", True, "LoadUserFromWebAPI")
            Try

                If String.IsNullOrEmpty(dlaSettings.FenrirexServerTrustedRootCertificate) Then
                    Log.AddText("Online Vault Trusted Root Certificate NOT specified", True, "LoadUserFromWebAPI")
                    LoadCertFromFriendlyName(crypto)
                Else
                    Log.AddText("Fenrirex Server Trusted Root Certificate IS specified", True, "LoadUserFromWebAPI")
                    crypto.FromBase64RootCertChain(dlaSettings.FenrirexServerTrustedRootCertificate)
                End If

                Log.AddText("Reload Certificate From Store", True, "LoadUserFromWebAPI")
                crypto.ReloadCertificateFromStore()
                Log.AddText("Certificate reloaded", True, "LoadUserFromWebAPI")
                base64Cert = crypto.GetBase64Cert(X509ContentType.Cert)

                ' The REST endpoint takes the certificate through EncodeBase64Certificate. An
                ' empty result is treated like a missing certificate and leaves Loaded False.
                If authServerManager.UseRestApi Then base64Cert = EncodeBase64Certificate(base64Cert)

                If String.IsNullOrEmpty(base64Cert) Then
                    Log.AddText("Base64 certificate not available.", True, "LoadUserFromWebAPI")
                    Throw New ApplicationException("Base64 certificate not available.")
                End If

            Catch ex As Exception
                Log.AddText($"Error: {ex.Message}", True, "LoadUserFromWebAPI")
                Log.AddText("User could not be loaded from WebAPI as the local certificate could not be found.", True, "LoadUserFromWebAPI")
                Log.AddText("Setting Loaded = False", True, "LoadUserFromWebAPI")
                _Loaded = False
                Exit Function
            End Try

            Dim formValues As New Dictionary(Of String, String)

            ' Add the Account Name(s) here 

            Log.AddText("Building form Values...", True, "LoadUserFromWebAPI")
            ' Realm wins over UPN: with a Realm the name sent is Realm\AccountName, otherwise the
            ' UPN, otherwise the bare account name.
            If Not String.IsNullOrEmpty(Realm) Then
                formValues.Add("accountName", $"{Realm}\{AccountName}")
            ElseIf Not String.IsNullOrEmpty(UPN) Then
                formValues.Add("accountName", UPN)
            Else
                formValues.Add("accountName", AccountName)
            End If

            formValues.Add("base64Cert", base64Cert)

            Dim serverResponse As ServerResponse = Await authServerManager.PostDataToServerAsync("GetUser", formValues)

            Log.AddText($"Post data to url returned {serverResponse}", True, "LoadUserFromWebAPI")

            If serverResponse.Success Then

                Dim result As String = serverResponse.ParseResult()

                ' An empty result means the server answered but has no such user. Loaded is set
                ' True so callers know the answer is authoritative, and Exists False lets the
                ' cache sync remove the row.
                If String.IsNullOrEmpty(result) Then
                    Log.AddText("The WebAPI responded but the user could not be found.", True, "LoadUserFromWebAPI")

                    Log.AddText("User Loaded = True", True, "LoadUserFromWebAPI")
                    _Loaded = True


                    ' The user could not be found on the Fenrirex Server.
                    ' The ID could be wrong or the user is not enrolled in Fenrirex.

                    Log.AddText("User Exists = False", True, "LoadUserFromWebAPI")
                    _Exists = False
                Else
                    'The user was found.
                    ' "encryptedSymmetricKey, encryptedXML" 
                    Dim encryptedSymmetricKey As String = result.Split(","c)(0)
                    ' The result is split on commas and only the first two parts are used, so
                    ' neither the encrypted key nor the encrypted XML may contain a comma.
                    Dim encryptedXML As String = result.Split(","c)(1)

                    'Decrypt the XML data.
                    Dim symmetricKey As String = crypto.DecryptString(encryptedSymmetricKey)
                    Log.AddText($"symmetricKey length: {symmetricKey.Length}", True, "LoadUserFromWebAPI")
                    ' The recovered key decrypts the XML in the same compressed format that the
                    ' cache file uses.
                    Dim plainXML As String = SymmetricCrypto.DecryptCompressed(encryptedXML, symmetricKey)
                    Log.AddText($"plainXML length: {plainXML.Length}", True, "LoadUserFromWebAPI")

                    'Load the properties.
                    Try
                        LoadUserFromXml(plainXML)
                        Log.AddText("WebAPI User properties load complete.", True, "LoadUserFromWebAPI")
                        Log.AddText("WebAPI Loaded = True", True, "LoadUserFromWebAPI")
                        _Loaded = True
                    Catch ex As Exception

                        Log.AddText($"Error: {ex}", True, "LoadUserFromWebAPI")
                        Log.AddText("User Properties failed to load.", True, "LoadUserFromWebAPI")
                        Log.AddText("User Loaded = False", True, "LoadUserFromWebAPI")
                        _Loaded = False
                    End Try

                End If
            Else
                Log.AddText("User could not be loaded from the WebAPI as and invalid return was received.", True, "LoadUserFromWebAPI")
                Log.AddText("User Loaded = False", True, "LoadUserFromWebAPI")
                ' A failed request leaves Loaded False and Exists unchanged, so a cached row is
                ' not removed because of a transport error.
                _Loaded = False
                Exit Function
            End If

        End Using

    End Function

#End Region

End Class
