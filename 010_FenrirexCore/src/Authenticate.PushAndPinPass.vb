' Runs push-notification and one-time-code authentication for a user as part of the partial
' Authenticate class. StartPush sends a push request carrying an eight-digit nonce through the
' shared push manager and waits for the answer. It then checks that the nonce came back unchanged
' and records any non-accepted outcome on the user. PinPassLogin checks a passcode first against
' tokens already delivered by SMS or email, then against the user's PINpass soft-token seeds.
' PushLogin decodes a Base32 passcode into a number and checks it against the user's Push seeds.
' On success each login path writes event-log entries, clears any stored RADIUS challenge and
' saves the user; failures and exceptions become LogonReturnCodes values instead of propagating.
Option Strict On

Imports Fenrirex.Common.Enums
Imports Fenrirex.CredentialManager
Imports Fenrirex.Push

Partial Public Class Authenticate

#Region "Background variables"

#End Region

#Region "Start Push Authentication Flow"

    ''' <summary>
    ''' Sends one push request and waits for the reply. Returns Nothing, not a result object, when
    ''' anything inside the Try throws, including a nonce mismatch, so callers must test for Nothing
    ''' before reading Status. A throttled user gets a result with AccountLocked and no push is
    ''' sent. user.Realm and the throttle check run before the Try, so a failure there reaches the
    ''' caller instead of becoming Nothing.
    ''' </summary>
    Public Function StartPush(user As User, ByVal description As String, ByVal userAgent As String, ByVal client As String, ByVal host As String, ByVal iconUrl As String, ByVal currentIp As String) As PushAuthenticationResult

        _log.AddHeader1("StartPush")

        Dim result As PushAuthenticationResult

        Dim currentEventData As New EventData
        currentEventData.AddDomain(user.Realm)

        ' GetPushThrottled returns a pair: Item1 says whether push is blocked, and Item2 is a
        ' TimeSpan whose TotalMinutes goes into the trace log.
        Dim throttleVal = user.GetPushThrottled()

        If throttleVal.Item1 = True Then
            result = New PushAuthenticationResult With {
                .Status = PushResponse.AccountLocked
            }
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"Push could not be started for {user.ToString} because they are throttled.", EventLogEntryType.Warning, EventLogEventIDs.PushLogin_Throttled, user.AccountSid, currentEventData)
            _log.AddText($"Push is NOT allowed because user is throttled for {throttleVal.Item2.TotalMinutes} minutes.", True, "StartPush")
            Return result
        Else
            _log.AddText($"Push is allowed for the user.", True, "StartPush")
        End If

        Try

            ' The "00000000" format pads the random number to eight digits, so NextRandom
            ' returning 4213 becomes "00004213". That exact string is sent in the payload and
            ' compared with the nonce in the reply.
            Dim nextNonce As String = SymmetricCrypto.NextRandom(0, 99999999).ToString("00000000")
            Dim payload As New Dictionary(Of String, String)

            ' A null or empty icon URL is replaced by the default, so the Icon entry always
            ' carries a value.
            If String.IsNullOrEmpty(iconUrl) Then
                _log.AddText($"Icon url not found. Setting to default icon.", True, "StartPush")
                iconUrl = "https://downloads.example/appicons/default.png"
            End If

            ' Dictionary.Add throws on a repeated key; each key here is added exactly once, so
            ' building the payload cannot fail that way.
            payload.Add("Icon", iconUrl)
            payload.Add("DisplayName", user.AccountName)
            payload.Add("Description", description)
            payload.Add("Host", host)
            payload.Add("UserAgent", userAgent)
            payload.Add("Client", client)
            payload.Add("Timestamp", Engine.GetPushTimestamp)
            payload.Add("CurrentIp", currentIp)
            payload.Add("Nonce", nextNonce)

            ' The push manager comes from the shared Singleton instance rather than being created
            ' per call.
            Dim pushMan As PushManager = Singleton.Instance.GetPushManager

            _log.AddText("Calling pushManager AuthenticatePushAll", True, "StartPush")
            ' The async call is waited on synchronously with GetAwaiter().GetResult, so this
            ' thread blocks until the push is answered or fails. A faulted task rethrows its own
            ' exception here, which lands in the Catch and turns the result into Nothing.
            result = pushMan.AuthenticatePushAllAsync(user, payload, False).GetAwaiter().GetResult
            _log.AddText($"AuthenticatePushAll received result: {throttleVal}", True, "StartPush")

            ' The nonce must come back unchanged. A different value raises an exception that the
            ' Catch turns into a Nothing result, so a reply that does not match this request is
            ' never reported as accepted.
            If Not result.Nonce = nextNonce Then Throw New ApplicationException("The number once value returned does not match the number once value sent in the push request.")
            'record the state to the user
            If result.Status = PushResponse.Accepted Then
                ' An accepted push only writes an event; the user object is neither changed nor
                ' saved on this branch.
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"A push notification was Accepted by user {user.ToString}", EventLogEntryType.Information, EventLogEventIDs.PushLogin_Accepted, user.AccountSid, currentEventData)
            Else
                ' Every status other than Accepted is recorded on the user through
                ' RecordDeclinedPush and persisted with Save, so the push throttle can take it
                ' into account.
                _log.AddText("Calling RecordDeclinedPush", True, "StartPush")
                user.RecordDeclinedPush(result.Status, currentEventData)
                _log.AddText("Calling Save", True, "StartPush")
                user.Save()
            End If

        Catch ex As Exception
            ' The trace log gets the full exception text, while the event log gets only the
            ' message.
            _log.AddText($"StartPush exception.{Environment.NewLine}{ex}", True, "StartPush")
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred starting push authentication for {user.ToString}.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, EventLogEventIDs.PushLogin_Error, user.AccountSid, currentEventData)
            result = Nothing
        End Try

        Return result
    End Function

#End Region

#Region "PinPass - Evaluating PIN Pass Login"

    ''' <summary>
    ''' Validates a PINpass passcode in two stages: first against the buffer of delivered SMS or
    ''' email tokens, then against the user's soft-token seeds. authUser is saved on success.
    ''' sendNewTokens is an output flag telling the caller whether new delivered tokens are needed.
    ''' Returns Succeeded or RequireMIPChange on success, InvalidPIN on a rejected code, and
    ''' AccountRelatedErrors when no seeds exist or an exception occurs.
    ''' </summary>
    Private Function PinPassLogin(ByRef authUser As User, passcode As String, ByRef sendNewTokens As Boolean, IPAddress As String, ByVal ignorePINCode As Boolean) As LogonReturnCodes

        _log.AddHeader2("PINPassLogin")

        _log.AddText("Evaluating Login. Received Values     AccountName    " & authUser.AccountName, True, "PinPassLogin")
        _log.AddText("Evaluating Login.                     Passcode       " & Logfile.FormatPassword(passcode), True, "PinPassLogin")
        _log.AddText("Evaluating Login.                     sendNewTokens  " & sendNewTokens.ToString, True, "PinPassLogin")
        _log.AddText("Evaluating Login.                     IPAddress      " & IPAddress, True, "PinPassLogin")
        _log.AddText("Evaluating Login.                     ignorePINCode  " & ignorePINCode.ToString, True, "PinPassLogin")

        ' bytSeed stays Nothing when PinPassDelivery is neither SMS nor Email, because the Select
        ' Case below has no Case Else.
        Dim bytSeed() As Byte = Nothing
        Dim userTokenSeedsPINpass As Byte()()
        Dim pinCode As String
        Dim useADPasswordasPIN As Boolean
        Dim validTimeOffset As Integer
        Dim validTokenPosition As Integer
        Dim failReason As String
        Dim currentEventData As New EventData
        currentEventData.AddDomain(authUser.Realm)

        Try

            _log.AddText("Evaluating PINPass. Core and User settings populated.", True, "PinPassLogin")

            Select Case authUser.PinPassDelivery
                Case DeliveryMethods.SMS
                    bytSeed = authUser.GetDeliverySeed(DeliveryMethods.SMS)
                    Call _log.AddText("Using SMS delivery method", True, "PinPassLogin")
                Case DeliveryMethods.Email
                    bytSeed = authUser.GetDeliverySeed(DeliveryMethods.Email)
                    Call _log.AddText("Using Email delivery method", True, "PinPassLogin")
            End Select

            ' Example: a PreSend user with PinPassTokenLifespan 3 gets 3 × 1440 = 4320 minutes.
            ' Real-time users take RealTimeTokenLifespan from the global settings unchanged.
            Dim tokenLifeSpanInMinutes As Integer
            If authUser.PinPassQueueType = QueueOptions.PreSend Then
                'MinutesPerDay
                tokenLifeSpanInMinutes = authUser.PinPassTokenLifespan * 1440
                _log.AddText($"Presend tokenLifeSpanInMinutes: {tokenLifeSpanInMinutes}", True, "PinPassLogin")
            Else
                tokenLifeSpanInMinutes = _globalSettings.RealTimeTokenLifespan
                _log.AddText($"Real Time tokenLifeSpanInMinutes: {tokenLifeSpanInMinutes}", True, "PinPassLogin")
            End If

            _log.AddText($"PinPassTokenBuffer length: {authUser.PinPassTokenBuffer?.Length}", True, "PinPassLogin")
            If authUser.PinPassTokenBuffer IsNot Nothing Then
                For Each token In authUser.PinPassTokenBuffer
                    _log.AddText(Logfile.FormatPassword(token), True, "PinPassLogin")
                Next
            End If

            If bytSeed Is Nothing Then
                _log.AddText("bytSeed: Nothing", True, "PinPassLogin")
            Else
                _log.AddText($"bytSeed length: {bytSeed.Length}", True, "PinPassLogin")
            End If

            ' First stage, run only when delivered tokens are buffered. The single delivery seed
            ' is wrapped in a one-element array so it fits the same seed-array parameter the
            ' second stage uses.
            If authUser.PinPassTokenBuffer IsNot Nothing AndAlso authUser.PinPassTokenBuffer.Length > 0 Then

                ' With ignorePINCode set, ValidatePasscode receives an empty PIN and
                ' useADPasswordasPIN False instead of the stored PIN settings.
                If ignorePINCode Then
                    _log.AddText($"Ignore PINcode is true. Setting pinCode to nothing.", True, "PinPassLogin")
                    pinCode = String.Empty
                    useADPasswordasPIN = False
                Else
                    _log.AddText($"Ignore PINcode is false. Setting pinCode to stored PinPassPIN.", True, "PinPassLogin")
                    pinCode = authUser.PinPassPIN
                    useADPasswordasPIN = authUser.PinPassPINisADpassword
                End If

                'We are authenticating against SMS tokens
                'Also obtained from strSMSToken are:
                '     validTimeOffset = Time offset between now and when the token was sent.
                '     validToken = The actual token that was successful.
                '     deviceText = the device which was successfully validated
                failReason = String.Empty

                _log.AddText($"useADPasswordasPIN: {useADPasswordasPIN}", True, "PinPassLogin")

                ' ValidatePasscode returns True on a match and fills validTimeOffset,
                ' validTokenPosition and failReason through its trailing arguments. The second
                ' stage repeats this call with the same settings, changing only the seed array.
                If PinPass.Engine.ValidatePasscode(authUser.PinPassOTPLength, passcode, authUser.PinPassLastLogins, {bytSeed}, Timestep, _globalSettings.ToleranceLevel, _globalSettings.TolerancePeriod, authUser.PinPassTokenBuffer, tokenLifeSpanInMinutes, _globalSettings.PinPassPINPosition,
                               useADPasswordasPIN, pinCode, authUser.ToAdFormat, validTimeOffset, validTokenPosition, failReason, _log) Then

                    _log.AddText($"Passcode is valid using SMS/Email Multi-Factor token.", True, "PinPassLogin")
                    _log.AddText($"validTimeOffset: {validTimeOffset}", True, "PinPassLogin")
                    _log.AddText($"validTokenPosition: {validTokenPosition}", True, "PinPassLogin")

                    ' An empty IPAddress selects the direct-login event. A non-empty one is
                    ' treated as a RADIUS request and its address is included; the same split
                    ' recurs throughout both login methods.
                    If String.IsNullOrEmpty(IPAddress) Then
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using an MFA {authUser.PinPassDelivery} PINpass token.", EventLogEntryType.Information, EventLogEventIDs.PinPassLogin_SuccessMFA, authUser.AccountSid, currentEventData)
                    Else
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using an MFA {authUser.PinPassDelivery} PINpass token via RADIUS from IP address {IPAddress}.", EventLogEntryType.Information, EventLogEventIDs.PinPassLogin_SuccessRadiusMFA, authUser.AccountSid, currentEventData)
                    End If

                    ' A successful login clears any pending RADIUS challenge before Save, so the
                    ' cleared value is persisted.
                    If authUser.RadiusAccessChallengeSet <> Nothing Then
                        _log.AddText($"Removing RadiusAccessChallengeSet value", True, "PinPassLogin")
                        authUser.RadiusAccessChallengeSet = Nothing
                    End If

                    _log.AddText("Saving user settings. Valid login using PINpass token.", True, "PinPassLogin")
                    ' The user is saved before any pre-sent tokens are generated. If PreSendTokens
                    ' then throws, the Catch still returns AccountRelatedErrors although the login
                    ' state is already stored.
                    authUser.Save()

                    'Check if the user is using pre-send or real time authentication.  If pre-send, check to see if
                    If authUser.PinPassQueueType = QueueOptions.PreSend And PinPass.Engine.LastPreSentKeyUsed(authUser.PinPassTokenBuffer) = True Then
                        _log.AddText("PINpass user receives pre-sent keys so sending keys now.", True, "PinPassLogin")
                        'send 4 indicates pinPass
                        PreSendTokens(CType(4, ApplicationProviderLibraries), authUser.PinPassTokenBuffer, authUser, authUser.PinPassQueueType, authUser.PinPassDelivery)
                        sendNewTokens = False
                    Else
                        _log.AddText($"PINpass user does not receive pre-sent keys or last key has not been used.", True, "PinPassLogin")
                    End If

                    ' PinPassPINMustChange turns a valid login into RequireMIPChange instead of
                    ' Succeeded; the user has already been saved by this point.
                    If authUser.PinPassPINMustChange Then
                        _log.AddText("Returning: RequireMIPChange", True, "PinPassLogin")
                        Return LogonReturnCodes.RequireMIPChange
                    Else
                        _log.AddText("Returning: Succeeded", True, "PinPassLogin")
                        Return LogonReturnCodes.Succeeded
                    End If

                Else

                    _log.AddText($"failReason: {failReason}", True, "PinPassLogin")

                    _log.AddText($"User failed SMS/Email Multi-Factor token login attempt. {failReason}", True, "PinPassLogin")
                    _log.AddText($"Setting sendNewTokens = True", True, "PinPassLogin")
                    ' A failed buffer check does not return. It sets sendNewTokens for the caller
                    ' and falls through to the soft-token stage, which decides the return code.
                    ' sendNewTokens stays True even if that stage then succeeds.
                    sendNewTokens = True
                End If
            End If

            ' Second stage: PINpass soft-token seeds. Without any seeds the method returns
            ' AccountRelatedErrors, even when a delivered-token check was just attempted and
            ' failed.
            userTokenSeedsPINpass = authUser.GetTokenSeeds(ApplicationProviderLibraries.PinPass)

            If userTokenSeedsPINpass Is Nothing Then
                _log.AddText("userTokenSeedsPINpass: Nothing", True, "PinPassLogin")
            Else
                _log.AddText($"userTokenSeedsPINpass length: {userTokenSeedsPINpass.Length}", True, "PinPassLogin")
            End If

            If userTokenSeedsPINpass IsNot Nothing AndAlso userTokenSeedsPINpass.Length > 0 Then

                ' The PIN settings are chosen again because the first stage is skipped entirely
                ' when the token buffer is empty, leaving pinCode unassigned.
                If ignorePINCode Then
                    _log.AddText($"Ignore PINcode is true. Setting pinCode to nothing.", True, "PinPassLogin")
                    pinCode = String.Empty
                    useADPasswordasPIN = False
                Else
                    _log.AddText($"Ignore PINcode is false. Setting pinCode to stored PinPassPIN.", True, "PinPassLogin")
                    pinCode = authUser.PinPassPIN
                    useADPasswordasPIN = authUser.PinPassPINisADpassword
                End If

                _log.AddText($"pinCode: {Logfile.FormatPassword(pinCode)}", True, "PinPassLogin")
                _log.AddText($"useADPasswordasPIN: {useADPasswordasPIN}", True, "PinPassLogin")

                'We are authenticating against PINpass seeds.
                'Also obtained from sync.ADSPasscodeDmat are:
                '     validTimeOffSet = Time offset between now and when the token was sent.
                '     validToken = The actual token that was succesful.
                '     userDevice = the device which was successfully validated
                failReason = String.Empty

                _log.AddText("Calling PinPass.Engine.ValidatePasscode", True, "PinPassLogin")

                If PinPass.Engine.ValidatePasscode(authUser.PinPassOTPLength, passcode, authUser.PinPassLastLogins, userTokenSeedsPINpass, Timestep, _globalSettings.ToleranceLevel, _globalSettings.TolerancePeriod, authUser.PinPassTokenBuffer, tokenLifeSpanInMinutes,
                               _globalSettings.PinPassPINPosition, useADPasswordasPIN, pinCode, authUser.ToAdFormat, validTimeOffset, validTokenPosition, failReason, _log) Then

                    ' validTokenPosition indexes the seed that matched, which identifies the
                    ' device. The tuple's Item1 is display text for events, Item2 says whether
                    ' biometrics are on, and Item3 is the device record updated below.
                    Dim deviceResult = GetFenrirexAuthenticatorDeviceInfo(authUser, userTokenSeedsPINpass(validTokenPosition), "")

                    _log.AddText($"User biometric required: {authUser.RequireBiometricSeed}, device info result: {deviceResult.Item2}", True, "PinPassLogin")
                    _log.AddText($"deviceText: {deviceResult.Item1}", True, "PinPassLogin")

                    If String.IsNullOrEmpty(IPAddress) Then
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using One Time Code and the {deviceResult.Item1}.", EventLogEntryType.Information, EventLogEventIDs.PinPassLogin_SuccessToken, authUser.AccountSid, currentEventData)
                    Else
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using One Time Code and the {deviceResult.Item1} via RADIUS from IP address {IPAddress}.", EventLogEntryType.Information, EventLogEventIDs.PinPassLogin_SuccessRadiusToken, authUser.AccountSid, currentEventData)
                    End If

                    ' Biometric gate: success requires either no biometric requirement or a device
                    ' reporting biometrics. Example: RequireBiometricSeed True with Item2 False
                    ' writes a warning, then falls through to the failure event and InvalidPIN
                    ' even though the code matched.
                    If Not authUser.RequireBiometricSeed OrElse deviceResult.Item2 Then
                        _log.AddText($"Passcode is valid using Multi-Factor token: {deviceResult.Item1}", True, "PinPassLogin")
                        _log.AddText($"validTimeOffset: {validTimeOffset}", True, "PinPassLogin")
                        _log.AddText($"validTokenPosition: {validTokenPosition}", True, "PinPassLogin")

                        If String.IsNullOrEmpty(IPAddress) Then
                            EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using One Time Code and the {deviceResult.Item1}.", EventLogEntryType.Information, EventLogEventIDs.PinPassLogin_SuccessToken, authUser.AccountSid)
                        Else
                            EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using One Time Code and the {deviceResult.Item1} via RADIUS from IP address {IPAddress}.", EventLogEntryType.Information, EventLogEventIDs.PinPassLogin_SuccessRadiusToken, authUser.AccountSid)
                        End If

                        ' The device's LastUsed is stamped and written back through
                        ' UpdateTokenHardware before Save, so the single Save persists both the
                        ' device change and the cleared RADIUS challenge.
                        _log.AddText("Saving user settings. Valid login using PINpass soft-token.", True, "PinPassLogin")

                        'Update LastUsed Property
                        deviceResult.Item3.LastUsed = DateTime.Now

                        'Call Update Hardware Method to save Updated data.
                        authUser.UpdateTokenHardware(deviceResult.Item3)

                        If authUser.RadiusAccessChallengeSet <> Nothing Then
                            _log.AddText($"Removing RadiusAccessChallengeSet value", True, "PinPassLogin")
                            authUser.RadiusAccessChallengeSet = Nothing
                        End If

                        authUser.Save()

                        If authUser.PinPassPINMustChange Then
                            _log.AddText("Returning: RequireMIPChange", True, "PinPassLogin")
                            Return LogonReturnCodes.RequireMIPChange
                        Else
                            _log.AddText("Returning: Succeeded", True, "PinPassLogin")
                            Return LogonReturnCodes.Succeeded
                        End If
                    ElseIf authUser.RequireBiometricSeed AndAlso Not deviceResult.Item2 Then
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using One Time Code but biometrics was not enabled on the device.", EventLogEntryType.Warning, EventLogEventIDs.PinPassLogin_FailBiometricRequired, authUser.AccountSid, currentEventData)
                    End If

                Else

                    _log.AddText($"failReason: {failReason}", True, "PinPassLogin")

                    _log.AddText($"User failed Multi-Factor token login attempt. {failReason}", True, "PinPassLogin")

                End If
                ' Reached both for a rejected code and for a correct code blocked by the biometric
                ' rule; both end as InvalidPIN.
                _log.AddText($"User failed PINpass login. Return InvalidPIN.", True, "PinPassLogin")
                If String.IsNullOrEmpty(IPAddress) Then
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate One Time Code user {authUser}{vbCrLf}{failReason}", EventLogEntryType.Warning, EventLogEventIDs.PinPassLogin_FailRadius, authUser.AccountSid, currentEventData)
                Else
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate One Time Code user {authUser} via RADIUS from IP address {IPAddress}.{vbCrLf}{failReason}", EventLogEntryType.Warning, EventLogEventIDs.PinPassLogin_FailRadiusMFA, authUser.AccountSid, currentEventData)
                End If
                _log.AddText($"Returning: InvalidPIN", True, "PinPassLogin")
                Return LogonReturnCodes.InvalidPIN

            Else
                ' No soft-token seeds configured: an error event is written and
                ' AccountRelatedErrors is returned.
                If String.IsNullOrEmpty(IPAddress) Then
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate One Time Code user {authUser}.{vbCrLf}No Token Devices are configured.", EventLogEntryType.Error, EventLogEventIDs.UserNoTokens, authUser.AccountSid)
                Else
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate One Time Code user {authUser} via RADIUS from IP address {IPAddress}.{vbCrLf}No Token Devices are configured.", EventLogEntryType.Error, EventLogEventIDs.RadiusUserNoTokens, authUser.AccountSid)
                End If

                _log.AddText("No Token Devices are configured.", True, "PinPassLogin")
                _log.AddText($"Returning: AccountRelatedErrors", True, "PinPassLogin")
                Return LogonReturnCodes.AccountRelatedErrors

            End If

        Catch ex As Exception
            ' Any exception in either stage yields AccountRelatedErrors, not InvalidPIN. The event
            ' log gets the message, and the trace log gets the full exception.
            If String.IsNullOrEmpty(IPAddress) Then
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating One Time Code user {authUser}.{vbCrLf}{ex.Message}", EventLogEntryType.Error, EventLogEventIDs.PinPassLogin_Error, authUser.AccountSid)
            Else
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating One Time Code user {authUser} via RADIUS from IP address {IPAddress}.{vbCrLf}{ex.Message}", EventLogEntryType.Error, EventLogEventIDs.PinPassLogin_ErrorRadius, authUser.AccountSid)
            End If
            _log.AddText($"An unexpected error occurred authenticating PINpass user. {ex}", True, "PinPassLogin")
            _log.AddText($"Returning: AccountRelatedErrors", True, "PinPassLogin")
            Return LogonReturnCodes.AccountRelatedErrors
        End Try

    End Function

