' Serves the desktop logon agent's requests over a channel. It validates a passwordless logon and
' returns a formatted return code together with the directory password. It also checks whether a
' vault password exists, works out which credential fields and usage flags to show, and checks a
' password against policy. The account-based methods first rewrite the account name with
' Authenticate.CheckModifyForMspUniqueId, then read shared state from Singleton: global settings,
' policy values and server status. ValidateUserAdPasswordless picks a local-cache path or an
' online path from the server status, gets the plain-text password from the user's vault or by
' decrypting server cyphertext, and then stores it in the vault or the memory cache. Most
' exceptions are caught and logged, then turned into return codes or Nothing instead of being
' thrown back to the caller.
Imports System.Net.Security
Imports System.Net.WebRequestMethods
Imports System.Reflection.Metadata.Ecma335
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading.Channels
Imports Fenrirex.Core
Imports Fenrirex.WDA.Directory
Imports Singleton = Fenrirex.WDA.Directory.Singleton
Imports ServiceWire
Imports Yubico.YubiKey

Partial Public Class DesktopLoginAgentChannel
    Implements IFenrirexWinDLA

#Region "IFenrirexWinDLA"
    ''' <summary>
    ''' Returns the return code and the plain-text directory password, formatted together. The
    ''' password is empty on every failure path, for local SAM accounts, and for non-Fenrirex
    ''' accounts accepted by policy.
    ''' </summary>
    Public Function ValidateUserAdPasswordless(ByVal accountAndDomainName As String, ByVal passcode As String) As String Implements IFenrirexWinDLA.ValidateUserAdPasswordless

        ' currentStatus is first read from Singleton. On the online path it is replaced by the
        ' status returned with the server reply. The final save step keys off it, so an Offline
        ' run never reaches the vault or memory-cache write.
        Dim currentStatus As AuthenticationServerStatus

        Log.AddHeader1("ValidateUserAdPasswordless")
        Log.AddText("Received values         accountName: " & accountAndDomainName, True, "ValidateUserAdPasswordless")
        Log.AddText("                           passcode: " & Logfile.FormatPassword(passcode, "Windows Desktop Agent"), True, "ValidateUserAdPasswordless")

        ' An empty account name is rejected before the name is rewritten and before any settings
        ' are read.
        If String.IsNullOrEmpty(accountAndDomainName) Then
            Log.AddText("No accountName specified. Return AccountRelatedErrors.", True, "ValidateUserAdPasswordless")
            Log.AddLineBlank()
            Return Directory.Common.FormatReturnString(LogonReturnCodes.AccountRelatedErrors, "")
        End If

        ' The name is rewritten before the SAM check, so every later lookup, log entry, vault
        ' entry and cache key uses the rewritten form.
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        ' A local SAM account returns Succeeded with an empty password straight away. The passcode
        ' check below is never reached, and no server or cache is consulted.
        If Authenticate.IsValidLocalSAMAccount(accountAndDomainName) Then
            Log.AddText("We have a successful local SAM Account logon. Return Succeeded.", True, "ValidateUserAdPasswordless")
            Log.AddLineBlank()
            Return Directory.Common.FormatReturnString(LogonReturnCodes.Succeeded, "")
        End If

        ' Get shared GPO settings.
        Log.AddText("Getting shared GPO settings from Singleton.", True, "ValidateUserAdPasswordless")
        Dim gpoSettings As DesktopLoginAgentPolicy = Singleton.Instance.GetDesktopLoginAgentPolicyValues

        ' An empty passcode is let through only when policy allows username and password logons
        ' for non-Fenrirex users.
        If String.IsNullOrEmpty(passcode) And Not gpoSettings.AllowUsernameAndPasswordNonOTP Then
            Log.AddText("No passcode specified. Return InvalidPIN.", True, "ValidateUserAdPasswordless")
            Log.AddLineBlank()
            Return Directory.Common.FormatReturnString(LogonReturnCodes.InvalidPIN, "")
        End If

        ' This is a challenge response.
        Dim cypherTextPassword As String = String.Empty
        ' plainTextPassword is filled from the user's vault on an offline success, or by
        ' decrypting cypherTextPassword after the main block. Whatever it holds at the end is the
        ' password part of the return string.
        Dim plainTextPassword As String = String.Empty
        ' asymCrypt holds the certificate whose public part is sent to the server and which later
        ' decrypts the returned cyphertext. Every early return from here on disposes it
        ' explicitly, and the Finally of the decrypt step disposes it on the normal path.
        Dim asymCrypt As New AsymmetricCrypto()

        ' Get default domain settings.
        Log.AddText("Getting global settings", True, "ValidateUserAdPasswordless")
        ' msp is used twice: for the trusted root certificate choice here, and for
        ' PasswordVaultEnabled in the final save step.
        Dim msp As DLAGlobalSettings = Singleton.Instance.GetGlobalSettings

        ' Read certificate in from Windows Desktop Agent local cert store.
        Log.AddText("Loading Windows Desktop Agent Cert", True, "ValidateUserAdPasswordless")
        Dim base64Cert As String

        Try
            ' With no root certificate configured, the certificate is located by friendly name.
            ' Otherwise asymCrypt is built from the base64 chain held in the global settings.
            If String.IsNullOrEmpty(msp.FenrirexServerTrustedRootCertificate) Then
                Log.AddText("Fenrirex Server Trusted Root Certificate NOT specified", True, "ValidateUserAdPasswordless")
                Directory.Common.LoadCertFromFriendlyName(asymCrypt)
            Else
                Log.AddText("Fenrirex Server Trusted Root Certificate IS specified", True, "ValidateUserAdPasswordless")
                asymCrypt.FromBase64RootCertChain(msp.FenrirexServerTrustedRootCertificate)
            End If

            ' base64Cert is passed to the online call. An empty result, or any exception while
            ' loading, ends the call with DatabaseRelatedError before any user is loaded or any
            ' server is contacted.
            base64Cert = asymCrypt.GetBase64Cert(X509ContentType.Cert)

            If String.IsNullOrEmpty(base64Cert) Then
                Log.AddText("Base64 certificate not available. Returning DatabaseRelatedError.", True, "ValidateUserAdPasswordless")
                asymCrypt.Dispose()
                Log.AddLineBlank()
                Return Directory.Common.FormatReturnString(LogonReturnCodes.DatabaseRelatedError, "")
            End If
        Catch ex As Exception
            Log.AddText(String.Format("Error: {0}", ex.Message), True, "ValidateUserAdPasswordless")
            Log.AddText("Error loading certificate. Returning DatabaseRelatedError.", True, "ValidateUserAdPasswordless")
            asymCrypt.Dispose()
            Log.AddLineBlank()
            Return Directory.Common.FormatReturnString(LogonReturnCodes.DatabaseRelatedError, "")
        End Try

        ' Load user.
        Dim dlaUser As DLAUser = Nothing
        ' retCode starts as ServerAuthenticationError. That code is returned when offline logons
        ' are disabled while offline, or when the main block throws before a code is assigned.
        Dim retCode As LogonReturnCodes = LogonReturnCodes.ServerAuthenticationError

        Try
            Log.AddText("Getting Authentication Server Status from Singleton.", True, "ValidateUserAdPasswordless")
            ' Only the Offline status takes the local-cache path. Every other status, including
            ' OnlineFallback, goes through the online call.
            currentStatus = Singleton.Instance.GetAuthenticationServerStatus()
            Log.AddText($"currentStatus: {currentStatus}", True, "ValidateUserAdPasswordless")

            If currentStatus = AuthenticationServerStatus.Offline Then
                ' Have offline logons been disabled?
                Log.AddText($"Authenticating Passwordless Offline.", True, "ValidateUserAdPasswordless")
                Log.AddText($"DisableOfflineLogons: {gpoSettings.DisableOfflineLogons}", True, "ValidateUserAdPasswordless")
                ' With offline logons disabled, no local attempt is made and retCode keeps its
                ' initial ServerAuthenticationError, with an empty password.
                If gpoSettings.DisableOfflineLogons Then
                    Log.AddText("Offline logins have been disabled.", True, "ValidateUserAdPasswordless")
                Else
                    Log.AddText("Using local system for logon.", True, "ValidateUserAdPasswordless")
                    ' Try and load user from cache.
                    Try
                        Log.AddText("Loading DLA user", True, "ValidateUserAdPasswordless")
                        ' If the cached user cannot be loaded, the method returns
                        ' AccountRelatedErrors at once, disposing asymCrypt first.
                        dlaUser = New DLAUser(accountAndDomainName)
                        dlaUser.Load()
                        Log.AddText($"User {dlaUser} loaded", True, "ValidateUserAdPasswordless")
                    Catch ex As Exception
                        Log.AddText($"Unexpected error occurred loading user. {ex}", True, "ValidateUserAdPasswordless")
                        asymCrypt.Dispose()
                        Return Directory.Common.FormatReturnString(LogonReturnCodes.AccountRelatedErrors, "")
                    End Try

                    ' Use local system to authenticate user.
                    retCode = Authenticate.AuthenticateUserLocal(dlaUser, passcode)

                    ' In the cases below, only Succeeded and SucceededPasswordExpired fill
                    ' plainTextPassword. InvalidAccount can become Succeeded under policy, but
                    ' with an empty password. Every other code is returned unchanged.
                    Log.AddText("AuthenticateUserLocal retCode: " & retCode.ToString(), True, "ValidateUserAdPasswordless")

                    Select Case retCode
                        Case LogonReturnCodes.InvalidAccount
                            Log.AddText("Fenrirex User does not exist.", True, "ValidateUserAdPasswordless")
                            If gpoSettings.AllowUsernameAndPasswordNonOTP Then
                                ' User doesn't exist but we have gpo policy that allows non fenrirex users to login
                                Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP allows non-Fenrirex users to login using the local server. Return success for OTP authentication", True, "ValidateUserAdPasswordless")
                                EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} is not an Fenrirex user however Allow Username And Password for non-Fenrirex users is allowed using the local server. Return success for OTP authentication.", EventLogEntryType.Information, 1558)
                                ' The non-Fenrirex account is reported as Succeeded with an empty
                                ' password. Because the status is Offline, the final save step
                                ' stores nothing.
                                retCode = LogonReturnCodes.Succeeded
                            Else
                                Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP disallows non-Fenrirex users to login using the local system.", True, "ValidateUserAdPasswordless")
                                EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} is not an Fenrirex user and Allow Username And Password for non-Fenrirex users is not allowed using the local server. Returning invalid logon attempt.", EventLogEntryType.Warning, 2562)
                            End If

                        Case LogonReturnCodes.InvalidPIN
                            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to authenticate user {accountAndDomainName} using passwordless. Invalid Passcode was supplied using local server.", EventLogEntryType.Warning, 2550)

                        Case LogonReturnCodes.Succeeded, LogonReturnCodes.SucceededPasswordExpired
                            ' Get password from vault.
                            plainTextPassword = dlaUser.GetADpassword()
                            Log.AddText($"plainTextPassword: {Logfile.FormatPassword(plainTextPassword, "Windows Desktop Agent")}", True, "ValidateUserAdPasswordless")
                            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} successfully authenticated offline passwordless using local system desktop logon engine.", EventLogEntryType.Information, 1552)
                            Log.AddText($"{accountAndDomainName} successfully authenticated offline passwordless using local system desktop logon engine.", True, "ValidateUserAdPasswordless")

                        Case Else
                            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to authenticate user {accountAndDomainName} using passwordless. Invalid Passcode was supplied to local system desktop logon engine.", EventLogEntryType.Warning, 2554)
                            Log.AddText($"Offline Login complete failure.", True, "ValidateUserAdPasswordless")

                    End Select
                End If
            Else
                Log.AddText("Authenticating against online servers.", True, "ValidateUserAdPasswordless")

                ' Try and authenticate online.
                Dim authenticateUserAdPasswordlessResponse = Authenticate.AuthenticateUserOnlineAdPasswordlessAsync(accountAndDomainName, passcode, base64Cert).GetAwaiter().GetResult()
                ' The async call is blocked on synchronously. Item1 is the raw reply string and
                ' Item2 is the status the call ended in. Item2 replaces the Singleton status for
                ' logging and for the final save decision.
                currentStatus = authenticateUserAdPasswordlessResponse.Item2

                Dim jsonResponse As String = authenticateUserAdPasswordlessResponse.Item1

                Log.AddText($"authenticateUserAdPasswordlessResponse: {jsonResponse}", True, "ValidateUserAdPasswordless")
                Log.AddText("Calling GetReturnCode", True, "ValidateUserAdPasswordless")
                ' The return code is parsed from the same reply string that may also carry the
                ' cyphertext after a comma.
                retCode = Directory.Common.GetReturnCode(jsonResponse)
                Log.AddText($"retCode: {retCode}", True, "ValidateUserAdPasswordless")
                Log.AddText($"status: {currentStatus}", True, "ValidateUserAdPasswordless")

                ' More than one value may be returned including cypher text password.
                If Not String.IsNullOrEmpty(jsonResponse) AndAlso jsonResponse.Contains(",") Then
                    ' The reply is split on commas and the second field is kept as cyphertext. For
                    ' a reply "code,cipher", index 1 gives "cipher" and any further fields are
                    ' ignored. A reply without a comma leaves cypherTextPassword empty, so nothing
                    ' is decrypted later.
                    Dim parameters() As String = jsonResponse.Split(","c)
                    cypherTextPassword = parameters(1)
                End If
                Log.AddText($"cypherTextPassword: {cypherTextPassword}", True, "ValidateUserAdPasswordless")

                ' Only InvalidAccount can be changed here, to Succeeded under policy. All other
                ' codes pass through as the server gave them. The decrypt step after this block
                ' runs on cypherTextPassword whichever case was taken.
                Select Case retCode
                    Case LogonReturnCodes.InvalidAccount
                        Log.AddText("Fenrirex User does not exist.", True, "ValidateUserAdPasswordless")
                        If gpoSettings.AllowUsernameAndPasswordNonOTP Then
                            ' User doesn't exist but we have gpo policy that allows non fenrirex users to login
                            Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP allows non-Fenrirex users to login. Returning Succeeded", True, "ValidateUserAdPasswordless")
                            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} is not an Fenrirex user however Allow Username And Password for non-Fenrirex users is allowed. Return Succeeded for OTP authentication.", EventLogEntryType.Information, 1555)
                            ' No dlaUser is loaded on this path. In the final step the vault write
                            ' is therefore skipped, or, when the vault is off or offline logons
                            ' are disabled, the account goes into the memory cache with whatever
                            ' plainTextPassword holds.
                            retCode = LogonReturnCodes.Succeeded
                        Else
                            Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP disallows non-Fenrirex users to login. Returning InvalidAccount", True, "ValidateUserAdPasswordless")
                            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} is not an Fenrirex user and Allow Username And Password for non-Fenrirex users is not allowed. Returning invalid logon attempt.", EventLogEntryType.Warning, 2559)
                        End If

                    Case LogonReturnCodes.InvalidPIN
                        Log.AddText($"Invalid Passcode was supplied to an {currentStatus} server.", True, "ValidateUserAdPasswordless")
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to authenticate user {accountAndDomainName} using passwordless. Invalid Passcode was supplied to an {currentStatus} server.", EventLogEntryType.Warning, 2551)

                    Case LogonReturnCodes.ServerAuthenticationError
                        Log.AddText($"Failed to authenticate user {accountAndDomainName}. An Authentication Server could not be contacted.", True, "ValidateUserAdPasswordless")
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to authenticate user {accountAndDomainName} using passwordless. An Authentication Server could not be contacted, see previous event log entries for further information.", EventLogEntryType.Warning, 2557)

                    Case LogonReturnCodes.Succeeded, LogonReturnCodes.SucceededPasswordExpired
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} successfully authenticated using passwordless to an {currentStatus} server.", EventLogEntryType.Information, 1551)
                        Log.AddText($"{accountAndDomainName} successfully authenticated using passwordless to an {currentStatus} server.", True, "ValidateUserAdPasswordless")

                        Log.AddText($"DisableOfflineLogons: {gpoSettings.DisableOfflineLogons}", True, "ValidateUserAdPasswordless")

                        ' Have offline logons been disabled?
                        If gpoSettings.DisableOfflineLogons Then
                            ' The user is not loaded here, so dlaUser stays Nothing. Because
                            ' DisableOfflineLogons is True, the final save step takes the
                            ' memory-cache branch.
                            Log.AddText("Offline Logons are disabled, nothing to record locally.", True, "ValidateUserAdPasswordless")
                        Else
                            ' Record in local password resource the response of which will be looked at below.
                            Try
                                Log.AddText("Loading DLA user", True, "ValidateUserAdPasswordless")
                                ' The loaded dlaUser is the one the vault password is written to
                                ' in the final step. Any failure while loading, refreshing or
                                ' recording is only logged, and the success code stands.
                                dlaUser = New DLAUser(accountAndDomainName)
                                dlaUser.Load()
                                Log.AddText($"User {dlaUser} loaded", True, "ValidateUserAdPasswordless")

                                Log.AddText("Calling UpdateCacheEntryFromDirectory()", True, "ValidateUserAdPasswordless")
                                dlaUser.UpdateCacheEntryFromDirectory()

                                ' The message is computed from the current UTC time and the
                                ' LastLogins already on the loaded user, before RecordValidLogin
                                ' records this login with that message.
                                Dim message = PinGrid.Engine.GetMessage(DateTime.UtcNow, dlaUser.LastLogins, Log)
                                Log.AddText($"message: {message}", True, "ValidateUserAdPasswordless")
                                Log.AddText("Running RecordValidLogin", True, "ValidateUserAdPasswordless")
                                dlaUser.RecordValidLogin(message)
                            Catch ex As Exception
                                Log.AddText($"Unexpected error occurred processing the user {accountAndDomainName}: {ex}", True, "ValidateUserAdPasswordless")
                            End Try
                        End If

                    Case Else
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to authenticate user {accountAndDomainName} using passwordless to an {currentStatus} server. Error code ({retCode})", EventLogEntryType.Warning, 2551)

                End Select
            End If
        Catch ex As Exception
            ' The exception is logged but the method carries on. retCode keeps whatever value it
            ' had reached, and the decrypt and save steps still run.
            Log.AddText($"An unexpected error occurred in ValidateUserAdPasswordless: {ex}", True, "ValidateUserAdPasswordless")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in ValidateUserAdPasswordless:{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3894)
        End Try

        ' Get password if not retrieved
        Try
            ' Decryption happens only when no password came from the vault and the reply carried
            ' cyphertext. The certificate is reloaded from the store before DecryptString. A
            ' decryption failure is only logged and leaves the password empty, and the Finally
            ' disposes asymCrypt on every path through this block.
            If String.IsNullOrEmpty(plainTextPassword) And Not String.IsNullOrEmpty(cypherTextPassword) Then
                Log.AddText("Reload Certificate From Store", True, "ValidateUserAdPasswordless")
                asymCrypt.ReloadCertificateFromStore()
                Log.AddText("Certificate reloaded", True, "ValidateUserAdPasswordless")
                plainTextPassword = asymCrypt.DecryptString(cypherTextPassword)
                Log.AddText("Password decrypted", True, "ValidateUserAdPasswordless")
                Log.AddText($"Password: {Logfile.FormatPassword(plainTextPassword, "Windows Desktop Agent")}", True, "ValidateUserAdPasswordless")
            End If

        Catch ex As Exception
            Log.AddText($"Error decrypting password: {ex.Message}", True, "ValidateUserAdPasswordless")
        Finally
            If asymCrypt IsNot Nothing Then
                asymCrypt.Dispose()
            End If
        End Try

        Try
            ' The password is stored only after a success code from an Online or OnlineFallback
            ' status, so offline successes, whose password came from the vault, are never written
            ' back. Example: an online Succeeded with the vault enabled and offline logons allowed
            ' writes to the vault. If the vault is off or offline logons are disabled, the
            ' credentials go to the memory cache instead.
            Log.AddText($"Checking values to see if we must save password in vault / memory with retCode:{retCode}, status: {currentStatus}", True, "ValidateUserAdPasswordless")
            If retCode = LogonReturnCodes.Succeeded Or retCode = LogonReturnCodes.SucceededPasswordExpired Then
                If currentStatus = AuthenticationServerStatus.Online OrElse currentStatus = AuthenticationServerStatus.OnlineFallback Then
                    If msp.PasswordVaultEnabled And Not gpoSettings.DisableOfflineLogons Then
                        ' Write password into the Offline Password Vault.
                        Log.AddText($"Calling SetOfflineVaultAdPassword({Logfile.FormatPassword(plainTextPassword, "Windows Desktop Agent")})", True, "ValidateUserAdPasswordless")
                        ' dlaUser is still Nothing for a non-Fenrirex account accepted by policy,
                        ' because the InvalidAccount case never loads it. In that case nothing is
                        ' written to the vault.
                        If dlaUser IsNot Nothing Then
                            dlaUser.SetOfflineVaultAdPassword(plainTextPassword)
                        End If
                        Log.AddText($"AD Password save to Offline Password Vault complete.", True, "ValidateUserAdPasswordless")
                    Else
                        Log.AddText("Calling AddCredentialsToMemoryCache()", True, "ValidateUserAdPasswordless")
                        Authenticate.AddCredentialsToMemoryCache(accountAndDomainName, plainTextPassword)
                    End If
                End If
            End If
        Catch ex As Exception
            ' A failure while storing is only logged and does not change the return code or the
            ' password returned.
            Log.AddText($"Error saving AD Password to Offline Password Vault: {ex}", True, "ValidateUserAdPasswordless")
        End Try

        Log.AddText($"Returning ValidateUserAdPasswordless: {retCode}, {Logfile.FormatPassword(plainTextPassword, "Windows Desktop Agent")}", True, "ValidateUserAdPasswordless")
        Log.AddLineBlank()
        ' The caller gets the final code together with whatever plainTextPassword holds at this
        ' point, joined by FormatReturnString.
        Return Directory.Common.FormatReturnString(retCode, plainTextPassword)
    End Function

    ''' <summary>
    ''' Probes the secure vault to see if a password exists. Returns true if succesful else false. If false no password can be provided or attempted to be provided by this service.
    ''' </summary>
    ''' <param name="accountAndDomainName">The user attempted logon.</param>
    ''' <returns>Boolean. Return true if a password exists in the vault else false.</returns>
    Public Function AdPasswordExistsInVault(ByVal accountAndDomainName As String) As Boolean Implements IFenrirexWinDLA.AdPasswordExistsInVault

        ' success keeps its default False when the vault is disabled or when loading the user
        ' throws, so both of those cases report that no password exists.
        Dim success As Boolean

        Log.AddHeader1("AdPasswordExistsInVault")
        Log.AddText("Received values         accountName: " & accountAndDomainName, True, "AdPasswordExistsInVault")
        ' The name is rewritten the same way ValidateUserAdPasswordless rewrites it, so the lookup
        ' hits the same stored user.
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        ' Get default domain settings.
        Log.AddText("Getting global settings", True, "AdPasswordExistsInVault")
        Dim globalSettings As DLAGlobalSettings = Singleton.Instance.GetGlobalSettings
        Log.AddText($"Password Vault Enabled: {globalSettings.PasswordVaultEnabled}", True, "AdPasswordExistsInVault")

        If globalSettings.PasswordVaultEnabled Then
            ' Load User.
            Dim dlaUser As DLAUser
            Try
                Log.AddText("Loading DLA user", True, "AdPasswordExistsInVault")
                dlaUser = New DLAUser(accountAndDomainName)
                dlaUser.Load()
                Log.AddText($"User {dlaUser} loaded", True, "AdPasswordExistsInVault")

                Log.AddText($"EncryptedADpasswordExists: {dlaUser.AdPasswordExistsInVault}", True, "AdPasswordExistsInVault")
                ' The answer is taken directly from the loaded user's AdPasswordExistsInVault.
                ' Nothing is decrypted or checked against the directory.
                success = dlaUser.AdPasswordExistsInVault

            Catch ex As Exception
                Log.AddText($"Error. Unexpected error occurred loading user.{Environment.NewLine}{ex}", True, "AdPasswordExistsInVault")
            End Try
        End If

        Log.AddText($"Return: {success}", True, "AdPasswordExistsInVault")
        Log.AddLineBlank()

        Return success
    End Function

    ''' <summary>
    ''' Determines what we are actually displaying on the screen so that the catch all Credential Provider can modify fields accordingly.
    ''' </summary>
    ''' <param name="accountAndDomainName">The users attempt logon.</param>
    ''' <returns>Integer. This is the sum of the Credential Provider fields to display.</returns>
    Public Function DeterminePasswordDisplayFields(ByVal accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.DeterminePasswordDisplayFields

        ' passwordDisplayFields starts at 0. MFA adds 2 and 1 is always added, so the result is 1
        ' or 3. Example: with an MFA licence and DisableMFA False, 2 + 1 = 3. Without a licence,
        ' the result is 1.
        Dim passwordDisplayFields As Integer
        Log.AddHeader1("DeterminePasswordDisplayFields")
        Log.AddText("Received values       accountName: " & accountAndDomainName, True, "DeterminePasswordDisplayFields")
        ' The rewritten name is logged only; the result depends on settings and policy, not on the
        ' account.
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        ' Get default domain settings.
        Log.AddText("Getting global settings", True, "DeterminePasswordDisplayFields")
        Dim msp As DLAGlobalSettings = Singleton.Instance.GetGlobalSettings

        ' Get gpo settings.
        Log.AddText("Getting DLA Policy values", True, "DeterminePasswordDisplayFields")

        ' Policy values are read fresh from Singleton inline rather than through a local variable.
        ' Both conditions are needed for the MFA field.
        If Not Singleton.Instance.GetDesktopLoginAgentPolicyValues.DisableMFA And msp.MFALicenceExists Then
            passwordDisplayFields += 2 ' MFA
        End If
        passwordDisplayFields += 1

        Log.AddText($"DeterminePasswordDisplayFields complete. Return value: {passwordDisplayFields}", True, "DeterminePasswordDisplayFields")
        Log.AddLineBlank()

        Return passwordDisplayFields
    End Function

    ''' <summary>
    ''' Determines what we are going to be using this logon.
    ''' </summary>
    ''' <param name="cpus">Integer. The current credential provider usage scenario.</param>
    ''' <returns>Integer. What combination of usage flags will the DLA be using.</returns>
    Public Function DetermineUsage(cpus As Integer) As Integer Implements IFenrirexWinDLA.DetermineUsage
        ' flags starts at the enum's zero value. Each enabled feature is OR'd in, so several
        ' features can be returned together.
        Dim flags As UsageFlags
        Log.AddHeader1("DetermineUsage")
        Log.AddText("Received values       cpus: " & cpus, True, "DetermineUsage")

        Try
            Log.AddText("Getting usage scenario enum.", True, "DetermineUsage")
            ' The integer from the credential provider is converted to UsageScenarios without a
            ' range check. A value that matches no defined scenario simply fails the CredUi
            ' comparison below.
            Dim scenario As UsageScenarios = cpus

            ' Get default domain settings.
            Log.AddText("Getting global settings.", True, "DetermineUsage")
            Dim globalSettings As DLAGlobalSettings = Singleton.Instance.GetGlobalSettings

            ' Get gpo settings.
            Log.AddText("Getting DLA Policy values", True, "DetermineUsage")
            Dim gpoSettings As DesktopLoginAgentPolicy = Singleton.Instance.GetDesktopLoginAgentPolicyValues
            Dim isCredUiMfaSuppressed As Boolean = False

            Log.AddText($"DisableMFACredentialPrompting: {gpoSettings.DisableMFACredentialPrompting}, usage: {scenario}", True, "DetermineUsage")

            ' MFA prompting is suppressed only when the policy flag is set and the scenario is
            ' CredUi. Other scenarios are unaffected by this flag.
            If gpoSettings.DisableMFACredentialPrompting AndAlso scenario = UsageScenarios.CredUi Then
                isCredUiMfaSuppressed = True
                Log.AddText("CredUI MFA disable scenario detected.", True, "DetermineUsage")
            End If

            Log.AddText($"DisableMFA: {gpoSettings.DisableMFA}, MFALicenceExists: {globalSettings.MFALicenceExists}", True, "DetermineUsage")
            ' Should we enable MFA?
            If Not gpoSettings.DisableMFA AndAlso globalSettings.MFALicenceExists AndAlso Not isCredUiMfaSuppressed Then
                flags = flags Or UsageFlags.Mfa
            End If

            Log.AddText($"DisablePSM: {gpoSettings.DisablePSM}, PSMLicenceExists: {globalSettings.PSMLicenceExists}", True, "DetermineUsage")
            ' Should we enable PSM?
            If Not gpoSettings.DisablePSM AndAlso globalSettings.PSMLicenceExists Then
                flags = flags Or UsageFlags.Psm
            End If

            ' Push and Oidc both read DevicelessOtpAuthProvider: 3 sets Push and 4 sets Oidc, so
            ' at most one of them is set, and any other value sets neither.
            Dim enablePush As Boolean = gpoSettings.DevicelessOtpAuthProvider = 3
            Log.AddText($"EnablePush: {enablePush}", True, "DetermineUsage")
            If enablePush Then
                flags = flags Or UsageFlags.Push
            End If

            Dim enableOidcLogon As Boolean = gpoSettings.DevicelessOtpAuthProvider = 4
            Log.AddText($"enableOidcLogon: {enableOidcLogon}", True, "DetermineUsage")

            If enableOidcLogon Then
                flags = flags Or UsageFlags.Oidc
            End If

            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Credential Provider usage has been determined for MFA: {flags.HasFlag(UsageFlags.Mfa)}, PSM: {flags.HasFlag(UsageFlags.Psm)}, Push: {flags.HasFlag(UsageFlags.Push)},Oidc: {flags.HasFlag(UsageFlags.Oidc)}.", EventLogEntryType.Information, 1889)

        Catch ex As Exception
            ' Any exception returns UsageFlags.None, discarding flags already set.
            Log.AddText($"An unexpected error occurred in DetermineUsage. {ex}. Returning None.", True, "DetermineUsage")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in DetermineUsage.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3565)
            Return UsageFlags.None
        End Try

        Log.AddText($"Returning DetermineUsage code: {flags}", True, "DetermineUsage")
        Log.AddText($"DetermineUsage complete.", True, "DetermineUsage")
        Log.AddLineBlank()

        ' The flags are returned through the Integer interface as the enum's underlying value, one
        ' bit per feature.
        Return flags
    End Function

    ''' <summary>
    ''' Check and validate if username and password supplied is valid by comparing to a policy.
    ''' Does not perform authentication to password safe.
    ''' </summary>
    ''' <param name="accountName">The account name used to logon.</param>
    ''' <param name="password">The password used to logon</param>
    ''' <returns>Dictionary of type string, string. Each key value contian the test that failed to validate the password.</returns>
    Public Function ValidatePassword(accountName As String, password As String) As Dictionary(Of String, String) Implements IFenrirexWinDLA.ValidatePassword

        Log.AddHeader1("ValidatePassword")
        Log.AddText("Getting Authentication Server Status from Singleton.", True, "ValidatePassword")

        ' The name is rewritten before the status check, so the policy check sees the same form as
        ' the logon methods use.
        accountName = Authenticate.CheckModifyForMspUniqueId(accountName)

        Try
            Dim currentStatus = Singleton.Instance.GetAuthenticationServerStatus()
            Log.AddText($"currentStatus: {currentStatus}", True, "ValidatePassword")

            ' Nothing is returned both when the workstation is Offline and when an exception is
            ' caught below.
            If currentStatus = AuthenticationServerStatus.Offline Then
                Log.AddText($"Workstation is Offline. Returning Nothing.", True, "ValidatePassword")
                Return Nothing
            End If

            ' The policy check is called only when the status is not Offline and is awaited
            ' synchronously. Its dictionary is returned as it is.
            Dim results = Authenticate.CheckPasswordAgainstPolicy(accountName, password).GetAwaiter().GetResult()
            Return results

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in ValidatePassword. {ex}. Returning Nothing.", True, "ValidatePassword")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in ValidatePassword.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3568)
        End Try

        Return Nothing
    End Function
#End Region

End Class
