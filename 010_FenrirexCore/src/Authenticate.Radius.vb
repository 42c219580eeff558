' Decides the RADIUS answer for one authentication request and returns Access-Accept,
' Access-Reject, Access-Challenge or a server-status code. The request passes through a fixed
' series of gates in order: the licence check, the optional RADIUS role filter, the account's
' existence, account validation, the Access-Challenge decision, and then either the first phase
' (AD password plus push or a sent token) or the second phase (emergency code and the
' one-time-passcode providers in priority order). The timestamp stored in RadiusAccessChallengeSet
' carries state between the two RADIUS round trips, so each path that starts, refreshes or ends a
' challenge saves the user.
#Region " Imports "

Imports System.Security.Cryptography.X509Certificates
Imports Fenrirex.Push
Imports System.ServiceProcess
Imports ServiceWire.NamedPipes
Imports Fenrirex.Utility

#End Region

Partial Public Class Authenticate

#Region " Radius "

    Private Function VerifyRadiusUser(authUser As User, passcode As String, IPAddress As String, sourceIPAddress As String) As RadiusRfcCodes

        _log.AddHeader1("VerifyRadiusUser")
        _log.AddText("Received Values           accountName: " & authUser.AccountName, True, "VerifyRadiusUser")
        ' The passcode is passed through Logfile.FormatPassword and is not written to the log as
        ' it stands.
        _log.AddText("                             passcode: " & Logfile.FormatPassword(passcode, ""), True, "VerifyRadiusUser")
        _log.AddText("                            IPAddress: " & IPAddress, True, "VerifyRadiusUser")
        _log.AddText("                      sourceIPAddress: " & sourceIPAddress, True, "VerifyRadiusUser")

        ' Assigned only when the account exists. In the other case the method returns from the
        ' passthrough branch before this value is read.
        Dim userValidStatus As LogonReturnCodes
        ' Set only when RadiusRequirePasswordBeforePush is on. Otherwise it keeps its default, and
        ' the later check short-circuits on the setting before reading it.
        Dim passwordResult As AbstractEngine.ValidateCredentialResults

        ' Starts False. PinGridLogin, PinPhraseLogin and PinPassLogin are the only calls that
        ' receive it. It decides whether pre-send tokens are dispatched after a failed attempt.
        Dim usedOTP As Boolean

        ' Create a EventData object
        Dim eventData As New EventData()
        ' The same EventData instance is attached to every event-log entry and bad-login record
        ' this method writes, so the client and source IPs appear on all of them.
        eventData.Add("ClientIPAddress", IPAddress)
        eventData.Add("SourceIPAddress", sourceIPAddress)

        Try

            ' When licence checking is disabled, the method skips straight to the role filter
            ' without contacting the licence service.
            If _checkLicence = False Then

                _log.AddText("Skipping licence check.", True, "VerifyRadiusUser")

            Else

                _log.AddText("Checking for valid licence information.", True, "VerifyRadiusUser")

                ' The Using block disposes the named-pipe licence channel on every path, including
                ' the early Reject return inside it.
                Using licenceNpClient = Singleton.Instance.GetWindowsServiceLicenceChannel()

                    If licenceNpClient.Proxy.IsLicenceValid(LicenceProducts.Mfa) = True Then

                        _log.AddText("Licence information is valid for use.", True, "VerifyRadiusUser")

                    Else

                        ' An invalid licence or an exceeded user count rejects the request
                        ' outright. No credential is checked first, so a correct password cannot
                        ' get past this gate.
                        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Unable to authenticate user {0} {1}via RADIUS from client IP {2}." & vbCrLf & "The licence is invalid or the number of users has been exceeded.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress, vbCrLf), EventLogEntryType.Error, 3762, authUser.AccountSid, eventData)
                        _log.AddText(String.Format("Unable to authenticate user {0} via RADIUS from IP address {1} from source IP Address {2}." & vbCrLf & "The licence is invalid or the number of users has been exceeded.", authUser.AccountName, IPAddress, sourceIPAddress, vbCrLf), True, "VerifyRadiusUser")
                        Return RadiusRfcCodes.AccessReject

                    End If

                End Using

            End If

        Catch ex As Exception

            ' A failure to reach the licence service returns StatusServer rather than
            ' AccessReject. This lets a service fault be told apart from a credential failure, and
            ' it is logged with the name of the service that must be running.
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Failed to authenticate user {0} {1}via RADIUS client IP {2}." & vbCrLf & "{3}Unexpected error checking licence. Please make sure the {4} is running.{5}{6}", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress, vbCrLf, EventLogs.FenrirexServerService, vbCrLf, ex.Message), EventLogEntryType.Error, 3763, authUser.AccountSid, eventData)
            _log.AddText($"An unexpected error occurred checking licence. {ex}", True, "VerifyRadiusUser")
            _log.AddLineBlank()
            Return RadiusRfcCodes.StatusServer

        End Try

        ' The domain is added only after the licence gate, so the licence events above are written
        ' without it.
        eventData.AddDomain(authUser.Realm)

        Try

            ' With the filter on, only members of the RADIUS role may continue. With it off, every
            ' user proceeds to the existence check.
            If _globalSettings.RadiusFilterEnabled = True Then

                _log.AddText("RADIUS filter is enabled.", True, "VerifyRadiusUser")
                _log.AddText("Loading user.", True, "VerifyRadiusUser")

                If authUser.IsAccountInRole(Roles.RADIUS) = True Then

                    _log.AddText("User is valid for RADIUS Authentication.", True, "VerifyRadiusUser")

                Else

                    EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Failed to authenticate user {0} {1}via RADIUS from client IP {2}." & vbCrLf & "User is not a member of the RADIUS users role.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress, vbCrLf), EventLogEntryType.Warning, 2524, authUser.AccountSid, eventData)
                    _log.AddText("User is NOT valid for RADIUS Authentication. User is not a member of the RADIUS users role. Returning Authorisation Error.", True, "VerifyRadiusUser")
                    Return RadiusRfcCodes.AccessReject

                End If

            Else

                _log.AddText("RADIUS filter is disabled.", True, "VerifyRadiusUser")

            End If

        Catch ex As Exception

            ' Unlike the licence gate, an unexpected error during the role check rejects the
            ' request instead of returning StatusServer.
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("An unexpected error occurred authenticating user {0} {1}via RADIUS client IP {2}." & vbCrLf & "{3}{4}", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress, vbCrLf, ex.Message), EventLogEntryType.Error, 3517, authUser.AccountSid, eventData)
            _log.AddText($"An unexpected error has occurred. {ex}", True, "VerifyRadiusUser")
            _log.AddText("Returning: Access_Reject", True, "VerifyRadiusUser")
            Return RadiusRfcCodes.AccessReject

        End Try

        _log.AddText("Testing the rest of the Authentication.", True, "VerifyRadiusUser")
        _log.AddText($"User exists: {authUser.Exists}", True, "VerifyRadiusUser")

        ' Only accounts known to the MFA store go through validation and MFA. Unknown accounts are
        ' limited to the AD passthrough below.
        If authUser.Exists Then

            _log.AddText("User exists for MFA.", True, "VerifyRadiusUser")
            _log.AddText("Calling ValidateUser", True, "VerifyRadiusUser")
            ' The result controls the big branch further down. Zero continues to authentication,
            ' AccountBlocked and every other non-zero value are rejected with different event
            ' messages.
            userValidStatus = ValidateUser(authUser)
            _log.AddText($"userValidStatus: {userValidStatus}", True, "VerifyRadiusUser")
            ' Everything ok

        Else

            ' For accounts that do not exist, the passcode is checked only as an AD password. The
            ' result maps straight to Accept or Reject, with no challenge, bad-login recording or
            ' save.
            _log.AddText("Testing AD passthrough authentication.", True, "VerifyRadiusUser")

            ' Passthrough Time!
            If authUser.AuthenticateADPassthrough(passcode) = True Then
                _log.AddText("Returning: Succeeded", True, "VerifyRadiusUser")
                Return RadiusRfcCodes.AccessAccept
            Else
                _log.AddText($"Failed to authenticate user {authUser}. Check event log for details.", True, "VerifyRadiusUser")
                _log.AddText("Returning: AccountRelatedErrors", True, "VerifyRadiusUser")
                Return RadiusRfcCodes.AccessReject
            End If

        End If

        ' Test for passcode then return access challenge
        _log.AddText($"RadiusRequireAccessChallenge: {_globalSettings.RadiusRequireAccessChallenge}", True, "VerifyRadiusUser")
        ' Copied into a local because the per-IP override below may switch it on for this request
        ' only, without changing the global setting.
        Dim requireAccessChallenge As Boolean = _globalSettings.RadiusRequireAccessChallenge

        If Not requireAccessChallenge Then

            ' The override list is read only when the global setting is off. It can turn the
            ' challenge on for listed clients, but it can never turn it off.
            Dim radiusAccessChallengeOverrideIpAddresses As String = Common.GetRadiusAccessChallengeOverrideIpAddresses()
            _log.AddText($"radiusAccessChallengeOverrideIPAddresses: {radiusAccessChallengeOverrideIpAddresses}", True, "VerifyRadiusUser")

            If Not _
                String.IsNullOrEmpty(radiusAccessChallengeOverrideIpAddresses) Then

                Dim overrideIpAddressesArray As List(Of String) =
                        New List(Of String)(radiusAccessChallengeOverrideIpAddresses.Replace(" ", "").Split(","c))
                _log.AddText($"overrideIPAddressesArray count: {overrideIpAddressesArray.Count}", True, "VerifyRadiusUser")

                requireAccessChallenge = overrideIpAddressesArray.Contains(IPAddress.Replace(" ", ""))
                _log.AddText($"requireAccessChallenge: {requireAccessChallenge}", True, "VerifyRadiusUser")
            End If

        End If

        ' Zero from ValidateUser means the account settings allow logon. Everything up to the
        ' bad-login record belongs to this branch.
        If userValidStatus = 0 Then

            ' Account settings are ok, proceed.
            _log.AddText("User validation complete. Account settings are okay.", True, "VerifyRadiusUser")
            _log.AddText($"requireAccessChallenge: {requireAccessChallenge}", True, "VerifyRadiusUser")

            ' When the challenge is off, the first-phase logic is skipped entirely and the
            ' passcode goes straight to the emergency code and OTP checks.
            If requireAccessChallenge = True Then

                _log.AddText($"ExternalUser: {authUser.ExternalUser}", True, "VerifyRadiusUser")

                ' An external user with no challenge in progress skips the AD password step. A
                ' token is sent, the timestamp is started, and a challenge is returned, so the
                ' next RADIUS request is treated as the second phase.
                If authUser.ExternalUser = True AndAlso authUser.RadiusAccessChallengeSet = Nothing Then

                    'If user is an external user then skip the password and always return true as there is no valid password for external users.
                    _log.AddText("User is an External User and Access_Challenge is enabled AndAlso authUser.RadiusAccessChallengeSet = Nothing so always return a valid password as there is no valid password for external users.", True, "VerifyRadiusUser")

                    _log.AddText("calling Send2FARealTimeToken()", True, "VerifyRadiusUser")
                    ' The token-send result is only logged. The challenge is returned whether or
                    ' not sending succeeded.
                    Dim realTimeTokenResult As LogonReturnCodes = Send2FARealTimeToken(authUser, ApplicationProviderLibraries.All)
                    _log.AddText($"realTimeTokenResult: {realTimeTokenResult}", True, "VerifyRadiusUser")

                    _log.AddText("Configuring RadiusAccessChallengeSet", True, "VerifyRadiusUser")
                    ' Setting this timestamp and saving it is what makes the next request from
                    ' this user take the second-phase branch. Without the save, the next request
                    ' would repeat phase one.
                    authUser.RadiusAccessChallengeSet = Date.Now
                    authUser.Save(False)

                    EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The external user {0} {1}skipped AD Password authentication via RADIUS from client IP {2}." & vbCrLf & "Prompting for MFA credentials via RADIUS AccessChallenge.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress, vbCrLf), EventLogEntryType.Information, 1495, authUser.AccountSid, eventData)

                    _log.AddText("Returning: Access_Challenge", True, "VerifyRadiusUser")
                    Return RadiusRfcCodes.AccessChallenge

                Else

                    _log.AddText("User is not an External user or External user has RadiusAccessChallengeSet set.", True, "VerifyRadiusUser")

                    ' An unset timestamp means this request is phase one. Here the passcode is
                    ' expected to be the AD password, not a one-time code.
                    If authUser.RadiusAccessChallengeSet = Nothing Then

                        _log.AddText("RadiusAccessChallengeSet is Nothing. First logon phase for AD user.", True, "VerifyRadiusUser")

                        Dim adPasswordResult As AbstractEngine.ValidateCredentialResults = authUser.ValidateADPassword(passcode)
                        _log.AddText($"passwordResult: {adPasswordResult}", True, "VerifyRadiusUser")

                        _log.AddText($"RadiusEnablePushMfa: {_globalSettings.RadiusEnablePushMfa}", True, "VerifyRadiusUser")
                        _log.AddText($"PushEnabled: {authUser.PushEnabled()}", True, "VerifyRadiusUser")
                        _log.AddText($"HasPushDevices: {authUser.HasPushDevices()}", True, "VerifyRadiusUser")

                        ' A wrong AD password in phase one rejects at once, without recording a
                        ' bad MFA login or starting a challenge.
                        If adPasswordResult = AbstractEngine.ValidateCredentialResults.Valid Then

                            ' Valid username and password section. Check if push enabled with devices and not require username and passcode
                            If _globalSettings.RadiusEnablePushMfa = True AndAlso authUser.PushEnabled = True AndAlso authUser.HasPushDevices = True Then

                                _log.AddText("Calling StartPush. Waiting for response .... ", True, "VerifyRadiusUser")

                                ' The push outcome is read as soon as the call returns. The logon
                                ' can then finish in this single request, with no challenge, if
                                ' the user approves the push.
                                Dim pushResult As Fenrirex.Push.PushAuthenticationResult = StartPush(authUser, "Remote Logon", "", "Virtual Private Network", "some host", "https://download.example/appicons/app.png", IPAddress)
                                _log.AddText($"pushResult: {pushResult}", True, "VerifyRadiusUser")

                                ' Hooray! push tokens are enabled and thay have a device added
                                If pushResult.Success Then

                                    _log.AddText("StartPush result was successful. Process OTP.", True, "VerifyRadiusUser")
                                    _log.AddText("Calling VerifyTransaction", True, "VerifyRadiusUser")
                                    ' An approved push yields an OTP, which is verified like any
                                    ' other transaction code. Succeeded and RequireMIPChange both
                                    ' count as success, here and everywhere else in this method.
                                    Dim authResponse As (LogonReturnCodes, ApplicationProviderLibraries) = VerifyTransaction(authUser, pushResult.Otp, String.Empty)
                                    _log.AddText("authResponse: {response}", True, "VerifyRadiusUser")

                                    If authResponse.Item1 = LogonReturnCodes.Succeeded OrElse authResponse.Item1 = LogonReturnCodes.RequireMIPChange Then

                                        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The user {0} successfully authenticated {1}using AD crendentials and Push MFA in 1 step via RADIUS from client IP {2}.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress), EventLogEntryType.Information, 1496, authUser.AccountSid, eventData)

                                        _log.AddText("Returning: AccessAccept", True, "VerifyRadiusUser")
                                        Return RadiusRfcCodes.AccessAccept

                                    End If

                                    ' The bad login is recorded before Save so that the attempt
                                    ' count, and any lockout it triggers, is persisted.
                                    _log.AddText("Recording bad login on user account.", True, "VerifyRadiusUser")
                                    authUser.RecordBadLogin(eventData)

                                    ' Save user (to record BadLoginAttempts, BadLoginCount, and possibly Lockout)
                                    _log.AddText("Saving Radius user account Bad login status.", True, "VerifyRadiusUser")
                                    authUser.Save(False)

                                    EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Failed to authenticate user {0} {1} via RADIUS client IP {2} as the passcode is numeric only and is not a valid AD password.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress), EventLogEntryType.Warning, 2494, authUser.AccountSid, eventData)

                                    _log.AddText($"Push one time code was invalid: {authResponse}.", True, "VerifyRadiusUser")
                                    _log.AddText("Returning: Access_Reject", True, "VerifyRadiusUser")
                                    Return RadiusRfcCodes.AccessReject

                                Else

                                    ' A timeout or throttling is not treated as a failure. The AD
                                    ' password was valid, so the method falls back to a challenge
                                    ' by starting the timestamp, and the user can then enter a
                                    ' code.
                                    If pushResult.TimedOut Then

                                        ' FAIL due to timeout
                                        _log.AddText("The Push request timed out.", True, "VerifyRadiusUser")

                                        _log.AddText("Configuring RadiusAccessChallengeSet", True, "VerifyRadiusUser")
                                        authUser.RadiusAccessChallengeSet = Date.Now
                                        authUser.Save(False)

                                        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The user {0} successfully authenticated {1}using AD crendentials via RADIUS from client IP {2} however the PUSH request timed out, prompting for MFA credentials via RADIUS Access-Challenge.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress), EventLogEntryType.Information, 1498, authUser.AccountSid, eventData)
                                        _log.AddText("Returning: Access_Challenge", True, "VerifyRadiusUser")
                                        Return RadiusRfcCodes.AccessChallenge

                                    ElseIf pushResult.Status = Push.PushResponse.Throttled Then

                                        ' FAIL due to throttling
                                        _log.AddText("The user is currently throttled for Push, no Push was sent.", True, "VerifyRadiusUser")

                                        _log.AddText("Configuring RadiusAccessChallengeSet", True, "VerifyRadiusUser")
                                        authUser.RadiusAccessChallengeSet = Date.Now
                                        authUser.Save(False)

                                        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The user {0} successfully authenticated {1}using AD crendentials via RADIUS from client IP {2} however the PUSH request was throttled, prompting for MFA credentials via RADIUS Access-Challenge.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress), EventLogEntryType.Information, 1493, authUser.AccountSid, eventData)
                                        _log.AddText("Returning: Access_Challenge", True, "VerifyRadiusUser")
                                        Return RadiusRfcCodes.AccessChallenge

                                    Else

                                        _log.AddText($"Push result error: {pushResult}.", True, "VerifyRadiusUser")

                                        ' Only an explicit rejection, of the push or of its QR
                                        ' code, rejects the request. Any other push status leaves
                                        ' all these branches and falls through to the emergency
                                        ' code and OTP checks below, with the AD password as the
                                        ' passcode.
                                        If pushResult.Status = Push.PushResponse.UserRejectedPush Or pushResult.Status = Push.PushResponse.QrCodeRejected Then

                                            ' FAIL due the user rejecting the push
                                            _log.AddText("Recording bad login on user account.", True, "VerifyRadiusUser")
                                            authUser.RecordBadLogin(eventData)

                                            ' Save user (to record BadLoginAttempts, BadLoginCount, and possibly Lockout)
                                            authUser.Save(False)

                                            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Failed to authenticate user {0} {1} via RADIUS client IP {2} as the user rejected the Push notification.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress), EventLogEntryType.Warning, 2491, authUser.AccountSid, eventData)

                                            _log.AddText("Returning: Access_Reject", True, "VerifyRadiusUser")
                                            Return RadiusRfcCodes.AccessReject

                                        End If

                                    End If

                                End If

                            Else

                                ' When push is not available for this user, a token is sent to all
                                ' providers and the challenge is started so that the code can be
                                ' entered in the next round trip.
                                _log.AddText("calling Send2FARealTimeToken()", True, "VerifyRadiusUser")
                                Dim realTimeTokenResult As LogonReturnCodes = Send2FARealTimeToken(authUser, ApplicationProviderLibraries.All)
                                _log.AddText($"realTimeTokenResult: {realTimeTokenResult}", True, "VerifyRadiusUser")

                                _log.AddText("Configuring RadiusAccessChallengeSet", True, "VerifyRadiusUser")
                                authUser.RadiusAccessChallengeSet = Date.Now
                                authUser.Save(False)

                                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The user {0} successfully authenticated {1}using AD crendentials via RADIUS from client IP {2}." & vbCrLf & "Prompting for MFA credentials via RADIUS AccessChallenge.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress, vbCrLf), EventLogEntryType.Information, 1498, authUser.AccountSid, eventData)
                                _log.AddText("Returning: Access_Challenge", True, "VerifyRadiusUser")
                                Return RadiusRfcCodes.AccessChallenge

                            End If

                        Else

                            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Failed to authenticate user {0} {1}via RADIUS from client IP {2} as Access-Challenge is enabled but the passcode was not a valid AD password.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress), EventLogEntryType.Warning, 2549, authUser.AccountSid, eventData)
                            _log.AddText("Require Access-Challenge is enabled but the passcode was not a valid AD password.", True, "VerifyRadiusUser")
                            _log.AddText("Returning: Access_Reject", True, "VerifyRadiusUser")
                            Return RadiusRfcCodes.AccessReject

                        End If

                    Else

                        ' Phase two happens when a timestamp exists. The challenge expires once
                        ' timestamp plus RadiusAccessChallengeTimout is at or before now. For
                        ' example, with a challenge set at 10:00:00 and a 2-minute timeout, a
                        ' reply at 10:02:00 is rejected, while one at 10:01:59 goes on to the code
                        ' checks.
                        _log.AddText("RadiusAccessChallengeSet is set. Second phase for AD user.", True, "VerifyRadiusUser")

                        ' authUser.RadiusAccessChallengeSet is not nothing
                        If authUser.RadiusAccessChallengeSet.Add(_globalSettings.RadiusAccessChallengeTimout) <= Date.Now Then

                            ' Make 2nd step login fail
                            authUser.RadiusAccessChallengeSet = Nothing

                            ' The timestamp is cleared and saved so that the user's next request
                            ' starts again at phase one instead of being rejected as expired
                            ' again.
                            authUser.Save(False)


                            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Failed to authenticate user {0} {1}via RADIUS from client IP {2} as the Access_Challenge timeout has expired.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress), EventLogEntryType.Warning, 2496, authUser.AccountSid, eventData)

                            _log.AddText($"The Access_Challenge timeout has expired for the user.", True, "VerifyRadiusUser")
                            _log.AddText("Returning: Access_Reject", True, "VerifyRadiusUser")
                            Return RadiusRfcCodes.AccessReject

                        Else

                            ' Fall down to OTP authentication
                            _log.AddText("Continuing processing OTP as Access_Challenge timeout has NOT expired for the user.", True, "VerifyRadiusUser")

                        End If

                    End If

                End If

            End If

            ' Check if it's a emergency code (only works if enabled in the fenrirex web site)
            If authUser.AuthenticateEmergencyAccess(passcode) = True Then


                ' An emergency access code accepts the request before any provider is tried and
                ' before any bad-login logic. Save persists whatever AuthenticateEmergencyAccess
                ' changed on the account.
                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The user {0} successfully authenticated using an Emergency Access Code {1}via RADIUS from client IP {2}.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress), EventLogEntryType.Information, 1529, authUser.AccountSid, eventData)

                _log.AddText("User Emergency code has been received. Returning valid Login", True, "VerifyRadiusUser")
                _log.AddText("Calling Save", True, "VerifyRadiusUser")

                authUser.Save(False)

                _log.AddText("Returning: Access_Accept", True, "VerifyRadiusUser")
                Return RadiusRfcCodes.AccessAccept

            End If

            ' Starts as a failure value, so if no provider is enabled or the passcode is empty,
            ' the success check never passes and the request falls through to push and bad-login
            ' handling.
            Dim returnCode As LogonReturnCodes = LogonReturnCodes.InvalidPIN

            ' If external user then don't let them ignore 2fa
            Dim ignorePinCode As Boolean = False

            _log.AddText($"ExternalUser: {authUser.ExternalUser}", True, "VerifyRadiusUser")

            ' External users are never given ignorePinCode, so they must always supply the full
            ' code.
            If Not authUser.ExternalUser = True Then
                ' if the AD password is also their PINPass code then check for the IgnorePinCode variable
                ' If passing both password and a PINPass passcode set the IgnorePinCode to true to just ignore the PINPass OTP code.
                _log.AddText($"PinPassEnabled: {authUser.PinPassEnabled()}", True, "VerifyRadiusUser")
                _log.AddText($"PinPassPINisADpassword: {authUser.PinPassPINisADpassword}", True, "VerifyRadiusUser")
                If authUser.PinPassEnabled() = True AndAlso authUser.PinPassPINisADpassword = True Then

                    If Not authUser.RadiusAccessChallengeSet = Nothing AndAlso
                          authUser.RadiusAccessChallengeSet.Add(_globalSettings.RadiusAccessChallengeTimout) > Date.Now Then

                        ' Set flag to ignore PINPass check. User just passed password.
                        _log.AddText("ignorePinCode = True", True, "VerifyRadiusUser")
                        ' This is true only while a challenge is still live. In that case the
                        ' first phase has already checked the AD password, which doubles as the
                        ' PINPass PIN, so the PIN part need not be entered again.
                        ignorePinCode = True
                    End If

                End If
            End If

            _log.AddText("Processing a normal authentication non-transaction request.", True, "VerifyRadiusUser")

            ' Loop through APLs in order of priority to authenticate the request.
            If Not String.IsNullOrEmpty(passcode) Then

                ' Providers are tried in the configured priority order. Each enabled one
                ' overwrites returnCode, and the first success returns at once, so later providers
                ' are not tried.
                For Each APL As ApplicationProviderLibraries In _priorityApplicationProviderValues

                    _log.AddText($"Processing product: {APL}", True, "VerifyRadiusUser")
                    Select Case APL

                        Case ApplicationProviderLibraries.PinGrid
                            If authUser.PinGridEnabled = True Then
                                ' usedOTP is passed to the grid, phrase and PINPass logins. It
                                ' later decides whether pre-send tokens are dispatched.
                                returnCode = PinGridLogin(authUser, _globalSettings, passcode, usedOTP, IPAddress)
                            End If

                        Case ApplicationProviderLibraries.PinPhrase
                            If authUser.PinPhraseEnabled = True Then
                                returnCode = PinPhraseLogin(authUser, _globalSettings, passcode, usedOTP, IPAddress)
                            End If

                        Case ApplicationProviderLibraries.PinPass
                            If authUser.PinPassEnabled = True Then
                                'Try PinPass
                                returnCode = PinPassLogin(authUser, passcode, usedOTP, IPAddress, ignorePinCode)
                                'Try HMACOTP if PinPass fails.
                                If Not (returnCode = LogonReturnCodes.Succeeded OrElse returnCode = LogonReturnCodes.RequireMIPChange) Then
                                    ' The same passcode is retried as an OATH code only when
                                    ' PINPass did not succeed. Its result then replaces the
                                    ' PINPass result.
                                    returnCode = OathLogin(authUser, passcode, IPAddress, ignorePinCode)
                                End If
                            End If

                        Case ApplicationProviderLibraries.YubiKeyOtp
                            If authUser.YubiKeyOtpEnabled = True Then
                                returnCode = YubiKeyLogin(authUser, passcode, IPAddress, ignorePinCode)
                            End If

                        Case ApplicationProviderLibraries.Push
                            ' Push is tried as a typed code only when the passcode has at least 5
                            ' characters. Length is safe to read here because the enclosing check
                            ' excludes empty passcodes.
                            If authUser.PushEnabled = True And passcode.Length >= 5 Then
                                returnCode = PushLogin(authUser, passcode, IPAddress)
                            End If

                    End Select

                    ' This is checked after every provider. A disabled provider leaves the
                    ' previous failure value unchanged, so a stale value can never cause a false
                    ' accept.
                    If returnCode = LogonReturnCodes.Succeeded OrElse returnCode = LogonReturnCodes.RequireMIPChange Then

                        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The user {0} successfully authenticated using MFA {1}via RADIUS from client IP {2}.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress), EventLogEntryType.Information, 1497, authUser.AccountSid, eventData)

                        _log.AddText($"Login validation complete. ReturnCode: {returnCode}", True, "VerifyRadiusUser")
                        _log.AddText("Returning: Access_Accept", True, "VerifyRadiusUser")
                        Return RadiusRfcCodes.AccessAccept

                    End If

                Next

            End If

            ' When no typed code has matched, a push is sent as a last attempt, if it is enabled
            ' both globally and for the user and the user has devices.
            _log.AddText("All other technologies have not passed then try a push", True, "VerifyRadiusUser")

            _log.AddText($"RadiusEnablePushMfa: {_globalSettings.RadiusEnablePushMfa}", True, "VerifyRadiusUser")
            _log.AddText($"PushEnabled: {authUser.PushEnabled()}", True, "VerifyRadiusUser")
            _log.AddText($"HasPushDevices: {authUser.HasPushDevices()}", True, "VerifyRadiusUser")

            If _globalSettings.RadiusEnablePushMfa = True AndAlso authUser.PushEnabled = True AndAlso authUser.HasPushDevices = True Then

                _log.AddText("Push is enabled and user is also enabled for Push and has devices to receive Push notifications", True, "VerifyRadiusUser")
                _log.AddText($"RadiusRequirePasswordBeforePush: {_globalSettings.RadiusRequirePasswordBeforePush}", True, "VerifyRadiusUser")

                ' With RadiusRequirePasswordBeforePush on, the passcode must be a valid AD
                ' password before a push is sent. With it off, a push goes out after any failed
                ' code.
                If _globalSettings.RadiusRequirePasswordBeforePush Then
                    _log.AddText("Calling authUser.ValidateADPassword(passcode)", True, "VerifyRadiusUser")
                    passwordResult = authUser.ValidateADPassword(passcode)
                End If

                _log.AddText($"passwordResult: {passwordResult}", True, "VerifyRadiusUser")
                If _globalSettings.RadiusRequirePasswordBeforePush = False OrElse passwordResult = AbstractEngine.ValidateCredentialResults.Valid Then

                    _log.AddText("Starting Push.", True, "VerifyRadiusUser")
                    Dim pushResult As Fenrirex.Push.PushAuthenticationResult = StartPush(authUser, "Remote Logon", "", "Virtual Private Network", "", "https://download.example/appicons/app.png", IPAddress)
                    _log.AddText($"pushResult: {pushResult}", True, "VerifyRadiusUser")

                    ' Hooray! push tokens are enabled and thay have a device added
                    If pushResult.Success Then

                        _log.AddText("StartPush result was successful. Process OTP.", True, "VerifyRadiusUser")
                        _log.AddText("Calling VerifyTransaction", True, "VerifyRadiusUser")
                        ' An approved push is confirmed by verifying its returned OTP, the same
                        ' way as in phase one.
                        Dim authResponse As (LogonReturnCodes, ApplicationProviderLibraries) = VerifyTransaction(authUser, pushResult.Otp, String.Empty)
                        _log.AddText("authResponse: {response}", True, "VerifyRadiusUser")

                        If authResponse.Item1 = LogonReturnCodes.Succeeded OrElse authResponse.Item1 = LogonReturnCodes.RequireMIPChange Then

                            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The user {0} successfully authenticated using Push MFA {1}via RADIUS from client IP {2}.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress), EventLogEntryType.Information, 1494, authUser.AccountSid, eventData)
                            _log.AddText("Returning: AccessAccept", True, "VerifyRadiusUser")
                            Return RadiusRfcCodes.AccessAccept

                        Else

                            ' An invalid OTP does not return here. Processing continues so that
                            ' the bad login below is recorded.
                            _log.AddText($"Push one time code was invalid: {authResponse}.", True, "VerifyRadiusUser")

                            ' FAIL due to wrong otp
                            'just keep processing so bad login is recorded

                        End If

                    Else

                        ' Unlike phase one, a timeout or throttling here only writes a warning
                        ' event. The request still goes on to the bad-login record and the final
                        ' response.
                        If pushResult.TimedOut Then

                            ' FAIL due to timeout
                            _log.AddText("The Push request timed out.", True, "VerifyRadiusUser")

                            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The Push MFA request for the user {0} {1} via RADIUS client IP {2} timed out.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress), EventLogEntryType.Warning, 2493, authUser.AccountSid, eventData)

                        ElseIf pushResult.Status = Push.PushResponse.Throttled Then

                            ' FAIL due to throttling
                            _log.AddText("The user is currently throttled for Push, no Push was sent.", True, "VerifyRadiusUser")

                            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The Push MFA request for the user {0} {1} via RADIUS client IP {2} was throttled.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress), EventLogEntryType.Warning, 2495, authUser.AccountSid, eventData)

                        Else

                            _log.AddText($"Push result error: {pushResult}.", True, "VerifyRadiusUser")

                        End If

                    End If

                End If

            End If

            ' Every path in the zero-status branch that did not return Accept reaches this point,
            ' so every failed MFA attempt adds a bad login. The save at the bottom persists it.
            _log.AddText("Recording bad login on user account.", True, "VerifyRadiusUser")
            authUser.RecordBadLogin(eventData)

        Else
            ' A locked-out account gets its own event message, but both outcomes reject without
            ' recording another bad login.
            If userValidStatus = LogonReturnCodes.AccountBlocked Then

                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Failed to authenticate user {0} {1}via RADIUS client IP {2} as the MFA account is currently locked out.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress), EventLogEntryType.Warning, 2545, authUser.AccountSid, eventData)

                _log.AddText("Radius User validation complete. Account is Locked Out. Account Validation prevented login.", True, "VerifyRadiusUser")
                Return RadiusRfcCodes.AccessReject

            Else

                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Failed to authenticate user {0} {1}via RADIUS client IP {2} as the MFA account is currently invalid for logon.", authUser, If(sourceIPAddress = "0.0.0.0", "", $"from source IP {sourceIPAddress} "), IPAddress), EventLogEntryType.Warning, 2520, authUser.AccountSid, eventData)

                _log.AddText("Radius User validation complete. Account Validation prevented login.", True, "VerifyRadiusUser")
                Return RadiusRfcCodes.AccessReject

            End If

        End If

        ' If the user tried to autehtnticate and failed then determine whether or not to 
        ' send them any new pre-sent tokens for the next login.
        If usedOTP = True Then

            _log.AddText("Invalid AuthenticateRadiusUser login attempt. Determining whether or not to send pre-send tokens.", True, "VerifyRadiusUser")

            ' After a failed attempt that ran an OTP provider, each provider in pre-send priority
            ' order that is assigned to the user and uses the PreSend queue has its token buffer
            ' sent ahead of the next logon.
            For Each APL As ApplicationProviderLibraries In _priorityPresendApplicationProviderValues

                ' PinGrid
                Select Case APL
                    Case ApplicationProviderLibraries.PinGrid
                        ' authUser.APL is treated as bit flags. Masking with one provider's flag
                        ' checks membership without regard to the other providers the user has.
                        If (authUser.APL And ApplicationProviderLibraries.PinGrid) = ApplicationProviderLibraries.PinGrid And authUser.PinGridQueueType = QueueOptions.PreSend Then

                            _log.AddText("PINGrid user receives pre-sent key so sending keys now.", True, "VerifyRadiusUser")
                            PreSendTokens(ApplicationProviderLibraries.PinGrid, authUser.PinGridTokenBuffer, authUser, authUser.PinGridQueueType, authUser.PinGridDelivery)

                        End If

                    Case ApplicationProviderLibraries.PinPhrase
                        If (authUser.APL And ApplicationProviderLibraries.PinPhrase) = ApplicationProviderLibraries.PinPhrase And authUser.PinPhraseQueueType = QueueOptions.PreSend Then

                            _log.AddText("PINPhrase user receives pre-sent key so sending keys now.", True, "VerifyRadiusUser")
                            PreSendTokens(ApplicationProviderLibraries.PinPhrase, authUser.PinPhraseTokenBuffer, authUser, authUser.PinPhraseQueueType, authUser.PinPhraseDelivery)

                        End If

                    Case ApplicationProviderLibraries.PinPass
                        If (authUser.APL And ApplicationProviderLibraries.PinPass) = ApplicationProviderLibraries.PinPass And authUser.PinPassQueueType = QueueOptions.PreSend Then

                            _log.AddText("PINPass user receives pre-sent key so sending keys now.", True, "VerifyRadiusUser")
                            PreSendTokens(ApplicationProviderLibraries.PinPass, authUser.PinPassTokenBuffer, authUser, authUser.PinPassQueueType, authUser.PinPassDelivery)

                        End If

                End Select

            Next

        End If

        ' The final save is wrapped so that a storage failure returns StatusServer instead of a
        ' reject that would misreport the credential outcome.
        Try

            ' if failed and still within accesschallenge time then return access challenge again
            If requireAccessChallenge Then

                ' failed 2nd step of an access challenge so reset Access-Challenge Timer BUT continue to fail later.
                _log.AddText("Failed the 2nd step of an access challenge but we are still within the challenge time so return Access_Challenge again", True, "VerifyRadiusUser")
                _log.AddText("Returning: Access_Challenge", True, "VerifyRadiusUser")
                ' The timer restarts only when it is unset or older than the timeout, so repeated
                ' failures within the window keep the original start. For example, with a
                ' 120-second timeout, a failure 90 seconds in leaves it as it is, while one 125
                ' seconds in resets it to now.
                If IsNothing(authUser.RadiusAccessChallengeSet) OrElse DateDiff(DateInterval.Second, authUser.RadiusAccessChallengeSet, Date.Now) > _globalSettings.RadiusAccessChallengeTimout.TotalSeconds Then

                    _log.AddText($"authUser.RadiusAccessChallengeSet: {authUser.RadiusAccessChallengeSet}", True, "VerifyRadiusUser")
                    _log.AddText("authUser.RadiusAccessChallengeSet is Nothing or older than RadiusAccessChallengeTimout value.", True, "VerifyRadiusUser")
                    authUser.RadiusAccessChallengeSet = Date.Now

                End If

                ' Save user (to record BadLoginAttempts, BadLoginCount, and possibly Lockout)
                authUser.Save(False)
                ' While a challenge is required, a failed code returns another challenge rather
                ' than a reject, so the client prompts again. The bad login recorded above still
                ' counts toward lockout.
                Return RadiusRfcCodes.AccessChallenge

            Else

                ' Reset Access-Challenge Timer
                authUser.RadiusAccessChallengeSet = Nothing

                ' Save user (to record BadLoginAttempts, BadLoginCount, and possibly Lockout)
                _log.AddText("Saving Radius user account Bad login status and maybe RadiusAccessChallengeSet.", True, "VerifyRadiusUser")

                ' Save User
                authUser.Save(False)

            End If

        Catch ex As Exception

            ' Any exception while clearing or saving challenge state ends the request as a server
            ' error.
            _log.AddText($"Error Saving Radius user account. Returning RadiusRfcCodes.StatusServer. {ex}", True, "VerifyRadiusUser")
            _log.AddLineBlank()
            Return RadiusRfcCodes.StatusServer

        End Try

        ' Passcode invalid
        _log.AddText("Returning: Access_Reject", True, "VerifyRadiusUser")
        ' This is reached only when no challenge is required and the attempt failed, after the
        ' timestamp has been cleared and the user saved.
        Return RadiusRfcCodes.AccessReject

    End Function

#End Region

End Class
