Imports System.Globalization
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.VisualBasic
Namespace PinPass
''' <summary>
''' Checks passcodes made of a PIN or directory password plus a time-based code, and builds the
''' message strings, codes and pre-sent tokens they depend on. All state (used messages, pre-sent
''' tokens) is passed in and handed back through ByRef arguments.
''' </summary>
Public Class Engine
    Inherits AbstractEngine

    ''' <summary>
    ''' Indexed by digit count, so DIGITS_POWER(6) is 1,000,000. GetTOTPToken clamps the digit count
    ''' to 6 to 9, which keeps the index inside this table and every value inside Integer.
    ''' </summary>
    Private Shared DIGITS_POWER() As Integer = New Integer() {1, 10, 100, 1000, 10000, 100000, 1000000, 10000000, 100000000, 1000000000}

    ''' <summary>
    ''' Seconds per step. Tolerance offsets and pre-sent tokens move in whole minutes, so each
    ''' offset is exactly one step only when the step is 60.
    ''' </summary>
    Public Shared DefaultTimeStep As Integer = 60

    ''' <summary>
    ''' Returns True on the first candidate OTP that validates. lastLogins, and the pre-sent tokens
    ''' inside ValidateOTP, come back updated through ByRef.
    ''' </summary>
    Public Shared Function ValidatePasscode(pincodeLength As Integer, enteredChars As String, ByRef lastLogins() As String, tokenseeds()() As Byte, timeStep As Integer, toleranceLevel As Integer, tolerancePeriod As Integer, ByVal preSendToken() As String, tokenLifeSpan As Integer, pinPosition As PinPositions, ADPassword As Boolean, PIN As String, username As String, ByRef validTimeOffset As Integer, ByRef validTokenPosition As Integer, ByRef failReason As String, log As Logfile) As Boolean
        log.AddHeader1("ValidatePasscode")

        Dim aryPossiblePasswords As New ArrayList
        log.AddText(String.Format("Starting ValidatePasscode PINPass."), True, "ValidatePasscode")

        ' Only the count is logged, and the Try keeps a logging failure from stopping validation.
        Try
            If preSendToken Is Nothing Then
                log.AddText(String.Format("Presend Token Count: Nothing"), True, "ValidatePasscode")
            Else
                log.AddText(String.Format("Presend Token Count: {0}", preSendToken.Length), True, "ValidatePasscode")
            End If
        Catch ex As Exception
            log.AddText(String.Format("Presend Token Count: Unknown"), True, "ValidatePasscode")
        End Try

        If ADPassword Then
            log.AddText("Processing AD Password with Possible PIN", True, "ValidatePasscode")
            If ProcessADPasswordWithPossiblePin(pincodeLength, enteredChars, pinPosition, aryPossiblePasswords, username, failReason, log) Then
                log.AddText("AD password is valid", True, "ValidatePasscode")
                If Not aryPossiblePasswords Is Nothing AndAlso aryPossiblePasswords.Count > 0 Then
                    For Each p As String In aryPossiblePasswords
                        log.AddText(String.Format("Validating OTP of length: {0}", If(p Is Nothing, 0, p.Length)), True, "ValidatePasscode")
                        If ValidateOTP(pincodeLength, p, lastLogins, tokenseeds, timeStep, toleranceLevel, tolerancePeriod, preSendToken, tokenLifeSpan, validTimeOffset, validTokenPosition, log) Then
                            Return True
                        End If
                    Next
                Else
                    failReason = "No possible OTPs were found."
                    log.AddText("No possible OTPs were found.", True, "ValidatePasscode")
                    Return False
                End If
            Else
                log.AddText(String.Format("Fail Reason: {0}", failReason), True, "ValidatePasscode")
                Return False
            End If
        Else
            log.AddText("Evaluating static PIN", True, "ValidatePasscode")
            If ValidateStaticPIN(enteredChars, pinPosition, aryPossiblePasswords, PIN, True, log) Then
                log.AddText("Static PIN ok", True, "ValidatePasscode")
                If Not aryPossiblePasswords Is Nothing AndAlso aryPossiblePasswords.Count > 0 Then
                    For Each p As String In aryPossiblePasswords
                        log.AddText(String.Format("Testing OTP of length: {0}", If(p Is Nothing, 0, p.Length)), True, "ValidatePasscode")
                        If ValidateOTP(pincodeLength, p, lastLogins, tokenseeds, timeStep, toleranceLevel, tolerancePeriod, preSendToken, tokenLifeSpan, validTimeOffset, validTokenPosition, log) Then
                            Return True
                        End If
                    Next
                Else
                    failReason = "No possible OTPs were found."
                    log.AddText("No possible OTPs were found.", True, "ValidatePasscode")
                    Return False
                End If
            Else
                failReason = String.Format("The Static PIN for {0} was incorrect.", username)
                log.AddText(String.Format("The Static PIN for {0} was incorrect.", username), True, "ValidatePasscode")
                Return False
            End If
        End If
        ' Reached only when every candidate OTP failed. failReason is left unchanged on this path.
        Return False
    End Function

    ''' <summary>
    ''' Tries each seed in order and stops at the first match. validTokenPosition counts up from the
    ''' value passed in, one for each seed that fails without an exception. Both out values are
    ''' zeroed when nothing matches.
    ''' </summary>
    Public Shared Function ValidateOTP(pincodeLength As Integer, enteredChars As String, ByRef lastLogins() As String, tokenseeds()() As Byte, timeStep As Integer, toleranceLevel As Integer, tolerancePeriod As Integer, ByRef preSendToken() As String, tokenLifeSpan As Integer, ByRef validTimeOffset As Integer, ByRef validTokenPosition As Integer, log As Logfile) As Boolean

        log.AddHeader1("ValidateOTP")
        log.AddText("Received values : enteredChars length = " & If(enteredChars Is Nothing, 0, enteredChars.Length), True, "ValidateOTP")

        'If pin has not been entered
        If String.IsNullOrEmpty(enteredChars) Then
            log.AddText("Passcode received is empty. Return False", True, "ValidateOTP")
            Return False
        End If

        If tokenseeds Is Nothing OrElse tokenseeds.Length = 0 Then
            log.AddText("tokenSeeds received are empty. Return False", True, "ValidateOTP")
            Return False
        End If

        ' Any length other than pincodeLength is rejected. GetTOTPToken clamps lengths to 6 to 9,
        ' so only a pincodeLength in that range can ever match.
        If enteredChars.Length <> pincodeLength Then
            log.AddText("Passcode received is less than pincode length. Return False", True, "ValidateOTP")
            Return False
        End If

        log.AddText(String.Format("toleranceLevel: {0}", toleranceLevel), True, "ValidateOTP")
        log.AddText(String.Format("tolerancePeriod: {0}", tolerancePeriod), True, "ValidateOTP")

        log.AddText("Performing Passcode testing.", True, "ValidateOTP")
        For Each tokenseed In tokenseeds
            Try
                If PerformValidation(pincodeLength, enteredChars, tokenseed, lastLogins, timeStep, toleranceLevel, tolerancePeriod, preSendToken, tokenLifeSpan, validTimeOffset, log) Then
                    log.AddText(String.Format("Valid token found at position: {0}", validTokenPosition), True, "ValidateOTP")
                    Return True
                End If
                ' A seed that throws is logged and skipped without advancing the position.
                validTokenPosition += 1
            Catch ex As Exception
                log.AddText(String.Format("Exception in ValidateOTP. {0}", ex), True, "ValidateOTP")
            End Try
        Next

        ' Cleared so a failed check never reports the offset or position of an earlier attempt.
        validTokenPosition = 0
        validTimeOffset = 0
        Return False

    End Function

    ''' <summary>
    ''' Rebuilds the used-message list. It keeps only 16-character entries whose decoded time lies
    ''' within toleranceLevel * tolerancePeriod minutes of now, in either direction, and then adds
    ''' the new message once. Entries that fail to decode are dropped silently.
    ''' </summary>
    Public Shared Sub AppendLastLogin(toleranceLevel As Integer, tolerancePeriod As Integer, lastLoginAttempt As String, ByRef lastLoginAttempts() As String, timeStep As Integer)
        ' For example, level 2 and period 5 keep entries within 10 minutes.
        Dim windowTolerance As Integer = toleranceLevel * tolerancePeriod
        ' Build the last logins array so we can use it.
        Dim aryLastLoginAttempts As New List(Of String)
        Dim lastLoginDateTime As DateTime
        For Each oldLastLoginAttempt As String In lastLoginAttempts
            ' Check that it is the same length as the we expect the message to be (datetime portion only)
            If Not String.IsNullOrEmpty(oldlastLoginAttempt) Then
                If oldLastLoginAttempt.Length = 16 Then
                    Try
                        lastLoginDateTime = GetDateTimefromMessage(oldLastLoginAttempt, timeStep)
                        ' Remove entries earlier than tolerance level * tolerance period from current datetime
                        If Math.Abs(DateDiff(DateInterval.Minute, lastLoginDateTime, DateTime.UtcNow)) <= windowTolerance Then aryLastLoginAttempts.Add(oldLastLoginAttempt)
                    Catch ex As Exception

                    End Try
                End If
            End If
        Next
        ' Add it to the logins if it is not contained
        If Not aryLastLoginAttempts.Contains(lastLoginAttempt) Then aryLastLoginAttempts.Add(lastLoginAttempt)

        ' Set the last logi array to the updated list.
        lastLoginAttempts = aryLastLoginAttempts.ToArray
    End Sub

    ''' <summary>
    ''' Order: unused pre-sent tokens first, then the current step, then steps at -1, +1, -2, +2
    ''' minutes and so on. Every match is recorded in lastLogins so the same message cannot match
    ''' again.
    ''' </summary>
    Public Shared Function PerformValidation(pincodeLength As Integer, enteredChars As String, seed() As Byte, ByRef lastLogins() As String, timeStep As Integer, toleranceLevel As Integer, tolerancePeriod As Integer, ByRef preSendToken() As String, tokenLifeSpan As Integer, ByRef validTimeOffset As Integer, log As Logfile) As Boolean

        log.AddHeader1("PerformValidation")

        ' Get the time now
        Dim timeNow As DateTime = DateTime.UtcNow

        Dim message As String

        'Evaluate the pre-sent tokens
        'These are the next n tokens we sent to the user
        'due to the user having no network connection.
        If Not preSendToken Is Nothing AndAlso preSendToken.Length > 0 Then
            ' Walks from the end. With the layout from GeneratePreSendTokens this is the earliest
            ' time first.
            For Idx As Integer = preSendToken.Length - 1 To 0 Step -1
                ' If the presend key has not been used yet.
                If preSendToken(Idx).Split("-")(1).ToString = "0" Then

                    ' Entries are "message-flag", where "0" means unused. A token is accepted
                    ' while its time is no more than tokenLifeSpan minutes before now. Any
                    ' exception, such as an undecodable message, skips that entry.
                    message = preSendToken(Idx).Split("-")(0).ToString
                    ' Check that the key has not expired by calculating its age versus the tokengraceinterval property.
                    Try
                        ' If the key is within time bounds.
                        If DateDiff(DateInterval.Minute, DateTime.UtcNow, GetDateTimefromMessage(message, timeStep)) >= -tokenLifeSpan AndAlso Not lastLogins.Contains(message) AndAlso enteredChars = GetTOTPToken(seed, message, pincodeLength, ) Then
                            ' Set the presendKey as used.
                            preSendToken = SetPresendKeyAsUsed(message, preSendToken, timeStep)
                            ' Add it to the last logins
                            AppendLastLogin(toleranceLevel, tolerancePeriod, message, lastLogins, timeStep)
                            ' preSendToken is ByRef, so the caller receives the marked array.
                            Return True
                        End If
                    Catch ex As Exception

                    End Try

                End If
            Next
        End If

        ' This is used only when using T-OTP 
        message = GetMessage(timeStep, lastLogins, log)

        ' Check the simple case.
        If enteredChars = GetTOTPToken(seed, message, pincodeLength, ) Then
            ' The message may carry a counter prefix from GetMessage. Storing it means the next
            ' use of the same step produces yet another message.
            AppendLastLogin(toleranceLevel, tolerancePeriod, message, lastLogins, timeStep)
            validTimeOffset = 0
            Return True
        End If

        ' We have not found it, we now need to check based on the tolerance settings. 
        For Idx As Integer = 1 To toleranceLevel + 1 Step 1

            ' Check the last period
            log.AddText("Evaluating previous period", True, "PerformValidation")
            ' Offsets are whole minutes and run up to toleranceLevel + 1. The earlier side is
            ' tried before the later one at each distance.
            message = GetMessage(DateAdd(DateInterval.Minute, -Idx, timeNow), timeStep, lastLogins, log)
            If enteredChars = GetTOTPToken(seed, message, pincodeLength, ) Then
                AppendLastLogin(toleranceLevel, tolerancePeriod, message, lastLogins, timeStep)
                ' Reported in minutes, with negative meaning the client's code was for an earlier
                ' time.
                validTimeOffset = -Idx
                Return True
            End If
            log.AddText("Previous Evaluation failed", True, "PerformValidation")
            ' Check the next period
            log.AddText("Evaluating next period", True, "PerformValidation")
            message = GetMessage(DateAdd(DateInterval.Minute, Idx, timeNow), timeStep, lastLogins, log)
            If enteredChars = GetTOTPToken(seed, message, pincodeLength, ) Then
                AppendLastLogin(toleranceLevel, tolerancePeriod, message, lastLogins, timeStep)
                validTimeOffset = Idx
                Return True
            End If
            log.AddText("Post Evaluation failed", True, "PerformValidation")

        Next

        validTimeOffset = 0

        ' Return failure.
        Return False

    End Function
    ''' <summary>
    ''' Marks the matched key and every key whose decoded time is the same or later. The 4-character
    ''' prefix is ignored in that comparison.
    ''' </summary>
    Private Shared Function SetPresendKeyAsUsed(key As String, presendKey() As String, timeStep As Integer) As String()
        Dim updatedKeys() As String
        Dim i As Integer

        Dim pinPassdateTime As DateTime = GetDateTimefromMessage(key, timeStep)

        ' Arrays are reference types, so this writes into presendKey itself as well as the
        ' returned array.
        updatedKeys = presendKey
        For Each foundKey In presendKey
            ' Get the proper key from the list and set as used.
            If foundKey.Split("-")(0) = key Then
                updatedKeys(i) = key & "-1"
            Else
                ' Compare the foundKey to the provided key so that we can occur tokens sent after the provided keys as used also.
                If DateDiff(DateInterval.Second, pinPassdateTime, GetDateTimefromMessage(foundKey.Split("-")(0).ToString, timeStep)) >= 0 Then
                    ' Set the key to used.
                    updatedKeys(i) = foundKey.Split("-")(0) & "-1"
                Else
                    updatedKeys(i) = foundKey
                End If
            End If
            i += 1
        Next

        Return updatedKeys
    End Function
    ''' <summary>
    ''' True for a missing or empty list. Because marking spreads to later times, the last entry
    ''' (the earliest time when built by GeneratePreSendTokens) is flagged only once it has been
    ''' used itself, and by then every entry is flagged.
    ''' </summary>
    Public Shared Function LastPreSentKeyUsed(presendKeys() As String) As Boolean
        If presendKeys Is Nothing OrElse presendKeys.Length = 0 Then Return True
        If presendKeys(presendKeys.Length - 1).Split("-")(1) = "1" Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Dashes are removed first, since ConvertHEXStringToByteArray stops reading at the first dash.
    ''' </summary>
    Public Shared Function SeedStringToByteArray(seed As String) As Byte()
        Dim pinPassKey() As Byte
        Dim seedStringhex As String

        ' We will convert a hex string to a byte array using C#s convert function.
        ' The builting convert.Tobyte function requires no dashes or hyphens be present in the string so 
        ' we will remove these if found before passing the string
        ' After conversion to hex the key string will have dashes in it every two chars.
        ' eg A1-B3-87-99-00-11-00-FF
        ' conversion to byte will produce 8 bytes from those 8 hex pairs not 16.
        '
        ' if key is a byte array it will be an even number and have a byte pair for each value.
        ' if key is a string the length will be double as each byte in its byte array form
        ' is now two bytes in its asciii representation and seperated by dashes. (going back the here
        ' the bytearray representation of the key will contain 2x bytes for example 16 bytes or 32 bytes

        seedStringhex = seed

        ' We now need to convert the string to a byte arr for the pinpass function
        pinPassKey = ConvertHEXStringToByteArray(seedStringhex.Replace("-", ""))

        Return pinPassKey
    End Function
    ''' <summary>
    ''' Appends one NextRandom(0, 10) value per position. A pinLength of zero or less gives an empty
    ''' string.
    ''' </summary>
    Public Shared Function GenerateRandomPIN(pinLength As Integer) As String

        Dim pin As New System.Text.StringBuilder

        ' Generate a number that is in the same character count as the pincodelength
        For Idx As Integer = 1 To pinLength

            pin.Append(SymmetricCrypto.NextRandom(0, 10).ToString)

        Next

        Return pin.ToString

    End Function

    Public Shared Function GetUnixTime() As String
        Return GetUnixTime(DateTime.UtcNow)
    End Function

    ''' <summary>
    ''' Whole seconds from 1970-01-01 to timeFrame, with no time-zone conversion, so the caller must
    ''' pass UTC.
    ''' </summary>
    Public Shared Function GetUnixTime(timeFrame As DateTime) As String

        Dim dtReferenceDateTime As New DateTime(1970, 1, 1, 0, 0, 0)

        Dim dtDateTimeDifference As Long = DateDiff(DateInterval.Second, dtReferenceDateTime, timeFrame).ToString

        ' Establish the corrent time.
        ' Convert the DateTime to a number of seconds using a reference of 1970-01-01 00:00:00 
        ' Current milliseconds elapsed since January 1, 1970

        Return dtDateTimeDifference

    End Function

    ''' <summary>
    ''' The first 4 characters are skipped, so counter prefixes do not change the time. For example,
    ''' "0001000000000002" with timeStep 60 gives 2 * 60 = 120 seconds, which is 00:02:00 on
    ''' 1970-01-01. Non-hex text throws, and so does a message shorter than 4 characters.
    ''' </summary>
    Public Shared Function GetDateTimefromMessage(message As String, timeStep As Integer) As DateTime

        Dim strTimeInt As String

        ' Get the hex value.
        strTimeInt = Strings.Right(message, message.Length - 4)

        ' Try to make the hex value a datetime.
        Dim dtReferenceDateTime As New DateTime(1970, 1, 1, 0, 0, 0)
        ' With the int value, add the seconds to it.
        Return DateAdd(DateInterval.Second, Long.Parse(strTimeInt, NumberStyles.HexNumber) * timeStep, dtReferenceDateTime)

    End Function


    ''' <summary>
    ''' Accepts only 16-digit numeric strings, of which the first 12 are year, month, day, hour and
    ''' minute. Seconds are dropped, the step is always 60 and no counter prefix is added. Other
    ''' entries are logged and left out, so the result can be shorter than the input.
    ''' </summary>
    Public Shared Function ConvertStandardMessageArrayToPinPassHexMessage(messages() As String, log As Logfile) As String()
        If messages Is Nothing Then
            log.AddText("Message array is Nothing", True, "ConvertStandardMessageArrayToPinPassHexMessage")
            Return Nothing
        End If
        'read timestamps in DTYYYYMMDDHHMM
        Dim strPinpassMessage As String
        Dim lstPimPassMessages As New List(Of String)
        For Each strMessage As String In messages
            If strMessage.Length = 16 AndAlso IsNumeric(strMessage) Then
                strPinpassMessage = GetMessage(New DateTime(CInt(Left(strMessage, 4)), CInt(Mid(strMessage, 5, 2)), CInt(Mid(strMessage, 7, 2)), CInt(Mid(strMessage, 9, 2)), CInt(Mid(strMessage, 11, 2)), 0), 60, Nothing, log)
                lstPimPassMessages.Add(strPinpassMessage)
                log.AddText("Standard message: " & strMessage.ToString & " = " & strPinpassMessage, True, "ConvertStandardMessageArrayToPinPassHexMessage")
            Else
                log.AddText("Message length: " & strMessage.Length.ToString, True, "ConvertStandardMessageArrayToPinPassHexMessage")
            End If
        Next
        log.AddText("Message array count: " & lstPimPassMessages.Count, True, "ConvertStandardMessageArrayToPinPassHexMessage")
        Return lstPimPassMessages.ToArray
    End Function
    Public Shared Function ConvertPinPassHexMessageToStandardMessage(message As String, timeStep As Integer) As String

        Dim strTimeInt As String = ""
        'Read the PinPass Message
        If IsDate(DateAdd(DateInterval.Second, Val("&H" & message), New DateTime(1970, 1, 1, 0, 0, 0))) Then
            ' Produces the 12-digit minute stamp plus "0000", giving 16 characters again. The
            ' whole string is read as hex, so a message with a counter prefix decodes to a
            ' different time than GetDateTimefromMessage gives. An empty string is returned if the
            ' date check fails.
            strTimeInt = DateAdd(DateInterval.Second, Val("&H" & message) * timeStep, New DateTime(1970, 1, 1, 0, 0, 0)).ToString("yyyyMMddHHmm") & "0000"
        End If
        Return strTimeInt

    End Function

    Public Shared Function GetMessage(timeStep As Integer, lastLogins() As String) As String
        Return GetMessage(timeStep, lastLogins, New Logfile)
    End Function

    Public Shared Function GetMessage(timeStep As Integer, lastLogins() As String, log As Logfile) As String
        Return GetMessage(DateTime.UtcNow, timeStep, lastLogins, Log)
    End Function
    ''' <summary>
    ''' Builds the 16-hex-digit step number used as the HMAC message.
    ''' </summary>
    Public Shared Function GetMessage(timeFrame As DateTime, timeStep As Integer, lastLogins() As String, log As Logfile) As String

        log.AddHeader1("GetMessage")

        Dim dtReferenceDateTime As New DateTime(1970, 1, 1, 0, 0, 0)

        Dim dtDateTimeDifference As Long = DateDiff(DateInterval.Second, dtReferenceDateTime, timeFrame)

        ' Establish the current time.
        ' Convert the DateTime to a number of seconds using a reference of 1970-01-01 00:00:00 Epoch. 
        ' Current milliseconds elapsed since January 1, 1970

        ' Get the key of the next token to be produced.
        ' Take number of seconds and divide it by the time step the engine is operating under
        ' numbersOfTokensSince1970 = numberOfSecondsSince1970 / timeStepInSeconds
        Dim remainderSeconds As Long
        ' For example, 120 seconds with timeStep 60 gives step 2, which becomes
        ' "0000000000000002".
        Dim numberOfSteps As Long = Math.DivRem(dtDateTimeDifference, timeStep, remainderSeconds)
        ' When forming the next code string take the number of tokens and convert to an hex value to produce 10 chars of text that ends up 8 bytes
        ' Remove any "-" put in the HEX format of the number of seconds by the convert util.
        ' Pad the beginning with zeros if the LENGTH of the HEX string is < 16 characters or 8 bytes
        ' 8 bytes are always required no matter what the timefactor for the building of the Message that is sent to the HMAC hashing routine
        Dim message As String

        message = numberOfSteps.ToString("X").ToUpper
        While message.Length < 16
            message = "0" & message
        End While

        Dim cnt As Integer
        If Not lastLogins Is Nothing Then
            ' If this step's message is already used, its first 4 characters are replaced by a
            ' rising counter, giving "0001000000000002" and so on. The decoded time stays the same
            ' but the code changes, so a code already used in this step will not match again.
            While lastLogins.Contains(message)
                cnt += 1
                message = PadString(cnt.ToString, 4, "0") & Right(message, message.Length - 4)
            End While
        End If
        log.AddText(String.Format("Time period for {0} : {1}", timeFrame, message), True, "GetMessage")
        Return message

    End Function

    Public Shared Function GetTOTPToken(seed As String, message As String, pincodeLength As Integer, Optional spaceOutValues As Boolean = False) As String
        Return GetTOTPToken(SeedStringToByteArray(seed), message, pincodeLength, spaceOutValues)
    End Function

    ''' <summary>
    ''' A 32-byte seed uses HMAC-SHA256 and a 64-byte seed uses HMAC-SHA512.
    ''' </summary>
    Public Shared Function GetTOTPToken(bytSeed() As Byte, message As String, pincodeLength As Integer, Optional spaceOutValues As Boolean = False) As String

        ' Digit length has to be between 6 and 9
        If pincodeLength < 6 Then pincodeLength = 6
        If pincodeLength > 9 Then pincodeLength = 9

        ' Get key length 32 binary = 256 or 64 bytes = 512 bits
        Dim strOtp As String
        Select Case bytSeed.Length
            Case 32 'SHA256 - Last byte value 224 
                strOtp = HMACSha256(message, bytSeed, pincodeLength)
            Case 64 'SHA512 - Last byte value 192
                strOtp = HMACSha512(message, bytSeed, pincodeLength)
            ' Any other seed length gives an empty code, which can never equal an entered passcode
            ' because ValidateOTP rejects empty input.
            Case Else
                strOtp = ""
        End Select

        ' For example, "123456" becomes "1 2 3 4 5 6".
        If spaceOutValues Then
            ' Putting a space between digits of the token to make them easier to read.
            strOtp = String.Join(" ", strOtp.ToCharArray.Select(Function(ch) ch.ToString))
        End If

        ' Output should look something like this: "2 6 4 6 2 5 7 4"

        Return strOtp

    End Function

    ''' <summary>
    ''' Each hex pair becomes one byte, so 16 hex characters become 8 bytes. Text after the first
    ''' dash is ignored, and a trailing single character is not read.
    ''' </summary>
    Private Shared Function ConvertHEXStringToByteArray(HEXString As String) As Byte()


        ' We will convert a hex string to a byte array using C#s convert function.
        ' The builting convert.Tobyte function requires no dashes or hyphens be present  in the string so 
        ' we will remove these if found before passing the string
        ' After conversion to hex the key string will have dashes in it every two chars.
        ' eg a1-b3-87-99-00-11-00-00-ff
        ' conversion to byte will produce 8 bytes instead of 16 from the hex string
        ' 8 hex pairs will not make sense to 8 bytes as it should be 16 from the 16 pairs of ascii chars.
        ' The HEXstring is therefore twice as long as the byte array form of the key.
        ' hence the length of the byte array form after first removing the dashes should be half of the hesstring -1
        Dim HEXValue As String

        If HEXString.Contains("-") Then
            HEXValue = HEXString.Split("-")(0)
        Else
            HEXValue = HEXString
        End If

        ' Set the hmac  key length this should be set only once.
        Dim MsgLength As Integer = HEXValue.Length
        ' An array to store the byte array version of the HEX Key
        ' Remember an md5 key is 16 bytes as an HMACMD5 byte array and 32 bytes as a byte array that contains hex values

        Dim bytInput(MsgLength / 2 - 1) As Byte

        ' This delimiter is to locate where to chop the string. Always two characters as
        ' hex values are in pairs.

        ' We checked and validated that the byte array key string would have been passed from outside the routine
        ' in the required format to be accepted by the pinpass JAVA library
        Dim j As Integer

        For I = 0 To MsgLength - 2 Step 2
            bytInput(j) = System.Convert.ToByte(HEXValue.Substring(I, 2), 16)
            j += 1
        Next

        Return bytInput

    End Function

    Protected Shared Function HMACSha256(time As String, bytSeed() As Byte, digits As Integer) As String

        ' No validation should be required as the key should meet the length requirements because it should originate from the HMAC hashing algorithm
        ' key is either 256 bits long or 512 bits long

        Dim hmaccryptoOBJ As HMACSHA256

        Dim bytHash() As Byte
        Dim fobOutput As String = ""
        Dim bytMessage() As Byte
        Dim octr As Integer
        Dim binary As Integer

        '   Remember it is important for success that any leading zeroes be included in the key byte arrays
        ' hence the correct number of bytes is present in the key. Leading zeros are incredibly important to the hasing alorithm
        ' and getting the correct time factor by which the hashing function works. It is a long number of seconds since 1970 that is
        ' encrypted. The seed needs to be consistent so the hasing of that time interval is consistent with the one that is
        'sent from the client. 

        While fobOutput.Length <> digits
            'convert the bytesecret to an predetermined length.
            bytMessage = ConvertHEXStringToByteArray(time)
            ' A new HMAC object is made on every pass of the loop, with the same seed.
            hmaccryptoOBJ = New HMACSHA256(bytSeed)
            bytHash = hmaccryptoOBJ.ComputeHash(bytMessage)
            hmaccryptoOBJ.Dispose()

            ' GOtp algorithm
            octr = bytHash(bytHash.Length - 1) And &HF
            ' Offset is the low nibble of the last hash byte, so at most 15, and it reads 4 bytes,
            ' up to index 18, which fits both hash sizes. Masking the top byte with &H7F keeps the
            ' value positive in Integer.
            binary = ((bytHash(octr) And &H7F) << 24) Or ((bytHash(octr + 1) And &HFF) << 16) Or ((bytHash(octr + 2) And &HFF) << 8) Or (bytHash(octr + 3) And &HFF)

            ' Put as string.
            fobOutput = (binary Mod DIGITS_POWER(digits)).ToString

            ' If numeric is left incomplete
            If fobOutput.Length < digits Then
                ' Reduce the timed based on who it worked for.
                If time.Contains("-") Then
                    time = time.Substring(0, time.LastIndexOf("-"c))
                End If

                ' A result with fewer digits than required is not zero-padded. Instead the message
                ' is altered here and hashed again until a full-length code comes out. The retry
                ' depends only on message and seed, so the same inputs always give the same code.
                Dim p As Integer = DetermineLastCharOccurencePosition(time, "0")
                time = PadString(((System.Convert.ToInt64(time.Substring(0, p), 16) + 1)).ToString("X"), p, "0") & time.Substring(p)

            End If
            ' If numeric got too long then prune
            If fobOutput.Length > digits Then
                fobOutput = Left(fobOutput, digits)
            End If
        End While

        Return fobOutput
    End Function

    Private Shared Function HMACSha512(time As String, bytSeed() As Byte, digits As Integer) As String

        ' No validation should be required as the key should meet the length requirements because it should originate from the HMAC hashing algorithm
        ' key is either 256 bits long or 512 bits long

        Dim hmaccryptoOBJ As HMACSHA512

        Dim bytHash() As Byte
        Dim fobOutput As String = ""
        Dim bytMessage() As Byte
        Dim octr As Integer
        Dim binary As Integer

        'convert the bytesecret to an predetermined length.

        '   Remember it is important for success that any leading zeroes be included in the key byte arrays
        ' hence the correct number of bytes is present in the key. Leading zeros are incredibly important to the hasing alorithm
        ' and getting the correct time factor by which the hashing function works. It is a long number of seconds since 1970 that is
        ' encrypted. The seed needs to be consistent so the hasing of that time interval is consistent with the one that is
        'sent from the client. 

        ' We must convert it to a byte array for the code to read the text as an array of ascii characters.
        ' since the string will only consiste of alphabetical charaters that represent hex values
        ' each char in the string will represent half of the intended value
        ' therefore two chars are required to represent a value that will be represented as one byte.
        ' therefore we need to pair each characters together in this case into a byte array as 
        ' we need to convert it back to a string to use as a Message to be encrypted in other procedures
        ' bytesecret is a byte array of nChar*2 length

        While fobOutput.Length <> digits
            bytMessage = ConvertHEXStringToByteArray(time)
            hmaccryptoOBJ = New HMACSHA512(bytSeed)
            bytHash = hmaccryptoOBJ.ComputeHash(bytMessage)
            hmaccryptoOBJ.Dispose()

            ' Google Authenticator algorithm
            octr = bytHash(bytHash.Length - 1) And &HF
            binary = ((bytHash(octr) And &H7F) << 24) Or ((bytHash(octr + 1) And &HFF) << 16) Or ((bytHash(octr + 2) And &HFF) << 8) Or (bytHash(octr + 3) And &HFF)

            ' Pin pass algorithm.
            fobOutput = (binary Mod DIGITS_POWER(digits)).ToString

            ' If numeric is left incomplete
            If fobOutput.Length < digits Then
                If time.Contains("-") Then time = time.Substring(0, time.LastIndexOf("-"c))
                ' Get the position of the code.
                Dim i As Integer = time.LastIndexOf("0"c) + 1
                ' The part of time up to and including its last "0" is read as a number, increased
                ' by one and padded back through PadString before retrying.
                time = PadString((System.Convert.ToInt64(time.Substring(0, i), 16) + 1).ToString("X"), i, "0") & time.Substring(i)
            End If
            ' If numeric got too long then prune
            If fobOutput.Length > digits Then
                fobOutput = Left(fobOutput, digits)
            End If
        End While

        Return fobOutput

    End Function

    ''' <summary>
    ''' Returns Nothing when keyCount is zero or less. Entry k is for k minutes before now, so index
    ''' 0 is the most recent.
    ''' </summary>
    Public Shared Function GeneratePreSendTokens(keyCount As Integer, timeStep As Integer, log As Logfile) As String()
        If keyCount > 0 Then
            Dim preSendTokens(keyCount - 1) As String
            Dim message As String
            For idxLoop As Integer = 1 To keyCount
                message = GetMessage(DateAdd(DateInterval.Minute, -idxLoop, DateTime.UtcNow), timeStep, Nothing, log)
                ' The index replaces the first 4 characters, so these messages, and their codes,
                ' differ from the plain message for the same step, while decoding to the same
                ' time. The "-0" suffix marks the token unused.
                preSendTokens(idxLoop - 1) = PadString(idxLoop.ToString, 4, "0") & Right(message, message.Length - 4) & "-0"
            Next
            Return preSendTokens
        End If
        Return Nothing
    End Function

End Class
End Namespace
