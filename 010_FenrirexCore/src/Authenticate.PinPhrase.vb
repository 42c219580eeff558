' Checks a PINphrase passcode for one user and maps the result to a LogonReturnCodes value,
' writing detail to the shared _log and outcomes to the event log. The passcode is tried against
' the user's own seed (deviceless) first. When MFA is enabled, it is then tried against the
' delivered SMS or email token buffer, and after that against each registered authenticator device
' seed; the first match wins. Each successful path clears the emergency override and any pending
' RADIUS challenge and saves the user before returning. A non-empty IPAddress marks the call as a
' RADIUS request, which changes both the policy checks and the event IDs written.
Imports Fenrirex.Common.Library
Imports Fenrirex.Barcode
Imports Fenrirex.MSGraph
Imports Fenrirex.Telephony
Imports System.DirectoryServices.AccountManagement
Imports System.Text.Encodings.Web

Partial Public Class Authenticate

#Region "Declarations"

#End Region

#Region "Private Methods - Verify Logon"

    ''' <summary>
    ''' authUser is changed and saved on success, and sendNewTokenBatch is ByRef so the caller sees
    ''' the token-batch decision made here. An empty or null IPAddress means a non-RADIUS logon; any
    ''' other value is treated as the RADIUS client address. Any exception thrown inside the body
    ''' becomes AccountRelatedErrors rather than reaching the caller.
    ''' </summary>
    Private Function PinPhraseLogin(ByRef authUser As User, ByVal coreSettings As GlobalSettings, ByVal passcode As String, ByRef sendNewTokenBatch As Boolean, ByVal IPAddress As String) As LogonReturnCodes

        _log.AddHeader2("PINphraseLogin")
        _log.AddText("Evaluating Login. Received Values     AccountName        " & authUser.AccountName, True, "PinPhraseLogin")
        ' The passcode goes through Logfile.FormatPassword before it is logged, so the raw value
        ' is not written to the log.
        _log.AddText("Evaluating Login.                     Passcode           " & Logfile.FormatPassword(passcode, ""), True, "PinPhraseLogin")
        _log.AddText("Evaluating Login.                     sendNewTokenBatch  " & sendNewTokenBatch, True, "PinPhraseLogin")
        _log.AddText("Evaluating Login.                     IPAddress          " & IPAddress, True, "PinPhraseLogin")

        ' tokenSeed stays Nothing unless the delivery method is SMS or Email. mobileSeeds holds
        ' one seed per registered authenticator device.
        Dim tokenSeed As Byte() = Nothing
        Dim mobileSeeds As Byte()()
        ' ed carries the user's realm as the domain and is attached to most of the event log
        ' entries below.
        Dim ed As New EventData
        ed.AddDomain(authUser.Realm)
        Try

            _log.AddText("Evaluating PINPhrase. Core and User settings populated.", True, "PinPhraseLogin")

            _log.AddText($"RadiusDisableDeviceless: {_globalSettings.RadiusDisableDeviceless}", True, "PinPhraseLogin")
            ' RADIUS requests are recognised only by a non-empty IPAddress. This check reads the
            ' instance's _globalSettings, while the validation calls below read the coreSettings
            ' parameter.
            If _globalSettings.RadiusDisableDeviceless AndAlso Not String.IsNullOrEmpty(IPAddress) Then
                _log.AddText("Deviceless PINphrase logons are not permitted for RADIUS requests.", True, "PinPhraseLogin")
                GoTo SkipPinPhraseDelivieryMethod
            End If
            ' A user who must use MFA never gets the deviceless check. A passcode that would only
            ' match the user's own seed therefore falls straight to the MFA checks and fails
            ' there.
            If authUser.PinPhraseRequire2FA Then
                _log.AddText("Deviceless PINphrase logons have been disabled for this user.", True, "PinPhraseLogin")
                GoTo SkipPinPhraseDelivieryMethod
            End If

            _log.AddText("User can login using Deviceless OTP PINphrase", True, "PinPhraseLogin")

            ' Receives the matching time offset and back-track position from the engine. On this
            ' path they are only logged.
            Dim tolerance As Integer
            Dim maxBackTrack As Integer
            ' The deviceless check validates against authUser.UserSeed with no token buffer
            ' (Nothing) and a lifespan of 0. A match therefore depends only on the seed, the
            ' question set, the answers, the recent logins and the tolerance settings.
            If Fenrirex.PinPhrase.Engine.ValidatePinPhrase(authUser.PinPhraseCodeLength, passcode, authUser.PinPhraseLastLogins _
                                                                 , authUser.UserSeed, coreSettings.PinPhraseQuestions, authUser.PinPhraseAnswers, coreSettings.ToleranceLevel _
                                                                 , coreSettings.TolerancePeriod, Nothing, 0, coreSettings.PinPhraseUseMultipleQuestionsPerLogin, tolerance _
                                                                 , maxBackTrack, _log) Then

                _log.AddText("Passcode is valid for Deviceless OTP token.", True, "PinPhraseLogin")
                _log.AddText(String.Format("validTimeOffset: {0}", tolerance), True, "PinPhraseLogin")
                _log.AddText(String.Format("validTokenPosition: {0}", maxBackTrack), True, "PinPhraseLogin")

                _log.AddText("Setting EmergencyOverrideEnabled = False", True, "PinPhraseLogin")
                ' A successful logon turns off the emergency override. This is done on every
                ' success path before the save.
                authUser.EmergencyOverrideEnabled = False

                ' DateTime.MinValue means "no pending challenge". Resetting it stops a later
                ' RADIUS round from treating the user as mid-challenge.
                If authUser.RadiusAccessChallengeSet <> DateTime.MinValue Then
                    _log.AddText("Removing RadiusAccessChallengeSet value", True, "PinPhraseLogin")
                    authUser.RadiusAccessChallengeSet = DateTime.MinValue
                End If

                _log.AddText("Saving user settings for PINphrase change required.", True, "PinPhraseLogin")
                ' The save happens before the answers-must-change branch, so the cleared flags are
                ' stored even when the caller is sent to change answers.
                authUser.Save(False)

                ' Success still returns RequireMIPChange rather than Succeeded when answers are
                ' flagged for change. The event ID pair is 1507 for a non-RADIUS logon and 1538
                ' for a RADIUS one.
                If authUser.PinPhraseAnswersMustChange Then
                    _log.AddText("User must change PINphrase answers at next login.", True, "PinPhraseLogin")
                    If String.IsNullOrEmpty(IPAddress) Then
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Deviceless Phrase and the user must update their answers.", EventLogEntryType.Information, 1507, authUser.AccountSid, ed)
                    Else
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Deviceless Phrase via RADIUS from IP address {IPAddress} and the user must change their pattern.", EventLogEntryType.Information, 1538, authUser.AccountSid, ed)
                    End If
                    _log.AddText("Returning: RequireMIPChange", True, "PinPhraseLogin")
                    Return LogonReturnCodes.RequireMIPChange
                End If

                ' A plain deviceless success logs 1508, or 1539 for RADIUS.
                If String.IsNullOrEmpty(IPAddress) Then
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Deviceless Phrase.", EventLogEntryType.Information, 1508, authUser.AccountSid, ed)
                Else
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Deviceless Phrase via RADIUS from IP address {IPAddress}.", EventLogEntryType.Information, 1539, authUser.AccountSid, ed)
                End If
                _log.AddText("Returning: Succeeded", True, "PinPhraseLogin")
                Return LogonReturnCodes.Succeeded
            Else
                _log.AddText("User failed Deviceless OTP PINphrase login attempt.", True, "PinPhraseLogin")
            End If

