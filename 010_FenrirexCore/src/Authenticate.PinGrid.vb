' Two private logon checks for the Authenticate class turn a submitted passcode into a
' LogonReturnCodes value. PinGridLogin tries three methods in order and returns on the first one
' that validates: a deviceless grid code built from the user seed, then a code from a token
' delivered by SMS or email, then a code from a registered mobile device. PinPassTransactionLogin
' accepts only mobile device codes, and it first binds each device seed to the transaction data.
' On success both methods clear the emergency override, save the user and write an information
' event, while failures write warning events. Both log every step to the shared _log and turn
' unexpected exceptions into AccountRelatedErrors.
Imports Fenrirex.Helpers
Imports Fenrirex.Common
Partial Public Class Authenticate

    ''' <summary>
    ''' Authenticates a grid passcode for authUser and reports the outcome as a LogonReturnCodes
    ''' value. Both Succeeded and RequireMIPChange mean the passcode was accepted; the second also
    ''' asks for a pattern change. A non-empty IPAddress marks the request as coming through RADIUS.
    ''' That choice changes the event IDs and wording, and it can also block the deviceless path.
    ''' sendNewTokenBatch is an in/out flag for the caller: it is set False after a batch is sent
    ''' here and True after an MFA failure.
    ''' </summary>
    Private Function PinGridLogin(ByRef authUser As User, ByVal coreSettings As GlobalSettings, ByVal passcode As String, ByRef sendNewTokenBatch As Boolean, ByVal IPAddress As String) As LogonReturnCodes

        _log.AddHeader2("PINgridLogin")
        _log.AddText("Evaluating Login. Received Values     Accountname " & authUser.AccountName, True, "PinGridLogin")
        ' The passcode is passed through Logfile.FormatPassword before logging, so the raw value
        ' is not written to the log.
        _log.AddText("Evaluating Login.                     Passcode    " & Logfile.FormatPassword(passcode), True, "PinGridLogin")
        _log.AddText("Evaluating Login.                     sendNewTokenBatch  " & sendNewTokenBatch, True, "PinGridLogin")
        _log.AddText("Evaluating Login.                     IPAddress   " & IPAddress, True, "PinGridLogin")

        ' Empty or non-numeric input is rejected here, before any user seeds or tokens are loaded,
        ' so nothing is saved or logged to the event log for it.
        If String.IsNullOrEmpty(passcode) Then
            _log.AddText("Passcode received is empty. Returning: InvalidPIN.", True, "PinGridLogin")
            Return LogonReturnCodes.InvalidPIN
        End If

        If Not IsNumeric(passcode) Then
            _log.AddText("Passcode received is not numeric. Returning: InvalidPIN.", True, "PinGridLogin")
            Return LogonReturnCodes.InvalidPIN
        End If

        ' This stays Nothing unless the user has PinGridEnable2FA set, because it is only filled
        ' inside that branch.
        Dim arrMobileDeviceTokens As Byte()() = Nothing
        Dim eventData As New EventData
        ' The event data carries the user's realm as its domain and is attached to every success
        ' and warning event written below.
        eventData.AddDomain(authUser.Realm)

        Try
            ' Both values are handed to each ValidatePasscode call and read after a successful
            ' one. The later device lookup uses validTokenPosition as an index into the seed
            ' array.
            Dim validTimeOffset As Integer
            Dim validTokenPosition As Integer

            _log.AddText("Evaluating PINgrid. Core and User settings populated.", True, "PinGridLogin")

            ' This setting is read from _globalSettings, while the tolerance and hash settings
            ' below come from the coreSettings parameter.
            _log.AddText($"RadiusDisableDeviceless: {_globalSettings.RadiusDisableDeviceless}", True, "PinGridLogin")

            ' If the settings don't allow deviceless logon for RADIUS requests, skip the deviceless check
            If _globalSettings.RadiusDisableDeviceless AndAlso Not String.IsNullOrEmpty(IPAddress) Then
                _log.AddText($"Deviceless PINgrid logons are not permitted for RADIUS requests.", True, "PinGridLogin")
            Else
                ' Does the user allow deviceless login user attribute
                If authUser.PinGridRequire2FA Then
                    _log.AddText($"Deviceless PINgrid logons have been disabled for this user.", True, "PinGridLogin")
                Else
                    ' Try validating passcode as deviceless
                    _log.AddText($"User can login using Deviceless OTP PINgrid", True, "PinGridLogin")

                    ' Deviceless check: the grid code is derived from the user's own seed and
                    ' salt, not from any device or delivered token. Tolerance level and period
                    ' come from the core settings. On failure execution falls through to the MFA
                    ' checks below, not to a rejection.
                    If Fenrirex.PinGrid.Engine.ValidatePasscode(authUser.PinGridMatrixNumberOfSquares, authUser.PinGridMIP, passcode, authUser.PinGridLastLogins, coreSettings.ToleranceLevel, coreSettings.TolerancePeriod, authUser.UserSeed, authUser.UserSalt, coreSettings.PinGridHASHLevel, validTimeOffset, validTokenPosition, _log) Then

                        _log.AddText($"Passcode is valid for Deviceless OTP token.", True, "PinGridLogin")
                        _log.AddText($"validTimeOffset: {validTimeOffset}", True, "PinGridLogin")
                        _log.AddText($"validTokenPosition: {validTokenPosition}", True, "PinGridLogin")

                        ' Disable any emergency overrides
                        _log.AddText($"Setting EmergencyOverrideEnabled = False", True, "PinGridLogin")
                        ' The override is cleared in memory here and only made persistent by the
                        ' Save call just below. Every successful path does this before it returns.
                        authUser.EmergencyOverrideEnabled = False

                        'Remove any Radius challenges
                        If authUser.RadiusAccessChallengeSet <> Nothing Then
                            _log.AddText($"Removing RadiusAccessChallengeSet value", True, "PinGridLogin")
                            authUser.RadiusAccessChallengeSet = Nothing
                        End If

                        _log.AddText($"Saving user settings for PINgrid change required.", True, "PinGridLogin")
                        ' The user is saved before the MIP check, so the cleared override and
                        ' challenge are stored whether the result is Succeeded or
                        ' RequireMIPChange.
                        authUser.Save()

                        ' The logon still counts as successful here. RequireMIPChange is returned
                        ' when the change flag is set or the expiry date has passed. Because Or
                        ' does not short-circuit, both conditions are always evaluated.
                        If authUser.PinGridMIPMustChange Or Date.Now > authUser.PinGridMIPExpiryDate Then
                            ' Must change because they dont have a PIN or MIP expired
                            _log.AddText("User must change MIP at next login.", True, "PinGridLogin")

                            ' Return RequireMIPChange
                            If String.IsNullOrEmpty(IPAddress) Then
                                ' The console and RADIUS variants of each outcome use separate
                                ' event IDs. The RADIUS text adds the source IP address.
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Deviceless Grid and the user must change their pattern.", EventLogEntryType.Information, 1502, authUser.AccountSid, eventData)
                            Else
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Deviceless Grid via RADIUS from IP address {IPAddress} and the user must change their pattern.", EventLogEntryType.Information, 1530, authUser.AccountSid, eventData)
                            End If
                            _log.AddText("Returning: RequireMIPChange", True, "PinGridLogin")
                            Return LogonReturnCodes.RequireMIPChange

                        Else
                            ' Return succeeded
                            If String.IsNullOrEmpty(IPAddress) Then
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Deviceless Grid.", EventLogEntryType.Information, 1503, authUser.AccountSid, eventData)
                            Else
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Deviceless Grid via RADIUS from IP address {IPAddress}.", EventLogEntryType.Information, 1531, authUser.AccountSid, eventData)
                            End If
                            _log.AddText("Returning: Succeeded", True, "PinGridLogin")
                            Return LogonReturnCodes.Succeeded

                        End If
                    End If

                    ' Deviceless validation failed. Control continues into the MFA checks, or
                    ' drops to the final InvalidPIN if MFA is not enabled.
                    _log.AddText($"User failed Deviceless OTP PINgrid login attempt.", True, "PinGridLogin")

                End If

            End If

            ' Deviceless login failed or is not allowed so check for MFA or Single Factor

            ' If an MFA token set and only MFA method set and MFA fails then reject
            If authUser.PinGridEnable2FA Then
                _log.AddText("Start of MFA eval.", True, "PinGridLogin")

                ' Gets one seed per registered mobile device for the grid library. The result can
                ' be Nothing when the user has no devices.
                arrMobileDeviceTokens = authUser.GetTokenSeeds(ApplicationProviderLibraries.PinGrid)

                Try
                    ' When GetTokenSeeds returned Nothing, reading Length throws, and the catch
                    ' turns that into the "no mobile devices" log line.
                    _log.AddText("Mobile device count: " & arrMobileDeviceTokens.Length, True, "PinGridLogin")
                Catch ex As Exception
                    _log.AddText("No mobile devices set for the user.", True, "PinGridLogin")
                End Try

                Dim tokenLifeSpanInMinutes As Integer
                ' The token lifespan is in minutes. For pre-sent queues it comes from the user's
                ' lifespan in days times 1440 minutes per day, so 3 days gives 4320. For real-time
                ' delivery it comes straight from the core settings.
                If authUser.PinGridQueueType = QueueOptions.PreSend Then
                    tokenLifeSpanInMinutes = authUser.PinGridTokenLifespan * 1440
                    _log.AddText("Presend tokenLifeSpanInMinutes: " & tokenLifeSpanInMinutes, True, "PinGridLogin")
                Else
                    tokenLifeSpanInMinutes = coreSettings.RealTimeTokenLifespan
                    _log.AddText("Real Time tokenLifeSpanInMinutes: " & tokenLifeSpanInMinutes, True, "PinGridLogin")
                End If

                'Check the email or sms tokens against the keys
                If authUser.PinGridTokenBuffer IsNot Nothing AndAlso authUser.PinGridTokenBuffer.Length > 0 Then
                    _log.AddText("Validating PINgrid pre-sent or live token delivered via SMS/Email", True, "PinGridLogin")

                    Dim arrayToLoad As Byte() = Nothing

                    ' The seed matches the user's delivery method. For any other method
                    ' arrayToLoad stays Nothing, and that Nothing becomes the single entry of the
                    ' list passed to the engine.
                    Select Case authUser.PinGridDelivery
                        Case DeliveryMethods.SMS
                            _log.AddText("Setting seed = SMS", True, "PinGridLogin")
                            arrayToLoad = authUser.GetDeliverySeed(DeliveryMethods.SMS)
                        Case DeliveryMethods.Email
                            _log.AddText("Setting seed = Email", True, "PinGridLogin")
                            arrayToLoad = authUser.GetDeliverySeed(DeliveryMethods.Email)
                    End Select

                    Dim arrayOfArrays As New List(Of Byte())
                    arrayOfArrays.Add(arrayToLoad)

                    ' This overload takes an array of seeds plus a buffered token and a lifespan.
                    ' Here it gets the one delivery seed and the first buffered token, so a code
                    ' from an expired or different token fails.
                    If Fenrirex.PinGrid.Engine.ValidatePasscode(authUser.PinGridMatrixNumberOfSquares, authUser.PinGridMIP, passcode, authUser.PinGridLastLogins, coreSettings.ToleranceLevel, coreSettings.TolerancePeriod, arrayOfArrays.ToArray, authUser.UserSalt, coreSettings.PinGridHASHLevel, authUser.PinGridTokenBuffer(0), tokenLifeSpanInMinutes, validTimeOffset, validTokenPosition, _log) Then
                        _log.AddText("Passcode is valid using SMS/Email Multi-Factor token.", True, "PinGridLogin")
                        _log.AddText($"validTimeOffset: {validTimeOffset}", True, "PinGridLogin")
                        _log.AddText($"validTokenPosition: {validTokenPosition}", True, "PinGridLogin")

                        Try
                            ' For pre-sent queues a fresh grid is sent right after a successful
                            ' SMS/email logon. sendNewTokenBatch is set False so the caller does
                            ' not send a second batch.
                            If authUser.PinGridQueueType = QueueOptions.PreSend Then
                                _log.AddText("PINgrid user receives pre-sent keys so sending a new grid now.", True, "PinGridLogin")
                                _log.AddText("Calling PreSendTokens.", True, "PinGridLogin")
                                PreSendTokens(ApplicationProviderLibraries.PinGrid, authUser.PinGridTokenBuffer, authUser, authUser.PinGridQueueType, authUser.PinGridDelivery)
                                sendNewTokenBatch = False
                            Else
                                _log.AddText("PINgrid user is not pre-sent so no grid sent", True, "PinGridLogin")
                            End If
                        Catch ex As Exception
                            _log.AddText("An unexpected error occurred sending pre-send tokens. " & ex.ToString, True, "PinGridLogin")
                        End Try

                        ' Disable any emergency overrides
                        _log.AddText($"Setting EmergencyOverrideEnabled = False", True, "PinGridLogin")
                        authUser.EmergencyOverrideEnabled = False

                        'Remove any Radius challenges
                        If authUser.RadiusAccessChallengeSet <> Nothing Then
                            _log.AddText($"Removing RadiusAccessChallengeSet value", True, "PinGridLogin")
                            authUser.RadiusAccessChallengeSet = Nothing
                        End If

                        _log.AddText("Calling authUser.Save", True, "PinGridLogin")
                        authUser.Save()

                        ' Same MIP rule as the deviceless path, but the event names the delivery
                        ' method. The event IDs differ so that each login route can be told apart
                        ' in the event log.
                        If authUser.PinGridMIPMustChange Or Date.Now > authUser.PinGridMIPExpiryDate Then
                            _log.AddText("User must change MIP at next login.", True, "PinGridLogin")
                            If String.IsNullOrEmpty(IPAddress) Then
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using an MFA {authUser.PinGridDelivery} Grid token and the user must change their pattern.", EventLogEntryType.Information, 1504, authUser.AccountSid, eventData)
                            Else
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using an MFA {authUser.PinGridDelivery} Grid token via RADIUS from IP address {IPAddress} and the user must change their pattern.", EventLogEntryType.Information, 1532, authUser.AccountSid, eventData)
                            End If
                            _log.AddText("Returning: RequireMIPChange", True, "PinGridLogin")
                            Return LogonReturnCodes.RequireMIPChange

                        Else
                            If String.IsNullOrEmpty(IPAddress) Then
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using an MFA {authUser.PinGridDelivery} Grid token.", EventLogEntryType.Information, 1505, authUser.AccountSid, eventData)
                            Else
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using an MFA {authUser.PinGridDelivery} Grid token via RADIUS from IP address {IPAddress}.", EventLogEntryType.Information, 1533, authUser.AccountSid, eventData)
                            End If
                            _log.AddText("Returning: Succeeded", True, "PinGridLogin")
                            Return LogonReturnCodes.Succeeded

                        End If
                    End If
                Else
                    ' With no buffered token, the SMS/email check is skipped and only the mobile
                    ' device seeds are tried.
                    _log.AddText("No PINgrid pre-sent or live token delivered via SMS/Email", True, "PinGridLogin")
                End If

                'Check this soft token against the keys
                _log.AddText("Validating soft tokens.", True, "PinGridLogin")

                Try
                    ' The device count is logged again here, with the same catch-on-Nothing
                    ' pattern as above.
                    _log.AddText("After SMS/Email send. Mobile device count: " & arrMobileDeviceTokens.Length, True, "PinGridLogin")
                Catch ex As Exception
                    _log.AddText("No mobile devices set for the user.", True, "PinGridLogin")
                End Try


                ' The device check needs at least one device seed. Without any, control goes
                ' straight to the failure events.
                If arrMobileDeviceTokens IsNot Nothing Then
                    ' Device codes are checked against every device seed at once. Nothing is
                    ' passed in place of a buffered token because device codes are not buffered.
                    ' On success validTokenPosition identifies the device whose seed matched.
                    If Fenrirex.PinGrid.Engine.ValidatePasscode(authUser.PinGridMatrixNumberOfSquares, authUser.PinGridMIP, passcode, authUser.PinGridLastLogins, coreSettings.ToleranceLevel, coreSettings.TolerancePeriod, arrMobileDeviceTokens, authUser.UserSalt, coreSettings.PinGridHASHLevel, Nothing, tokenLifeSpanInMinutes, validTimeOffset, validTokenPosition, _log) Then
                        _log.AddText("Passcode is valid using mobile device Multi-Factor token.", True, "PinGridLogin")
                        _log.AddText($"validTimeOffset: {validTimeOffset}", True, "PinGridLogin")
                        _log.AddText($"validTokenPosition: {validTokenPosition}", True, "PinGridLogin")

                        ' Looks up the matching device by its seed. The result's Item1 is the
                        ' device text used in event messages, Item2 is the flag checked against
                        ' the biometric requirement, and Item3 is the hardware record updated
                        ' below.
                        Dim deviceInfo = GetFenrirexAuthenticatorDeviceInfo(authUser, arrMobileDeviceTokens(validTokenPosition))

                        _log.AddText($"User biometric required: {authUser.RequireBiometricSeed}, device info result: {deviceInfo.Item2}", True, "PinGridLogin")
                        _log.AddText($"deviceText: {deviceInfo.Item1}", True, "PinGridLogin")

                        ' Does the authenticator throw biometric? If so is the user seed open on the device?
                        If Not authUser.RequireBiometricSeed OrElse deviceInfo.Item2 Then
                            ' Are there pre send tokens left? If not send a batch
                            If authUser.PinGridQueueType = QueueOptions.PreSend And Fenrirex.PinGrid.Engine.LastPreSentKeyUsed(authUser.PinGridTokenBuffer) Then
                                _log.AddText("PINgrid user receives pre-sent keys so sending keys now.", True, "PinGridLogin")
                                PreSendTokens(ApplicationProviderLibraries.PinGrid, authUser.PinGridTokenBuffer, authUser, authUser.PinGridQueueType, authUser.PinGridDelivery)
                                sendNewTokenBatch = False
                            End If

                            ' Disable any emergency overrides
                            _log.AddText($"Setting EmergencyOverrideEnabled = False", True, "PinGridLogin")
                            authUser.EmergencyOverrideEnabled = False

                            _log.AddText("Calling authUser.Save()", True, "PinGridLogin")

                            ' The device's last-used time is stamped and handed to
                            ' UpdateTokenHardware before Save. The device record and the user
                            ' settings are therefore saved together.
                            deviceInfo.Item3.LastUsed = Date.Now
                            authUser.UpdateTokenHardware(deviceInfo.Item3)

                            'Remove any Radius challenges
                            If authUser.RadiusAccessChallengeSet <> Nothing Then
                                _log.AddText($"Removing RadiusAccessChallengeSet value", True, "PinGridLogin")
                                authUser.RadiusAccessChallengeSet = Nothing
                            End If

                            authUser.Save()
                            ' Same MIP rule as the other paths, but the event text names the
                            ' device from Item1.
                            If authUser.PinGridMIPMustChange Or Date.Now > authUser.PinGridMIPExpiryDate Then
                                _log.AddText("User must change pattern at next login.", True, "PinGridLogin")
                                If String.IsNullOrEmpty(IPAddress) Then
                                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Grid with {deviceInfo.Item1} and the user must change their pattern.", EventLogEntryType.Information, 1512, authUser.AccountSid, eventData)
                                Else
                                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Grid with {deviceInfo.Item1} via RADIUS from IP address {IPAddress} and the user must change their pattern.", EventLogEntryType.Information, 1534, authUser.AccountSid, eventData)
                                End If
                                _log.AddText("Returning: RequireMIPChange", True, "PinGridLogin")
                                Return LogonReturnCodes.RequireMIPChange
                            Else
                                If String.IsNullOrEmpty(IPAddress) Then
                                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Grid with {deviceInfo.Item1}.", EventLogEntryType.Information, 1513, authUser.AccountSid, eventData)
                                Else
                                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Grid with {deviceInfo.Item1} via RADIUS from IP address {IPAddress}.", EventLogEntryType.Information, 1535, authUser.AccountSid, eventData)
                                End If
                                _log.AddText("Returning: Succeeded", True, "PinGridLogin")
                                Return LogonReturnCodes.Succeeded
                            End If

                        ElseIf authUser.RequireBiometricSeed AndAlso Not deviceInfo.Item2 Then
                            ' Biometric fail
                            EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Grid but biometrics was not enabled on the device.", EventLogEntryType.Warning, 2952, authUser.AccountSid, eventData)
                        End If

                        _log.AddText("User failed PINgrid login. Return InvalidPIN.", True, "PinGridLogin")
                        Return LogonReturnCodes.InvalidPIN
                    End If
                End If

                ' One of the GRID checks must have failed so log it
                If authUser.PinGridRequire2FA Then

                    _log.AddText("User failed PINgrid Multi-Factor soft-token login attempt. Ensure the user is not using Deviceless OTP as the account is set to require MFA.", True, "PinGridLogin")
                    If String.IsNullOrEmpty(IPAddress) Then
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate Grid user {authUser}{vbCrLf}An invalid Grid Passcode was supplied.{vbCrLf}Ensure the user is not using Deviceless OTP as the account is set to require MFA.", EventLogEntryType.Warning, 2547, authUser.AccountSid, eventData)
                    Else
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate Grid user {authUser} via RADIUS from IP address {IPAddress}.{vbCrLf}An invalid Grid Passcode was supplied.{vbCrLf}Ensure the user is not using Deviceless OTP as the account is set to require MFA.", EventLogEntryType.Warning, 2548, authUser.AccountSid, eventData)
                    End If
                Else

                    _log.AddText("User failed PINgrid Multi-Factor soft-token login attempt.", True, "PinGridLogin")
                    If String.IsNullOrEmpty(IPAddress) Then
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate Grid user {authUser}{vbCrLf}An invalid Grid Passcode was supplied.", EventLogEntryType.Warning, 2507, authUser.AccountSid, eventData)
                    Else
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate Grid user {authUser} via RADIUS from IP address {IPAddress}.{vbCrLf}An invalid Grid Passcode was supplied.", EventLogEntryType.Warning, 2521, authUser.AccountSid, eventData)
                    End If
                End If

                ' Always send a new grid
                sendNewTokenBatch = True

                _log.AddText("Returning: InvalidPIN", True, "PinGridLogin")
                Return LogonReturnCodes.InvalidPIN
            End If

            ' Reached only when MFA is not enabled and the deviceless check failed or was skipped.
            _log.AddText("User failed PINgrid login. Return InvalidPIN.", True, "PinGridLogin")
            Return LogonReturnCodes.InvalidPIN
        Catch ex As Exception
            ' Any exception from the steps above, including from Save or the engine, ends here.
            ' The method reports AccountRelatedErrors rather than InvalidPIN, with separate event
            ' IDs for console and RADIUS.
            If String.IsNullOrEmpty(IPAddress) Then
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating Grid user {authUser}.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3505, authUser.AccountSid)
            Else
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating Grid user {authUser} via RADIUS from IP address {IPAddress}.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3514, authUser.AccountSid)
            End If
            _log.AddText($"An unexpected error occurred authenticating PINgrid user. {ex}", True, "PinGridLogin")
            _log.AddText("Returning: AccountRelatedErrors", True, "PinGridLogin")
            Return LogonReturnCodes.AccountRelatedErrors
        End Try

    End Function

    ''' <summary>
    ''' Checks a one-time code from a mobile device against a specific transaction and returns a
    ''' LogonReturnCodes value. There is no deviceless or SMS/email path: without device seeds the
    ''' result is InvalidPIN. Settings come from _globalSettings, not from a parameter.
    ''' </summary>
    Private Function PinPassTransactionLogin(ByRef authUser As User, ByVal passcode As String, ByVal transactionData As String) As LogonReturnCodes

        _log.AddHeader2("PinPass_TransactionLogin")
        _log.AddText("Evaluating Login. Received Values     Accountname " & authUser.AccountName, True, "PinPassTransactionLogin")
        _log.AddText("Evaluating Login.                     Passcode " & Logfile.FormatPassword(passcode), True, "PinPassTransactionLogin")
        _log.AddText("Evaluating Login.                     transactionData " & transactionData, True, "PinPassTransactionLogin")

        ' The event data holds the user's realm as its domain and goes with every event written
        ' below, including the error event.
        Dim eventData As New EventData
        eventData.AddDomain(authUser.Realm)

        Try
            ' tokenIndex starts at 0 and walks the seed array in step with the For Each loop
            ' below.
            Dim tokenIndex As Integer
            Dim validTimeOffset As Integer
            Dim validTokenPosition As Integer

            _log.AddText("Evaluating PinPass_TransactionLogin. Core and User settings populated.", True, "PinPassTransactionLogin")

            ' If an MFA token set and only MFA method set and MFA fails then reject

            _log.AddText("Start of MFA eval.", True, "PinPassTransactionLogin")

            ' Seeds here come from the PinPass library, so they are separate from the grid seeds
            ' used by PinGridLogin.
            Dim arrMobileDeviceTokens As Byte()() = authUser.GetTokenSeeds(ApplicationProviderLibraries.PinPass)

            Try
                ' When GetTokenSeeds returned Nothing, reading Length throws, and the catch logs
                ' the no-devices case. The explicit Nothing check just below then returns
                ' InvalidPIN.
                _log.AddText("Mobile device count: " & arrMobileDeviceTokens.Length, True, "PinPassTransactionLogin")
            Catch ex As Exception
                _log.AddText("No mobile devices set for the user.", True, "PinPassTransactionLogin")
            End Try

            _log.AddText("Validating soft tokens.", True, "PinPassTransactionLogin")
            If arrMobileDeviceTokens Is Nothing Then
                _log.AddText("GetTokens are empty so return Invalid PIN", True, "PinPassTransactionLogin")
                _log.AddText("Returning: InvalidPIN", True, "PinPassTransactionLogin")
                Return LogonReturnCodes.InvalidPIN
            Else

                ' Each device seed is replaced in place by a seed derived from it and
                ' transactionData. After this loop, the validation and the device lookup both work
                ' on transaction-bound seeds, so a code made for other transaction data does not
                ' match.
                For Each token In arrMobileDeviceTokens
                    arrMobileDeviceTokens(tokenIndex) = AbstractEngine.GetTransactionSeed(token, transactionData)
                    tokenIndex += 1
                Next

                ' The engine sets this message when validation fails. It is used in both the log
                ' line and the warning event.
                Dim errorMessage As String = String.Empty

                ' Besides the transaction-bound seeds, the engine receives the OTP length, recent
                ' logins, the timestep, tolerance settings, the token buffer and lifespan, and the
                ' PIN settings. Those PIN settings are the PIN position, whether the PIN is the AD
                ' password, the PIN itself and the AD-format name.
                If Fenrirex.PinPass.Engine.ValidatePasscode(authUser.PinPassOTPLength, passcode, authUser.PinPassLastLogins, arrMobileDeviceTokens, Timestep, _globalSettings.ToleranceLevel, _globalSettings.TolerancePeriod, authUser.PinPassTokenBuffer, _globalSettings.RealTimeTokenLifespan, _globalSettings.PinPassPINPosition, authUser.PinPassPINisADpassword, authUser.PinPassPIN, authUser.ToAdFormat, validTimeOffset, validTokenPosition, errorMessage, _log) Then
                    _log.AddText("Passcode is valid using mobile device Multi-Factor token and transaction.", True, "PinPassTransactionLogin")
                    _log.AddText($"validTimeOffset: {validTimeOffset}", True, "PinPassTransactionLogin")
                    _log.AddText($"validTokenPosition: {validTokenPosition}", True, "PinPassTransactionLogin")

                    ' The transaction data is passed with the seed because the array now holds
                    ' transaction-bound seeds, not the stored device seeds.
                    Dim deviceInfo = GetFenrirexAuthenticatorDeviceInfo(authUser, arrMobileDeviceTokens(validTokenPosition), transactionData)

                    _log.AddText($"User biometric required: {authUser.RequireBiometricSeed}, device info result: {deviceInfo.Item2}", True, "PinPassTransactionLogin")
                    _log.AddText($"deviceText: {deviceInfo.Item1}", True, "PinPassTransactionLogin")

                    ' Does the authenticator throw biometric? If so is the user seed open on the device?
                    If Not authUser.RequireBiometricSeed OrElse deviceInfo.Item2 Then

                        ' Disable any emergency overrides
                        _log.AddText($"Setting EmergencyOverrideEnabled = False", True, "PinPassTransactionLogin")
                        authUser.EmergencyOverrideEnabled = False

                        _log.AddText("Calling authUser.Save", True, "PinPassTransactionLogin")

                        ' The last-used time is stamped on the device record and passed to
                        ' UpdateTokenHardware before Save. Unlike the grid paths, no RADIUS
                        ' challenge is cleared here.
                        deviceInfo.Item3.LastUsed = Date.Now
                        authUser.UpdateTokenHardware(deviceInfo.Item3)

                        authUser.Save()
                        ' Only the PIN change flag is checked here; there is no expiry date check.
                        ' The method returns RequireMIPChange when the flag is set, even though
                        ' the transaction was authenticated.
                        If authUser.PinPassPINMustChange Then
                            _log.AddText("User must change PIN at next login.", True, "PinPassTransactionLogin")
                            EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated a transaction using One Time Code with {deviceInfo.Item1} and the user must change their PIN.", EventLogEntryType.Information, 1548, authUser.AccountSid, eventData)
                            _log.AddText("Returning: RequireMIPChange", True, "PinPassTransactionLogin")
                            Return LogonReturnCodes.RequireMIPChange
                        Else
                            EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated a transaction using One Time Code with {deviceInfo.Item1}.", EventLogEntryType.Information, 1549, authUser.AccountSid, eventData)
                            _log.AddText("Returning: Succeeded", True, "PinPassTransactionLogin")
                            Return LogonReturnCodes.Succeeded
                        End If

                    ElseIf authUser.RequireBiometricSeed AndAlso Not deviceInfo.Item2 Then
                        ' Biometric fail
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated a transaction using One Time Code but biometrics was not enabled on the device.", EventLogEntryType.Warning, 2955, authUser.AccountSid, eventData)
                    End If
                Else
                    ' MFA token set but validation failed
                    _log.AddText($"User failed PINpass MFA with transaction verification attempt. {errorMessage}", True, "PinPassTransactionLogin")
                    ' A failed validation writes a warning with the engine's error message and
                    ' returns InvalidPIN straight away.
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate transaction using One Time Code for the user {authUser}.{vbCrLf}{errorMessage}", EventLogEntryType.Warning, 2531, authUser.AccountSid, eventData)
                    _log.AddText("Returning: InvalidPIN", True, "PinPassTransactionLogin")
                    Return LogonReturnCodes.InvalidPIN
                End If

            End If

            ' Reached only after a correct code whose biometric condition failed, once the warning
            ' event above has been written.
            _log.AddText("User failed PINpass transaction login. Return InvalidPIN.", True, "PinPassTransactionLogin")
            Return LogonReturnCodes.InvalidPIN
        Catch ex As Exception
            ' Unexpected errors, including from seed derivation or Save, are reported as
            ' AccountRelatedErrors. Unlike the grid method's error events, this one carries the
            ' event data.
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating One Time Code transaction for user {authUser}.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3520, authUser.AccountSid, eventData)
            _log.AddText($"An unexpected error occurred authenticating PINpass transaction for user. {ex}", True, "PinPassTransactionLogin")
            _log.AddText("Returning: AccountRelatedErrors", True, "PinPassTransactionLogin")
            Return LogonReturnCodes.AccountRelatedErrors
        End Try

    End Function

End Class