#End Region

#Region "Push - Evaluating Push Login"

    ''' <summary>
    ''' Validates a Push passcode by turning its first three Base32-decoded bytes into a number and
    ''' checking that against the user's Push seeds. A biometric requirement applies as in
    ''' PinPassLogin. Success also clears the emergency override. Returns Succeeded, InvalidPIN, or
    ''' AccountRelatedErrors when no seeds exist or an exception occurs.
    ''' </summary>
    Private Function PushLogin(authUser As User, passcode As String, IPAddress As String) As LogonReturnCodes

        _log.AddHeader2("PushLogin")

        _log.AddText("Evaluating Login. Received Values     AccountName    " & authUser.AccountName, True, "PushLogin")
        _log.AddText("Evaluating Login.                     Passcode       " & Logfile.FormatPassword(passcode), True, "PushLogin")
        _log.AddText("Evaluating Login.                     IPAddress      " & IPAddress, True, "PushLogin")

        ' Five Base32 characters carry 25 bits, enough for the three bytes copied below. Shorter
        ' or empty passcodes are rejected before any seed lookup or event logging.
        If String.IsNullOrEmpty(passcode) OrElse passcode.Length < 5 Then
            _log.AddText($"Passcode is empty or length is less than {5}. Returning invalid PIN for Push.", True, "PushLogin")
            _log.AddText($"User failed Push login. Return InvalidPIN.", True, "PushLogin")
            Return LogonReturnCodes.InvalidPIN
        End If

        Dim userTokenSeeds As Byte()()
        Dim validTimeOffset As Integer
        Dim validTokenPosition As Integer
        Dim failReason As String
        ' isRadius is computed once and picks between the RADIUS and direct event texts and ids in
        ' every branch, including the Catch.
        Dim isRadius As Boolean = Not String.IsNullOrEmpty(IPAddress)

        Dim currentEventData As New EventData
        currentEventData.AddDomain(authUser.Realm)

        Try

            _log.AddText("Evaluating Push. Core and User settings populated.", True, "PushLogin")

            userTokenSeeds = authUser.GetTokenSeeds(ApplicationProviderLibraries.Push)

            If userTokenSeeds IsNot Nothing AndAlso userTokenSeeds.Length > 0 Then
                ' The passcode is upper-cased before decoding, so lower-case input decodes the
                ' same as upper-case.
                Dim bytSeed() As Byte = Base32.FromBase32String(passcode.ToUpper, True)
                'ensure the most significant byte is zeroed
                Dim bytNonce(3) As Byte

                ' The first three decoded bytes go into positions 1 to 3. Byte 0 stays zero, so
                ' the Int32 built below is never negative and lies between 0 and 16777215.
                Array.Copy(bytSeed, 0, bytNonce, 1, 3)

                ' BitConverter reads in machine byte order; reversing on little-endian hardware
                ' makes the array read as big-endian. Example: decoded bytes 01 02 03 give
                ' {00,01,02,03}, reversed to {03,02,01,00}, which reads as 0x00010203 = 66051, so
                ' strNonce is "66051".
                If BitConverter.IsLittleEndian Then
                    Array.Reverse(bytNonce)
                End If

                Dim strNonce As String
                strNonce = BitConverter.ToInt32(bytNonce, 0).ToString

                'We are authenticating against Push seeds.
                'Also obtained from Push.ValidatePasscode are:
                '     validTimeOffset = Time offset between now and when the token was sent.
                '     validToken = The actual token that is succesful.
                '     userDevice = the device which was successfully validated
                failReason = String.Empty

                _log.AddText($"Calling PinPass.Engine.ValidatePasscode", True, "PinPassLogin")

                ' ValidateOTP checks the numeric string with a length of 6 against PushLastLogins
                ' and the Push seeds. On success it fills validTimeOffset and validTokenPosition,
                ' the second selecting the matching device's seed.
                If Engine.ValidateOTP(6, strNonce, authUser.PushLastLogins, userTokenSeeds, Timestep, _globalSettings.ToleranceLevel, _globalSettings.TolerancePeriod, validTimeOffset, validTokenPosition, _log) Then

                    ' The tuple order differs from GetFenrirexAuthenticatorDeviceInfo: here Item1
                    ' is whether biometrics are on and Item2 is the device record.
                    Dim deviceResult = GetPushDeviceInfo(authUser, userTokenSeeds(validTokenPosition), "")

                    _log.AddText($"User biometric required: {authUser.RequireBiometricSeed}, device info result: {deviceResult.Item1}", True, "PushLogin")

                    ' Same biometric gate as in PinPassLogin, using Item1 as the biometric flag
                    ' here.
                    If Not authUser.RequireBiometricSeed OrElse deviceResult.Item1 Then
                        Dim authenticatorText = New Text.StringBuilder()
                        authenticatorText.Append($"Fenrirex Authenticator on {Device.DeviceTypeToString(deviceResult.Item2.DeviceType)} with Device Id ({deviceResult.Item2.DeviceId})")

                        _log.AddText($"Passcode is valid using Multi-Factor token: {authenticatorText}", True, "PushLogin")
                        _log.AddText($"validTimeOffset: {validTimeOffset}", True, "PushLogin")
                        _log.AddText($"validTokenPosition: {validTokenPosition}", True, "PushLogin")

                        ' The event id depends on both flags: biometric or not, and RADIUS or
                        ' direct, giving four distinct ids.
                        If deviceResult.Item1 Then
                            If isRadius Then
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"User {authUser} biometrically authenticated using Push and {authenticatorText} via RADIUS from IP address {IPAddress}.", EventLogEntryType.Information, EventLogEventIDs.PushLogin_SuccessRadiusBio, authUser.AccountSid, currentEventData)
                            Else
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"User {authUser} biometrically authenticated using Push and {authenticatorText}.", EventLogEntryType.Information, EventLogEventIDs.PushLogin_SuccessBio, authUser.AccountSid, currentEventData)
                            End If
                        Else
                            If isRadius Then
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"User {authUser} successfully authenticated using Push and {authenticatorText} via RADIUS from IP address {IPAddress}.", EventLogEntryType.Information, EventLogEventIDs.PushLogin_SuccessToken, authUser.AccountSid, currentEventData)
                            Else
                                EventLog.WriteEntry(EventLogs.FenrirexCore, $"User {authUser} successfully authenticated using Push and {authenticatorText}.", EventLogEntryType.Information, EventLogEventIDs.PushLogin_Success, authUser.AccountSid, currentEventData)
                            End If
                        End If

                        ' The device's LastUsed update, the emergency-override reset and the
                        ' cleared RADIUS challenge are all persisted by the one Save below.
                        _log.AddText("Saving user settings. Valid login using Push authentication.", True, "PushLogin")

                        'Update LastUsed Property
                        deviceResult.Item2.LastUsed = DateTime.Now

                        'Call Update Hardware Method to save Updated data.
                        authUser.UpdateTokenHardware(deviceResult.Item2)

                        'the user used Push to authenticate so reset the push emergency override.
                        authUser.EmergencyOverrideEnabled = False

                        If authUser.RadiusAccessChallengeSet <> Nothing Then
                            _log.AddText($"Removing RadiusAccessChallengeSet value", True, "PushLogin")
                            authUser.RadiusAccessChallengeSet = Nothing
                        End If

                        authUser.Save()

                        _log.AddText("Returning: Succeeded", True, "PushLogin")
                        Return LogonReturnCodes.Succeeded

                    ElseIf authUser.RequireBiometricSeed AndAlso Not deviceResult.Item1 Then
                        EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using Push but biometrics was not enabled on the device.", EventLogEntryType.Warning, EventLogEventIDs.PushLogin_FailBiometricRequired, authUser.AccountSid, currentEventData)
                    End If

                Else
                    _log.AddText($"User failed Multi-Factor token login attempt.", True, "PushLogin")

                End If

                ' Reached for a rejected code and for a correct code blocked by the biometric
                ' rule; both log a failure event and return InvalidPIN.
                If isRadius Then
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate Push user {authUser} via RADIUS from IP address {IPAddress}.", EventLogEntryType.Warning, EventLogEventIDs.PushUser_FailRadius, authUser.AccountSid, currentEventData)
                Else
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate Push user {authUser}.", EventLogEntryType.Warning, EventLogEventIDs.PushUser_Fail, authUser.AccountSid, currentEventData)
                End If

                _log.AddText($"User failed Push login. Return InvalidPIN.", True, "PushLogin")
                Return LogonReturnCodes.InvalidPIN
            Else
                ' No paired Push seeds: an error event is written and AccountRelatedErrors is
                ' returned without decoding the passcode.
                If isRadius Then
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"Unable to authenticate Push user {authUser} via RADIUS from IP address {IPAddress}.{vbCrLf}The user does not have any paired Push devices. User Token Seeds is null or empty.", EventLogEntryType.Error, EventLogEventIDs.PushUser_ErrorRadius, authUser.AccountSid, currentEventData)
                Else
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"Unable to authenticate Push user {authUser}.{vbCrLf}The user does not have any paired Push devices. User Token Seeds is null or empty.", EventLogEntryType.Error, EventLogEventIDs.PushUser_Error, authUser.AccountSid, currentEventData)
                End If

                _log.AddText($"The user does not have any paired Push devices. User Token Seeds is null or empty.", True, "PushLogin")
                _log.AddText($"Returning: AccountRelatedErrors", True, "PushLogin")
                Return LogonReturnCodes.AccountRelatedErrors
            End If

        Catch ex As Exception
            ' Any exception raised inside the Try becomes AccountRelatedErrors. The event log gets
            ' the message, and the trace log gets the full exception.
            If isRadius Then
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating Push user {authUser} via RADIUS from IP address {IPAddress}.{vbCrLf}{ex.Message}", EventLogEntryType.Error, EventLogEventIDs.PushLogin_ExceptionRadius, authUser.AccountSid, currentEventData)
            Else
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating Push user {authUser}.{vbCrLf}{ex.Message}", EventLogEntryType.Error, EventLogEventIDs.PushLogin_Exception, authUser.AccountSid, currentEventData)
            End If
            _log.AddText($"An unexpected error occurred authenticating Push user. {ex}", True, "PushLogin")
            _log.AddText($"Returning: AccountRelatedErrors", True, "PushLogin")
            Return LogonReturnCodes.AccountRelatedErrors
        End Try

    End Function

#End Region

End Class
