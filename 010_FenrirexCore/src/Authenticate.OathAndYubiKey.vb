' Checks a one-time passcode for a user against two kinds of second factor: OATH token seeds and
' YubiKey OTP devices. OathLogin hands the user's seeds, previous logins, tolerance settings and
' optional PIN to the OATH engine; on success it stamps the matched device's last-used time,
' clears the emergency override and saves the user. YubiKeyLogin requires the feature to be
' enabled and the passcode to contain one of the user's enabled YubiKey public IDs. It then splits
' those devices into online IDs and stored offline records and asks the YubiKey engine to
' validate. Both methods write to the shared _log and the event log, picking a separate event ID
' when an IP address (a RADIUS request) is supplied. Inside their Try blocks, unexpected
' exceptions become AccountRelatedErrors instead of being rethrown.
Imports Fenrirex.Common
Imports Fenrirex.Yubikey
Imports Fenrirex.Yubikey.Offline

Partial Public Class Authenticate

#Region " Private Variables "

#End Region


#Region " OATH "

    Private Function OathLogin(ByVal authUser As User, ByVal passcode As String, ByVal IPAddress As String, ByVal ignorePINCode As Boolean) As LogonReturnCodes

        _log.AddHeader2("OathLogin")

        'Log received values
        _log.AddText("Evaluating Login. Received Values     AccountName    " & authUser.AccountName, True, "OathLogin")
        ' The passcode goes through Logfile.FormatPassword before logging, so the raw value is not
        ' written to the log text.
        _log.AddText("Evaluating Login.                     Passcode       " & Logfile.FormatPassword(passcode, ""), True, "OathLogin")
        _log.AddText("Evaluating Login.                     IPAddress      " & IPAddress, True, "OathLogin")

        ' This check sits outside the Try block, so an empty passcode reaches the caller as an
        ' ArgumentException instead of being turned into AccountRelatedErrors.
        If String.IsNullOrEmpty(passcode) Then
            Throw New ArgumentException("A null or empty passcode was provided.")
        End If

        'Store results
        Dim validCounter As Integer
        Dim validTokenPosition As Integer

        ' The digit count handed to the OATH engine is fixed at 6 here, whatever the user's token.
        Dim digits As Integer = 6
        Dim _adAccountName As String = String.Empty
        ' A non-empty IP address marks the request as coming via RADIUS, which selects the RADIUS
        ' wording and the alternate event ID in each log branch.
        Dim IPAddressRegistered As Boolean = Not String.IsNullOrEmpty(IPAddress)

        Try

            _log.AddText("Evaluating OATH. Core and User settings populated.", True, "OathLogin")

            ' The jagged array holds one seed per token; the index that validated is later used to
            ' pick the matching seed back out of it.
            Dim tokenSeeds As Byte()() = authUser.GetOathSeeds

            ' With no seeds there is nothing to validate against, so the engine is never called
            ' and the method returns AccountRelatedErrors (event 4076 via RADIUS, 4077 otherwise).
            If tokenSeeds Is Nothing OrElse tokenSeeds.Length <= 0 Then
                If IPAddressRegistered Then
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating OATH user {authUser} via RADIUS from IP address {IPAddress}.{vbCrLf}User Token Seeds is null or empty.", EventLogEntryType.Error, 4076, authUser.AccountSid)
                Else
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating OATH user {authUser}.{vbCrLf}User Token Seeds is null or empty.", EventLogEntryType.Error, 4077, authUser.AccountSid)
                End If
                _log.AddText("User Token Seeds is null or empty.", True, "OathLogin")
                _log.AddText("Returning: AccountRelatedErrors", True, "OathLogin")
                Return LogonReturnCodes.AccountRelatedErrors
            End If

            'set pin as nothing if supplied value is false
            Dim pinCode As String
            Dim useAdPassword As Boolean
            ' When the PIN is ignored, an empty PIN and useAdPassword = False go to the engine;
            ' otherwise the stored PinPassPIN is used, together with the flag saying whether the
            ' AD password acts as the PIN.
            If ignorePINCode Then
                _log.AddText("Ignore PINcode is true. Setting pinCode to nothing.", True, "OathLogin")
                pinCode = String.Empty
                useAdPassword = False
            Else
                _log.AddText("Ignore PINcode is false. Setting pinCode to stored PinPassPIN.", True, "OathLogin")
                pinCode = authUser.PinPassPIN
                useAdPassword = authUser.PinPassPINisADpassword
            End If

            _log.AddText($"pinCode: {Logfile.FormatPassword(pinCode, "")}", True, "OathLogin")
            _log.AddText($"useADPasswordasPIN: {useAdPassword}", True, "OathLogin")

            'Setup Domain for event logs
            Dim _eventData As New EventData
            ' The event data carries the user's realm and is attached only to the success and
            ' failure entries, not to the error entries.
            _eventData.AddDomain(authUser.Realm)

            ' The engine gets the previous logins, the timestep and both tolerance settings, plus
            ' the PIN position, and fills validCounter, validTokenPosition and _adAccountName;
            ' only validTokenPosition is read afterwards.
            If Fenrirex.Oath.Engine.ValidatePasscode(digits, passcode, authUser.OathLastLogins, tokenSeeds, Timestep, _globalSettings.ToleranceLevel, _globalSettings.TolerancePeriod, _globalSettings.PinPassPINPosition, useAdPassword, pinCode, authUser.ToAdFormat, validCounter, validTokenPosition, _adAccountName, _log) Then

                ' The matched seed is used to look up the device record, which supplies the type
                ' and ID shown in the success message and is updated below.
                Dim tokenDevice As Device = Me.GetOathDeviceInfo(authUser, tokenSeeds(validTokenPosition), "")
                Dim sb As New System.Text.StringBuilder
                sb.Append($"OATH Authenticator on {Device.DeviceTypeToString(tokenDevice.DeviceType)} with Device Id ({tokenDevice.DeviceId})")

                _log.AddText($"Passcode is valid using Multi-Factor token: {sb}", True, "OathLogin")
                _log.AddText($"validTokenPosition: {validTokenPosition}", True, "OathLogin")
                If IPAddressRegistered Then
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"User {authUser} successfully authenticated using {sb} via RADIUS from IP address {IPAddress}.", EventLogEntryType.Information, 1892, authUser.AccountSid, _eventData)
                Else
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"User {authUser} successfully authenticated using {sb}.", EventLogEntryType.Information, 1893, authUser.AccountSid, _eventData)
                End If

                _log.AddText("Saving user settings. Valid login using OATH authentication.", True, "OathLogin")

                ' LastUsed is set before UpdateTokenHardware so the stored device carries the new
                ' timestamp, and a valid token login also switches off any emergency override
                ' before Save(False) persists both changes.
                tokenDevice.LastUsed = DateTime.Now
                authUser.UpdateTokenHardware(tokenDevice)
                authUser.EmergencyOverrideEnabled = False
                authUser.Save(False)
                _log.AddText("Returning: Succeeded", True, "OathLogin")
                Return LogonReturnCodes.Succeeded

            Else

                ' Any engine rejection, whether from a wrong code or a wrong PIN, returns
                ' InvalidPIN (event 2957 via RADIUS, 2958 otherwise).
                _log.AddText("User failed Multi-Factor token login attempt.", True, "OathLogin")
                If IPAddressRegistered Then
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate OATH user {authUser} via RADIUS from IP address {IPAddress}.", EventLogEntryType.Warning, 2957, authUser.AccountSid, _eventData)
                Else
                    EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate OATH user {authUser}.", EventLogEntryType.Warning, 2958, authUser.AccountSid, _eventData)
                End If


                _log.AddText("User failed Push login. Return InvalidPIN.", True, "OathLogin")
                Return LogonReturnCodes.InvalidPIN

            End If

        Catch ex As Exception
            ' Exceptions from the seed lookup, the engine, device lookup or saving all land here
            ' and are logged as event 4074 or 4075 by IP presence, then reported as
            ' AccountRelatedErrors.
            If String.IsNullOrEmpty(IPAddress) Then
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating OATH user {authUser}.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 4074, authUser.AccountSid)
            Else
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating OATH user {authUser} via RADIUS from IP address {IPAddress}.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 4075, authUser.AccountSid)
            End If

            _log.AddText($"An unexpected error occurred authenticating Push user. {ex}", True, "OathLogin")
            _log.AddText("Returning: AccountRelatedErrors", True, "OathLogin")
            Return LogonReturnCodes.AccountRelatedErrors
        End Try

    End Function

