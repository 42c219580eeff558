' Checks one-time passcodes bound to a transaction for the phrase and grid MFA products, and
' pushes pre-generated challenge tokens to users by email or SMS, all against locally held user
' data. Each transaction login method turns every stored device seed into a transaction seed and
' hands the set to the product engine. It then maps the matching seed back to a device through
' GetFenrirexAuthenticatorDeviceInfo, applies the biometric rule, records device use and saves the
' user. PreSendTokens builds a product-specific message, decides whether a batch goes out,
' delivers it and stores the batch in the caller's buffer. The remaining lookups match a YubiKey
' public ID, or a recomputed authenticator or push seed, against the user's enabled devices.
Imports Fenrirex.Yubikey.Offline

Partial Public Class Authenticate


#Region "MFA Local Only"

    ''' <summary>
    ''' Returns Succeeded or RequireMIPChange only when the phrase engine accepts the passcode
    ''' against transaction-derived seeds and the biometric rule holds; every other path, including
    ''' a disabled phrase 2FA flag, ends in InvalidPIN, and any exception becomes
    ''' AccountRelatedErrors.
    ''' </summary>
    Private Function PinPhraseTransactionLogin(ByRef authUser As User, passcode As String, transactionData As String) As LogonReturnCodes

        ' Filled in by the validation call and then used as the index of the matching seed in
        ' tokens; it is logged as the valid token position.
        Dim TotalTOTP As Integer
        ' Filled in by the validation call and only logged, as the valid time offset.
        Dim KETokenResult As Integer
        ' Running index for the seed rewrite loop, because For Each over the array gives no
        ' position.
        Dim TokenPrefix As Integer
        Dim valid As Boolean

        _log.AddHeader2("PinPhrase_TransactionLogin")

        _log.AddText($"Evaluating Login. Received Values     Accountname {authUser.AccountName}", True, "PinPhraseTransactionLogin")
        _log.AddText($"Evaluating Login.                     Passcode {Logfile.FormatPassword(passcode)}", True, "PinPhraseTransactionLogin")
        _log.AddText($"Evaluating Login.                     transactionData {transactionData}", True, "PinPhraseTransactionLogin")

        ' Carries the user's realm as the domain and is attached to the success and biometric
        ' warning event entries.
        Dim userEventData As New EventData()
        userEventData.AddDomain(authUser.Realm)

        Try

            _log.AddText($"Evaluating PinPhrase_TransactionLogin. Core and User settings populated.", True, "PinPhraseTransactionLogin")

            If authUser.PinPhraseEnable2FA Then
                'Check PinPhrase 2FA
                _log.AddText($"Start of MFA eval.", True, "PinPhraseTransactionLogin")

                ' Yields Nothing when the user has no phrase device seeds, which the Nothing check
                ' further down turns into InvalidPIN.
                Dim tokens As Byte()() = authUser.GetTokenSeeds(ApplicationProviderLibraries.PinPhrase)

                Try

                    ' With no seeds, tokens is Nothing and reading Length throws; the inner Catch
                    ' only logs, so the outer handler is not reached and control goes on to the
                    ' Nothing check.
                    _log.AddText($"Mobile device count: {tokens.Length}", True, "PinPhraseTransactionLogin")

                Catch ex As Exception

                    _log.AddText($"No mobile devices set for the user.", True, "PinPhraseTransactionLogin")

                End Try


                'Modify tokens for transaction
                _log.AddText($"Validating soft tokens.", True, "PinPhraseTransactionLogin")

                ' Must run before the rewrite loop, which would otherwise throw and end in
                ' AccountRelatedErrors instead of InvalidPIN.
                If tokens Is Nothing Then
                    'Assume the user has not logged in with his token previously, such that his token data is still null

                    _log.AddText($"GetTokens are empty so return Invalid PIN", True, "PinPhraseTransactionLogin")
                    _log.AddText($"Returning: InvalidPIN", True, "PinPhraseTransactionLogin")
                    Return LogonReturnCodes.InvalidPIN

                End If

                ' Replaces each stored seed in place with its transaction-bound form, so a
                ' passcode generated for other transaction data matches no seed. Each element is
                ' read before it is overwritten, so the rewrite is safe.
                For Each tokenSeed As Byte() In tokens
                    tokens(TokenPrefix) = AbstractEngine.GetTransactionSeed(tokenSeed, transactionData)
                    TokenPrefix += 1
                Next

                ' The engine receives the transaction seeds, not the raw device seeds, together
                ' with the user's answers, last logins and token buffer and the global tolerance,
                ' lifespan and question settings.
                valid = Fenrirex.PinPhrase.Engine.ValidatePinPhrase(authUser.PinPhraseCodeLength, passcode, authUser.PinPhraseLastLogins, tokens, _globalSettings.PinPhraseQuestions, authUser.PinPhraseAnswers, _globalSettings.ToleranceLevel, _globalSettings.TolerancePeriod, authUser.PinPhraseTokenBuffer, _globalSettings.RealTimeTokenLifespan, _globalSettings.PinPhraseUseMultipleQuestionsPerLogin, KETokenResult, TotalTOTP, _log)

                If valid = True Then
                    _log.AddText($"Passcode is valid using mobile device Multi-Factor token and transaction.", True, "PinPhraseTransactionLogin")
                    _log.AddText($"validTimeOffset: {KETokenResult}", True, "PinPhraseTransactionLogin")
                    _log.AddText($"validTokenPosition: {TotalTOTP}", True, "PinPhraseTransactionLogin")

                    'Find device used
                    Dim deviceInfo As (String, Boolean, Device) = GetFenrirexAuthenticatorDeviceInfo(authUser, tokens(TotalTOTP), transactionData)

                    _log.AddText($"User biometric required: {authUser.RequireBiometricSeed}, device info result: {deviceInfo.Item2}", True, "PinPhraseTransactionLogin")
                    _log.AddText($"deviceText: {deviceInfo.Item1}", True, "PinPhraseTransactionLogin")

                    ' Accepts when biometrics are not required, or when the matching seed was
                    ' derived with the biometric flag True. For example, with RequireBiometricSeed
                    ' True and a match found only on the non-biometric pass, Item2 is False, the
                    ' Else branch logs event 2957, and control falls through to the final
                    ' InvalidPIN return.
                    If authUser.RequireBiometricSeed = False OrElse deviceInfo.Item2 = True Then


                        _log.AddText($"Setting EmergencyOverrideEnabled = False", True, "PinPhraseTransactionLogin")
                        ' A successful MFA transaction login clears any emergency override on the
                        ' account.
                        authUser.EmergencyOverrideEnabled = False

                        _log.AddText($"Calling authUser.Save", True, "PinPhraseTransactionLogin")
                        'Record last used
                        deviceInfo.Item3.LastUsed = DateTime.Now
                        ' LastUsed is set and the device record updated before Save so that the
                        ' timestamp is persisted on both success returns below.
                        authUser.UpdateTokenHardware(deviceInfo.Item3)
                        authUser.Save()

                        'Test if the user needs to change his PIN at next login.
                        'This change occurs as a result of him logging in with an expired PIN
                        If authUser.PinPhraseAnswersMustChange Then
                            _log.AddText($"User must change answers at next login.", True, "PinPhraseTransactionLogin")
                            ' The user is saved before this check, so a RequireMIPChange result
                            ' still keeps the device timestamp and the cleared override.
                            EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated a transaction using Phrase with {deviceInfo.Item1} and the user must change their answers.", EventLogEntryType.Information, 1546, authUser.AccountSid, userEventData)
                            _log.AddText($"Saving user settings for PINphrase answers change required.", True, "PinPhraseTransactionLogin")
                            _log.AddText($"Returning: RequireMIPChange", True, "PinPhraseTransactionLogin")

                            Return LogonReturnCodes.RequireMIPChange
                        End If

                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated a transaction using Phrase with {deviceInfo.Item1}.", EventLogEntryType.Information, 1547, authUser.AccountSid, userEventData)

                        _log.AddText($"Saving user settings. Valid PINphrase transaction login.", True, "PinPhraseTransactionLogin")
                        _log.AddText($"Returning: Succeeded", True, "PinPhraseTransactionLogin")

                        Return LogonReturnCodes.Succeeded
                    Else
                        ' Only a warning is written here; nothing is returned, so execution
                        ' reaches the InvalidPIN return after the outer If.
                        If authUser.RequireBiometricSeed = True AndAlso deviceInfo.Item2 = False Then
                            EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Phrase but biometrics was not enabled on the device.", EventLogEntryType.Warning, 2957, authUser.AccountSid, userEventData)
                        End If
                    End If

                Else
                    _log.AddText($"User failed PINphrase MFA with transaction verification attempt.", True, "PinPhraseTransactionLogin")
                    ' Unlike the success events, this entry is written without the realm event
                    ' data.
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate transaction for using Phrase for the user {authUser}.{vbNewLine}Invalid Phrase transaction Passcode was supplied.", EventLogEntryType.Warning, 2530, authUser.AccountSid)
                    _log.AddText($"Returning: InvalidPIN", True, "PinPhraseTransactionLogin")
                    Return LogonReturnCodes.InvalidPIN

                End If

            End If

            ' Reached when phrase 2FA is disabled for the user or when the biometric requirement
            ' was not met.
            _log.AddText($"User failed PINphrase transaction login. Return InvalidPIN.", True, "PinPhraseTransactionLogin")
            Return LogonReturnCodes.InvalidPIN

        Catch ex As Exception
            ' Catches anything thrown in the body, including failures in device lookup, Save or
            ' the engine, and reports it as an account error, not a wrong passcode.
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating Phrase transaction for user {authUser}.{vbNewLine}{ex.Message}", EventLogEntryType.Error, 3519)
            _log.AddText($"An unexpected error occurred authenticating PINphrase transaction for user. {ex}", True, "PinPhraseTransactionLogin")
            _log.AddText($"Returning: AccountRelatedErrors", True, "PinPhraseTransactionLogin")
            Return LogonReturnCodes.AccountRelatedErrors

        End Try

    End Function

    'MFA
    Private Function PinGridTransactionLogin(ByRef authUser As User, passcode As String, transactionData As String) As LogonReturnCodes

        ' Same flow as PinPhraseTransactionLogin, with the grid engine validating the passcode
        ' against the user's matrix size, MIP, salt and the global hash level. TotalTOTP indexes
        ' the matching transaction seed and KETokenResult is only logged.
        Dim TotalTOTP As Integer
        Dim KETokenResult As Integer
        Dim TokenPrefix As Integer
        Dim valid As Boolean

        _log.AddHeader2("PinGrid_TransactionLogin")

        _log.AddText($"Evaluating Login. Received Values     Accountname {authUser.AccountName}", True, "PinGridTransactionLogin")
        _log.AddText($"Evaluating Login.                     Passcode {Logfile.FormatPassword(passcode)}", True, "PinGridTransactionLogin")
        _log.AddText($"Evaluating Login.                     transactionData {transactionData}", True, "PinGridTransactionLogin")

        Dim userEventData As New EventData()
        userEventData.AddDomain(authUser.Realm)

        Try

            _log.AddText($"Evaluating PinGrid_TransactionLogin. Core and User settings populated.", True, "PinGridTransactionLogin")

            If authUser.PinGridEnable2FA Then
                'Check PinGrid 2FA
                _log.AddText($"Start of MFA eval.", True, "PinGridTransactionLogin")

                ' Nothing here means the user has no grid device seeds; the inner Try below only
                ' logs that case.
                Dim tokens As Byte()() = authUser.GetTokenSeeds(ApplicationProviderLibraries.PinGrid)

                Try

                    _log.AddText($"Mobile device count: {tokens.Length}", True, "PinGridTransactionLogin")

                Catch ex As Exception

                    _log.AddText($"No mobile devices set for the user.", True, "PinGridTransactionLogin")

                End Try


                'Modify tokens for transaction
                _log.AddText($"Validating soft tokens.", True, "PinGridTransactionLogin")

                If tokens Is Nothing Then
                    'Assume the user has not logged in with his token previously, such that his token data is still null

                    _log.AddText($"GetTokens are empty so return Invalid PIN", True, "PinGridTransactionLogin")
                    _log.AddText($"Returning: InvalidPIN", True, "PinGridTransactionLogin")
                    Return LogonReturnCodes.InvalidPIN

                End If

                ' Rewrites every seed into its transaction form in place, indexed by TokenPrefix,
                ' before validation.
                For Each tokenSeed As Byte() In tokens
                    tokens(TokenPrefix) = AbstractEngine.GetTransactionSeed(tokenSeed, transactionData)
                    TokenPrefix += 1
                Next

                ' The engine sees only transaction-derived seeds, so the grid code must have been
                ' produced for this exact transactionData.
                valid = Fenrirex.PinGrid.Engine.ValidatePasscode(authUser.PinGridMatrixNumberOfSquares, authUser.PinGridMIP, passcode, authUser.PinGridLastLogins, _globalSettings.ToleranceLevel, _globalSettings.TolerancePeriod, tokens, authUser.UserSalt, _globalSettings.PinGridHASHLevel, "", 0, KETokenResult, TotalTOTP, _log)

                If valid = True Then
                    _log.AddText($"Passcode is valid using mobile device Multi-Factor token and transaction.", True, "PinGridTransactionLogin")
                    _log.AddText($"validTimeOffset: {KETokenResult}", True, "PinGridTransactionLogin")
                    _log.AddText($"validTokenPosition: {TotalTOTP}", True, "PinGridTransactionLogin")

                    'Find device used
                    Dim deviceInfo As (String, Boolean, Device) = GetFenrirexAuthenticatorDeviceInfo(authUser, tokens(TotalTOTP), transactionData)

                    _log.AddText($"User biometric required: {authUser.RequireBiometricSeed}, device info result: {deviceInfo.Item2}", True, "PinGridTransactionLogin")
                    _log.AddText($"deviceText: {deviceInfo.Item1}", True, "PinGridTransactionLogin")

                    ' Accepts when biometrics are not required or the matching seed came from the
                    ' biometric variant; otherwise control reaches the warning branch and then the
                    ' trailing InvalidPIN.
                    If authUser.RequireBiometricSeed = False OrElse deviceInfo.Item2 = True Then


                        _log.AddText($"Setting EmergencyOverrideEnabled = False", True, "PinGridTransactionLogin")
                        authUser.EmergencyOverrideEnabled = False

                        _log.AddText($"Calling authUser.Save", True, "PinGridTransactionLogin")
                        'Record last used
                        deviceInfo.Item3.LastUsed = DateTime.Now
                        authUser.UpdateTokenHardware(deviceInfo.Item3)
                        ' Saving here, before the expiry check, means the device timestamp and
                        ' cleared override persist even when a pattern change is demanded.
                        authUser.Save()

                        'Test if the user needs to change his PIN at next login or if the PINgrid has expired
                        'This change occurs as a result of him logging in with an expired PIN
                        If authUser.PinGridMIPMustChange = True Or DateTime.Now > authUser.PinGridMIPExpiryDate Then
                            _log.AddText($"User must change pattern at next login.", True, "PinGridTransactionLogin")
                            EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated a transaction using Grid with {deviceInfo.Item1} and the user must change their pattern.", EventLogEntryType.Information, 1523, authUser.AccountSid, userEventData)
                            _log.AddText($"Saving user settings for PINgrid MIP change required.", True, "PinGridTransactionLogin")
                            _log.AddText($"Returning: RequireMIPChange", True, "PinGridTransactionLogin")

                            Return LogonReturnCodes.RequireMIPChange
                        End If

                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated a transaction using Grid with {deviceInfo.Item1}.", EventLogEntryType.Information, 1524, authUser.AccountSid, userEventData)

                        _log.AddText($"Saving user settings. Valid PINgrid transaction login.", True, "PinGridTransactionLogin")
                        _log.AddText($"Returning: Succeeded", True, "PinGridTransactionLogin")

                        Return LogonReturnCodes.Succeeded
                    Else
                        If authUser.RequireBiometricSeed = True AndAlso deviceInfo.Item2 = False Then
                            ' Only logs the biometric mismatch; the method then returns InvalidPIN
                            ' from the end of the Try block.
                            EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated a transaction using Grid but biometrics was not enabled on the device.", EventLogEntryType.Warning, 2953, authUser.AccountSid, userEventData)
                        End If
                    End If

                Else
                    _log.AddText($"User failed PINgrid MFA with transaction verification attempt.", True, "PinGridTransactionLogin")
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate transaction using Grid for the user {authUser}.{vbNewLine}Invalid Grid transaction Passcode was supplied.", EventLogEntryType.Warning, 2519, authUser.AccountSid)
                    Return LogonReturnCodes.InvalidPIN

                End If

            End If

            _log.AddText($"User failed PINgrid transaction login. Return InvalidPIN.", True, "PinGridTransactionLogin")
            ' Reached when grid 2FA is off for the user or the biometric requirement failed.
            Return LogonReturnCodes.InvalidPIN

        Catch ex As Exception
            ' Any exception in the body maps to AccountRelatedErrors after the error event and log
            ' entry are written.
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating Grid transaction for user {authUser}.{vbNewLine}{ex.Message}", EventLogEntryType.Error, 3513, authUser.AccountSid)
            _log.AddText($"An unexpected error occurred authenticating PINgrid transaction for user. {ex}", True, "PinGridTransactionLogin")
            _log.AddText($"Returning: AccountRelatedErrors", True, "PinGridTransactionLogin")
            Return LogonReturnCodes.AccountRelatedErrors

        End Try

    End Function

    'Local Only
    Private Sub PreSendTokens(product As ApplicationProviderLibraries, ByRef tokenBuffer() As String, authUser As User, queue As QueueOptions, delivery As DeliveryMethods)

        ' Builds the message for the given product and, when the queue option is PreSend, tries to
        ' deliver it over the delivery argument. On successful delivery it returns the batch
        ' through tokenBuffer. The delivery argument chooses the channel; the product's own
        ' delivery setting only chooses which seed formats the message.
        _log.AddHeader2("PreSendToken")

        ' Starts as an empty string so that an unmatched delivery setting still leaves a string to
        ' format or send.
        Dim tokensSent As Boolean, messageBody As String = ""
        Dim templateName As String
        Dim tokenBatch As String()

        ' Assigning Nothing to a Boolean gives False, so nothing is sent unless a product branch
        ' sets the flag.
        tokensSent = Nothing
        tokenBatch = Nothing

        Dim challengeMessage As String

        Select Case product

            Case ApplicationProviderLibraries.PinPhrase

                _log.AddText("Sending PinPhrase pre-sent tokens", True, "PreSendTokens")

                ' The challenge is derived from the current time and the user's phrase login
                ' history; it also forms the single stored batch entry below.
                challengeMessage = Fenrirex.PinPhrase.Engine.GetMessage(DateTime.Now, authUser.PinPhraseLastLogins, _log)

                Select Case authUser.PinPhraseDelivery

                    Case DeliveryMethods.SMS
                        ' The challenge text is generated with the seed for the user's configured
                        ' phrase delivery channel; when that setting is neither SMS nor Email,
                        ' messageBody stays empty before formatting.
                        messageBody = PinPhrase.Engine.GenerateChallengeMessage(authUser.PinPhraseCodeLength, challengeMessage, authUser.GetDeliverySeed(DeliveryMethods.SMS), _globalSettings.PinPhraseQuestions, authUser.PinPhraseAnswers, _globalSettings.PinPhraseUseMultipleQuestionsPerLogin, _log)
                    Case DeliveryMethods.Email
                        messageBody = PinPhrase.Engine.GenerateChallengeMessage(authUser.PinPhraseCodeLength, challengeMessage, authUser.GetDeliverySeed(DeliveryMethods.Email), _globalSettings.PinPhraseQuestions, authUser.PinPhraseAnswers, _globalSettings.PinPhraseUseMultipleQuestionsPerLogin, _log)
                End Select

                'Possibly do nothing if the user does not have a delivery method

                messageBody = Fenrirex.PinPhrase.Engine.FormatPinPhraseChallengeMessage(authUser.PinPhraseCodeLength, _globalSettings.PinPhraseMessagePrefix & vbNewLine & "Phrase: Please enter the " & messageBody)

                ' The phrase batch is always one entry, the challenge followed by "-0"; for a
                ' challenge value C the stored token is "C-0".
                tokenBatch = New String() {challengeMessage & "-0"}
                'tokensSent refers to if a new batch of tokens has been sent

                If queue = QueueOptions.PreSend Then
                    tokensSent = True
                End If

            Case ApplicationProviderLibraries.PinPass
                _log.AddText("Start PINpass pre-sent tokens", True, "PreSendTokens")

                ' The PinPass message starts with the prefix and a header, and each generated
                ' token is appended below it on its own line.
                messageBody = $"{_globalSettings.PinPassMessagePrefix}{vbNewLine}Pass:{vbNewLine}{vbNewLine}"

                'Send token with pre-send option
                If queue = QueueOptions.PreSend Then
                    tokensSent = True
                End If

                ' With zero or fewer tokens per message no tokens are generated, and the body
                ' holds only the header.
                If authUser.PinPassTokensPerMessage > 0 Then
                    _log.AddText("Sending PINpass pre-sent tokens", True, "PreSendTokens")

                    'Generate the tokens for time based challenge key
                    tokenBatch = PinPass.Engine.GeneratePreSendTokens(authUser.PinPassTokensPerMessage, Timestep, _log)

                    'Evaluare if new batch of tokens allows for a new set to be sent
                    If (authUser.PinPassTokenBuffer IsNot Nothing And tokenBatch IsNot Nothing) Then
                        ' Any overlap with the buffer already held blocks the send. For example, a
                        ' buffer {"a","b"} and a new batch {"b","c"} share "b", so tokensSent
                        ' becomes False and the previous batch stays in force.
                        For Each _tokenBatch As String In tokenBatch
                            If authUser.PinPassTokenBuffer.Contains(_tokenBatch) Then
                                tokensSent = False
                            End If
                        Next
                    End If

                    'Send generated tokens if allowed
                    If tokenBatch Is Nothing Then
                        tokensSent = False
                    Else
                        ' Each time-based challenge key becomes a TOTP code of PinPassOTPLength
                        ' digits, computed from the seed for the user's delivery channel.
                        For Each _tokenbatchUsed As String In tokenBatch

                            _log.AddText($"Populating pinpass token buffer, Token={_tokenbatchUsed}", True, "PreSendTokens")


                            Select Case authUser.PinPassDelivery
                                Case DeliveryMethods.SMS
                                    ' Only the code goes into the message; the challenge key
                                    ' itself is what ends up in the stored batch.
                                    messageBody &= PinPass.Engine.GetTOTPToken(authUser.GetDeliverySeed(DeliveryMethods.SMS), _tokenbatchUsed, authUser.PinPassOTPLength, False) & vbNewLine
                                Case DeliveryMethods.Email
                                    messageBody &= PinPass.Engine.GetTOTPToken(authUser.GetDeliverySeed(DeliveryMethods.Email), _tokenbatchUsed, authUser.PinPassOTPLength, False) & vbNewLine

                            End Select
                        Next
                    End If
                End If

            Case ApplicationProviderLibraries.PinGrid
                ' Stays Nothing when the grid delivery setting is neither SMS nor Email.
                Dim messageTokenGrid As String = Nothing

                'Grid
                _log.AddText("Sending PinGrid pre-sent token", True, "PreSendTokens")

                'Generate the tokens for time based challenge key
                challengeMessage = Fenrirex.PinGrid.Engine.GetMessage(DateTime.Now, authUser.PinGridLastLogins, _log)

                Select Case authUser.PinGridDelivery
                    Case DeliveryMethods.SMS
                        ' Builds the grid content from the matrix size, the challenge and the seed
                        ' for the user's grid delivery channel.
                        messageTokenGrid = PinGrid.Engine.GenerateCAP(authUser.PinGridMatrixNumberOfSquares, challengeMessage, authUser.GetDeliverySeed(DeliveryMethods.SMS), _log)
                    Case DeliveryMethods.Email
                        messageTokenGrid = PinGrid.Engine.GenerateCAP(authUser.PinGridMatrixNumberOfSquares, challengeMessage, authUser.GetDeliverySeed(DeliveryMethods.Email), _log)
                End Select

                'generate as text
                'Generate image of PIN grid
                Try
                    ' An HTML matrix is used only when the global setting is on and the user's
                    ' grid delivery is email; every other case gets a text matrix.
                    If _globalSettings.PinGridMatrixHTMLEmail And authUser.PinGridDelivery = DeliveryMethods.Email Then
                        messageBody = PinGrid.GridGraphics.GetHTMLMatrix(messageTokenGrid, 35)
                    Else
                        messageBody = Fenrirex.PinGrid.GridGraphics.GenerateTextBasedMatrix(messageTokenGrid)
                    End If

                Catch ex As Exception
                    'if binary mode failed at least current token could work.
                End Try

                ' Even if building the matrix failed above, the batch and the PreSend flag are
                ' still set, so a send is attempted with whatever messageBody holds.
                tokenBatch = New String() {challengeMessage & "-0"}
                'tokensSent refers to if a new batch of tokens has been sent

                If queue = QueueOptions.PreSend Then
                    tokensSent = True
                End If

        End Select

        'Actually send token if flag is marked as true.
        If tokensSent Then

            _log.AddText("Sending new batch of tokens.", True, "PreSendTokens")

            'Send token with pre-send option


            Select Case delivery
                Case DeliveryMethods.Email

                    ' The normalised product name serves as the email template name.
                    templateName = Common.NormaliseProductName(product)

                    _log.AddText("Delivering message via eMail.", True, "PreSendTokens")

                    ' On success the batch goes back to the caller through tokenBuffer and the Sub
                    ' ends. Unlike the SMS path, the user is not saved here.
                    If Common.PerformMessageDelivery(product, delivery, _globalSettings, authUser.MailAddress, templateName, messageBody, _log) Then

                        _log.AddText("Message succesfully delivered via eMail.", True, "PreSendTokens")
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"{Common.NormaliseProductName(product)} token successfully delivered to {authUser.AccountName} via Email.", EventLogEntryType.Information, 1518, authUser.AccountSid)
                        tokenBuffer = tokenBatch
                        Exit Sub

                    Else

                        ' On failure tokenBuffer is left as the caller passed it.
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"{Common.NormaliseProductName(product)} token failed to deliver to {authUser.AccountName} via Email.", EventLogEntryType.Warning, 2512, authUser.AccountSid)
                        _log.AddText("Message delivery via eMail failed.", True, "PreSendTokens")

                    End If


                Case DeliveryMethods.SMS

                    _log.AddText("Delivering message via SMS", True, "PreSendTokens")

                    ' Besides picking the SMS header, each case hands the batch to the caller
                    ' through tokenBuffer before the send is attempted, so the caller's buffer
                    ' changes even if delivery fails.
                    Dim messageHeader As String = Nothing
                    Select Case product
                        Case ApplicationProviderLibraries.PinPass
                            messageHeader = "PINpass"
                            tokenBuffer = tokenBatch
                        Case ApplicationProviderLibraries.PinPhrase
                            messageHeader = "PINphrase"
                            tokenBuffer = tokenBatch
                        Case ApplicationProviderLibraries.PinGrid
                            messageHeader = "PINgrid"
                            tokenBuffer = tokenBatch
                    End Select

                    'Expire old SMS
                    'Flush out the SMS Retry Queue so that only current SMS requests are counted and others are removed as they have expired
                    'due to Twillio rate limiting.
                    'In the case of Twilio, this expiration time would normally be 1 minute but as the retry queue is checked before the previous token is
                    'flushed from authUser.PinPhraseTokenBuffer, then we allow for two minutes instead.

                    If Common.TokenSendLimitAvailable(authUser.SMSRetryQueue, _globalSettings.SMSSendLimit, delivery) AndAlso Common.PerformMessageDelivery(product, DeliveryMethods.SMS, _globalSettings, authUser.MobileNumber, messageHeader, messageBody, _log) = True Then

                        _log.AddText("Message succesfully delivered via SMS.", True, "PreSendTokens")
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"{Common.NormaliseProductName(product)} token successfully delivered to {authUser.AccountName} via SMS.", EventLogEntryType.Information, 1519)

                        ' After a successful SMS, the batch is also kept in the user's buffer for
                        ' that product, and this is what the PinPass overlap check compares
                        ' against next time.
                        Select Case product
                            Case ApplicationProviderLibraries.PinPass
                                authUser.PinPassTokenBuffer = tokenBatch
                            Case ApplicationProviderLibraries.PinPhrase
                                authUser.PinPhraseTokenBuffer = tokenBatch
                            Case ApplicationProviderLibraries.PinGrid
                                authUser.PinGridTokenBuffer = tokenBatch
                        End Select

                        'Set last time SMS was sent
                        authUser.SMSRetryQueue = Common.AddDateToSMSQueue(authUser.SMSRetryQueue)

                        _log.AddText("Calling authUser.Save", True, "PreSendTokens")
                        authUser.Save()
                        Exit Sub
                    Else
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"{Common.NormaliseProductName(product)} token failed to deliver to {authUser.AccountName} via SMS.", EventLogEntryType.Warning, 2513)
                        _log.AddText("Message delivery via SMS failed.", True, "PreSendTokens")
                    End If

            End Select

        End If

    End Sub
    'Local Only
    Private Function GetYubiKeyAuthenticatorDevice(authUser As User, yubiKey As YubiKeyStorage) As Device

        ' Returns the first enabled YubiKey device whose DeviceId equals the key's public ID, or
        ' Nothing. A device with a matching ID that is disabled or of another type is skipped.
        _log.AddHeader2("GetYubiKeyAuthenticatorDevice")

        For Each userDevice As Device In authUser.Devices
            _log.AddText($"device.DeviceId : {userDevice.DeviceId}", True, "GetYubiKeyAuthenticatorDevice")
            _log.AddText($"device.Enabled : {userDevice.Enabled}", True, "GetYubiKeyAuthenticatorDevice")
            _log.AddText($"device.DeviceType :  {userDevice.DeviceType}", True, "GetYubiKeyAuthenticatorDevice")

            _log.AddText($"yubiKey.PublicId : {yubiKey.PublicId}", True, "GetYubiKeyAuthenticatorDevice")

            If userDevice.Enabled = True AndAlso userDevice.DeviceType = DeviceTypes.Yubikey AndAlso userDevice.DeviceId = yubiKey.PublicId Then
                _log.AddText($"Found device: {yubiKey}", True, "GetYubiKeyAuthenticatorDevice")

                Return userDevice
            End If
        Next
        _log.AddText("Device not found, returning Nothing", True, "GetYubiKeyAuthenticatorDevice")
        Return Nothing

    End Function
    'Local Only
    Private Function GetFenrirexAuthenticatorDeviceInfo(ByRef authUser As User, deviceSeedUsed As Byte(), Optional transactionData As String = "") As (String, Boolean, Device)

        ' Both biometric variants are tried for each device, True first, so the returned flag
        ' tells which seed variant matched.
        Dim biometricOptions As New List(Of Boolean)
        biometricOptions.Add(True)
        biometricOptions.Add(False)

        _log.AddHeader2("GetFenrirexAuthenticatorDeviceInfo")

        ' Only enabled devices whose type carries a seed are considered; the first match ends the
        ' search.
        For Each userDevice As Device In authUser.Devices

            If userDevice.Enabled = True AndAlso Token.TokenTypeHasSeed(userDevice.DeviceType) Then

                For Each biometric As Boolean In biometricOptions

                    ' Without transaction data the raw seed is compared. With it, the seed is
                    ' turned into a transaction seed in the same way as the login methods, so it
                    ' can equal the rewritten token they pass in.
                    If String.IsNullOrEmpty(transactionData) Then
                        ' Token.GetSeed is given the device type, device ID, biometric flag and
                        ' remote seed, so each device yields a different seed for each biometric
                        ' variant.
                        If Common.IsArraySame(Token.GetSeed(userDevice.DeviceType, userDevice.DeviceId, biometric, userDevice.RemoteSeed), deviceSeedUsed) Then
                            Return ($"Fenrirex Authenticator App running on a {Device.DeviceTypeToString(userDevice.DeviceType)} device with the Device ID ({userDevice.DeviceId})", biometric, userDevice)
                        ElseIf Common.IsArraySame(Token.GetSeed(userDevice.DeviceType, userDevice.DeviceId, biometric, userDevice.RemoteSeed), deviceSeedUsed) Then
                            Return ($"Fenrirex Authenticator App running on a {Device.DeviceTypeToString(userDevice.DeviceType)} device with the Device ID ({userDevice.DeviceId}) and a Remote Seed", biometric, userDevice)
                        End If
                    Else
                        ' For example, the transaction login passes the result of
                        ' GetTransactionSeed(seed, T) for transaction data T, so only the device
                        ' and flag that produced that seed compare equal here.
                        If Common.IsArraySame(AbstractEngine.GetTransactionSeed(Token.GetSeed(userDevice.DeviceType, userDevice.DeviceId, biometric, userDevice.RemoteSeed), transactionData), deviceSeedUsed) Then
                            'Note if we use Token.GetPushSeed rather then Token.GetSeed it ultimately boils down to GetSeed so we leave as is for code maintenance.
                            'Use In-App Push MIP
                            Return ($"Fenrirex Authenticator App running on a {Device.DeviceTypeToString(userDevice.DeviceType)} device with the Device ID ({userDevice.DeviceId}) and the transaction data ({transactionData})", biometric, userDevice)
                        ElseIf Common.IsArraySame(AbstractEngine.GetTransactionSeed(Token.GetSeed(userDevice.DeviceType, userDevice.DeviceId, biometric, userDevice.RemoteSeed), transactionData), deviceSeedUsed) Then
                            'Use legacy device MIP
                            Return ($"Fenrirex Authenticator App running on a {Device.DeviceTypeToString(userDevice.DeviceType)} device with the Device ID ({userDevice.DeviceId}), the transaction data ({transactionData}) and a Remote Seed", biometric, userDevice)
                        End If
                    End If

                Next
            End If
        Next

        ' When nothing matches, the description is "(no device)", the biometric flag is False and
        ' the device is Nothing.
        _log.AddText($"Returning: '(no device)', False", True, "GetFenrirexAuthenticatorDeviceInfo")
        Return ("(no device)", False, Nothing)

    End Function
    'Local Only
    Private Function GetPushDeviceInfo(ByRef authUser As User, deviceSeedUsed As Byte(), Optional transactionData As String = "") As (Boolean, Device)

        ' The request behaviour is tried before the legacy TOTP behaviour for each device, so the
        ' first form that matches decides the result.
        Dim pushOptions As New List(Of PushTokenTypes)
        pushOptions.Add(PushTokenTypes.FenriRexPushRequestBehavior)
        pushOptions.Add(PushTokenTypes.LegacyPushTOTPBehavior)

        _log.AddHeader2("GetPushDeviceInfo")

        For Each userDevice As Device In authUser.Devices

            If userDevice.Enabled = True AndAlso Token.TokenTypeHasSeed(userDevice.DeviceType) Then

                For Each pushType As PushTokenTypes In pushOptions
                    'pushType refers to which version of the PushToken v4 MIP generation we are evaluating for this device
                    Dim signatureseedCheck = Token.GetPushSeed(pushType, userDevice.DeviceId, userDevice.RemoteSeed)

                    ' With transaction data the push seed is bound to it, in the same way as the
                    ' authenticator seeds, before comparison.
                    If Not String.IsNullOrEmpty(transactionData) Then
                        signatureseedCheck = AbstractEngine.GetTransactionSeed(signatureseedCheck, transactionData)
                    End If


                    If Common.IsArraySame(signatureseedCheck, deviceSeedUsed) Then
                        ' The Boolean is True only for a request-behaviour match; a legacy match
                        ' returns False with the device, so callers have to check whether the
                        ' Device is Nothing to tell a legacy match from no match.
                        Return (pushType = PushTokenTypes.FenriRexPushRequestBehavior, userDevice)
                    End If

                Next
            End If
        Next

        _log.AddText("Returning: ('no device', false, null", True, "GetPushDeviceInfo")
        ' When no enabled seeded device produces the seed, the result is False with no device.
        Return (False, Nothing)

    End Function

#End Region
End Class
