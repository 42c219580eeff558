' Verifies users and sends their tokens: it checks one-time codes against a stored database,
' checks passcodes or transaction responses against the user's enabled providers, builds pre-send
' token messages and pushes real-time tokens. VerifyTransaction is the main path. It runs an
' optional licence check, then account validation through ValidateUser, then an emergency-code
' shortcut, then walks the priority-ordered provider lists until a provider reports Succeeded or
' RequireMIPChange. A failure records a bad login, may trigger PreSendTokens for providers on a
' pre-send queue, and ends by saving the user. SendPresendToken and Send2FARealTimeToken both turn
' a seed and a challenge or timestamp into a message through the engine calls, and both hand
' delivery to Common. The state shared across these methods is _log, _globalSettings,
' _checkLicence and the two provider priority lists, which this code only reads.
Partial Public Class Authenticate

    ''' <summary>
    ''' Passed to the PinPass engine as the time step when SendPresendToken generates a batch of
    ''' pre-send tokens; the real-time path in Send2FARealTimeToken uses the engine's
    ''' DefaultTimeStep instead.
    ''' </summary>
    Private Const Timestep As Integer = 60

#Region " Verify one time code "

    ''' <summary>
    ''' Checks a code against the one-time code store named "AD Password Reset", which is loaded on
    ''' each call and disposed by the Using block before the result is logged. Only two results come
    ''' back: Succeeded when CheckOneTimeCode accepts the user and code, otherwise InvalidPIN. This
    ''' path does no licence check, account validation, bad-login recording or save.
    ''' </summary>
    Public Function VerifyOneTimeCode(authUser As User, code As String) As LogonReturnCodes

        _log.AddHeader1("VerifyOneTimeCode")
        _log.AddText("Received Values           accountName: " & authUser.AccountName, True, "VerifyOneTimeCode")
        _log.AddText("                                 code: " & code, True, "VerifyOneTimeCode")

        Dim returnCode As LogonReturnCodes

        Using poDB As New OneTimeCodeDatabase("AD Password Reset", _log)
            poDB.Load()
            If poDB.CheckOneTimeCode(authUser, code) Then
                returnCode = LogonReturnCodes.Succeeded
            Else
                returnCode = LogonReturnCodes.InvalidPIN
            End If
        End Using

        _log.AddText("Returning: " & returnCode, True, "VerifyOneTimeCode")

        Return returnCode

    End Function

#End Region

#Region " Verify Transaction "

    ''' <summary>
    ''' Verifies a passcode, or a response to transactionData, and returns the result together with
    ''' the provider that accepted it; every failure and every early return pairs its code with
    ''' ApplicationProviderLibraries.None. The steps run in a fixed order: PSM-only refusal, licence
    ''' check, AD passthrough for unknown users, seed check, account validation, emergency code,
    ''' provider loop, then bad-login recording, pre-send refresh and save.
    ''' </summary>
    Public Function VerifyTransaction(authUser As User, passcode As String, transactionData As String) As (LogonReturnCodes, ApplicationProviderLibraries)

        ' Declared without a value, so it is False unless one of the PinGrid, PinPhrase or PinPass
        ' login calls it is handed to changes it; it decides the pre-send refresh after the loops.
        Dim bSendPreSendTokens As Boolean

        _log.AddHeader1("VerifyTransaction")
        _log.AddText("Received Values           accountName: " & authUser.AccountName, True, "VerifyTransaction")
        _log.AddText("                             passcode: " & Logfile.FormatPassword(passcode, ""), True, "VerifyTransaction")
        _log.AddText("                      transactionData: " & transactionData, True, "VerifyTransaction")

        Dim returnCode As LogonReturnCodes

        'PSM-Only-account is not allowed to verify a verification request
        If authUser.PsmOnly Then
            ' A PSM-only account goes straight to the final return with InvalidAccount, with no
            ' licence check, no bad-login record and no save.
            returnCode = LogonReturnCodes.InvalidAccount
        Else

            Dim eventData As EventData

            Try

                ' When _checkLicence is off, the licence service is not called at all. When it is
                ' on, an invalid licence and any exception from the check both end the request
                ' with ServiceNotAvailable before the user's credentials are examined.
                If Not _checkLicence Then
                    _log.AddText("Skipping licence check.", True, "VerifyTransaction")
                Else
                    _log.AddText("Checking for valid licence information.", True, "VerifyTransaction")
                    ' Using disposes the channel from Singleton even when the Return inside the
                    ' block leaves early.
                    Using Client = Singleton.Instance().GetWindowsServiceLicenceChannel()
                        If Client.Proxy.IsLicenceValid(LicenceProducts.Mfa) Then
                            _log.AddText("Licence information is valid for use.", True, "VerifyTransaction")
                        Else
                            'Possibly a service was not running to perform the check.
                            EventLog.WriteEntry(EventLogs.FenrirexCore, $"Unable to authenticate user {authUser.AccountName}.{vbCrLf}The licence is invalid or the number of users has been exceeded.", EventLogEntryType.Error, 3762, authUser.AccountSid)
                            _log.AddText($"Unable to authenticate user {authUser.AccountName}.{vbCrLf}The licence is invalid or the number of users has been exceeded.", True, "VerifyTransaction")
                            Return (LogonReturnCodes.ServiceNotAvailable, ApplicationProviderLibraries.None)

                        End If

                    End Using

                End If

            Catch ex As Exception
                _log.AddText("An unexpected error occurred checking licence. " & ex.ToString, True, "VerifyTransaction")
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate user {authUser.AccountName}.{vbCrLf}{vbCrLf}Unexpected error checking licence. Please make sure the {EventLogs.FenrirexServerService} is running.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3763, authUser.AccountSid)
                ' Any exception in the check, including failure to obtain the channel, becomes
                ' ServiceNotAvailable instead of propagating to the caller.
                Return (LogonReturnCodes.ServiceNotAvailable, ApplicationProviderLibraries.None)

            End Try

            ' A user not found locally who sends no transactionData is checked by ValidateUser
            ' with the raw passcode, which goes to AD passthrough. That result is returned as is,
            ' with no bad-login record and no save.
            If String.IsNullOrEmpty(transactionData) AndAlso Not authUser.Exists Then
                'Continue assuming Non PINgrid validation
                _log.AddText("Validating user for standard operation. Testing validation Passthrough and other valid user information.", True, "VerifyTransaction")
                returnCode = ValidateUser(authUser, passcode)
                _log.AddText("ReturnCode: " & returnCode, True, "VerifyTransaction")
                If returnCode = LogonReturnCodes.Succeeded Then
                    _log.AddText("Returning: Succeeded", True, "VerifyTransaction")
                    Return (LogonReturnCodes.Succeeded, ApplicationProviderLibraries.None)
                Else
                    _log.AddText("Failed to authenticate user " & authUser.AccountName & ". Check event log for details.", True, "VerifyTransaction")
                    _log.AddText("Returning: " & returnCode, True, "VerifyTransaction")
                    Return (returnCode, ApplicationProviderLibraries.None)
                End If
            End If

            ' eventData carries the user's realm into the warning events below and into
            ' RecordBadLogin.
            eventData = New EventData()
            eventData.AddDomain(authUser.Realm)

            ' An empty UserSeed ends the request here with AccountRelatedErrors, before account
            ' validation runs.
            If String.IsNullOrEmpty(authUser.UserSeed) Then
                _log.AddText("Failed to authenticate user " & authUser.AccountName & ". User seed is nothing.", True, "VerifyTransaction")
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate user {authUser.AccountName}{vbCrLf}Invalid user account.", EventLogEntryType.Warning, 2514, authUser.AccountSid, eventData)
                _log.AddText("Returning: AccountRelatedErrors", True, "VerifyTransaction")
                Return (LogonReturnCodes.AccountRelatedErrors, ApplicationProviderLibraries.None)
            End If

            _log.AddText("Calling Validating user", True, "VerifyTransaction")
            ' Because the passcode is empty, ValidateUser never tries AD passthrough here: a
            ' non-existent account gets InvalidAccount, and an existing one is checked for enabled
            ' state, validity window, logon hours and lockout.
            returnCode = ValidateUser(authUser, "")
            _log.AddText($"ValidateUser complete. ReturnCode: {returnCode}", True, "VerifyTransaction")

            If returnCode = LogonReturnCodes.Succeeded Then
                'Check for emergency code
                If String.IsNullOrEmpty(transactionData) AndAlso authUser.EmergencyOverrideEnabled AndAlso authUser.AuthenticateEmergencyAccess(passcode) Then
                    _log.AddText("User Emergency code has been received. Returning valid Login", True, "VerifyTransaction")
                    _log.AddText("Calling authUser.Save", True, "VerifyTransaction")
                    authUser.Save(False)
                    Return (LogonReturnCodes.Succeeded, ApplicationProviderLibraries.None)
                End If

                ' This is the default result when no enabled provider accepts the passcode. A
                ' disabled provider leaves returnCode untouched, so after each pass it holds
                ' either the last enabled provider's failure or this InvalidPIN.
                returnCode = LogonReturnCodes.InvalidPIN

                If String.IsNullOrEmpty(transactionData) Then

                    ' Providers are tried in the order of _priorityApplicationProviderValues, and
                    ' the first one returning Succeeded or RequireMIPChange wins. Example: with
                    ' the order PinGrid, PinPass and only PinPass enabled, PinGrid is skipped,
                    ' PinPassLogin fails and OathLogin succeeds, so the method returns (Succeeded,
                    ' PinPass).
                    For Each provider In _priorityApplicationProviderValues

                        Select Case provider

                            Case ApplicationProviderLibraries.PinGrid
                                If authUser.PinGridEnabled() Then returnCode = PinGridLogin(authUser, _globalSettings, passcode, bSendPreSendTokens, "")

                            Case ApplicationProviderLibraries.PinPhrase
                                If authUser.PinPhraseEnabled() Then returnCode = PinPhraseLogin(authUser, _globalSettings, passcode, bSendPreSendTokens, "")

                            Case ApplicationProviderLibraries.PinPass
                                If authUser.PinPassEnabled() Then
                                    returnCode = PinPassLogin(authUser, passcode, bSendPreSendTokens, "", False)
                                    ' Exit Select leaves only the Select, so a PinPass success
                                    ' skips the OathLogin fallback and is then returned by the
                                    ' check after the Select.
                                    If returnCode = LogonReturnCodes.Succeeded OrElse returnCode = LogonReturnCodes.RequireMIPChange Then
                                        Exit Select
                                    End If
                                    ' When PinPassLogin fails, the same passcode is tried as an
                                    ' OATH code, and that result replaces the PinPass one.
                                    returnCode = OathLogin(authUser, passcode, "", False)
                                End If

                            Case ApplicationProviderLibraries.YubiKeyOtp
                                If authUser.YubiKeyOtpEnabled() Then returnCode = YubiKeyLogin(authUser, passcode, "", False)

                            Case ApplicationProviderLibraries.Push
                                ' Push is tried only with a passcode of at least five characters.
                                ' And binds tighter than AndAlso, so a Nothing passcode makes the
                                ' left side False and Length is never read.
                                If authUser.PushEnabled() And passcode IsNot Nothing AndAlso passcode.Length >= 5 Then returnCode = PushLogin(authUser, passcode, "")

                        End Select

                        If returnCode = LogonReturnCodes.Succeeded Or (returnCode = LogonReturnCodes.RequireMIPChange) Then
                            _log.AddText("Login validation complete. ReturnCode: " & returnCode, True, "VerifyTransaction")
                            Return (returnCode, provider)
                        End If

                    Next

                Else

                    ' With transactionData the pre-send priority list is used instead, and only
                    ' PinGrid, PinPhrase and PinPass have transaction checks here; any other entry
                    ' in the list leaves returnCode unchanged.
                    For Each provider In _priorityPresendApplicationProviderValues

                        Select Case provider

                            Case ApplicationProviderLibraries.PinGrid
                                If authUser.PinGridEnabled() Then
                                    returnCode = PinGridTransactionLogin(authUser, passcode, transactionData)
                                End If

                            Case ApplicationProviderLibraries.PinPhrase
                                If authUser.PinPhraseEnabled() Then
                                    returnCode = PinPhraseTransactionLogin(authUser, passcode, transactionData)
                                End If

                            Case ApplicationProviderLibraries.PinPass
                                If authUser.PinPassEnabled() Then
                                    returnCode = PinPassTransactionLogin(authUser, passcode, transactionData)
                                End If

                        End Select

                        If returnCode = LogonReturnCodes.Succeeded Or (returnCode = LogonReturnCodes.RequireMIPChange) Then
                            _log.AddText("Transaction data validation complete. ReturnCode: " & returnCode, True, "VerifyTransaction")
                            Return (returnCode, provider)
                        End If

                    Next

                End If

                ' Reached only when account validation passed and every provider failed; the bad
                ' login is recorded with the realm in eventData, and the save below writes the
                ' account.
                _log.AddText("Recording bad login on user account.", True, "VerifyTransaction")
                authUser.RecordBadLogin(eventData)

            Else
                ' An account validation failure is logged as a warning but is not recorded as a
                ' bad login.
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate user {authUser}{vbCrLf}Account Validation prevented login.", EventLogEntryType.Warning, 2500, authUser.AccountSid, eventData)
                _log.AddText("Verify Transaction user validation complete. Account Validation prevented login.", True, "VerifyTransaction")

            End If

            'Resend pre-send keys
            If bSendPreSendTokens Then
                _log.AddText("Invalid VerifyTransaction login attempt. Determining whether or not to send pre-send tokens.", True, "VerifyTransaction")
                ' For each provider in the pre-send list, new keys go out only when the user's APL
                ' flags include that provider and its queue type is PreSend; that provider's own
                ' token buffer and delivery method are passed to PreSendTokens.
                For Each priority In _priorityPresendApplicationProviderValues
                    Select Case priority
                        Case ApplicationProviderLibraries.PinGrid
                            'Regenerate pinGrid keys
                            If (authUser.APL And ApplicationProviderLibraries.PinGrid) = ApplicationProviderLibraries.PinGrid _
                                            And authUser.PinGridQueueType = QueueOptions.PreSend Then
                                _log.AddText("PinGrid user receives pre-sent key so sending keys now.", True, "VerifyTransaction")
                                PreSendTokens(ApplicationProviderLibraries.PinGrid, authUser.PinGridTokenBuffer, authUser, authUser.PinGridQueueType, authUser.PinGridDelivery)
                            End If

                        Case ApplicationProviderLibraries.PinPhrase
                            If (authUser.APL And ApplicationProviderLibraries.PinPhrase) = ApplicationProviderLibraries.PinPhrase _
                                            And authUser.PinPhraseQueueType = QueueOptions.PreSend Then
                                _log.AddText("PINPhrase user receives pre-sent key so sending keys now.", True, "VerifyTransaction")
                                PreSendTokens(ApplicationProviderLibraries.PinPhrase, authUser.PinPhraseTokenBuffer, authUser, authUser.PinPhraseQueueType, authUser.PinPhraseDelivery)
                            End If

                        Case ApplicationProviderLibraries.PinPass
                            If (authUser.APL And ApplicationProviderLibraries.PinPass) = ApplicationProviderLibraries.PinPass _
                                And authUser.PinPassQueueType = QueueOptions.PreSend Then
                                _log.AddText("PINPass user receives pre-sent key so sending keys now.", True, "VerifyTransaction")
                                PreSendTokens(ApplicationProviderLibraries.PinPass, authUser.PinPassTokenBuffer, authUser, authUser.PinPassQueueType, authUser.PinPassDelivery)
                            End If

                    End Select
                Next
            End If

            ' The save runs after both failure paths. A save error is only logged, so the caller
            ' still receives the authentication result.
            Try
                _log.AddText("Saving user account Bad login status.", True, "VerifyTransaction")
                authUser.Save(False)
            Catch ex As Exception
                _log.AddText("Error Saving user account Bad login status. " & ex.ToString(), True, "VerifyTransaction")
            End Try

        End If

        _log.AddText("ReturnCode: " & returnCode, True, "VerifyTransaction")

        ' Every path that reaches here is a failure or a PSM-only refusal, so the provider part is
        ' None.
        Return (returnCode, ApplicationProviderLibraries.None)

    End Function