#End Region

#Region " YubiKey "

    ''' <summary>
    ''' Returns True when the passcode contains any of the given public IDs as a substring at any
    ''' position, so a PIN placed before the OTP still matches. The loop does not stop at the first
    ''' match, but the result is the same. An empty list or an empty passcode gives False.
    ''' </summary>
    Private Function IsOtpFromValidDevices(ByVal passcode As String, ByVal yubiKeyPublicIDs As List(Of String)) As Boolean
        _log.AddHeader2("IsOtpFromValidDevices")

        If String.IsNullOrEmpty(passcode) Then
            _log.AddText("Passcode is null or empty. Returning false.", True, "IsOtpFromValidDevices")
            Return False
        End If

        Dim result As Boolean = False
        For Each publicId As String In yubiKeyPublicIDs
            If passcode.Contains(publicId) Then
                _log.AddText("Match found", True, "IsOtpFromValidDevices")
                result = True
            End If
        Next

        _log.AddText($"Returning: {result}", True, "IsOtpFromValidDevices")

        Return result
    End Function

    ''' <summary>
    ''' Applies the YubiKey checks in order: feature enabled, ID registered, engine validation. Only
    ''' a fully valid OTP updates the user and returns Succeeded or RequireMIPChange; every other
    ''' path returns InvalidPIN, ServiceNotAvailable or AccountRelatedErrors.
    ''' </summary>
    Private Function YubiKeyLogin(ByRef authUser As User, ByVal passcode As String, ByVal IPAddress As String, ByVal ignorePINCode As Boolean) As LogonReturnCodes

        'a new log header for YubiKey login
        _log.AddHeader2("YubiKeyLogin")

        'Log received values
        _log.AddText("Evaluating Login. Received Values     AccountName    " & authUser.AccountName, True, "YubiKeyLogin")
        _log.AddText("Evaluating Login.                     Passcode       " & Logfile.FormatPassword(passcode, ""), True, "YubiKeyLogin")
        _log.AddText("Evaluating Login.                     IPAddress      " & IPAddress, True, "YubiKeyLogin")
        _log.AddText("Evaluating Login.                     ignorePINCode  " & ignorePINCode.ToString(), True, "YubiKeyLogin")

        ' When the system is not enabled for YubiKey OTP, the method returns ServiceNotAvailable
        ' before any device lookup and logs event 2850.
        If Not _globalSettings.YubiKeyOtpEnabled Then
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} could not authenticate with YubiKey as the system is not enabled for YubiKey OTP.", EventLogEntryType.Warning, 2850, authUser.AccountSid)
            _log.AddText("Returning: ServiceNotAvailable", True, "YubiKeyLogin")
            Return LogonReturnCodes.ServiceNotAvailable
        End If

        Dim pinCode As String
        Dim usePinAsADPassword As Boolean
        Dim offlineTokenValues As List(Of YubiKeyStorage) = Nothing
        Dim onlineTokenIDs As List(Of String) = Nothing
        Dim yubiKeyPublicIDs As New List(Of String)

        Try
            _log.AddText("Evaluating YubiKey. Core and User settings populated. ", True, "YubiKeyLogin")

            _log.AddText("Getting provisioned YubiKeys.", True, "YubiKeyLogin")
            ' Only enabled hardware YubiKey devices count, so a disabled key's ID never matches in
            ' the check below.
            yubiKeyPublicIDs.AddRange(authUser.GetEnabledDeviceIds(DeviceTypes.YubikeyHardware))

            _log.AddText($"yubiKeyPublicIDs count: {yubiKeyPublicIDs.Count}", True, "YubiKeyLogin")

            ' A passcode that contains none of the registered IDs skips validation and falls
            ' through to the shared failure event and InvalidPIN.
            If IsOtpFromValidDevices(passcode, yubiKeyPublicIDs) Then

                'set pin as nothing if supplied value is false
                If ignorePINCode Then
                    _log.AddText("Ignore PINcode is true. Setting pinCode to nothing.", True, "YubiKeyLogin")
                    pinCode = String.Empty
                    usePinAsADPassword = False
                Else
                    _log.AddText("Ignore PINcode is false. Using YubiKeyOtpPin.", True, "YubiKeyLogin")
                    pinCode = authUser.YubiKeyOtpPin
                    usePinAsADPassword = authUser.YubiKeyOtpPinIsAdPassword
                End If

                ' After a successful ID match the list is non-empty, so in practice this guard
                ' always passes.
                If yubiKeyPublicIDs IsNot Nothing AndAlso yubiKeyPublicIDs.Count > 0 Then

                    _log.AddText("New YubiKeyDatabase", True, "YubiKeyLogin")
                    Dim yubikeyDatabase = New YubiKeyDatabase("YubiKeys", _log)
                    _log.AddText("Load YubiKeyDatabase", True, "YubiKeyLogin")
                    yubikeyDatabase.Load()
                    _log.AddText($"yubikeyDatabase.Loaded: {yubikeyDatabase.Loaded}", True, "YubiKeyLogin")
                    ' When the database loads, GetTokenDetails splits the IDs into online IDs
                    ' (Item1) and stored offline records (Item2). If it does not load, every
                    ' registered ID is treated as online and no offline records exist. In both
                    ' branches online IDs are replaced by an empty list when online validation is
                    ' disabled, so with the database unloaded and online disabled the engine
                    ' receives two empty lists.
                    If yubikeyDatabase.Loaded Then
                        _log.AddText("Calling GetTokenDetails", True, "YubiKeyLogin")
                        Dim tokenDetails = yubikeyDatabase.GetTokenDetails(yubiKeyPublicIDs, False)
                        _log.AddText($"YubiKeyOtpOnlineEnabled: {_globalSettings.YubiKeyOtpOnlineEnabled}", True, "YubiKeyLogin")
                        onlineTokenIDs = If(_globalSettings.YubiKeyOtpOnlineEnabled, tokenDetails.Item1, New List(Of String))
                        offlineTokenValues = tokenDetails.Item2
                    Else
                        _log.AddText($"YubiKeyOtpOnlineEnabled: {_globalSettings.YubiKeyOtpOnlineEnabled}", True, "YubiKeyLogin")
                        onlineTokenIDs = If(_globalSettings.YubiKeyOtpOnlineEnabled, yubiKeyPublicIDs, New List(Of String))
                        offlineTokenValues = New List(Of YubiKeyStorage)
                    End If

                    _log.AddText($"onlineTokenIDs Count: {onlineTokenIDs.Count}", True, "YubiKeyLogin")
                    _log.AddText($"offlineTokenValues Count: {offlineTokenValues.Count}", True, "YubiKeyLogin")

                    ' The engine fills outputValue with the record of the device that validated;
                    ' it is used below for the device ID, the device update and the database
                    ' write-back.
                    Dim outputValue As YubiKeyStorage = Nothing
                    _log.AddText("Calling Engine.ValidatePasscode()", True, "YubiKeyLogin")
                    If Fenrirex.Yubikey.Engine.ValidatePasscode(passcode, onlineTokenIDs, usePinAsADPassword, pinCode, authUser.ToAdFormat, offlineTokenValues, outputValue, _log) Then
                        _log.AddText("Valid YubiKey OTP received. Creating Event Data.", True, "YubiKeyLogin")

                        'Setup Domain for event logs
                        Dim _eventData As New EventData
                        _log.AddText($"Adding Domain realm {authUser.Realm}.", True, "YubiKeyLogin")
                        _eventData.AddDomain(authUser.Realm)

                        _log.AddText("Domain addded.", True, "YubiKeyLogin")

                        _log.AddText($"IPAddress : {IPAddress}.", True, "YubiKeyLogin")

                        ' The success event is 1607 for a local request and 1608 for RADIUS, both
                        ' carrying the realm event data.
                        If String.IsNullOrEmpty(IPAddress) Then
                            EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using YubiKey with the Device ID ({outputValue.PublicId}).", EventLogEntryType.Information, 1607, authUser.AccountSid, _eventData)
                        Else
                            EventLog.WriteEntry(EventLogs.FenrirexCore, $"{authUser} successfully authenticated using YubiKey with the Device ID ({outputValue.PublicId}) via RADIUS from IP address {IPAddress}.", EventLogEntryType.Information, 1608, authUser.AccountSid, _eventData)
                        End If
                        _log.AddText($"Calling GetYubiKeyAuthenticatorDevice.  authUser.AccountName : { authUser.AccountName}", True, "YubiKeyLogin")
                        ' The device record is built from the validated YubiKey record, then its
                        ' last-used time is stamped and written into the user's token hardware.
                        Dim tokenDevice As Device = Me.GetYubiKeyAuthenticatorDevice(authUser, outputValue)
                        tokenDevice.LastUsed = Date.Now
                        authUser.UpdateTokenHardware(tokenDevice)
                        _log.AddText($"device : {tokenDevice}", True, "YubiKeyLogin")

                        'Update user setting
                        tokenDevice.LastUsed = Date.Now
                        _log.AddText("Added lastUsed time. Calling UpdateTokenHardware", True, "YubiKeyLogin")
                        authUser.UpdateTokenHardware(tokenDevice)
                        _log.AddText("UpdateTokenHardware complete.", True, "YubiKeyLogin")

                        ' The existing last-login entries are copied, a new entry from the engine
                        ' (based on Timestep and those prior entries) is appended, and the array
                        ' is replaced, so older entries are kept.
                        Dim newLastLogins As New List(Of String)(authUser.YubiKeyOtpLastLogins)
                        Dim newLastLogin As String = Fenrirex.Yubikey.Engine.GetMessage(Timestep, authUser.YubiKeyOtpLastLogins, _log)
                        newLastLogins.Add(newLastLogin)
                        authUser.YubiKeyOtpLastLogins = newLastLogins.ToArray

                        ' A successful login clears any pending RADIUS access challenge before the
                        ' user is saved.
                        If authUser.RadiusAccessChallengeSet <> Nothing Then
                            _log.AddText("Removing RadiusAccessChallengeSet value", True, "YubiKeyLogin")
                            authUser.RadiusAccessChallengeSet = Nothing
                        End If

                        _log.AddText("Saving user settings. Valid login using YubiKey.", True, "YubiKeyLogin")
                        ' The user is saved before the YubiKey database is touched, so a failure
                        ' in the database update still reaches the catch with the user's changes
                        ' already persisted.
                        authUser.Save(False)

                        ' Per the log text, slot 9999 marks an online YubiKey; only offline
                        ' records get their slot, session counter, use counter and timestamp
                        ' written back to the database.
                        If outputValue Is Nothing OrElse outputValue.Slot = 9999 Then
                            _log.AddText("outputValue is Nothing or is an online YubiKey. Dont save.", True, "YubiKeyLogin")
                        Else
                            _log.AddText("Updating YubiKey database with outputValue", True, "YubiKeyLogin")
                            yubikeyDatabase.UpdateYubiKey(outputValue.PublicId, outputValue.Slot, outputValue.SessionCounter, outputValue.UseCounter, outputValue.TimeStamp)
                        End If

                        ' The PIN-change check runs after all saves, so a user who must change the
                        ' PIN still has the login recorded but gets RequireMIPChange instead of
                        ' Succeeded.
                        If authUser.YubiKeyOtpPinMustChange = True Then
                            _log.AddText("Returning: RequireMIPChange", True, "YubiKeyLogin")
                            Return LogonReturnCodes.RequireMIPChange
                        Else
                            _log.AddText("Returning: Succeeded", True, "YubiKeyLogin")
                            Return LogonReturnCodes.Succeeded
                        End If

                    Else
                        _log.AddText("User failed YubiKey Multi-Factor login attempt.", True, "YubiKeyLogin")
                    End If
                End If
                ' Reached when the engine rejects the OTP; it then shares the failure event and
                ' return below with the unregistered-device path.
                _log.AddText("User failed YubiKey login. Return InvalidPIN", True, "YubiKeyLogin")

            Else
                _log.AddText("The YubiKey used has not been registered to the current user.", True, "YubiKeyLogin")
            End If

            ' Both failure paths log event 2515 locally or 2516 via RADIUS and return InvalidPIN,
            ' without saying whether the device or the code was at fault.
            If String.IsNullOrEmpty(IPAddress) Then
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate YubiKey user {authUser}{vbCrLf}An invalid YubiKey OTP was supplied.", EventLogEntryType.Warning, 2515, authUser.AccountSid)
            Else
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"Failed to authenticate YubiKey user {authUser} via RADIUS from IP address {IPAddress}.{vbCrLf}An invalid YubiKey OTP was supplied.", EventLogEntryType.Warning, 2516, authUser.AccountSid)
            End If
            _log.AddText("Returning: InvalidPIN", True, "YubiKeyLogin")
            Return LogonReturnCodes.InvalidPIN

        Catch ex As Exception
            ' Errors from device lookup, database access, the engine or saving are logged as event
            ' 3523 or 3524 by IP presence and reported as AccountRelatedErrors.
            If String.IsNullOrEmpty(IPAddress) Then
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating YubiKey user {authUser}{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3523, authUser.AccountSid)
            Else
                EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred authenticating YubiKey user {authUser} via RADIUS from IP address {IPAddress}.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3524, authUser.AccountSid)
            End If
            _log.AddText($"An unexpected error occurred authenticating YubiKey user {authUser}. {ex}", True, "YubiKeyLogin")
            _log.AddText("Returning: AccountRelatedErrors", True, "YubiKeyLogin")
            Return LogonReturnCodes.AccountRelatedErrors
        End Try

    End Function

#End Region

End Class
