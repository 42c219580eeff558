' Handles second-factor checks against locally stored token data, local account detection, an
' encrypted in-memory credential cache, and challenge generation for the Authenticate class.
' PushLocalLogin and YubiKeyLocalLogin read a user's stored tokens from a DLAUser and return a
' LogonReturnCodes value. Token data that cannot be read maps to the provider-specific failure
' code, and other exceptions map to PlugInProviderError. AddCredentialsToMemoryCache and
' GetPasswordFromMemoryCache share the _memoryCache list, where each entry is an encrypted
' "account|password" string keyed by the lower-cased account. GeneratePhrase and GenerateCAP
' branch on the server status from the Singleton: offline they consult policy and local user data,
' and online they block on GetPinTokenOnlineAsync. The three FIDO methods are synchronous wrappers
' over PostFidoCredentialAsync.
Partial Public NotInheritable Class Authenticate
    ''' <summary>
    ''' Checks a push one-time code against the user's stored push token seeds without contacting a
    ''' server. The Base32 passcode is decoded, and its first three bytes become the decimal string
    ''' handed to Push.Engine.ValidateOTP, together with the converted last logins and the global
    ''' tolerance settings. The result is Allowed on a True result and Push_Failed when no seeds can
    ''' be read or validation returns False. Any other exception gives PlugInProviderError,
    ''' including a passcode that decodes to fewer than three bytes, which makes Array.Copy throw.
    ''' </summary>
    Private Shared Function PushLocalLogin(ByRef dlUser As WDA.Directory.DLAUser, passcode As String) As Core.LogonReturnCodes
        Log.AddHeader2("PushLocalLogin")
        Log.AddText($"Received Values     Account: {dlUser}", True, "PushLocalLogin")
        Log.AddText($"                   Passcode: {Logfile.FormatPassword(passcode, "Windows Desktop Agent")}", True, "PushLocalLogin")

        Dim result As Core.LogonReturnCodes
        Dim preLogMessage As String = String.Empty

        Try
            Log.AddText("Getting global settings", True, "PushLocalLogin")
            ' gs supplies ToleranceLevel and TolerancePeriod for the ValidateOTP call below.
            Dim gs As WDA.Directory.DLAGlobalSettings = WDA.Directory.Singleton.Instance.GetGlobalSettings

            Dim devices As Byte()()
            Try
                ' A failure reading the seeds ends the attempt as Push_Failed rather than as a
                ' provider error, because this inner Catch handles it before the outer one. A
                ' Nothing result ends the same way, since reading its Length in the log call
                ' throws inside this Try.
                devices = dlUser.GetTokenSeeds(Core.ApplicationProviderLibraries.Push)
                Log.AddText("Start of 2FA eval. Mobile device count: " & devices.Length, True, "PushLocalLogin")
            Catch ex As Exception
                'No Mobile device tokens found for the user.
                Log.AddText("No mobile devices set for the user.", True, "PushLocalLogin")
                Return Core.LogonReturnCodes.Push_Failed
            End Try

            Log.AddText("Converting lastLogins array to Standard message array", True, "PushLocalLogin")
            ' The converted list is what ValidateOTP receives as the previous logins. An exception
            ' during conversion reaches the outer Catch and becomes PlugInProviderError.
            Dim sourceLastLogins As String() = Fenrirex.PinPass.Engine.ConvertStandardMessageArrayToPinPassHexMessage(dlUser.LastLogins, Log)

            ' Upper-casing normalises typed input to the upper-case Base32 alphabet before
            ' decoding.
            Dim decodedPasscode() As Byte = Base32.FromBase32String(passcode.ToUpper, True)

            'Resize for Int32 (4 bytes)
            Dim last4Bytes(3) As Byte
            'Copy the first 3 bytes of the decoded passcode into the last 3 bytes (only using 3 byte HOTP)
            Array.Copy(decodedPasscode, 0, last4Bytes, 1, 3)

            'Reverse for Little Endian processors (Intel/AMD)
            If BitConverter.IsLittleEndian Then
                ' The byte order is swapped only on little-endian hosts, so ToInt32 always reads
                ' last4Bytes as big-endian. For example, decoded bytes 01 02 03 become 00 01 02
                ' 03, which reverse to 03 02 01 00, and ToInt32 then yields 66051 (0x010203).
                ' Because the leading byte is fixed at zero, the number ranges from 0 to 16777215
                ' and is never negative.
                Array.Reverse(last4Bytes)
            End If

            'Convert to Int32 and set string value
            Dim passCodeNumber As String = BitConverter.ToInt32(last4Bytes, 0).ToString

            Dim matchedSeed As String = String.Empty
            ' AndAlso ensures ValidateOTP is only called with a seed array. A True result returns
            ' Allowed at once, and False leaves result as Push_Failed for the single Return at the
            ' end.
            If Not devices Is Nothing AndAlso Push.Engine.ValidateOTP(6, passCodeNumber, sourceLastLogins, devices, 60, gs.ToleranceLevel, gs.TolerancePeriod, 0, 0, Log) Then
                'Valid token
                Log.AddText(preLogMessage, True, "PushLocalLogin")
                Log.AddText("Push passcode is valid using mobile device 2 Factor token.", True, "PushLocalLogin")
                Return Core.LogonReturnCodes.Allowed
            Else
                'No match
                Log.AddText(preLogMessage, True, "PushLocalLogin")
                Log.AddText("User failed push otc 2 factor login attempt.", True, "PushLocalLogin")
                result = Core.LogonReturnCodes.Push_Failed
            End If
        Catch ex As Exception
            ' Exceptions that the inner Catch does not handle, such as decoding or conversion
            ' errors, are logged in full to the file. Only their message goes to the Windows event
            ' log, and they are reported as PlugInProviderError.
            Log.AddText($"An unexpected error occurred authenticating Push user. {ex}", True, "PushLocalLogin")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred authenticating Push user.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 4404)
            result = Core.LogonReturnCodes.PlugInProviderError
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Checks a YubiKey passcode by gathering the user's enabled online device ids and stored
    ''' offline token records and passing both, with the user's PIN properties and account name, to
    ''' Yubikey.Engine.ValidatePasscode. On a True result the offline login is recorded on dlUser
    ''' before Allowed is returned. A failure to read either device list, or a False result, gives
    ''' YubiKey_Failed; other exceptions give PlugInProviderError.
    ''' </summary>
    Private Shared Function YubiKeyLocalLogin(ByRef dlUser As WDA.Directory.DLAUser, passcode As String) As Core.LogonReturnCodes
        Log.AddHeader2("YubiKeyLocalLogin")
        Log.AddText($"Received Values     Account: {dlUser}", True, "YubiKeyLocalLogin")
        Log.AddText($"                   Passcode: {Logfile.FormatPassword(passcode, "Windows Desktop Agent")}", True, "YubiKeyLocalLogin")

        Try
            Log.AddText("Getting global settings", True, "YubiKeyLocalLogin")
            Dim gs As Directory.DLAGlobalSettings = Directory.Singleton.Instance.GetGlobalSettings

            ' This starts empty and is filled with AddRange, so the engine receives a List rather
            ' than the array returned by GetEnabledDeviceIds.
            Dim enabledOnlineDeviceIds As New List(Of String)

            Dim offlineDevices As List(Of Fenrirex.Yubikey.Offline.YubiKeyStorage)
            ' This starts as Nothing, and whatever it holds after the ValidatePasscode call is
            ' what RecordYubiKeyOfflineLogin receives.
            Dim matchedOfflineDeviceSerialNumberHash As Fenrirex.Yubikey.Offline.YubiKeyStorage = Nothing

            Dim pinPosition As Integer = gs.PinPassPINPosition

            Try
                ' Both device lookups must succeed. An exception here, including a Nothing result
                ' whose Length throws in the log call, returns YubiKey_Failed before any
                ' validation.
                Dim onlineDeviceIds As String() = dlUser.GetEnabledDeviceIds(DeviceTypes.YubiKey)
                Log.AddText($"YubiKey online tokens count: {onlineDeviceIds.Length}", True, "YubiKeyLocalLogin")
                enabledOnlineDeviceIds.AddRange(onlineDeviceIds)
            Catch ex As Exception
                'No online YubiKey tokens found for the user.
                Log.AddText($"Error getting YubiKey online token devices for the user: {ex}", True, "YubiKeyLocalLogin")
                Return Core.LogonReturnCodes.YubiKey_Failed
            End Try

            Try
                ' The offline lookup follows the same rule, so a user with readable online devices
                ' but unreadable offline tokens still fails here.
                offlineDevices = dlUser.GetYubiKeyOfflineTokens()
                Log.AddText($"YubiKey offline tokens count: {offlineDevices.Count}", True, "YubiKeyLocalLogin")
            Catch ex As Exception
                'No offline YubiKey tokens found for the user.
                Log.AddText($"Error getting YubiKey offline tokens for the user: {ex}", True, "YubiKeyLocalLogin")
                Return Core.LogonReturnCodes.YubiKey_Failed
            End Try

            Log.AddText("Calling Yubikey.Engine.ValidatePasscode()", True, "YubiKeyLocalLogin")
            ' Both device sets and the user's PIN properties go to the engine in one call, and
            ' only its Boolean result decides the return code here.
            If Yubikey.Engine.ValidatePasscode(passcode, enabledOnlineDeviceIds, dlUser.YubiKeyOtpPinIsAdPassword, dlUser.YubiKeyOtpPin, dlUser.AccountName, offlineDevices, matchedOfflineDeviceSerialNumberHash, Log) Then
                'A valid token was found.
                Log.AddText("Passcode is valid using YubiKey MFA token.", True, "YubiKeyLocalLogin")
                Log.AddText("Calling dlUser.RecordYubiKeyOfflineLogin()", True, "YubiKeyLocalLogin")
                ' Recording happens only after a True validation. An exception thrown here falls
                ' to the outer handlers, so a passcode that already validated is reported as
                ' PlugInProviderError.
                dlUser.RecordYubiKeyOfflineLogin(matchedOfflineDeviceSerialNumberHash)
                Return Core.LogonReturnCodes.Allowed
            Else
                'No matched token
                Log.AddText("User failed YubiKey MFA login attempt.", True, "YubiKeyLocalLogin")
                Return Core.LogonReturnCodes.YubiKey_Failed
            End If
        Catch ex As AggregateException
            Log.AddText($"An error occurred authenticating a YubiKey user.{vbCrLf}{ex}", True, "YubiKeyLocalLogin")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An error occurred authenticating a YubiKey user.{vbCrLf}{EventLog.FlattenMessageText(ex)}", EventLogEntryType.Error, 4403)
            Return Core.LogonReturnCodes.PlugInProviderError
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred authenticating YubiKey user.{vbCrLf}{ex}", True, "YubiKeyLocalLogin")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred authenticating YubiKey user.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3858)
            Return Core.LogonReturnCodes.PlugInProviderError
        End Try
    End Function

    ''' <summary>
    ''' Decides from the text before the first backslash whether an account name refers to this
    ''' machine. For example, ".\admin" gives True, and "PC01\bob" gives True when
    ''' GetComputerNetBiosName returns PC01 in any letter case, because the compare ignores case.
    ''' Any other prefix gives False, and so does a name with no backslash such as "bob" or
    ''' "bob@corp". A Nothing accountName throws on Contains.
    ''' </summary>
    Public Shared Function IsLocalSAMAccount(accountName As String) As Boolean
        Log.AddHeader2("IsLocalSAMAccount")

        If accountName.Contains("\") Then
            ' Index 0 of the split is the text before the first backslash, so any later
            ' backslashes in the name do not affect the check.
            Dim domainName As String = accountName.Split(CChar("\"))(0)
            Log.AddText($"Computer / Domain name received: {domainName}", True, "IsLocalSAMAccount")

            If domainName = "." OrElse String.Compare(domainName, Core.ActiveDirectoryTools.GetComputerNetBiosName, True) = 0 Then
                Log.AddText("Local SAM detected. Return True.", True, "IsLocalSAMAccount")
                Return True
            End If
        Else
            Log.AddText("No Computer / Domain name received in accountName.", True, "IsLocalSAMAccount")
        End If

        Log.AddText("Return False", True, "IsLocalSAMAccount")
        Return False
    End Function
    ''' <summary>
    ''' Returns True only when the AllowLocalSAMAccounts policy value is on and IsLocalSAMAccount
    ''' accepts the name. A failure reading the policy is caught, logged, written to the event log
    ''' and results in False. So is an exception from IsLocalSAMAccount, such as one raised by a
    ''' Nothing name.
    ''' </summary>
    Public Shared Function IsValidLocalSAMAccount(accountName As String) As Boolean
        Log.AddHeader2("IsValidLocalSAMAccount")
        Try
            If Directory.Singleton.Instance.GetDesktopLoginAgentPolicyValues.AllowLocalSAMAccounts Then
                Log.AddText("AllowLocalSAMAccounts is allowed. Checking to see if username is localserver account.", True, "IsValidLocalSAMAccount")
                Return IsLocalSAMAccount(accountName)
            Else
                Log.AddText("AllowLocalSAMAccounts policy is disabled.", True, "IsValidLocalSAMAccount")
            End If
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in IsValidLocalSAMAccount. {ex}", True, "IsValidLocalSAMAccount")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in IsValidLocalSAMAccount. {vbCrLf}{ex.Message}", EventLogEntryType.Error, 3893)
        End Try

        Log.AddText("Return False", True, "IsValidLocalSAMAccount")
        Return False
    End Function
    ''' <summary>
    ''' Stores an encrypted "account|password" entry in the shared _memoryCache and replaces an
    ''' earlier entry for the same account. The account part is lower-cased before it is stored and
    ''' when it is compared, so matching ignores case, as it also does in
    ''' GetPasswordFromMemoryCache. Errors such as a certificate load, decrypt or encrypt failure
    ''' are only logged. If encryption fails after a removal, the old entry is gone and no new one
    ''' is added.
    ''' </summary>
    Public Shared Sub AddCredentialsToMemoryCache(accountAndDomainName As String, password As String)
        Log.AddHeader2("AddCredentialsToMemoryCache")
        Log.AddText("Received Values     accountName: " & accountAndDomainName, True, "AddCredentialsToMemoryCache")
        Log.AddText("                       password: " & Logfile.FormatPassword(password, "Windows Desktop Agent"), True, "AddCredentialsToMemoryCache")

        Dim prevItem As String = String.Empty
        Dim newItem As String

        Try
            Log.AddText("Getting global settings", True, "AddCredentialsToMemoryCache")
            Dim gs As Directory.DLAGlobalSettings = Directory.Singleton.Instance.GetGlobalSettings
            ' The check, remove and add run under _memoryCacheLock, so two concurrent adds cannot
            ' interleave their steps on the list.
            SyncLock (_memoryCacheLock)
                Using rsa As New AsymmetricCrypto
                    Log.AddText("Loading Windows Desktop Agent Certificate", True, "AddCredentialsToMemoryCache")
                    ' When the trusted root certificate setting is empty, the certificate is
                    ' loaded by friendly name; otherwise the configured Base64 chain is used.
                    ' GetPasswordFromMemoryCache repeats the same selection, and the same store
                    ' reload, before it decrypts anything.
                    If String.IsNullOrEmpty(gs.FenrirexServerTrustedRootCertificate) Then
                        Directory.Common.LoadCertFromFriendlyName(rsa)
                    Else
                        rsa.FromBase64RootCertChain(gs.FenrirexServerTrustedRootCertificate)
                    End If

                    'Check before taking away
                    Log.AddText("MemoryCache Count: " & _memoryCache.Count.ToString, True, "AddCredentialsToMemoryCache")
                    ' Existing entries are decrypted only when the list is non-empty, and the
                    ' certificate is reloaded from the store before the first DecryptString call.
                    If _memoryCache.Count > 0 Then
                        Log.AddText("Reload Certificate From Store", True, "AddCredentialsToMemoryCache")
                        rsa.ReloadCertificateFromStore()
                        Log.AddText("Checking existing entries", True, "AddCredentialsToMemoryCache")
                        For Each item As String In _memoryCache
                            ' Each entry is decrypted and compared, using the text before its
                            ' first "|", against the lower-cased account. A match is remembered
                            ' rather than removed here, because removing from a List during For
                            ' Each throws InvalidOperationException. If several entries match,
                            ' prevItem ends up holding the last one.
                            If rsa.DecryptString(item).Split("|"c)(0) = accountAndDomainName.ToLower Then
                                'found
                                Log.AddText("Existing accountName entry found", True, "AddCredentialsToMemoryCache")
                                prevItem = item
                            End If
                        Next
                        If Not String.IsNullOrEmpty(prevItem) Then
                            Log.AddText("Removing entry", True, "AddCredentialsToMemoryCache")
                            ' Only the one remembered entry is removed before the new entry is
                            ' added.
                            _memoryCache.Remove(prevItem)
                        End If
                    End If

                    Log.AddText("Encrypting credentials", True, "AddCredentialsToMemoryCache")
                    ' For example, account "CORP\Bob" with password "p|w" is stored as
                    ' "corp\bob|p|w". Readers split on the first "|", so a password may itself
                    ' contain "|".
                    newItem = rsa.EncryptString(accountAndDomainName.ToLower & "|" & password)
                    Log.AddText("Adding credentials to MemoryCache", True, "AddCredentialsToMemoryCache")
                    _memoryCache.Add(newItem)
                End Using
            End SyncLock
        Catch ex As Exception
            Log.AddText($"Error: {ex.Message}", True, "AddCredentialsToMemoryCache")
        End Try
    End Sub
    ''' <summary>
    ''' Returns the cached password for an account, or an empty string when the cache is empty,
    ''' nothing matches or any step throws. It selects and reloads the certificate the same way as
    ''' AddCredentialsToMemoryCache, then decrypts every entry and keeps the last match.
    ''' </summary>
    Private Shared Function GetPasswordFromMemoryCache(accountAndDomainName As String) As String
        Log.AddHeader2("GetPasswordFromMemoryCache")
        Log.AddText("Received Values     accountName: " & accountAndDomainName, True, "GetPasswordFromMemoryCache")

        Dim item As String
        Dim matchedPassword As String = String.Empty

        Try
            Log.AddText($"MemoryCache Count: {_memoryCache.Count}", True, "GetPasswordFromMemoryCache")
            'test entry
            If _memoryCache.Count > 0 Then
                Log.AddText("Getting global settings", True, "GetPasswordFromMemoryCache")
                Dim gs As Directory.DLAGlobalSettings = Directory.Singleton.Instance.GetGlobalSettings

                Log.AddText("Attempting to decrypt password from MemoryCache", True, "GetPasswordFromMemoryCache")
                Using rsa As New AsymmetricCrypto
                    Log.AddText("Loading Windows Desktop Agent Certificate", True, "GetPasswordFromMemoryCache")
                    If String.IsNullOrEmpty(gs.FenrirexServerTrustedRootCertificate) Then
                        Directory.Common.LoadCertFromFriendlyName(rsa)
                    Else
                        rsa.FromBase64RootCertChain(gs.FenrirexServerTrustedRootCertificate)
                    End If
                    Log.AddText("Reload Certificate From Store", True, "GetPasswordFromMemoryCache")
                    rsa.ReloadCertificateFromStore()
                    Log.AddText("Certificate reloaded", True, "GetPasswordFromMemoryCache")
                    ' The loop does not stop at the first match, so every entry is decrypted, and
                    ' a later match overwrites an earlier one.
                    For Each entry As String In _memoryCache
                        item = rsa.DecryptString(entry)
                        If item.Split("|"c)(0) = accountAndDomainName.ToLower Then
                            Log.AddText($"Password found in memory cache for {accountAndDomainName}", True, "GetPasswordFromMemoryCache")
                            ' Taking everything after the first "|" keeps a password that contains
                            ' "|" intact; for example, "corp\bob|p|w" yields "p|w".
                            matchedPassword = item.Substring(item.IndexOf("|"c) + 1)
                        End If
                    Next
                End Using
            End If
        Catch ex As Exception
            Log.AddText($"Error: {ex.Message}", True, "GetPasswordFromMemoryCache")
        End Try
        ' The empty result stands both for a miss and for a caught error. Only the log tells the
        ' two apart; the caller cannot.
        If String.IsNullOrEmpty(matchedPassword) Then
            Log.AddText($"Password NOT found for {accountAndDomainName} in memory cache.", True, "GetPasswordFromMemoryCache")
        End If
        Return matchedPassword
    End Function

    ''' <summary>
    ''' Produces a PINphrase challenge for the account. It uses GetPINphraseFromCache when the
    ''' server status is Offline and GetPinTokenOnlineAsync otherwise. When offline and
    ''' DisableOfflineLogons is set, it writes a warning event and returns an empty string without
    ''' consulting local data. Online failures also leave the result empty, whether the response is
    ''' empty or an exception occurs, so callers must treat an empty string as meaning no challenge.
    ''' </summary>
    Public Shared Function GeneratePhrase(accountAndDomainName As String) As String
        Log.AddHeader2("GeneratePhrase")
        Dim result As String
        Dim phrase As String = String.Empty

        ' Any status other than Offline takes the online branch. An exception while reading the
        ' status is not caught here and propagates to the caller.
        Dim currentStatus As Core.AuthenticationServerStatus = Directory.Singleton.Instance.GetAuthenticationServerStatus()
        Log.AddText($"currentStatus: {currentStatus}", True, "GeneratePhrase")

        If currentStatus = Core.AuthenticationServerStatus.Offline Then
            Log.AddText($"Working offline", True, "GeneratePhrase")

            Log.AddText("Getting shared GPO settings from Singleton.", True, "GeneratePhrase")
            If Directory.Singleton.Instance.GetDesktopLoginAgentPolicyValues.DisableOfflineLogons Then
                'GPO Offline logons are disabled
                Log.AddText("Offline Logons are disabled by policy.", True, "GeneratePhrase")
                EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "Unable to generate a PINphrase login challenge as no Fenrirex Authentication Servers are available and Offline logons are disabled via policy.", EventLogEntryType.Warning, 2896)
                Log.AddText("Returning empty string", True, "GeneratePhrase")
                Log.AddLineBlank()
                Return String.Empty
            End If

            Log.AddText("Calling GetPINphraseFromLocalSource.", True, "GeneratePhrase")
            phrase = GetPINphraseFromCache(accountAndDomainName)
            'returns empty if something goes wrong. Caller can decide how to proceed.
            If Not String.IsNullOrEmpty(phrase) Then
                Log.AddText("PINphrase logon challenge generated from cached information.", True, "GeneratePhrase")
            End If
        Else
            'Online
            Log.AddText("Using an Fenrirex Authenticaiton Server", True, "GeneratePhrase")
            Try
                ' GetAwaiter().GetResult() blocks this thread until the async call finishes. It
                ' rethrows a failure as the original exception rather than an AggregateException,
                ' and the Catch below handles it. Only Item1 of the returned tuple is used.
                Dim response = GetPinTokenOnlineAsync(Core.ApplicationProviderLibraries.Phrase, accountAndDomainName).GetAwaiter().GetResult()
                Dim phraseResponse As String = response.Item1
                Log.AddText($"Fenrirex server response: {phraseResponse}", True, "GeneratePhrase")
                If String.IsNullOrEmpty(phraseResponse) Then
                    'a gateway or service failure occured
                    Log.AddText("No online Fenrirex Servers detected.", True, "GeneratePhrase")
                Else
                    'Successful
                    phrase = phraseResponse
                    Log.AddText("Phrase has been set from online source.", True, "GeneratePhrase")
                End If
            Catch ex As Exception
                Log.AddText($"Unexpected error occurred accessing online servers for generating PINphrase challenge question. {ex}", True, "GeneratePhrase")
                EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred accessing online servers for generating PINphrase challenge question.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3866)
            End Try
        End If
        result = phrase
        Return result
    End Function

    ''' <summary>
    ''' Mirrors GeneratePhrase for a PINgrid grid, using GetPINgridCAPFromCache when offline and the
    ''' PinGrid provider when online. When offline logons are disabled by policy it returns Nothing,
    ''' while every other failure returns String.Empty, so callers should test the result with
    ''' String.IsNullOrEmpty.
    ''' </summary>
    Public Shared Function GenerateCAP(accountAndDomainName As String) As String
        Log.AddHeader2("GenerateCAP")

        Dim result As String
        Dim grid As String = String.Empty

        Log.AddText("Getting Authentication Server Status", True, "GenerateCAP")
        Dim currentStatus As Core.AuthenticationServerStatus = Directory.Singleton.Instance.GetAuthenticationServerStatus()
        Log.AddText($"currentStatus: {currentStatus}", True, "GenerateCAP")

        If currentStatus = Core.AuthenticationServerStatus.Offline Then
            Log.AddText($"Working offline", True, "GenerateCAP")
            Log.AddText("Getting shared GPO settings from Singleton.", True, "GenerateCAP")
            If Directory.Singleton.Instance.GetDesktopLoginAgentPolicyValues.DisableOfflineLogons Then
                'GPO Offline logons are disabled
                Log.AddText("Offline Logons are disabled by policy.", True, "GenerateCAP")
                EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "Unable to generate a PINgrid login grid as no Fenrirex Authentication Servers are available and Offline logons are disabled via policy.", EventLogEntryType.Warning, 2895)
                Log.AddText("Returning Nothing", True, "GenerateCAP")
                Return Nothing
            End If

            Log.AddText("Calling GetPINgridCAPFromCache", True, "GenerateCAP")
            grid = GetPINgridCAPFromCache(accountAndDomainName)
            'returns empty if something goes wrong. Caller can decide how to proceed.
            If Not String.IsNullOrEmpty(grid) Then
                Log.AddText("PINgrid CAP generated from cached information.", True, "GenerateCAP")
            End If
        Else
            'Online
            Log.AddText("Using an Fenrirex Authentication Server", True, "GenerateCAP")
            Try
                ' A failed or empty online response leaves grid as String.Empty. An exception is
                ' logged to the file and, by message, to the event log.
                Dim response = GetPinTokenOnlineAsync(Core.ApplicationProviderLibraries.PinGrid, accountAndDomainName).GetAwaiter().GetResult()
                Dim cap As String = response.Item1
                Log.AddText("Fenrirex server response: " & cap, True, "GenerateCAP")
                If String.IsNullOrEmpty(cap) Then
                    'a gateway or service failure occured
                    Log.AddText("No online Fenrirex Servers detected.", True, "GenerateCAP")
                Else
                    'Successful
                    grid = cap
                    Log.AddText("CAP has been set from online source.", True, "GenerateCAP")
                End If
            Catch ex As Exception
                Log.AddText($"Unexpected error occurred accessing online servers for generating PINgrid grid. {ex}", True, "GenerateCAP")
                EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred accessing online servers for generating PINgrid grid.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3864)
            End Try
        End If
        result = grid
        Return result
    End Function

    ''' <summary>
    ''' Builds a PINgrid grid locally from the user's stored settings. It loads a DLAUser and
    ''' generates a grid only when PinGridEnabled is true, GetAccountStatus returns Allowed and
    ''' UserSeed is non-empty. The grid comes from PinGrid.Engine.GenerateCAP, using the number of
    ''' squares, a message from GetMessage built from the current local time and LastLogins, and the
    ''' seed. Every other outcome returns an empty string, including load or generation exceptions.
    ''' </summary>
    Public Shared Function GetPINgridCAPFromCache(accountAndDomainName As String) As String
        Log.AddHeader2("GetPINgridCAPFromCache")
        Log.AddText("Received values  accountName: " & accountAndDomainName, True, "GetPINgridCAPFromCache")
        Dim result As String = String.Empty
        Dim dlUser As Directory.DLAUser = Nothing
        If String.IsNullOrEmpty(accountAndDomainName) Then
            Log.AddText("accountName is empty. Return empty cap.", True, "GetPINgridCAPFromCache")
        Else
            Try
                Log.AddText("Loading User Settings.", True, "GetPINgridCAPFromCache")
                ' If the constructor throws, dlUser stays Nothing. If Load throws, dlUser has
                ' already been assigned, so that partly loaded user still reaches the checks
                ' below.
                dlUser = New Directory.DLAUser(accountAndDomainName)
                dlUser.Load()

                Log.AddText($"User {dlUser} loaded.", True, "GetPINgridCAPFromCache")
            Catch ex As Exception
                Log.AddText($"An unexpected error occurred loading user information. {ex}", True, "GetPINgridCAPFromCache")
            End Try

            'Generate the CAP
            If dlUser Is Nothing Then
                Log.AddText("dlUser is Nothing. Return empty cap.", True, "GetPINgridCAPFromCache")
            Else
                Log.AddText("PinGridEnabled: " & dlUser.PinGridEnabled().ToString, True, "GetPINgridCAPFromCache")
                Try
                    ' Unless all three conditions hold, result stays empty and no grid is
                    ' generated.
                    If dlUser.PinGridEnabled AndAlso GetAccountStatus(dlUser) = Core.LogonReturnCodes.Allowed And Not String.IsNullOrEmpty(dlUser.UserSeed) Then
                        Log.AddText("UserSeed: " & Logfile.FormatPassword(dlUser.UserSeed, "Windows Desktop Agent"), True, "GetPINgridCAPFromCache")

                        Log.AddText($"Creating PINgrid grid generated using user information from Local cache", True, "GetPINgridCAPFromCache")
                        Log.AddText("PinGridMatrixNumberOfSquares: " & dlUser.PinGridMatrixNumberOfSquares, True, "GetPINgridCAPFromCache")
                        ' LastLogins may be Nothing, so its Length is read in its own Try. A
                        ' missing history only changes this log line, not the outcome.
                        Try
                            Log.AddText("LastLogins.Length: " & dlUser.LastLogins.Length, True, "GetPINgridCAPFromCache")
                        Catch ex As Exception
                            Log.AddText("LastLogins is Null", True, "GetPINgridCAPFromCache")
                        End Try

                        Log.AddText("Getting global settings", True, "GetPINgridCAPFromCache")
                        Dim gs As Directory.DLAGlobalSettings = Directory.Singleton.Instance.GetGlobalSettings

                        ' PinGridMatrixTheme is only logged here; the GenerateCAP call below does
                        ' not receive it.
                        Log.AddText("PinGridMatrixTheme: " & gs.PinGridMatrixTheme.ToString, True, "GetPINgridCAPFromCache")

                        result = PinGrid.Engine.GenerateCAP(dlUser.PinGridMatrixNumberOfSquares, PinGrid.Engine.GetMessage(Now(), dlUser.LastLogins, Log), dlUser.UserSeed, Log)
                        Log.AddText("CAP: " & result, True, "GetPINgridCAPFromCache")

                    End If
                Catch ex As Exception
                    Log.AddText($"An unexpected error occurred generating CAP from local cache. {ex}", True, "GetPINgridCAPFromCache")
                End Try
            End If
        End If

        Log.AddText("GetPINgridCAPFromCache complete.", True, "GetPINgridCAPFromCache")
        Return result
    End Function
    ''' <summary>
    ''' Add a FIDO credential
    ''' </summary>
    Public Shared Function AddFidoCredential(accountAndDomainName As String, credential As Core.Models.Fido2.FidoCredential) As (Success As Boolean, masterAuthServerStatus As Core.AuthenticationServerStatus)
        Log.AddHeader2("AddFidoCredential")
        Log.AddText($"                accountAndDomainName: {accountAndDomainName}", True, "AddFidoCredential")
        Log.AddText($"                          credential: {credential}", True, "AddFidoCredential")
        ' Blocks the calling thread on PostFidoCredentialAsync and returns its tuple unchanged.
        ' The third argument names the operation, and it is the only argument that differs among
        ' the three FIDO wrappers.
        Return PostFidoCredentialAsync(accountAndDomainName, credential, "AddFidoCredential").GetAwaiter().GetResult()
    End Function
    ''' <summary>
    ''' Update a FIDO credential
    ''' </summary>
    Public Shared Function UpdateFidoCredential(accountAndDomainName As String, credential As Core.Models.Fido2.FidoCredential) As (Success As Boolean, masterAuthServerStatus As Core.AuthenticationServerStatus)
        Log.AddHeader2("UpdateFidoCredential")
        Log.AddText($"                accountAndDomainName: {accountAndDomainName}", True, "UpdateFidoCredential")
        Log.AddText($"                          credential: {credential}", True, "UpdateFidoCredential")
        ' This is the same blocking call as in AddFidoCredential, with the update operation name.
        Return PostFidoCredentialAsync(accountAndDomainName, credential, "UpdateFidoCredential").GetAwaiter().GetResult()
    End Function
    ''' <summary>
    ''' Remove a FIDO credential
    ''' </summary>
    Public Shared Function RemoveFidoCredential(accountAndDomainName As String, credential As Core.Models.Fido2.FidoCredential) As (Success As Boolean, masterAuthServerStatus As Core.AuthenticationServerStatus)
        Log.AddHeader2("RemoveFidoCredential")
        Log.AddText($"                accountAndDomainName: {accountAndDomainName}", True, "RemoveFidoCredential")
        Log.AddText($"                          credential: {credential}", True, "RemoveFidoCredential")
        ' This is the same blocking call again, with the remove operation name; the Success flag
        ' and the server status come straight from the async result.
        Return PostFidoCredentialAsync(accountAndDomainName, credential, "RemoveFidoCredential").GetAwaiter().GetResult()
    End Function
End Class