#End Region

#Region " Pre-send tokens "

    ''' <summary>
    ''' Builds a pre-send message for one product, delivers it by SMS or email, and after a
    ''' successful delivery replaces tokenBuffer with the newly generated buffer. Whether anything
    ''' is sent depends on bSendKeys, which each product decides from the buffer it was given. A
    ''' product or delivery method not handled here sends nothing. SMSRetryQueue is read for the SMS
    ''' send limit and extended only after a delivered SMS.
    ''' </summary>
    Public Function SendPresendToken(product As ApplicationProviderLibraries, ByRef tokenBuffer As String(), lastLogins As String(), tokensPerMessage As Integer, codeLength As Integer, seed As Byte(), ByRef SMSRetryQueue As DateTime(), delivery As DeliveryMethods, toAddress As String, PinPhraseAnswers As String(), log As Logfile) As String()

        _log.AddHeader1("SendPresendToken")
        Dim bSendKeys As Boolean
        Dim message As String
        Dim subjectMessage As String = ""
        Dim challenges As String
        Dim newTokenBuffer As String()

        ' A product not matched below keeps bSendKeys False, so nothing is sent and tokenBuffer
        ' comes back unchanged.
        newTokenBuffer = Nothing
        message = ""

        Select Case product

            Case ApplicationProviderLibraries.PinPhrase

                _log.AddText("Sending PINphrase pre-sent tokens", True, "SendPresendToken")

                subjectMessage = "Phrase"

                'Generate Challenges to be used in IF
                challenges = Fenrirex.PinPhrase.Engine.GetMessage(DateTime.Now, lastLogins, log)
                ' SMS and Email build the same challenge text. Any other delivery leaves message
                ' empty, and the delivery Select further down sends nothing for it.
                Select Case delivery

                    Case DeliveryMethods.SMS

                        message = Fenrirex.PinPhrase.Engine.GenerateChallengeMessage(codeLength, challenges, seed, _globalSettings.PinPhraseQuestions, PinPhraseAnswers, _globalSettings.PinPhraseUseMultipleQuestionsPerLogin, log)

                    Case DeliveryMethods.Email

                        message = Fenrirex.PinPhrase.Engine.GenerateChallengeMessage(codeLength, challenges, seed, _globalSettings.PinPhraseQuestions, PinPhraseAnswers, _globalSettings.PinPhraseUseMultipleQuestionsPerLogin, log)

                End Select

                ' The configured prefix and the generated challenge text are wrapped by
                ' FormatPinPhraseChallengeMessage using codeLength.
                message = Fenrirex.PinPhrase.Engine.FormatPinPhraseChallengeMessage(codeLength, _globalSettings.PinPhraseMessagePrefix & vbCrLf & "Phrase: Please enter the " & message)

                'Prepare the Token buffer
                newTokenBuffer = New String(0) {}
                ' The buffer holds a single entry: the challenge string with the suffix "-0".
                newTokenBuffer(0) = challenges & "-0"

                'buffer and check for refresh of pre-send tokens
                If tokenBuffer Is Nothing Then
                    bSendKeys = True
                ElseIf tokenBuffer.Length = 0 Then
                    bSendKeys = True
                ElseIf Fenrirex.PinPhrase.Engine.LastPreSentKeyUsed(tokenBuffer) And Not tokenBuffer(0).Contains(challenges & "-0") Then
                    bSendKeys = True
                End If

            Case ApplicationProviderLibraries.PinPass

                _log.AddText("Sending PinPass pre-sent tokens", True, "SendPresendToken")
                message = _globalSettings.PinPassMessagePrefix & vbCrLf & "Pass:" & vbCrLf & vbCrLf
                subjectMessage = "One Time Code"
                ' PinPass starts from sending; the overlap check and a Nothing result below can
                ' cancel it.
                bSendKeys = True

                If tokensPerMessage > 0 Then

                    _log.AddText("Sending PINpass pre-sent tokens", True, "SendPresendToken")
                    ' Generates tokensPerMessage token inputs using Timestep; each input is turned
                    ' into a code when the message is built.
                    newTokenBuffer = Fenrirex.PinPass.Engine.GeneratePreSendTokens(tokensPerMessage, Timestep, _log)

                    'Ensure that tokens leading up to these have not been sent.
                    If tokenBuffer IsNot Nothing And newTokenBuffer IsNot Nothing Then
                        ' Any overlap with the stored buffer cancels the whole batch. Example: new
                        ' {a, b, c} against stored {x, c}: c is found, bSendKeys becomes False,
                        ' and the stored buffer is kept.
                        For Each str As String In newTokenBuffer
                            If tokenBuffer.Contains(str) Then
                                bSendKeys = False
                            End If
                        Next
                    End If

                    ' A Nothing result from the generator cancels the send, so tokenBuffer is
                    ' returned as given.
                    If newTokenBuffer Is Nothing Then
                        bSendKeys = False
                    Else
                        'build the message
                        For Each str As String In newTokenBuffer
                            _log.AddText("Populating PINpass token buffer", True, "SendPresendToken")
                            ' Each generated input becomes one code of length codeLength from
                            ' seed, one code per line of the message.
                            message &= Fenrirex.PinPass.Engine.GetTOTPToken(seed, str, codeLength, True) & vbCrLf
                        Next
                    End If
                End If

            Case ApplicationProviderLibraries.PinGrid

                _log.AddText("Sending PINgrid pre-sent token", True, "SendPresendToken")
                Dim matrix As String
                Dim timestamp As String
                subjectMessage = "Grid Pattern"

                'Generate Challenges to be used in IF
                timestamp = Fenrirex.PinGrid.Engine.GetMessage(DateTime.Now, lastLogins, _log)
                ' codeLength fills the same GenerateCAP argument that Send2FARealTimeToken fills
                ' with PinGridMatrixNumberOfSquares.
                matrix = Fenrirex.PinGrid.Engine.GenerateCAP(codeLength, timestamp, seed, _log)

                ' If rendering throws, message stays empty and the send decision below still runs.
                Try
                    If _globalSettings.PinGridMatrixHTMLEmail Then
                        message = Fenrirex.PinGrid.GridGraphics.GetHTMLMatrix(matrix, 35)
                    Else
                        message = Fenrirex.PinGrid.GridGraphics.GenerateTextBasedMatrix(matrix)
                    End If
                Catch ex As Exception
                    'Ignore output if unable to be determined.
                End Try

                'Prepare the Token buffer
                newTokenBuffer = New String(0) {}
                ' As with PinPhrase, the buffer holds one entry: the timestamp with the suffix
                ' "-0".
                newTokenBuffer(0) = timestamp & "-0"

                'buffer and check for refresh of pre-send tokens
                If tokenBuffer Is Nothing Then
                    bSendKeys = True
                ElseIf tokenBuffer.Length = 0 Then
                    bSendKeys = True
                ElseIf Fenrirex.PinGrid.Engine.LastPreSentKeyUsed(tokenBuffer) And Not tokenBuffer(0).Contains(timestamp & "-0") Then
                    bSendKeys = True
                End If

        End Select

        If bSendKeys Then
            _log.AddText("Sending new batch of tokens.", True, "SendPresendToken")
            Select Case delivery

                Case DeliveryMethods.SMS

                    _log.AddText("Delivering message via SMS", True, "SendPresendToken")
                    ' AndAlso puts the send-limit check first, so no SMS is attempted once the
                    ' limit in _globalSettings.SMSSendLimit is reached; a reached limit and a
                    ' failed delivery both lead to the same warning.
                    If Common.TokenSendLimitAvailable(SMSRetryQueue, _globalSettings.SMSSendLimit, delivery) AndAlso Common.PerformMessageDelivery(product, delivery, _globalSettings, toAddress, subjectMessage, message, _log) Then
                        _log.AddText("Message succesfully delivered via SMS.", True, "SendPresendToken")
                        EventLog.WriteEntry(EventLogs.FenrirexCore, Common.NormaliseProductName(product) & " tokens successfully sent via SMS to " & toAddress, EventLogEntryType.Information, 1515)

                        'assign the buffer
                        Select Case product
                            Case ApplicationProviderLibraries.PinPass
                                tokenBuffer = newTokenBuffer
                            Case ApplicationProviderLibraries.PinPhrase
                                tokenBuffer = newTokenBuffer
                            Case ApplicationProviderLibraries.PinGrid
                                tokenBuffer = newTokenBuffer
                        End Select

                        'Add a new date for this send to the SMS Array
                        SMSRetryQueue = Common.AddDateToSMSQueue(SMSRetryQueue)

                    Else
                        EventLog.WriteEntry(EventLogs.FenrirexCore, "Unable to delivery SMS to " & toAddress, EventLogEntryType.Warning, 2509)
                        _log.AddText("Message delivery via SMS failed.", True, "SendPresendToken")
                    End If

                Case DeliveryMethods.Email

                    _log.AddText("Delivering message via eMail.", True, "SendPresendToken")
                    ' Email has no send limit and leaves SMSRetryQueue untouched.
                    If Common.PerformMessageDelivery(product, delivery, _globalSettings, toAddress, subjectMessage, message, _log) Then
                        _log.AddText("Message succesfully delivered via eMail.", True, "SendPresendToken")
                        tokenBuffer = newTokenBuffer

                        EventLog.WriteEntry(EventLogs.FenrirexCore, Common.NormaliseProductName(product) & " tokens successfully sent via email to " & toAddress, EventLogEntryType.Information, 1514)
                    Else
                        EventLog.WriteEntry(EventLogs.FenrirexCore, "Unable to delivery Email to " & toAddress, EventLogEntryType.Warning, 2508)
                        _log.AddText("Message delivery via eMail failed.", True, "SendPresendToken")
                    End If

            End Select
        End If

        ' The returned array and the ByRef tokenBuffer hold the new buffer only after a successful
        ' delivery. In every other case both hold the buffer given.
        Return tokenBuffer

    End Function

#End Region

#Region " Validate user "

    ''' <summary>
    ''' For an existing user the passcode is ignored and the account checks decide the result. For a
    ''' user that does not exist, a non-empty passcode is checked by AD passthrough and an empty one
    ''' is rejected. Any failure for a missing user is InvalidAccount, never AccountBlocked or
    ''' AccountExpired.
    ''' </summary>
    Private Function ValidateUser(authUser As User, passcode As String) As LogonReturnCodes
        _log.AddHeader2("ValidateUser")
        _log.AddText("Received Values           accountName: " & authUser.AccountName, True, "ValidateUser")
        _log.AddText("                             passcode: " & Logfile.FormatPassword(passcode, ""), True, "ValidateUser")
        _log.AddText(String.Format("User exists: {0}", authUser.Exists), True, "ValidateUser")

        If authUser.Exists = False Then
            If String.IsNullOrEmpty(passcode) Then
                _log.AddText("Returning: InvalidAccount", True, "ValidateUser")
                Return LogonReturnCodes.InvalidAccount
            Else
                'receive the raw password so that it can be validated against AD.
                If authUser.AuthenticateADPassthrough(passcode) Then
                    _log.AddText("Returning: Succeeded", True, "ValidateUser")
                    Return LogonReturnCodes.Succeeded
                Else
                    _log.AddText("Returning: InvalidAccount", True, "ValidateUser")
                    Return LogonReturnCodes.InvalidAccount
                End If
            End If
        End If

        Return ValidateUser(authUser)
    End Function

    ''' <summary>
    ''' The checks run in a fixed order, and the first one that fails decides the code: disabled,
    ''' not yet valid, past ValidTo, outside logon hours, locked out. Only the ValidTo check gives
    ''' AccountExpired; every other check gives AccountBlocked.
    ''' </summary>
    Private Function ValidateUser(authUser As User) As LogonReturnCodes

        _log.AddHeader2("ValidateUser")
        _log.AddText("Received Values           accountName: " & authUser.AccountName, True, "ValidateUser")

        If Not authUser.Enabled Then
            _log.AddText("Enabled: " & authUser.Enabled.ToString, True, "ValidateUser")
            _log.AddText("Returning: AccountBlocked", True, "ValidateUser")
            Return LogonReturnCodes.AccountBlocked
        End If

        ' DateDiff counts hour boundaries against UtcNow. Example: with ValidFrom at 10:30, a
        ' current time of 10:10 gives 0 and passes, while 09:50 gives -1 and blocks, so access
        ' opens at the start of ValidFrom's hour.
        If DateDiff(DateInterval.Hour, authUser.ValidFrom, DateTime.UtcNow) < 0 Then
            _log.AddText("ValidFrom: " & authUser.ValidFrom.ToLongDateString, True, "ValidateUser")
            _log.AddText("Returning: AccountBlocked", True, "ValidateUser")
            Return LogonReturnCodes.AccountBlocked
        End If

        ' Day boundaries are counted, so the whole calendar day of ValidTo is allowed. Example:
        ' ValidTo at 14:00 and a current time of 23:00 the same day gives 0; any time on the next
        ' day gives 1, and the account is expired.
        If DateDiff(DateInterval.Day, authUser.ValidTo, DateTime.UtcNow) > 0 Then
            _log.AddText("ValidTo: " & authUser.ValidTo.ToLongDateString, True, "ValidateUser")
            _log.AddText("Returning: AccountExpired", True, "ValidateUser")
            Return LogonReturnCodes.AccountExpired
        End If

        If Not authUser.IsValidLogonHours() Then
            _log.AddText("IsValidLogonHours: " & authUser.IsValidLogonHours().ToString, True, "ValidateUser")
            _log.AddText("Returning: AccountBlocked", True, "ValidateUser")
            Return LogonReturnCodes.AccountBlocked
        End If

        If authUser.IsLockedOut Then
            _log.AddText("Account is locked out", True, "ValidateUser")
            _log.AddText("Returning: AccountBlocked", True, "ValidateUser")
            Return LogonReturnCodes.AccountBlocked
        End If

        _log.AddText("Returning: Succeeded", True, "ValidateUser")
        Return LogonReturnCodes.Succeeded

    End Function

