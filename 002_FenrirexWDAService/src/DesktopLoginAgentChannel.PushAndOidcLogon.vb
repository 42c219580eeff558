' Implements four calls of the desktop login agent service interface on the partial
' DesktopLoginAgentChannel class: push logon, OpenID Connect logon, grid challenge generation and
' device listing. Both logon methods follow the same sequence. They normalize the account name,
' load the agent certificate into an AsymmetricCrypto instance and call the authentication server
' with that certificate. They then decrypt any AD password the server returns, keep it in either
' the offline password vault or the in-memory credential cache, and format a code-plus-password
' return string. Global settings and agent policy are read from the directory Singleton on every
' call. The grid call checks a per-account quick cache before generating, and the device call
' loads the directory user and returns its devices, or an empty list if loading fails.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Security.Cryptography.X509Certificates
Imports Fenrirex.Core
Imports Fenrirex.WDA.Directory

Partial Public Class DesktopLoginAgentChannel
    Implements IFenrirexWinDLA

    ''' <summary>
    ''' Runs a push logon in two server round trips. The first call starts the push and yields a
    ''' one-time code, and the second call exchanges that code for the user's encrypted AD password.
    ''' The result is a string built from a PushLogonReturnCodes value and the decrypted password,
    ''' which is empty on any failure.
    ''' </summary>
    Public Function StartPushAuthentication(ByVal accountAndDomainName As String, ByVal password As String) As String Implements IFenrirexWinDLA.StartPushAuthentication
        Log.AddHeader1("StartPushAuthentication")

        Log.AddText("Received values         accountName: " & accountAndDomainName, True, NameOf(StartPushAuthentication))
        ' The password argument is only logged through FormatPassword. It is never sent to the
        ' server by this method, which passes an empty string in that position.
        Log.AddText("                           passcode: " & Logfile.FormatPassword(password, "Windows Desktop Agent"), True, NameOf(StartPushAuthentication))

        If String.IsNullOrEmpty(accountAndDomainName) Then
            Log.AddText("No accountName specified. Return AccountRelatedErrors.", True, NameOf(StartPushAuthentication))
            Log.AddLineBlank()
            ' An early exit formats the enum by name followed by a trailing comma, for example
            ' "AccountRelatedError,". No password part follows the comma.
            Return String.Format("{0},", PushLogonReturnCodes.AccountRelatedError)
        End If

        ' The name is normalized before any lookup, so the server calls, the caches, the DLAUser
        ' records and the log lines all use the same, possibly rewritten, account key.
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        ' Assigning Nothing gives the enum's zero value. The status only changes when a server
        ' call returns, and the storage step reads it to decide whether credentials are kept.
        Dim status As AuthenticationServerStatus = Nothing

        Dim cypherTextPassword As String = String.Empty
        Dim plainTextPassword As String = String.Empty
        Dim retStr As String
        Dim base64Cert As String
        ' The crypto object is not wrapped in Using. Every exit path after this line disposes it
        ' explicitly, including both certificate-failure returns, the offline return and the
        ' Finally of the decryption block.
        Dim asymCrypt As New AsymmetricCrypto()

        Log.AddText("Getting global settings", True, NameOf(StartPushAuthentication))
        ' The global settings decide two things: where the certificate comes from and whether the
        ' offline password vault is enabled.
        Dim gpoGlobalSettings As WDA.Directory.DLAGlobalSettings = WDA.Directory.Singleton.Instance.GetGlobalSettings

        '******************************************
        'Code changed to dynamically load cert.
        'Allows user to specify FriendlyName on
        '64 bit server
        '******************************************
        Log.AddText("Loading Windows Desktop Agent Cert", True, NameOf(StartPushAuthentication))
        ' The certificate comes from the configured trusted root chain when one is set, otherwise
        ' from the store by friendly name. Its base64 form is sent with each server call. An
        ' exception or an empty export ends the method with DatabaseRelatedError and no password.
        Try
            If String.IsNullOrEmpty(gpoGlobalSettings.FenrirexServerTrustedRootCertificate) Then
                Log.AddText("Fenrirex Server Trusted Root Certificate NOT specified", True, NameOf(StartPushAuthentication))
                WDA.Directory.Common.LoadCertFromFriendlyName(asymCrypt)
            Else
                Log.AddText("Fenrirex Server Trusted Root Certificate IS specified", True, NameOf(StartPushAuthentication))
                asymCrypt.FromBase64RootCertChain(gpoGlobalSettings.FenrirexServerTrustedRootCertificate)
            End If

            base64Cert = asymCrypt.GetBase64Cert(X509ContentType.Cert)

            If String.IsNullOrEmpty(base64Cert) Then
                Log.AddText("Base64 certificate not available. Returning DatabaseRelatedError.", True, NameOf(StartPushAuthentication))
                asymCrypt.Dispose()
                Log.AddLineBlank()
                Return String.Format("{0},", PushLogonReturnCodes.DatabaseRelatedError)
            End If
        Catch ex As Exception
            Log.AddText(String.Format("Error: {0}", ex.Message), True, NameOf(StartPushAuthentication))
            Log.AddText("Error loading certificate. Returning DatabaseRelatedError.", True, NameOf(StartPushAuthentication))
            asymCrypt.Dispose()
            Log.AddLineBlank()
            Return String.Format("{0},", PushLogonReturnCodes.DatabaseRelatedError)
        End Try
        '******************************************

        Log.AddText("Getting shared GPO settings from Singleton.", True, NameOf(StartPushAuthentication))
        ' Agent policy is read once and used three times: for DisableOfflineLogons, for
        ' AllowUsernameAndPasswordNonOTP, and later in the storage decision.
        Dim gpoSharedSettings As WDA.Directory.DesktopLoginAgentPolicy = WDA.Directory.Singleton.Instance.GetDesktopLoginAgentPolicyValues
        Dim dur As WDA.Directory.DLAUser = Nothing

        ' This default is what the caller receives if the server call throws before a code is
        ' parsed.
        Dim retCode As PushLogonReturnCodes = PushLogonReturnCodes.AuthenticationError
        Try

            Log.AddText("Starting push authentication.", True, NameOf(StartPushAuthentication))
            ' GetAwaiter.GetResult blocks until the async call completes and rethrows its
            ' exception unwrapped rather than as an AggregateException. That is why the
            ' TaskCanceledException handler below can catch a timeout directly.
            Dim startPushResult As (String, AuthenticationServerStatus) = Authenticate.StartPushAuthenticationAsync(accountAndDomainName, "", base64Cert).GetAwaiter.GetResult()
            'update the last successfull attempted server connect state
            status = startPushResult.Item2
            Dim startPushAuthenticationResponse As String = startPushResult.Item1

            Log.AddText($"startPushAuthenticationResponse: {startPushAuthenticationResponse}", True, NameOf(StartPushAuthentication))
            Log.AddText($"status: {startPushResult.Item2}", True, NameOf(StartPushAuthentication))

            ' An offline server returns at once with DatabaseRelatedError and an empty password.
            ' This skips the decryption and storage steps, so nothing is cached.
            If startPushResult.Item2 = AuthenticationServerStatus.Offline Then
                Log.AddText("Server is offline. Returning PushLogonReturnCodes.ServiceNotAvailable and empty password.", True, NameOf(StartPushAuthentication))
                asymCrypt.Dispose()
                Return WDA.Directory.Common.FormatReturnString(PushLogonReturnCodes.DatabaseRelatedError, "")
            End If

            'Continue
            Dim fields() As String = startPushAuthenticationResponse.Split(","c)

            ' The response is expected as "code,otc". For a response of "Succeeded,123456",
            ' fields(0) parses to Succeeded and fields(1) gives "123456". Enum.Parse accepts a
            ' name or a numeric string. A response with no comma, or an unknown code, throws and
            ' ends in the general handler with AuthenticationError.
            retCode = DirectCast(System.Enum.Parse(GetType(PushLogonReturnCodes), fields(0)), PushLogonReturnCodes)
            Dim otc As String = fields(1)

            Log.AddText(String.Format("Push return code: {0}", retCode), True, NameOf(StartPushAuthentication))
            Log.AddText(String.Format("Push Otc: {0}", otc), True, NameOf(StartPushAuthentication))

            ' Only Succeeded goes on to the second server call. InvalidAccount may be turned into
            ' Succeeded by policy. Every other push code is logged and returned unchanged.
            Select Case retCode

                Case PushLogonReturnCodes.Succeeded

                    Log.AddText("Authenticating against online servers.", True, NameOf(StartPushAuthentication))
                    ' The one-time code from the push response serves as the passcode for the
                    ' passwordless AD authentication. The status is overwritten with the state of
                    ' this second call, and the storage step uses that state.
                    Dim passwordlessResult As (String, AuthenticationServerStatus) = Authenticate.AuthenticateUserOnlineAdPasswordlessAsync(accountAndDomainName, otc, base64Cert).GetAwaiter.GetResult()

                    'update the last successfull attempted server connect state
                    status = passwordlessResult.Item2
                    Dim authenticateUserAdPasswordlessResponse As String = passwordlessResult.Item1

                    Log.AddText("authenticateUserAdPasswordlessResponse: " & authenticateUserAdPasswordlessResponse, True, NameOf(StartPushAuthentication))

                    Log.AddText("Calling GetReturnCode", True, NameOf(StartPushAuthentication))

                    Dim otcRetCode As LogonReturnCodes = WDA.Directory.Common.GetReturnCode(authenticateUserAdPasswordlessResponse)

                    Log.AddText("retCode: " & otcRetCode.ToString, True, NameOf(StartPushAuthentication))

                    ' Only the second comma-separated field is taken as the encrypted password.
                    ' Without a comma, cypherTextPassword stays empty, so the decryption step is
                    ' skipped and no password is returned.
                    If Not String.IsNullOrEmpty(authenticateUserAdPasswordlessResponse) AndAlso authenticateUserAdPasswordlessResponse.Contains(",") Then cypherTextPassword = DirectCast(authenticateUserAdPasswordlessResponse.Split(","c)(1), String)

                    Log.AddText("cypherTextPassword: " & cypherTextPassword, True, NameOf(StartPushAuthentication))


                    Select Case otcRetCode
                        ' These three logon codes all count as success. In each case retCode keeps
                        ' the Succeeded it received from the push, so the caller cannot tell an
                        ' expiring or non-compliant password from a plain success.
                        Case LogonReturnCodes.Succeeded, LogonReturnCodes.PasswordExpiresNow, LogonReturnCodes.PasswordDoesNotMatchPolicy
                            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} successfully authenticated via push to an {status} server.", EventLogEntryType.Information, 1891)
                            Log.AddText($"{accountAndDomainName} successfully authenticated via push to an {status} server.", True, NameOf(StartPushAuthentication))

                            Log.AddText($"DisableOfflineLogons: {gpoSharedSettings.DisableOfflineLogons}", True, NameOf(StartPushAuthentication))

                            ' When offline logons are allowed, the user's cached directory entry
                            ' is refreshed, and dur keeps the loaded user for the vault write
                            ' further down. A failure here is logged only and does not change
                            ' retCode.
                            If gpoSharedSettings.DisableOfflineLogons Then
                                Log.AddText("Offline Logons are disabled, nothing to record locally.", True, NameOf(StartPushAuthentication))
                            Else
                                Try
                                    Log.AddText("Loading DLA user", True, NameOf(StartPushAuthentication))
                                    dur = New WDA.Directory.DLAUser(accountAndDomainName)
                                    dur.Load()
                                    Log.AddText($"User {dur} loaded", True, NameOf(StartPushAuthentication))
                                    Log.AddText("Calling UpdateCacheEntryFromDirectory()", True, NameOf(StartPushAuthentication))
                                    dur.UpdateCacheEntryFromDirectory()


                                Catch ex As Exception
                                    Log.AddText($"Unexpected error occurred processing the user {accountAndDomainName}: {ex}", True, NameOf(StartPushAuthentication))
                                End Try

                            End If

                        ' Each failing logon code is mapped back onto a PushLogonReturnCodes
                        ' value, because the method returns push codes: IncorrectPassword becomes
                        ' InvalidAccount, ServerError becomes DatabaseRelatedError, and anything
                        ' else becomes GeneralError.
                        Case LogonReturnCodes.IncorrectPassword
                            retCode = PushLogonReturnCodes.InvalidAccount
                            Log.AddText($"Invalid Passcode was supplied to an {status} server.", True, NameOf(StartPushAuthentication))
                            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to authenticate user {accountAndDomainName} using push. Invalid Passcode was supplied to an {status} server.", EventLogEntryType.Warning, 2887)
                        Case LogonReturnCodes.ServerError
                            retCode = PushLogonReturnCodes.DatabaseRelatedError
                            Log.AddText($"Failed to authenticate user {accountAndDomainName}. An Authentication Server could not be contacted.", True, NameOf(StartPushAuthentication))
                            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to authenticate user {accountAndDomainName} using push. An Authentication Server could not be contacted, see previous event log entries for further information.", EventLogEntryType.Warning, 2557)
                        Case Else
                            retCode = PushLogonReturnCodes.GeneralError
                            Log.AddText($"General failure authenticating user {accountAndDomainName} with otc return code {otcRetCode}. An Authentication Server could not be contacted.", True, NameOf(StartPushAuthentication))
                            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to authenticate user {accountAndDomainName} using push to an {status} server. Error code ({retCode})", EventLogEntryType.Warning, 2884)
                    End Select

                ' The push server does not know the account. Policy decides whether such users may
                ' log on anyway.
                Case PushLogonReturnCodes.InvalidAccount
                    Log.AddText("Fenrirex User does not exist.", True, NameOf(StartPushAuthentication))

                    If gpoSharedSettings.AllowUsernameAndPasswordNonOTP Then
                        Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP allows non-Fenrirex users to login. Returning Succeeded", True, NameOf(StartPushAuthentication))
                        Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} is not an Fenrirex user however Allow Username And Password for non-Fenrirex users is allowed. Return Succeeded for Push authentication.", EventLogEntryType.Information, 1890)
                        ' This Succeeded comes with no ciphertext, so the returned password stays
                        ' empty. Because dur is still Nothing here, the vault write below is
                        ' skipped, while the memory-cache branch can still run.
                        retCode = PushLogonReturnCodes.Succeeded
                    Else
                        Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP disallows non-Fenrirex users to login. Returning InvalidAccount", True, NameOf(StartPushAuthentication))
                        Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} is not an Fenrirex user and Allow Username And Password for non-Fenrirex users is not allowed. Returning invalid Push logon attempt.", EventLogEntryType.Warning, 2883)
                    End If
                ' AuthenticationError and DatabaseRelatedError are passed to the caller as
                ' received. Only event log entries are written for them.
                Case PushLogonReturnCodes.AuthenticationError
                    Log.AddText($"Push response received from {status} server.", True, NameOf(StartPushAuthentication))
                    Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to authenticate user {accountAndDomainName} using Push. Reject was received from an {status} server.", EventLogEntryType.Warning, 2888)
                Case PushLogonReturnCodes.DatabaseRelatedError
                    Log.AddText($"Failed to authenticate user {accountAndDomainName}. An Authentication Server could not be contacted for Push.", True, NameOf(StartPushAuthentication))
                    Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to authenticate user {accountAndDomainName} using Push. An Authentication Server could not be contacted, see previous event log entries for further information.", EventLogEntryType.Warning, 2886)
                Case Else
                    Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to authenticate user {accountAndDomainName} using Push to an {status} server. Error code ({retCode})", EventLogEntryType.Warning, 2885)
            End Select
        Catch ex As TaskCanceledException
            ' A timeout reports AuthenticationError, and status keeps the last
            ' value assigned, which is the enum's zero value if none was set.
            Log.AddText("Task cancelled exception occured in StartPushAuthentication. Request has timed out.", True, NameOf(StartPushAuthentication))
            retCode = PushLogonReturnCodes.AuthenticationError
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in StartPushAuthentication: {ex}", True, NameOf(StartPushAuthentication))
            retCode = PushLogonReturnCodes.AuthenticationError
            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in StartPushAuthentication:{vbCrLf}{ex.Message}", EventLogEntryType.Error, 4407)
        End Try

        ' Decryption runs only when the second server call supplied ciphertext. The certificate is
        ' reloaded from the store before DecryptString uses it. A decryption error is logged and
        ' leaves plainTextPassword empty, but it does not change retCode, so a Succeeded result
        ' can come back with an empty password.
        Try
            'Decrypt returned AD password.
            If Not String.IsNullOrEmpty(cypherTextPassword) Then
                Log.AddText("Reload Certificate From Store", True, NameOf(StartPushAuthentication))
                asymCrypt.ReloadCertificateFromStore()
                Log.AddText("Certificate reloaded", True, NameOf(StartPushAuthentication))

                plainTextPassword = asymCrypt.DecryptString(cypherTextPassword)
                Log.AddText("Password decrypted", True, NameOf(StartPushAuthentication))
                Log.AddText("Password: " & Logfile.FormatPassword(plainTextPassword, "Windows Desktop Agent"), True, NameOf(StartPushAuthentication))
            End If
        Catch ex As Exception
            Log.AddText($"Error decrypting password: {ex.Message}", True, NameOf(StartPushAuthentication))
        Finally
            ' After this Finally the crypto object is disposed on every path, so any later code
            ' must not use asymCrypt.
            asymCrypt.Dispose()
        End Try


        Try
            Log.AddText($"Checking values to see if we must save password in vault / memory with retCode:{retCode}, status: {status}", True, NameOf(StartPushAuthentication))

            ' Only store credentials if successful.

            If retCode = PushLogonReturnCodes.Succeeded Then
                ' Credentials are kept only after a successful logon against an Online or Degraded
                ' server. The status recorded by the last server call decides this.
                If ((status = AuthenticationServerStatus.Online) OrElse (status = AuthenticationServerStatus.Degraded)) Then

                    ' Credentials go to exactly one store. The offline vault is used only when it
                    ' is enabled and offline logons are allowed; otherwise the memory cache is
                    ' used. The vault write needs the dur loaded in the success branch above.
                    If gpoGlobalSettings.PasswordVaultEnabled And Not gpoSharedSettings.DisableOfflineLogons Then
                        Log.AddText($"Calling SetOfflineVaultAdPassword({Logfile.FormatPassword(plainTextPassword, "Windows Desktop Agent")})", True, NameOf(StartPushAuthentication))
                        If Not dur Is Nothing Then
                            dur.SetOfflineVaultAdPassword(plainTextPassword)
                        End If
                        Log.AddText("AD Password save to Offline Password Vault complete.", True, NameOf(StartPushAuthentication))
                    Else
                        'We dont save to both in memory cache and offline password vault. We use memory cache or offline password vault
                        Log.AddText("Calling AddCredentialsToMemoryCache()", True, NameOf(StartPushAuthentication))
                        Authenticate.AddCredentialsToMemoryCache(accountAndDomainName, plainTextPassword)
                    End If

                End If
            End If
        Catch ex As Exception
            ' A storage failure is logged only. It does not change the result returned to the
            ' caller.
            Log.AddText($"Error saving AD Password to Offline Password Vault: {ex}", True, NameOf(StartPushAuthentication))
        End Try

        Log.AddText($"Final result for StartPushAuthentication is : {retCode}, {Logfile.FormatPassword(plainTextPassword, "Windows Desktop Agent")}", True, NameOf(StartPushAuthentication))

        ' The return string pairs the final code with the decrypted password, which is empty
        ' whenever no ciphertext arrived or decryption failed.
        retStr = WDA.Directory.Common.FormatReturnString(retCode, plainTextPassword)
        Log.AddText($"StartPushAuthentication complete. Returning: {retCode}, {Logfile.FormatPassword(plainTextPassword, "Windows Desktop Agent")}", True, NameOf(StartPushAuthentication))
        Log.AddLineBlank()

        ' Return value.
        Return retStr
    End Function

    ''' <summary>
    ''' Runs an OpenID Connect logon. The access token goes to the server in a single call, whose
    ''' "code,ciphertext" response is handled like the second stage of the push logon. The result
    ''' uses LogonReturnCodes rather than push codes.
    ''' </summary>
    Public Function OidcAuthenticate(ByVal accountAndDomainName As String, ByVal accessToken As String) As String Implements IFenrirexWinDLA.OidcAuthenticate
        Log.AddHeader1("OidcAuthenticate")

        Log.AddText("Received values         accountName: " & accountAndDomainName, True, NameOf(OidcAuthenticate))

        If String.IsNullOrEmpty(accountAndDomainName) Then
            Log.AddText("No accountName specified. Return AccountRelatedErrors.", True, NameOf(OidcAuthenticate))
            Log.AddLineBlank()
            ' An empty account name returns "AccountRelatedError," with no password, before any
            ' certificate or server work is done.
            Return String.Format("{0},", LogonReturnCodes.AccountRelatedError)
        End If

        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        ' Although named for a mode, this variable holds the server status from the OIDC call. It
        ' starts at the enum's zero value and drives the storage decision below.
        Dim nextAuthMode As AuthenticationServerStatus = Nothing

        Dim cypherTextPassword As String = String.Empty
        Dim plainTextPassword As String = String.Empty
        Dim retStr As String
        Dim base64Cert As String
        Dim asymCrypt As New AsymmetricCrypto()

        Log.AddText("Getting global settings", True, NameOf(OidcAuthenticate))
        Dim gpoGlobalSettings As WDA.Directory.DLAGlobalSettings = WDA.Directory.Singleton.Instance.GetGlobalSettings

        '******************************************
        'Code changed to dynamically load cert.
        'Allows user to specify FriendlyName on
        '64 bit server
        '******************************************
        Log.AddText("Loading Windows Desktop Agent Cert", True, NameOf(OidcAuthenticate))
        ' The certificate is loaded exactly as in the push logon. Failures end the method with the
        ' LogonReturnCodes form of DatabaseRelatedError.
        Try
            If String.IsNullOrEmpty(gpoGlobalSettings.FenrirexServerTrustedRootCertificate) Then
                Log.AddText("Fenrirex Server Trusted Root Certificate NOT specified", True, NameOf(OidcAuthenticate))
                WDA.Directory.Common.LoadCertFromFriendlyName(asymCrypt)
            Else
                Log.AddText("Fenrirex Server Trusted Root Certificate IS specified", True, NameOf(OidcAuthenticate))
                asymCrypt.FromBase64RootCertChain(gpoGlobalSettings.FenrirexServerTrustedRootCertificate)
            End If

            base64Cert = asymCrypt.GetBase64Cert(X509ContentType.Cert)

            If String.IsNullOrEmpty(base64Cert) Then
                Log.AddText("Base64 certificate not available. Returning DatabaseRelatedError.", True, NameOf(OidcAuthenticate))
                asymCrypt.Dispose()
                Log.AddLineBlank()
                Return String.Format("{0},", LogonReturnCodes.DatabaseRelatedError)
            End If
        Catch ex As Exception
            Log.AddText(String.Format("Error: {0}", ex.Message), True, NameOf(OidcAuthenticate))
            Log.AddText("Error loading certificate. Returning DatabaseRelatedError.", True, NameOf(OidcAuthenticate))
            asymCrypt.Dispose()
            Log.AddLineBlank()
            Return String.Format("{0},", LogonReturnCodes.DatabaseRelatedError)
        End Try
        '******************************************

        Log.AddText("Getting shared GPO settings from Singleton.", True, NameOf(OidcAuthenticate))
        Dim gpoSharedSettings As WDA.Directory.DesktopLoginAgentPolicy = WDA.Directory.Singleton.Instance.GetDesktopLoginAgentPolicyValues
        Dim dur As WDA.Directory.DLAUser = Nothing

        ' PasswordIncorrect is what the caller sees if the server call throws or times out before
        ' GetReturnCode assigns a code. Unlike the push logon, the timeout handler below does not
        ' reset the code.
        Dim retCode As LogonReturnCodes = LogonReturnCodes.PasswordIncorrect
        Try

            Log.AddText("Starting oidc authentication.", True, NameOf(OidcAuthenticate))
            ' This call blocks synchronously, so a timeout surfaces directly as a
            ' TaskCanceledException.
            Dim oidcResult As (String, AuthenticationServerStatus) = Authenticate.AuthenticateUserOidcAsync(accountAndDomainName, accessToken, base64Cert).GetAwaiter.GetResult()
            nextAuthMode = oidcResult.Item2
            Dim authenticateUserOidcResponse As String = oidcResult.Item1

            Log.AddText("Got authenticateUserOidcResponse: " & authenticateUserOidcResponse, True, NameOf(OidcAuthenticate))

            Log.AddText("Calling GetReturnCode", True, NameOf(OidcAuthenticate))

            ' The code comes from the whole response string. The ciphertext is taken from its
            ' second comma-separated field on the next step, and is left empty when there is no
            ' comma.
            retCode = WDA.Directory.Common.GetReturnCode(authenticateUserOidcResponse)
            Log.AddText("Got retCode: " & retCode.ToString, True, NameOf(OidcAuthenticate))

            If Not String.IsNullOrEmpty(authenticateUserOidcResponse) AndAlso authenticateUserOidcResponse.Contains(",") Then cypherTextPassword = DirectCast(authenticateUserOidcResponse.Split(","c)(1), String)

            Log.AddText("cypherTextPassword: " & cypherTextPassword, True, NameOf(OidcAuthenticate))

            ' Only Succeeded counts as success here. PasswordExpiresNow and
            ' PasswordDoesNotMatchPolicy, which the push logon accepts, are logged as failures,
            ' and they also keep the credentials from being stored.
            If (retCode = LogonReturnCodes.Succeeded) Then
                Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} successfully authenticated via OpenID Connect to an {nextAuthMode} server.", EventLogEntryType.Information, 1894)
                Log.AddText($"{accountAndDomainName} successfully authenticated via OpenID Connect to an {nextAuthMode} server.", True, NameOf(OidcAuthenticate))
            Else
                Log.AddText($"Could not authenticate user {accountAndDomainName} via OpenID COnnect with return code {retCode}.", True, NameOf(OidcAuthenticate))
                Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Could not authenticate user {accountAndDomainName} via OpenID Connect with return code {retCode}.", EventLogEntryType.Warning, 2897)
            End If

        Catch ex As TaskCanceledException
            Log.AddText("Task cancelled exception occured in OidcAuthenticate. Request has timed out.", True, NameOf(OidcAuthenticate))
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in OidcAuthenticate: {ex}", True, NameOf(OidcAuthenticate))
            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in OidcAuthenticate:{vbCrLf}{ex.Message}", EventLogEntryType.Error, 4407)
        End Try

        ' Decryption follows the same pattern as in the push logon: the certificate is reloaded,
        ' the ciphertext decrypted, errors are logged with the password left empty, and the crypto
        ' object is disposed in Finally.
        Try
            'Decrypt returned AD password.
            If Not String.IsNullOrEmpty(cypherTextPassword) Then
                Log.AddText("Reload Certificate From Store", True, NameOf(OidcAuthenticate))
                asymCrypt.ReloadCertificateFromStore()
                Log.AddText("Certificate reloaded", True, NameOf(OidcAuthenticate))

                plainTextPassword = asymCrypt.DecryptString(cypherTextPassword)
                Log.AddText("Password decrypted", True, NameOf(OidcAuthenticate))
                Log.AddText($"Password: {Logfile.FormatPassword(plainTextPassword, "Windows Desktop Agent")}", True, NameOf(OidcAuthenticate))
            End If
        Catch ex As Exception
            Log.AddText($"Error decrypting password: {ex.Message}", True, NameOf(OidcAuthenticate))
        Finally
            asymCrypt.Dispose()
        End Try

        Try
            Log.AddText($"Checking values to see if we must save password in vault / memory with retCode: {retCode}, status: {nextAuthMode}", True, NameOf(OidcAuthenticate))

            ' Only store credentials if successful.

            If (retCode = LogonReturnCodes.Succeeded) Then

                If ((nextAuthMode = AuthenticationServerStatus.Online) OrElse (nextAuthMode = AuthenticationServerStatus.Degraded)) Then

                    ' Unlike the push logon, the user is loaded from the directory here, at
                    ' storage time, because no earlier step has loaded it. A load failure is
                    ' caught by the surrounding handler and only logged.
                    If gpoGlobalSettings.PasswordVaultEnabled And Not gpoSharedSettings.DisableOfflineLogons Then
                        Log.AddText($"Calling SetOfflineVaultAdPassword({Logfile.FormatPassword(plainTextPassword, "Windows Desktop Agent")})", True, NameOf(OidcAuthenticate))
                        dur = New WDA.Directory.DLAUser(accountAndDomainName)
                        dur.Load()
                        If Not dur Is Nothing Then
                            dur.SetOfflineVaultAdPassword(plainTextPassword)
                        End If
                        Log.AddText("AD Password save to Offline Password Vault complete.", True, NameOf(OidcAuthenticate))
                    Else
                        'We dont save to both in memory cache and offline password vault. We use memory cache or offline password vault
                        Log.AddText("Calling AddCredentialsToMemoryCache()", True, NameOf(OidcAuthenticate))
                        Authenticate.AddCredentialsToMemoryCache(accountAndDomainName, plainTextPassword)
                    End If

                End If
            End If
        Catch ex As Exception
            Log.AddText($"Error saving AD Password to Offline Password Vault: {ex}", True, NameOf(OidcAuthenticate))
        End Try

        Log.AddText($"Final result for OidcAuthenticate is : {retCode}, {Logfile.FormatPassword(plainTextPassword, "Windows Desktop Agent")}", True, NameOf(OidcAuthenticate))

        ' The caller receives the final LogonReturnCodes value together with the decrypted
        ' password, or an empty password.
        retStr = WDA.Directory.Common.FormatReturnString(retCode, plainTextPassword)
        Log.AddText($"OidcAuthenticate complete. Returning: {retCode}, {Logfile.FormatPassword(plainTextPassword, "Windows Desktop Agent")}", True, NameOf(OidcAuthenticate))
        Log.AddLineBlank()

        ' Return value.
        Return retStr
    End Function

    ''' <summary>
    ''' Returns the grid challenge for an account, generating it at most once per cached entry. An
    ''' empty account name yields Nothing without touching the cache.
    ''' </summary>
    Public Function GenerateGridCap(ByVal accountAndDomainName As String) As String Implements IFenrirexWinDLA.GenerateGridCap
        Log.AddHeader1("GenerateGridCap")

        Log.AddText("Received values    accountName: " & accountAndDomainName, True, NameOf(GenerateGridCap))

        'Assign the CAP to this variable.
        Dim strCap As String
        If String.IsNullOrEmpty(accountAndDomainName) Then
            Log.AddText("accountName not specified. No grid generated.", True, NameOf(GenerateGridCap))
            Log.AddLineBlank()
            Return Nothing
        End If

        ' The normalized name is the key for the quick cache, so later calls with the same account
        ' hit the same entry.
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        'look up in cache 
        strCap = GetQuickCacheData(_quickCacheGrid, accountAndDomainName)

        'Cache data not found
        If String.IsNullOrEmpty(strCap) Then
            ' The generated value is added to the quick cache even when it is empty.
            strCap = Authenticate.GenerateCAP(accountAndDomainName)

            'Add to quick cache version
            AddQuickCacheEntry(_quickCacheGrid, accountAndDomainName, strCap)
        End If

        Log.AddText($"CAP: {strCap}", True, NameOf(GenerateGridCap))

        ' An empty challenge is still returned to the caller. The event log records that the user
        ' information needed for it was unavailable.
        If String.IsNullOrEmpty(strCap) Then
            Log.AddText("Unable to generate a PINgrid login grid as the required user information is not available.", True, NameOf(GenerateGridCap))
            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "Unable to generate a PINgrid login grid as the required user information is not available.", EventLogEntryType.Error, 3563)
        End If

        Log.AddText("Returning CAP", True, NameOf(GenerateGridCap))
        Log.AddLineBlank()
        ' Return value.
        Return strCap
    End Function

    ''' <summary>
    ''' Loads the directory user, refreshes its cache entry, and returns the user's device list.
    ''' </summary>
    Public Function GetDevices(ByVal accountAndDomainName As String) As List(Of Device) Implements IFenrirexWinDLA.GetDevices
        Log.AddHeader1("GetDevices")

        Log.AddText("Received values    accountName: " & accountAndDomainName, True, NameOf(GetDevices))


        ' No empty-name check is made here: the name goes straight to normalization and the
        ' DLAUser constructor, and any resulting exception is caught below.
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        Dim dur As WDA.Directory.DLAUser

        ' The list is created before the Try, so a failure during load, refresh or device lookup
        ' returns an empty list rather than Nothing.
        Dim tokenList As New List(Of Device)
        Try
            Log.AddText("Loading DLA user", True, NameOf(GetDevices))
            dur = New WDA.Directory.DLAUser(accountAndDomainName)
            dur.Load()
            Log.AddText($"User {dur} loaded. Adding tokens details.", True, NameOf(GetDevices))
            Log.AddText("Calling UpdateCacheEntryFromDirectory()", True, NameOf(GetDevices))
            ' The cache entry is refreshed before GetDevices is called, so the list comes from the
            ' user after the refresh.
            dur.UpdateCacheEntryFromDirectory()
            tokenList = dur.GetDevices()
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in GetTokens. {ex}. Return empty list of tokenids", True, NameOf(GetDevices))
            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in GetTokens.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3564)
        End Try

        Log.AddText($"Returning GetTokens count: {tokenList.Count}", True, NameOf(GetDevices))
        Log.AddText("GetTokens complete.", True, NameOf(GetDevices))
        Log.AddLineBlank()

        ' Return value.
        Return tokenList
    End Function

End Class
