Imports System.Threading.Tasks
Imports YubicoDotNetClient

Namespace Yubikey
Public Class Engine
    Inherits AbstractEngine

    Private Const ClientId As String = "YOUR_YUBICO_CLIENT_ID"
    Private Const ApiKey As String = "YOUR_YUBICO_API_KEY"
    Public Const OtpLength As Integer = 44
    Public Const PublicIdLength As Integer = 12

    Public Shared Function ValidatePasscode(ByVal enteredChars As String, _
        ByVal onlineTokensIDs As List(Of String), ByVal ADPassword As Boolean, ByVal PIN As String, ByVal username As String, _
        ByVal offlineTokenValues As List(Of Offline.YubiKeyStorage), ByRef tokenResult As Offline.YubiKeyStorage, ByVal log As Logfile) As Boolean

        log.AddHeader1("ValidatePasscode")

        Dim arrPossibleOTPs As New ArrayList

        'Check AD Password first, if configured
        If ADPassword Then

            log.AddText("Evaluating AD password", True, "ValidatePasscode")

            If ProcessADPasswordAndPin(OtpLength, enteredChars, PinPositions.Any, arrPossibleOTPs, username, log) Then

                log.AddText("AD password is valid", True, "ValidatePasscode")

                'Check if possible passcodes are found
                If arrPossibleOTPs Is Nothing OrElse arrPossibleOTPs.Count = 0 Then
                    log.AddText("No possible OTPs", True, "ValidatePasscode")
                    Return False
                End If


            Else
                log.AddText("AD Password validation failed", True, "ValidatePasscode")
                Return False
            End If


        Else

            log.AddText("Evaluating static PIN ", True, "ValidatePasscode")
            If ValidateStaticPIN(enteredChars, PinPositions.Any, arrPossibleOTPs, PIN, False, log) Then
                log.AddText("Static PIN okay", True, "ValidatePasscode")

                'Cehck if possible passcodes are found
                If arrPossibleOTPs Is Nothing OrElse arrPossibleOTPs.Count = 0 Then
                    log.AddText("No possible OTPs", True, "ValidatePasscode")
                    Return False
                End If

            Else
                log.AddText("Static PIN validation failed", True, "ValidatePasscode")
                Return False
            End If

        End If

        '''''''''''''''' AD Password and static PIN evauations

        'Evaluate all piossible passcode
        log.AddText(String.Format("PossibleOTPs count: {0}", arrPossibleOTPs.Count), True, "ValidatePasscode")

        'Validate OTPs
        For Each possibleOTP As String In arrPossibleOTPs

            log.AddText(String.Format("Attempting to validate OTP: {0}", possibleOTP), True, "ValidatePasscode")
            If ValidateOtp(possibleOTP, onlineTokensIDs, offlineTokenValues, tokenResult, log) Then
                log.AddText(String.Format("ValidateOtp succeeded with OTP {0}. Returning True", possibleOTP), True, "ValidatePasscode")
                Return True
            End If

        Next

        'If no OTPs were successfully validated
        Return False

    End Function


    Public Shared Function ValidateOtp(ByVal otp As String, ByVal onlineTokensIDs As List(Of String), ByVal offlineTokens As List(Of Offline.YubiKeyStorage), _
        ByRef tokenResult As Offline.YubiKeyStorage, ByVal log As Logfile) As Boolean

        log.AddHeader1("ValidateOtp")
        log.AddText("Received values :    enteredChars: " & otp, True, "ValidateOtp")

        If String.IsNullOrEmpty(otp) Then
            log.AddText("OTP received is empty. Return False", True, "ValidateOtp")
            Return False
        ElseIf otp.Length <> OtpLength Then
            log.AddText("OTP received is malformed. Return False", True, "ValidateOtp")
            Return False
        End If

        If String.IsNullOrEmpty(ClientId) Then
            log.AddText("ClientId received is empty. Return False", True, "ValidateOtp")
            Return False
        ElseIf String.IsNullOrEmpty(ApiKey) Then
            log.AddText("APIkey received is empty. Return False", True, "ValidateOtp")
            Return False
        End If

        If (onlineTokensIDs Is Nothing OrElse onlineTokensIDs.Count = 0) AndAlso _
            (offlineTokens Is Nothing OrElse offlineTokens.Count = 0) Then
            log.AddText("No provisioned tokens provided. Return False", True, "ValidateOtp")
            Return False
        End If

        If Not String.Equals(otp, otp.ToLower, StringComparison.Ordinal) Then
            log.AddText("OTP provided in upper case. Converting to lower case.", True, "ValidateOtp")
            otp = otp.ToLower
        End If

        'Get the device public ID from the otp
        Dim otpPublicDeviceId As String = Offline.CheckYubiKey.GetPublicIdFromOtp(otp)
        log.AddText(String.Format("otpPublicDeviceId: {0}", otpPublicDeviceId), True, "ValidateOtp")

        Dim offlineYubikey As Boolean = False
        Dim offlineTokenResults As New List(Of Offline.YubiKeyStorage)

        Dim onlineYubikey As Boolean
        If IsNothing(onlineTokensIDs) Then
            log.AddText("onlineTokensIDs is nothing", True, "ValidateOtp")
        ElseIf onlineTokensIDs.Contains(otpPublicDeviceId) Then
            onlineYubikey = True
            log.AddText(String.Format("onlineTokenOTP: {0}", onlineYubikey), True, "ValidateOtp")
        End If

        If IsNothing(offlineTokens) Then
            log.AddText("offlineTokens is nothing", True, "ValidateOtp")
        Else
            For Each value As Offline.YubiKeyStorage In offlineTokens
                log.AddText(String.Format("Checking: {0} = {1}", value.PublicId, otpPublicDeviceId), True, "ValidateOtp")
                If value.PublicId = otpPublicDeviceId Then
                    log.AddText("Match found", True, "ValidateOtp")
                    offlineYubikey = True
                    offlineTokenResults.Add(value)
                End If
            Next
        End If

        log.AddText(String.Format("onlineTokenOTP: {0}", onlineYubikey), True, "ValidateOtp")
        log.AddText(String.Format("offlineTokenOTP: {0}", offlineYubikey), True, "ValidateOtp")

        'Return false there are no qualifying tokes of this type
        If Not onlineYubikey And Not offlineYubikey Then
            log.AddText("An non-provisioned token has been used for the user. Return False", True, "ValidateOtp")
            Return False
        End If


        'Evaluate each possible yubikey offline token match (i.e. there are multiple slot configured for the user with the same Yubikey
        If offlineYubikey Then

            log.AddText("Doing YubiKey Offline checks", True, "ValidateOtp")
            For Each storedValue As Offline.YubiKeyStorage In offlineTokenResults

                'Test yubikey offline
                Dim CheckYubiKey As New Offline.CheckYubiKey(storedValue)
                Try

                    log.AddText(String.Format("Validating YubiKey Offline with {0}-{1} and OTP {2}", storedValue.PublicId, storedValue.Slot, otp), True, "ValidateOtp")
                    CheckYubiKey.Validate(otp)

                    'Evaluate the offline result for this slot
                    If CheckYubiKey.ValidKey Then
                        tokenResult = CheckYubiKey.Storage
                        log.AddText(String.Format("YubiKey Offline passed validation for this slot."), True, "ValidateOtp")
                        Return True
                    Else
                        log.AddText(String.Format("YubiKey Offline failed validation for this slot."), True, "ValidateOtp")
                    End If

                Catch ex As Exception
                    log.AddText(String.Format("YubiKey Offline failed validation {0} for this slot.", ex.Message), True, "ValidateOtp")
                End Try

            Next

            'If we get this far then the Yubkeoffline Validation has failed
            log.AddText("YubiKey Offline failed validation. No matching offline storage values were found. Return False", True, "ValidateOtp")
        End If


        If onlineYubikey Then

            log.AddText(String.Format("Doing YubiKey Online checks, ClientId : {0}", ClientId), True, "ValidateOtp")
            Dim Verifier As New YubicoClient(ClientId, ApiKey)

            'Process response
            Try
                Dim yubiResponse As IYubicoResponse = Task.Run(Function() Verifier.VerifyAsync(otp)).GetAwaiter().GetResult()

                'No response
                If IsNothing(yubiResponse) Then
                    log.AddText("No response was received. Return False", True, "ValidateOtp")
                    Return False
                End If

                'Validate response
                log.AddText("A valid YubiKey client response received. Processing result.", True, "ValidateOtp")
                If yubiResponse.Status = YubicoResponseStatus.Ok Then

                    'Create a once-off storage value to be used for event generation for online yubikeys
                    log.AddText(String.Format("Ok response received. Creating once off YubiKeyStorage for device {0}.", otpPublicDeviceId), True, "ValidateOtp")
                    tokenResult = New Offline.YubiKeyStorage
                    tokenResult.PublicId = otpPublicDeviceId
                    tokenResult.Slot = 9999
                    tokenResult.PrivateId = ""
                    tokenResult.AesPrivateKey = ""
                    tokenResult.SessionCounter = 0
                    tokenResult.TimeStamp = 0
                    tokenResult.UseCounter = 0
                    log.AddText(String.Format("Returning True"), True, "ValidateOtp")

                    Return True

                Else
                    log.AddText("Non OK Response received: " & yubiResponse.Status.ToString, True, "ValidateOtp")
                    Return False
                End If


            Catch e As YubicoValidationFailure
                log.AddText(String.Format("YubiKey failed validation {0}. Return False", e.Message), True, "ValidateOtp")
                Return False
            End Try

        End If

        log.AddText("YubiKey failed validation. Return False", True, "ValidateOtp")
        Return False

    End Function

    Protected Shared Function ProcessADPasswordAndPin(ByVal pincodeLength As Integer, ByVal enteredChars As String, ByVal pinPosition As PinPositions, _
        ByRef arrPossibleOTPs As ArrayList, ByVal username As String, ByVal log As Logfile) As Boolean

        log.AddHeader2("ProcessADPasswordAndPin")

        Dim PIN As New List(Of String)
        arrPossibleOTPs.Clear()

        'Check if data was received
        If String.IsNullOrEmpty(enteredChars) Then
            log.AddText("Passcode received is empty. Return False", True, "ProcessADPasswordAndPin")
            Return False
        Else
            If enteredChars.Length < pincodeLength Then
                log.AddText("Passcode received is less than OTP. Return False", True, "ProcessADPasswordAndPin")
                Return False
            End If

        End If

        If enteredChars.Length = pincodeLength Then
            'If PinCode is the correct lenght then user has not entered an AD Password
            arrPossibleOTPs.Add(enteredChars)
            PIN.Add("")
            log.AddText("A blank AD Password has been retrieved.", True, "ProcessADPasswordAndPin")

        Else

            If pinPosition = PinPositions.Middle Then
                log.AddText("pinPosition provided as 'Middle'. Using 'Any' for YubiKey.", True, "ProcessADPasswordAndPin")
                pinPosition = PinPositions.Any
            End If

            If pinPosition = PinPositions.Left Or pinPosition = PinPositions.Any Then

                PIN.Add(Left(enteredChars, enteredChars.Length - pincodeLength))
                arrPossibleOTPs.Add(Right(enteredChars, pincodeLength))
            End If

            If pinPosition = PinPositions.Right Or pinPosition = PinPositions.Any Then
                PIN.Add(Right(enteredChars, enteredChars.Length - pincodeLength))
                Dim tempPinCode As String = Left(enteredChars, pincodeLength)
                arrPossibleOTPs.Add(tempPinCode)
            End If

            log.AddText("AD Password found in Passcode. Evaluating AD Password against domain.", True, "ProcessADPasswordAndPin")

        End If

        'Test the for each possible AD Password entered as Prefix or suffix
        If Not PIN Is Nothing Then
            If PIN.Count > 0 Then

                For Each possiblePIN As String In PIN

                    Dim domainResult As ValidateCredentialResults = ValidateAdCredentials(username, possiblePIN, log)

                    'Test AD password 
                    Select Case domainResult
                        Case ValidateCredentialResults.Success
                            Return True
                        Case Else
                            'Test next possible AD password
                    End Select
                Next

            End If
        End If


        'If neither Prefix or Suffix  was sucessful
        Return False

    End Function

    ''' <summary>
    ''' Converts a Unix date to a DateTime format
    ''' </summary>
    ''' <param name="message">Hex formatted message step ie. 0000000000000123</param>
    ''' <param name="timeStep">The time step used to divide (default of 30 sec)</param>
    ''' <returns>The converted date</returns>
    ''' <remarks>This method can be used to display the next time step where message = lastUsedMessage + 1</remarks>
    Public Shared Function GetDateTimefromMessage(ByVal message As String, timeStep As Integer) As DateTime
        Dim hex As String = Right(message, message.Length - 4)
        Dim unixDate As New DateTime(1970, 1, 1, 0, 0, 0)
        Dim lng As Long = (Long.Parse(hex, System.Globalization.NumberStyles.HexNumber)) * timeStep
        Dim date0 As Date = DateAdd(DateInterval.Second, lng, unixDate)
        Return date0
    End Function

    ''' <summary>
    ''' Used to convert a Unix date to 16 digit time step formatted for Dynamic Tokens. It takes into account the last successful login to prevent offset replays
    ''' </summary>
    ''' <param name="timeStep">The length in seconds of each time step (normally 30)</param>
    ''' <param name="lastLogins">An array of previous successful logins used to prevent offset replays</param>
    ''' <param name="log">The current stack</param>
    ''' <returns>The time formatted  as string with relication time offsets</returns>
    ''' <remarks>Time used is UTC</remarks>
    Public Shared Function GetMessage(ByVal timeStep As Integer, ByVal lastLogins As String(), ByVal log As Logfile) As String
        Return GetMessage(Date.UtcNow, timeStep, lastLogins, log)
    End Function

    ''' <summary>
    ''' Used to convert date.now() to Unix Epoch date then to 16 digit time step formatted for Dynamic Tokens. It takes into account the last successful login to prevent offset replays
    ''' </summary>
    ''' <param name="timeFrame">Time of the login</param>
    ''' <param name="timeStep">The length in seconds of each time step (normally 30)</param>
    ''' <param name="lastLogins">An array of previous successful logins used to prevent offset replays</param>
    ''' <param name="log">The current stack</param>
    ''' <returns>The time formatted  as string with relication time offsets</returns>
    ''' <remarks>Time zone is defined by the input</remarks>
    Public Shared Function GetMessage(ByVal timeFrame As Date, ByVal timeStep As Integer, ByVal lastLogins As String(), ByVal log As Logfile) As String
        log.AddHeader1("GetMessage")
        Dim unixDate As New DateTime(1970, 1, 1, 0, 0, 0)
        Dim time As Long = Math.DivRem(DateDiff(DateInterval.Second, unixDate, timeFrame), timeStep, 0)
        Dim Message As String = time.ToString("X").ToUpper

        While Message.Length < 16
            Message = "0" + Message
        End While

        If lastLogins IsNot Nothing Then
            Dim replaycount As Integer
            While lastLogins.Contains(Message)
                replaycount = replaycount + 1
                Message = AbstractEngine.PadString(replaycount.ToString, 4, "0", False) + Right(Message, Message.Length - 4)
            End While
        End If

        log.AddText(String.Format("Time period for {0} : {1}", timeFrame, Message), True, "GetMessage")

        Return Message
    End Function

    Public Shared Function GenerateRandomPIN(ByVal pinLength As Int32) As String
        Dim bldr = New System.Text.StringBuilder()
        For i As Integer = 1 To pinLength
            bldr.Append(SymmetricCrypto.NextRandom(0, 10).ToString())
        Next
        Dim PIN As String = bldr.ToString()

        Return PIN
    End Function

    Public Shared Function ConvertPinPassHexMessageToStandardMessage(ByVal message As String, timeStep As Integer) As String
        'Converts a PinPass Hex message to a 16 digit DT message. Returns string.empty if conversion is not possible

        Dim tempMessage As String = ""

        If Val("&H" & message) * timeStep <= (Date.MaxValue - New Date(1970, 1, 1, 0, 0, 0)).TotalSeconds AndAlso Val("&H" & message) * timeStep >= (Date.MinValue - New Date(1970, 1, 1, 0, 0, 0)).TotalSeconds Then
            tempMessage = DateAdd(DateInterval.Second, (Val("&H" & message) * timeStep), New Date(1970, 1, 1, 0, 0, 0)).ToString("yyyyMMddHHmm") & "0000"
        End If

        Return tempMessage
    End Function


End Class
End Namespace