#End Region

#Region " Send 2FA Tokens "

    ''' <summary>
    ''' Sends real-time tokens for one product or, with All, for every product in the user's APL
    ''' flags. A missing user, an empty seed or any account validation failure returns
    ''' InvalidAccount. A product the user does not have, or a value other than All, PinGrid,
    ''' PinPass or PinPhrase, returns AccountRelatedErrors. Once any product is selected the result
    ''' is Succeeded, whatever the sends did.
    ''' </summary>
    Public Function Send2FARealTimeToken(authUser As User, product As ApplicationProviderLibraries) As LogonReturnCodes

        Dim bPINGrid As Boolean
        Dim bPinPass As Boolean
        Dim bPinPhrase As Boolean
        Dim message As String = Nothing
        Dim subjectMessage As String = Nothing
        Dim grid As String

        If authUser Is Nothing OrElse String.IsNullOrEmpty(authUser.UserSeed) Then
            Return LogonReturnCodes.InvalidAccount
        End If

        If ValidateUser(authUser, "") <> LogonReturnCodes.Succeeded Then
            Return LogonReturnCodes.InvalidAccount
        End If

        ' APL is a set of flags: masking with one flag and comparing the result to that flag tests
        ' that flag alone. Example: with APL holding PinPass and PinGrid and product All, bPinPass
        ' and bPINGrid are set but bPinPhrase is not.
        If product = ApplicationProviderLibraries.All Then
            If (authUser.APL And ApplicationProviderLibraries.PinPass) = ApplicationProviderLibraries.PinPass Then bPinPass = True
            If (authUser.APL And ApplicationProviderLibraries.PinPhrase) = ApplicationProviderLibraries.PinPhrase Then bPinPhrase = True
            If (authUser.APL And ApplicationProviderLibraries.PinGrid) = ApplicationProviderLibraries.PinGrid Then bPINGrid = True
        Else
            Select Case product
                Case ApplicationProviderLibraries.PinGrid
                    If (authUser.APL And ApplicationProviderLibraries.PinGrid) = ApplicationProviderLibraries.PinGrid Then bPINGrid = True
                Case ApplicationProviderLibraries.PinPass
                    If (authUser.APL And ApplicationProviderLibraries.PinPass) = ApplicationProviderLibraries.PinPass Then bPinPass = True
                Case ApplicationProviderLibraries.PinPhrase
                    If (authUser.APL And ApplicationProviderLibraries.PinPhrase) = ApplicationProviderLibraries.PinPhrase Then bPinPhrase = True
            End Select
        End If

        If bPinPass = True Or bPinPhrase = True Or bPINGrid = True Then

            ' PinPass needs only a RealTime queue; PinPhrase and PinGrid below also need their
            ' Enable2FA flag.
            If authUser.PinPassQueueType = QueueOptions.RealTime And bPinPass Then
                Select Case authUser.PinPassDelivery
                    Case DeliveryMethods.Email
                        ' The value from GetMessage is the input to GetTOTPToken and, with "-0"
                        ' appended, the value passed to SendRealTimeToken.
                        subjectMessage = Fenrirex.PinPass.Engine.GetMessage(Fenrirex.PinPass.Engine.DefaultTimeStep, authUser.PinPassLastLogins, _log)
                        ' The seed is chosen per delivery method through GetDeliverySeed.
                        message = Fenrirex.PinPass.Engine.GetTOTPToken(authUser.GetDeliverySeed(DeliveryMethods.Email), subjectMessage, authUser.PinPassOTPLength, False)
                        message = _globalSettings.PinPassMessagePrefix & vbCrLf & "Pass:" & vbCrLf & message
                    Case DeliveryMethods.SMS
                        subjectMessage = Fenrirex.PinPass.Engine.GetMessage(Fenrirex.PinPass.Engine.DefaultTimeStep, authUser.PinPassLastLogins, _log)
                        message = Fenrirex.PinPass.Engine.GetTOTPToken(authUser.GetDeliverySeed(DeliveryMethods.SMS), subjectMessage, authUser.PinPassOTPLength, False)
                        message = _globalSettings.PinPassMessagePrefix & vbCrLf & "Pass:" & vbCrLf & message

                    Case Else
                        'None - Don't send anything
                End Select

                Common.SendRealTimeToken(authUser, _globalSettings, ApplicationProviderLibraries.PinPass, authUser.PinPassDelivery, subjectMessage & "-0", message, _log)
            End If

            If authUser.PinPhraseQueueType = QueueOptions.RealTime And authUser.PinPhraseEnable2FA And bPinPhrase Then
                Select Case authUser.PinPhraseDelivery
                    Case DeliveryMethods.Email
                        ' Built the same way as the PinPhrase pre-send message, but from the
                        ' user's own code length, answers and last logins.
                        subjectMessage = Fenrirex.PinPhrase.Engine.GetMessage(DateTime.Now, authUser.PinPhraseLastLogins, _log)
                        message = Fenrirex.PinPhrase.Engine.GenerateChallengeMessage(authUser.PinPhraseCodeLength, subjectMessage, authUser.GetDeliverySeed(DeliveryMethods.Email), _globalSettings.PinPhraseQuestions, authUser.PinPhraseAnswers, _globalSettings.PinPhraseUseMultipleQuestionsPerLogin, _log)
                        message = Fenrirex.PinPhrase.Engine.FormatPinPhraseChallengeMessage(authUser.PinPhraseCodeLength, _globalSettings.PinPhraseMessagePrefix & vbCrLf & "Phrase: Please enter the " & message)
                    Case DeliveryMethods.SMS
                        subjectMessage = Fenrirex.PinPhrase.Engine.GetMessage(DateTime.Now, authUser.PinPhraseLastLogins, _log)
                        message = Fenrirex.PinPhrase.Engine.GenerateChallengeMessage(authUser.PinPhraseCodeLength, subjectMessage, authUser.GetDeliverySeed(DeliveryMethods.SMS), _globalSettings.PinPhraseQuestions, authUser.PinPhraseAnswers, _globalSettings.PinPhraseUseMultipleQuestionsPerLogin, _log)
                        message = Fenrirex.PinPhrase.Engine.FormatPinPhraseChallengeMessage(authUser.PinPhraseCodeLength, _globalSettings.PinPhraseMessagePrefix & vbCrLf & "Phrase: Please enter the " & message)
                    Case Else
                        'None - Don't send anything
                End Select

                Common.SendRealTimeToken(authUser, _globalSettings, ApplicationProviderLibraries.PinPhrase, authUser.PinPhraseDelivery, subjectMessage & "-0", message, _log)
            End If

            If authUser.PinGridQueueType = QueueOptions.RealTime And authUser.PinGridEnable2FA And bPINGrid Then
                Dim imageMessage As String = Nothing
                Select Case authUser.PinGridDelivery
                    Case DeliveryMethods.Email
                        'generate the gridkey
                        subjectMessage = Fenrirex.PinGrid.Engine.GetMessage(DateTime.Now, authUser.PinGridLastLogins, _log)
                        ' Here the grid size comes from the user's PinGridMatrixNumberOfSquares.
                        grid = Fenrirex.PinGrid.Engine.GenerateCAP(authUser.PinGridMatrixNumberOfSquares, subjectMessage, authUser.GetDeliverySeed(DeliveryMethods.Email), _log)

                        ' Only email can carry the HTML matrix; the SMS case below always sends
                        ' the text form.
                        If _globalSettings.PinGridMatrixHTMLEmail Then
                            imageMessage = Fenrirex.PinGrid.GridGraphics.GetHTMLMatrix(grid, 35)
                        Else
                            imageMessage = Fenrirex.PinGrid.GridGraphics.GenerateTextBasedMatrix(grid)
                        End If

                    Case DeliveryMethods.SMS
                        'generate the gridkey
                        subjectMessage = Fenrirex.PinGrid.Engine.GetMessage(DateTime.Now, authUser.PinGridLastLogins, _log)
                        grid = Fenrirex.PinGrid.Engine.GenerateCAP(authUser.PinGridMatrixNumberOfSquares, subjectMessage, authUser.GetDeliverySeed(DeliveryMethods.SMS), _log)
                        imageMessage = Fenrirex.PinGrid.GridGraphics.GenerateTextBasedMatrix(grid)
                    Case Else
                        'None - Don't send anything
                End Select

                ' For PinGrid, the rendered grid in imageMessage is what gets sent, not message.
                Common.SendRealTimeToken(authUser, _globalSettings, ApplicationProviderLibraries.PinGrid, authUser.PinGridDelivery, subjectMessage & "-0", imageMessage, _log)
            End If

            Return LogonReturnCodes.Succeeded
        End If

        Return LogonReturnCodes.AccountRelatedErrors

    End Function

#End Region

End Class