' Reached after a failed deviceless check, or when either policy check above skipped it. Without
' MFA enabled, every route through here ends in InvalidPIN.
SkipPinPhraseDelivieryMethod:

            If authUser.PinPhraseEnable2FA Then
                _log.AddText("Start of MFA eval.", True, "PinPhraseLogin")
                ' This may return Nothing when the user has no devices. The later seed check
                ' guards against that before using the array.
                mobileSeeds = authUser.GetTokenSeeds(ApplicationProviderLibraries.PinPhrase)

                ' When mobileSeeds is Nothing, reading Length throws. The catch turns that into a
                ' "no devices" log line so the flow can continue.
                Try
                    _log.AddText("Mobile device count: " & mobileSeeds.Length, True, "PinPhraseLogin")
                Catch ex As Exception
                    _log.AddText("No mobile devices set for the user.", True, "PinPhraseLogin")
                End Try

                ' Only SMS and Email pick a delivery seed. Any other delivery method leaves
                ' tokenSeed as Nothing for the buffer check.
                Select Case authUser.PinPhraseDelivery
                    Case DeliveryMethods.SMS
                        _log.AddText("Setting seed = SMS", True, "PinPhraseLogin")
                        tokenSeed = authUser.GetDeliverySeed(DeliveryMethods.SMS)
                    Case DeliveryMethods.Email
                        _log.AddText("Setting seed = Email", True, "PinPhraseLogin")
                        tokenSeed = authUser.GetDeliverySeed(DeliveryMethods.Email)
                End Select

                Dim tokenLifeSpanInMinutes As Integer
                ' Pre-sent tokens have a lifespan in days, converted to minutes; for example, 3
                ' days × 1440 = 4320 minutes. Real-time tokens use the core setting, which is
                ' already in minutes.
                If authUser.PinPhraseQueueType = QueueOptions.PreSend Then
                    tokenLifeSpanInMinutes = authUser.PinPhraseTokenLifespan * 1440 'the number of days the token is valid
                    _log.AddText($"Presend tokenLifeSpanInMinutes: {tokenLifeSpanInMinutes}", True, "PinPhraseLogin")
                Else
                    tokenLifeSpanInMinutes = coreSettings.RealTimeTokenLifespan
                    _log.AddText($"Real Time tokenLifeSpanInMinutes: {tokenLifeSpanInMinutes}", True, "PinPhraseLogin")
                End If

                Dim validTimeOffSet As Integer
                Dim validTokenPosition As Integer

                ' The delivered-token check only runs when the user has a token buffer. Without
                ' one, control moves straight to the device-seed check.
                If authUser.PinPhraseTokenBuffer IsNot Nothing Then

                    ' This call uses the same engine as the deviceless check but passes the
                    ' delivery seed, the user's token buffer and the computed lifespan. That lets
                    ' it match a token sent by SMS or email within its validity window.
                    If Fenrirex.PinPhrase.Engine.ValidatePinPhrase(authUser.PinPhraseCodeLength, passcode, authUser.PinPhraseLastLogins, tokenSeed _
                                                                     , coreSettings.PinPhraseQuestions, authUser.PinPhraseAnswers, coreSettings.ToleranceLevel _
                                                                     , coreSettings.TolerancePeriod, authUser.PinPhraseTokenBuffer, tokenLifeSpanInMinutes _
                                                                     , coreSettings.PinPhraseUseMultipleQuestionsPerLogin, validTimeOffSet, validTokenPosition, _log) Then

                        _log.AddText("Passcode is valid for PINPhrase login. Checking presend token status.", True, "PinPhraseLogin")
                        _log.AddText(String.Format("validTimeOffset: {0}", validTimeOffSet), True, "PinPhraseLogin")
                        _log.AddText(String.Format("validTokenPosition: {0}", validTokenPosition), True, "PinPhraseLogin")

                        'if pre-sent generate answers and phrase for the seeds resend them
                        Try
                            ' For pre-send users, a successful use triggers sending the next batch
                            ' straight away. sendNewTokenBatch is then set to False so the caller
                            ' does not issue a batch of its own.
                            If authUser.PinPhraseQueueType = QueueOptions.PreSend Then
                                _log.AddText("PINphrase user receives pre-sent keys so sending a new question now.", True, "PinPhraseLogin")
                                _log.AddText("Calling PreSendTokens", True, "PinPhraseLogin")
                                ' The value 2 is cast to ApplicationProviderLibraries and passed
                                ' with the user's current buffer, queue type and delivery method.
                                PreSendTokens(CType(2, ApplicationProviderLibraries), authUser.PinPhraseTokenBuffer, authUser, authUser.PinPhraseQueueType, authUser.PinPhraseDelivery)
                                sendNewTokenBatch = False ' We dont want the cookie updated as with pre sent token batches so do not send a new token batch

                            Else
                                _log.AddText("PINphrase user is not pre-sent so no question sent", True, "PinPhraseLogin")
                            End If

                        Catch mr As Exception
                            ' A failure to send pre-send tokens is only logged. The logon still
                            ' succeeds, and sendNewTokenBatch keeps whatever value it had when the
                            ' exception was thrown.
                            _log.AddText("An unexpected error occurred sending pre-send tokens. " & mr.ToString, True, "PinPhraseLogin")
                        End Try

                        _log.AddText("Setting EmergencyOverrideEnabled = False", True, "PinPhraseLogin")
                        ' These are the same post-success steps as the deviceless path: clear the
                        ' override, clear the RADIUS challenge, then save.
                        authUser.EmergencyOverrideEnabled = False

                        If authUser.RadiusAccessChallengeSet <> DateTime.MinValue Then
                            _log.AddText("Removing RadiusAccessChallengeSet value", True, "PinPhraseLogin")
                            authUser.RadiusAccessChallengeSet = DateTime.MinValue
                        End If

                        _log.AddText("Saving user settings for answer changes required.", True, "PinPhraseLogin")
                        authUser.Save(False)

                        ' The MFA delivered-token events are 1510/1540 when answers must change,
                        ' and 1509/1541 otherwise. The delivery method name appears in the message
                        ' text.
                        If authUser.PinPhraseAnswersMustChange Then
                            _log.AddText("User must change answers at next login.", True, "PinPhraseLogin")
                            If String.IsNullOrEmpty(IPAddress) Then
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using an MFA {authUser.PinPhraseDelivery} Phrase token and the user must change their answers.", EventLogEntryType.Information, 1510, authUser.AccountSid, ed)
                            Else
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using an MFA {authUser.PinPhraseDelivery} Phrase token via RADIUS from IP address {IPAddress} and the user must change their answers.", EventLogEntryType.Information, 1540, authUser.AccountSid, ed)
                            End If
                            _log.AddText("Returning: RequireMIPChange", True, "PinPhraseLogin")
                            Return LogonReturnCodes.RequireMIPChange

                        Else

                            If String.IsNullOrEmpty(IPAddress) Then
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using an MFA {authUser.PinPhraseDelivery} Phrase token.", EventLogEntryType.Information, 1509, authUser.AccountSid, ed)
                            Else
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using an MFA {authUser.PinPhraseDelivery} Phrase token via RADIUS from IP address {IPAddress}.", EventLogEntryType.Information, 1541, authUser.AccountSid, ed)
                            End If
                            _log.AddText("Returning: Succeeded", True, "PinPhraseLogin")
                            Return LogonReturnCodes.Succeeded

                        End If

                    Else

                        ' A failed buffer check asks the caller, through the ByRef flag, to issue
                        ' a new token batch. This value stays set even if a device seed matches
                        ' further down.
                        sendNewTokenBatch = True
                        _log.AddText("User failed PINPhrase Multi-Factor login attempt.", True, "PinPhraseLogin")

                    End If
                End If

                ' This check is reached after a failed or skipped buffer check and runs only when
                ' at least one device seed exists.
                If mobileSeeds IsNot Nothing AndAlso mobileSeeds.Length > 0 Then
                    ' This overload takes the whole array of device seeds. validTokenPosition
                    ' returns the index of the seed that matched, which the next step uses to find
                    ' the device.
                    If Fenrirex.PinPhrase.Engine.ValidatePinPhrase(authUser.PinPhraseCodeLength, passcode, authUser.PinPhraseLastLogins, mobileSeeds _
                                                                     , coreSettings.PinPhraseQuestions, authUser.PinPhraseAnswers, coreSettings.ToleranceLevel _
                                                                     , coreSettings.TolerancePeriod, authUser.PinPhraseTokenBuffer, tokenLifeSpanInMinutes _
                                                                     , coreSettings.PinPhraseUseMultipleQuestionsPerLogin, validTimeOffSet, validTokenPosition, _log) Then

                        _log.AddText("Valid login MFA PINPhrase login. Checking soft-token status.", True, "PinPhraseLogin")
                        _log.AddText(String.Format("validTimeOffset: {0}", validTimeOffSet), True, "PinPhraseLogin")
                        _log.AddText(String.Format("validTokenPosition: {0}", validTokenPosition), True, "PinPhraseLogin")

                        ' The returned tuple gives, in order: the text used to describe the device
                        ' in events, whether the device reports biometrics, and the hardware
                        ' record whose LastUsed is updated.
                        Dim userInfo = GetFenrirexAuthenticatorDeviceInfo(authUser, mobileSeeds(validTokenPosition), "")
                        _log.AddText($"User biometric required: {authUser.RequireBiometricSeed}, device info result: {userInfo.Item2}", True, "PinPhraseLogin")
                        _log.AddText($"deviceText: {userInfo.Item1}", True, "PinPhraseLogin")
                        ' A device match counts as success only when the user does not require a
                        ' biometric seed, or when the device reports biometrics.
                        If authUser.RequireBiometricSeed = False OrElse userInfo.Item2 = True Then

                            _log.AddText("Setting EmergencyOverrideEnabled = False", True, "PinPhraseLogin")
                            authUser.EmergencyOverrideEnabled = False

                            _log.AddText("Saving user settings for answer changes required.", True, "PinPhraseLogin")
                            ' LastUsed is set on the matched device record, and that record is
                            ' written back to the user before the save below.
                            userInfo.Item3.LastUsed = DateTime.Now
                            authUser.UpdateTokenHardware(userInfo.Item3)

                            If authUser.RadiusAccessChallengeSet <> DateTime.MinValue Then
                                _log.AddText("Removing RadiusAccessChallengeSet value", True, "PinPhraseLogin")
                                authUser.RadiusAccessChallengeSet = DateTime.MinValue
                            End If

                            ' One save stores the cleared override, the updated device record and
                            ' the cleared challenge together.
                            authUser.Save(False)

                            If authUser.PinPhraseAnswersMustChange Then
                                _log.AddText("User must change answers at next login.", True, "PinPhraseLogin")
                                If String.IsNullOrEmpty(IPAddress) Then
                                    ' Device-based events use 1526/1542 when answers must change
                                    ' and 1527/1543 otherwise, naming the device by its text.
                                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Phrase with {userInfo.Item1} and the user must change their answers.", EventLogEntryType.Information, 1526, authUser.AccountSid)
                                Else
                                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Phrase with {userInfo.Item1} via RADIUS from IP address {IPAddress} and the user must change their answers.", EventLogEntryType.Information, 1542, authUser.AccountSid)
                                End If
                                _log.AddText("Returning: RequireMIPChange", True, "PinPhraseLogin")
                                Return LogonReturnCodes.RequireMIPChange

                            Else
                                If String.IsNullOrEmpty(IPAddress) Then
                                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Phrase with {userInfo.Item1}.", EventLogEntryType.Information, 1527, authUser.AccountSid, ed)
                                Else
                                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Phrase with {userInfo.Item1} via RADIUS from IP address {IPAddress}.", EventLogEntryType.Information, 1543, authUser.AccountSid, ed)
                                End If

                                _log.AddText("Returning: Succeeded", True, "PinPhraseLogin")
                                Return LogonReturnCodes.Succeeded

                            End If


                        Else
                            ' A correct passcode from a device without the required biometrics is
                            ' logged as warning 2956 and then treated as a failed logon below.
                            If authUser.RequireBiometricSeed AndAlso userInfo.Item2 = False Then
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Phrase but biometrics was not enabled on the device.", EventLogEntryType.Warning, 2956, authUser.AccountSid, ed)
                            End If
                        End If
                    End If
                End If
                ' All MFA failures end here. When MFA is mandatory, the message adds a hint that
                ' the user may be entering a deviceless passcode, which this account does not
                ' accept.
                If authUser.PinPhraseRequire2FA Then
                    _log.AddText("User failed PINPhrase Multi-Factor soft-token login attempt. Ensure the user is not using Deviceless OTP as the account is set to require MFA.", True, "PinPhraseLogin")
                    If String.IsNullOrEmpty(IPAddress) Then
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate Phrase user {authUser}{vbNewLine}An invalid Phrase Passcode was supplied.{vbNewLine}Ensure the user is not using Deviceless OTP as the account is set to require MFA.", EventLogEntryType.Warning, 2505, authUser.AccountSid, ed)
                    Else
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate Phrase user {authUser} via RADIUS from IP address {IPAddress}.{vbNewLine}An invalid Phrase Passcode was supplied.{vbNewLine}Ensure the user is not using Deviceless OTP as the account is set to require MFA.", EventLogEntryType.Warning, 2523, authUser.AccountSid, ed)
                    End If
                Else
                    _log.AddText("User failed PINPhrase Multi-Factor soft-token login attempt.", True, "PinPhraseLogin")
                    If String.IsNullOrEmpty(IPAddress) Then
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate Phrase user {authUser}{vbNewLine}An invalid Phrase Passcode was supplied.", EventLogEntryType.Warning, 2505)
                    Else
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate Phrase user {authUser} via RADIUS from IP address {IPAddress}.{vbNewLine}An invalid Phrase Passcode was supplied.", EventLogEntryType.Warning, 2523, authUser.AccountSid, ed)
                    End If
                End If
                ' Any failure inside the MFA block returns InvalidPIN.
                _log.AddText("Returning: InvalidPIN", True, "PinPhraseLogin")
                Return LogonReturnCodes.InvalidPIN
            Else
                ' MFA is not enabled, so a failed or skipped deviceless check has nothing else to
                ' try.
                _log.AddText("User failed PINPhrase login. Return InvalidPIN.", True, "PinPhraseLogin")
                _log.AddText("Returning: InvalidPIN", True, "PinPhraseLogin")
                Return LogonReturnCodes.InvalidPIN
            End If

        Catch ex As Exception
            ' Unexpected errors are written as event 3510, or 3516 for RADIUS, using only the
            ' exception message. The full exception goes to _log.
            If String.IsNullOrEmpty(IPAddress) Then
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating Phrase user {authUser}.{vbNewLine}{ex.Message}", EventLogEntryType.Error, 3510)
            Else
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating Phrase user {authUser} via RADIUS from IP address {IPAddress}.{vbNewLine}{ex.Message}", EventLogEntryType.Error, 3516)
            End If
            _log.AddText($"An unexpected error occurred authenticating PINphrase user. {ex}", True, "PinPhraseLogin")
            _log.AddText("Returning: AccountRelatedErrors", True, "PinPhraseLogin")
            ' The caller gets AccountRelatedErrors instead of InvalidPIN, so an error is
            ' distinguishable from a wrong passcode.
            Return LogonReturnCodes.AccountRelatedErrors
        End Try
    End Function

#End Region

End Class
