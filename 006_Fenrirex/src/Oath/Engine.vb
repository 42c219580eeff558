' Generates and checks time-based one-time passwords. Each code is an HMAC-SHA1 of a big-endian
' step counter counted from the Unix epoch, cut down to a fixed number of decimal digits.
' ValidatePasscode runs a static-PIN or ADPassword check that fills a list of candidate OTPs, and
' passes each candidate to ValidateOTP. ValidateOTP tries every token seed, and PerformValidation
' searches a window of counters around now for each seed. The caller's lastLogins array is shared
' state: matched counters are recorded there and skipped later, and AppendLastLogin trims it to
' the window. The other methods build provisioning URLs, list PINs over a drift window, and
' convert counters to a minute-precision date message and back.
Imports System.Security.Cryptography
Imports System.Text


Namespace Oath


Public Class Engine
    Inherits AbstractEngine


    ''' <summary>
    ''' Unix epoch in UTC. Every counter here is a count of steps from this instant, and
    ''' ConvertCounterToStandardMessage adds seconds back onto it.
    ''' </summary>
    Private Shared ReadOnly _epoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    ''' <summary>
    ''' Drift window for overloads that take no tolerance. At 30-second steps, 5 minutes becomes 10
    ''' steps each way in GetCurrentPINs, so 21 codes are accepted. It is Shared and not ReadOnly,
    ''' so a change applies process-wide.
    ''' </summary>
    Private Shared _defaultClockDriftTolerance As TimeSpan = TimeSpan.FromMinutes(5)
    ''' <summary>
    ''' The secret text is turned into bytes first (Base32-decoded or raw UTF-8), so both overloads
    ''' build the URL from the same key bytes.
    ''' </summary>
    Public Shared Function GenerateSetupCode(issuer As String, accountTitleNoSpaces As String, accountSecretKey As String, secretIsBase32 As Boolean) As SetupCode
        Dim secretBytes = ConvertSecretToBytes(accountSecretKey, secretIsBase32)
        Return GenerateSetupCode(issuer, accountTitleNoSpaces, secretBytes)
    End Function


    Public Shared Function GenerateSetupCode(issuer As String, accountTitleNoSpaces As String, accountSecretKey As Byte()) As SetupCode
        ' A title made only of whitespace is rejected too, even though the exception type speaks
        ' of null.
        If String.IsNullOrWhiteSpace(accountTitleNoSpaces) Then
            Throw New ArgumentNullException("accountTitleNoSpaces")
        End If

        ' The URL and the SetupCode both carry this Base32 form, not the raw bytes, so the
        ' authenticator receives the same key that GeneratePINAtInterval hashes.
        Dim encodedSecret = Base32.ToBase32String(accountSecretKey, False, False)
        '
        'url spec here https://code.google.com/p/google-authenticator/wiki/KeyUriFormat
        '
        accountTitleNoSpaces = RemoveWhitespace(Uri.EscapeDataString(accountTitleNoSpaces))
        Dim provisionUrl As String
        If String.IsNullOrWhiteSpace(issuer) Then
            provisionUrl = $"otpauth://totp/{accountTitleNoSpaces}?secret={encodedSecret}"
        Else
            provisionUrl = $"otpauth://totp/{UrlEncode(issuer)}:{accountTitleNoSpaces}?secret={encodedSecret}&issuer={UrlEncode(issuer)}"
        End If

        ' Account holds the escaped, whitespace-free title, not the text the caller passed in.
        Return New SetupCode(accountTitleNoSpaces, encodedSecret, provisionUrl)
    End Function
    ''' <summary>
    ''' ADPassword chooses the first-factor check: ProcessADPasswordWithPossiblePin or
    ''' ValidateStaticPIN decides whether to go on and fills possiblePasswords. Each candidate then
    ''' goes through ValidateOTP in list order, and the first success returns True. lastLogins,
    ''' validTimeOffset and validTokenPosition come back as ValidateOTP left them.
    ''' </summary>
    Public Shared Function ValidatePasscode(ByVal pincodeLength As Integer, ByVal enteredChars As String, ByRef lastLogins As Long(), ByVal tokenseeds As Byte()(), ByVal timeStep As Integer, ByVal toleranceLevel As Integer, ByVal tolerancePeriod As Integer, pinPosition As PinPositions, ByVal ADPassword As Boolean, ByVal PIN As String, username As String, ByRef validTimeOffset As Integer, ByRef validTokenPosition As Integer, ByRef failReason As String, log As Logfile) As Boolean
        'Function will only break out of the ADPassword check once the PIN Position check has been done
        log.AddHeader1("ValidatePasscode (Oath)")
        ' Filled by the first-factor helper. If that check passes but the list is empty, the
        ' result is "No possible OTPs were found."
        Dim possiblePasswords As New ArrayList
        If ADPassword Then
            'We need to ascertain if an AD Password has been entered.

            log.AddText("Processing AD Password with Possible PIN", True, "ValidatePasscode")
            If ProcessADPasswordWithPossiblePin(pincodeLength, enteredChars, pinPosition, possiblePasswords, username, failReason, log) Then
                log.AddText("AD password is valid", True, "ValidatePasscode")
                If possiblePasswords IsNot Nothing AndAlso possiblePasswords.Count > 0 Then
                    For Each possiblePassword As String In possiblePasswords
                        log.AddText($"Validating OTP: {Logfile.FormatPassword(possiblePassword, "")}", True, "ValidatePasscode")
                        If ValidateOTP(pincodeLength, possiblePassword, lastLogins, tokenseeds, timeStep, toleranceLevel, tolerancePeriod, validTimeOffset, validTokenPosition, log) Then
                            Return True
                        End If
                    Next
                Else
                    failReason = "No possible OTPs were found."
                    log.AddText("No possible OTPs were found.", True, "ValidatePasscode")
                    Return False
                End If
            Else
                ' failReason is not set here; the value logged is whatever
                ' ProcessADPasswordWithPossiblePin left in it.
                log.AddText($"Fail Reason: {failReason}", True, "ValidatePasscode")
                Return False
            End If
        Else
            'We may or may not have a PIN.
            log.AddText("Evaluating static PIN", True, "ValidatePasscode")
            If ValidateStaticPIN(enteredChars, pinPosition, possiblePasswords, PIN, True, log) Then
                log.AddText("Static PIN ok", True, "ValidatePasscode")
                If possiblePasswords IsNot Nothing AndAlso possiblePasswords.Count > 0 Then
                    For Each possiblePassword As String In possiblePasswords
                        log.AddText($"Testing OTP: {Logfile.FormatPassword(possiblePassword, "")}", True, "ValidatePasscode")
                        If ValidateOTP(pincodeLength, possiblePassword, lastLogins, tokenseeds, timeStep, toleranceLevel, tolerancePeriod, validTimeOffset, validTokenPosition, log) Then
                            Return True
                        End If
                    Next
                Else
                    failReason = "No possible OTPs were found."
                    log.AddText("No possible OTPs were found.", True, "ValidatePasscode")
                    Return False
                End If
            Else
                ' The reason names the user but not the entered text.
                failReason = $"The Static PIN for {username} was incorrect."
                log.AddText($"The Static PIN for {username} was incorrect.", True, "ValidatePasscode")
                Return False
            End If

        End If
        ' Reached only when candidates existed and none of them validated, and failReason is left
        ' unchanged in that case.
        Return False
    End Function
    ''' <summary>
    ''' Tries each token seed in array order through PerformValidation and stops at the first match.
    ''' validTokenPosition goes up once for each seed that fails without throwing, starting from the
    ''' caller's value; from 0 it ends as the index of the matching seed. If no seed matches, it is
    ''' reset to 0.
    ''' </summary>
    Public Shared Function ValidateOTP(ByVal pincodeLength As Integer, ByVal enteredChars As String, ByRef lastLogins As Long(), ByVal tokenseeds As Byte()(), ByVal timeStep As Integer, ByVal toleranceLevel As Integer, ByVal tolerancePeriod As Integer, ByRef validTimeOffset As Integer, ByRef validTokenPosition As Integer, log As Logfile) As Boolean
        '
        'This function is broken into two areas - 
        'Inputs being tested
        'Look through potential tokenseeds 
        'Test inputs against seed in potential time window

        log.AddHeader1("ValidateOTP (Oath)")
        log.AddText($"pincodeLength         {pincodeLength}", True, "ValidateOTP")
        log.AddText($"enteredChars          {Logfile.FormatPassword(enteredChars, "")}", True, "ValidateOTP")
        log.AddText($"timeStep              {timeStep}", True, "ValidateOTP")
        log.AddText($"toleranceLevel        {toleranceLevel}", True, "ValidateOTP")
        log.AddText($"tolerancePeriod       {tolerancePeriod}", True, "ValidateOTP")


        ' Empty input, no seeds and a length other than pincodeLength each return False before any
        ' hashing. The length check also rejects longer input, whatever the log text says.
        If String.IsNullOrEmpty(enteredChars) Then
            log.AddText($"Passcode received is empty. Return False", True, "ValidateOTP")
            Return False
        End If
        If tokenseeds Is Nothing OrElse tokenseeds.Length = 0 Then
            log.AddText($"tokenSeeds received are empty. Return False", True, "ValidateOTP")
            Return False
        End If
        If enteredChars.Length <> pincodeLength Then
            log.AddText($"Passcode received is less than pincode length. Return False", True, "ValidateOTP")
            Return False
        End If
        log.AddText($"Performing Passcode testing for {tokenseeds.Count} tokenseeds.", True, "ValidateOTP")

        For Each seed In tokenseeds
            ' An exception from one seed, such as the ArgumentException for an unsupported
            ' timeStep, is logged and the next seed is still tried. The position counter is not
            ' advanced for the seed that threw.
            Try
                If PerformValidation(pincodeLength, enteredChars, seed, lastLogins, timeStep, toleranceLevel, tolerancePeriod, validTimeOffset, log) Then
                    log.AddText($"Valid token found at position: {validTokenPosition}", True, "ValidateOTP")
                    Return True
                End If
                validTokenPosition = validTokenPosition + 1
            Catch ex As Exception
                log.AddText($"Exception performing validation. {ex}", True, "ValidateOTP")
            End Try
        Next
        validTokenPosition = 0
        Return False


    End Function
    ''' <summary>
    ''' Searches counters around now for one whose code equals enteredChars. Counters already in
    ''' lastLogins are skipped, so an accepted code cannot pass again while its counter stays in the
    ''' list. On a match the counter is recorded through AppendLastLogin and validTimeOffset gets
    ''' the signed step distance from the current counter; on failure it is 0.
    ''' </summary>
    Public Shared Function PerformValidation(ByVal pincodeLength As Integer, ByVal enteredChars As String, ByVal seed As Byte(), ByRef lastLogins As Long(), ByVal timeStep As Integer, ByVal toleranceLevel As Integer, tolerancePeriod As Integer, ByRef validTimeOffset As Integer, log As Logfile) As Boolean
        log.AddHeader1("PerformValidation (Oath)")
        Dim otp As String
        ' Only 30 and 60 are accepted; any other timeStep throws before any code is checked.
        Select Case timeStep
            Case 30, 60

                Dim currentTime As DateTime = DateTime.UtcNow
                Dim testCounter As Long
                Dim currentCounter As Long
                Dim testWindow As Integer
                ' A 60-second step doubles the window, counted in counters.
                If timeStep = 60 Then
                    testWindow = tolerancePeriod * 2
                Else
                    testWindow = tolerancePeriod
                End If
                ' The counter always comes from the parameterless GetCurrentCounter, which divides
                ' by 30 seconds whatever timeStep is.
                currentCounter = GetCurrentCounter()


                ' The current counter is checked first, so a code from the current step reports
                ' offset 0.
                If Not lastLogins.Contains(currentCounter) Then
                    'the curret period hasn't already been used for an authenticated login
                    otp = GeneratePINAtInterval(seed, currentCounter) 'Length of pin is set to 6 as we aren't using the Google Authenticator app.
                    ' The comparison is exact, so enteredChars must keep the leading zeros that
                    ' GenerateHashedCode pads the code with.
                    If enteredChars = otp Then
                        AppendLastLogin(testWindow, currentCounter, lastLogins)
                        validTimeOffset = 0
                        Return True
                    End If
                Else
                    log.AddText("Counter found in previous logins for current counter", True, "PerformValidation")
                End If

                ' Moves outward in turns: counter-1, counter+1, counter-2, counter+2, up to
                ' testWindow+1 steps on each side. Example: timeStep 30 and tolerancePeriod 2 give
                ' testWindow 2, so offsets -1,+1,-2,+2,-3,+3 are checked, 7 counters in all with
                ' the current one.
                For ctr = 1 To testWindow + 1
                    'Evaluate all the intervals, starting with the previous
                    log.AddText("Evaluating previous period", True, "PerformValidation")

                    testCounter = currentCounter - ctr
                    If Not lastLogins.Contains(testCounter) Then
                        otp = GeneratePINAtInterval(seed, testCounter)
                        If enteredChars = otp Then
                            ' Pruning uses testWindow, not testWindow+1, so only stored counters
                            ' within ±testWindow of this match are kept.
                            AppendLastLogin(testWindow, testCounter, lastLogins)
                            ' A negative offset means the code belonged to an earlier step than
                            ' the server's current one.
                            validTimeOffset = -ctr
                            Return True
                        End If
                    Else
                        log.AddText($"Counter found in previous logins for current counter less {ctr} intervals", True, "PerformValidation")
                    End If

                    'Evaluate the previous interval, then move to the next

                    log.AddText("Previous Evaluation failed. Evaluating next period", True, "PerformValidation")
                    testCounter = currentCounter + ctr
                    If Not lastLogins.Contains(testCounter) Then
                        otp = GeneratePINAtInterval(seed, testCounter)

                        If enteredChars = otp Then
                            AppendLastLogin(testWindow, testCounter, lastLogins)
                            ' A positive offset means the code came from a later step than the
                            ' server's current one.
                            validTimeOffset = 0 + ctr
                            Return True
                        End If
                    Else
                        log.AddText($"Counter found in previous logins for current counter plus {ctr} intervals", True, "PerformValidation")
                    End If
                    'Evaluate next interval and continue
                    log.AddText("Post Evaluation failed", True, "PerformValidation")
                Next

                validTimeOffset = 0
                Return False
            Case Else
                Throw New ArgumentException("TimeStep must be either 30 or 60 seconds.")
        End Select

    End Function


    ''' <summary>
    ''' Rebuilds the ByRef array, keeping only counters within steps of lastLoginAttempt, then adds
    ''' lastLoginAttempt once. Example: steps 2, attempt 100 and existing {95, 99, 101} give {99,
    ''' 101, 100}, and 95 is dropped. Kept entries keep their order and the new counter goes last.
    ''' </summary>
    Public Shared Sub AppendLastLogin(ByVal steps As Integer, ByVal lastLoginAttempt As Long, ByRef lastLoginAttempts As Long())
        Dim newList As New List(Of Long)
        Dim lowerLimit As Long
        Dim upperLimit As Long

        lowerLimit = lastLoginAttempt - steps
        upperLimit = lastLoginAttempt + steps


        ' lastLoginAttempts must not be Nothing, because For Each reads it directly.
        For Each counter In lastLoginAttempts
            If counter >= lowerLimit AndAlso counter <= upperLimit Then
                newList.Add(counter)
            End If
        Next
        If Not newList.Contains(lastLoginAttempt) Then
            newList.Add(lastLoginAttempt)
        End If
        lastLoginAttempts = newList.ToArray
    End Sub
    ''' <summary>
    ''' Turns a counter back into the start time of its step (counter × timeStep seconds after the
    ''' epoch) and formats it to the minute, followed by four literal zeros. Example: counter 3 and
    ''' timeStep 30 give 90 s, which is 1970-01-01 00:01:30, so "1970010100010000"; the seconds are
    ''' dropped.
    ''' </summary>
    Public Shared Function ConvertCounterToStandardMessage(ByVal counter As Long, ByVal timeStep As Integer, log As Logfile) As String
        'This function converts a counter into a standard message
        'Formatted yyyyMMddHHmm0000
        'which is 16 characters


        log.AddHeader1("ConvertCounterToStandardMessage (Oath)")

        log.AddText($"Received Values               counter: {counter}", True, "ConvertCounterToStandardMessage")
        log.AddText($"                             timeStep: {timeStep}", True, "ConvertCounterToStandardMessage")

        ' CInt converts timeStep*counter, so the product must fit in an Integer count of seconds
        ' or the conversion throws.
        Dim timeOffset As TimeSpan = New TimeSpan(0, 0, CInt(timeStep * counter))
        Dim pinDate As DateTime = _epoch.Add(timeOffset)
        log.AddText($"Added timespan {timeOffset} to epoch to get {pinDate}", True, "ConvertCounterToStandardMessage")

        Dim message As String = $"{pinDate.ToString("yyyyMMddHHmm")}0000"
        log.AddText($"Returning message {message} for counter {counter}", True, "ConvertCounterToStandardMessage")
        Return message
    End Function
    ''' <summary>
    ''' Reads the first twelve characters as year, month, day, hour and minute and maps that minute
    ''' to a counter with GetCurrentCounter. Only minute precision survives, so with timeStep 30 the
    ''' message for counter 3 comes back as counter 2. The trailing "0000" is never read.
    ''' </summary>
    Public Shared Function ConvertStandardMessageToCounter(ByVal message As String, ByVal timeStep As Integer, log As Logfile) As Long
        'This function converts a standard message back to a counter.
        'Standard message is yyyyMMddHHmm0000

        log.AddHeader1("ConvertStandardMessageToCounter (Oath)")

        log.AddText($"Received Values               message: {message}", True, "ConvertStandardMessageToCounter")
        log.AddText($"                             timeStep: {timeStep}", True, "ConvertStandardMessageToCounter")


        Dim YYYY As Integer
        Dim month As Integer
        Dim dd As Integer
        Dim HH As Integer
        Dim minutes As Integer

        ' Positions are 1-based: characters 1-4 give the year, 5-6 the month, 7-8 the day, 9-10
        ' the hour and 11-12 the minute. A part that is not numeric leads to the 0 return. A
        ' numeric part that is out of range, such as month 13, reaches the DateTime constructor
        ' and throws there.
        If Integer.TryParse(Left(message, 4), YYYY) AndAlso Integer.TryParse(Mid(message, 5, 2), month) AndAlso Integer.TryParse(Mid(message, 7, 2), dd) AndAlso Integer.TryParse(Mid(message, 9, 2), HH) AndAlso Integer.TryParse(Mid(message, 11, 2), minutes) Then
            ' The Kind here is Unspecified, and subtracting the UTC epoch ignores Kind, so the
            ' fields are read as UTC.
            Dim messageDate As New DateTime(YYYY, month, dd, HH, minutes, 0)
            Dim counter As Long = GetCurrentCounter(messageDate, _epoch, timeStep)
            log.AddText($"Returning counter {counter} for standard message {message}", True, "ConvertStandardMessageToCounter")
            Return counter
        Else
            'The message was invalid
            log.AddText($"Invalid message. Returning 0.", True, "ConvertStandardMessageToCounter")
            Return 0
        End If

    End Function
    ''' <summary>
    ''' With secretIsBase32 False, the UTF-8 bytes of the text itself become the HMAC key.
    ''' </summary>
    Public Shared Function GeneratePINAtInterval(ByVal accountSecretKey As String, ByVal counter As Long, Optional digits As Integer = 6, Optional ByVal secretIsBase32 As Boolean = False) As String
        Return GeneratePINAtInterval(ConvertSecretToBytes(accountSecretKey, secretIsBase32), counter, digits)
    End Function
    Public Shared Function GeneratePINAtInterval(ByVal accountSecretKey As Byte(), ByVal counter As Long, Optional ByVal digits As Integer = 6) As String
        Return GenerateHashedCode(accountSecretKey, counter, digits)
    End Function
    Public Shared Function ValidateTwoFactorPIN(ByVal accountSecretKey As String, ByVal twoFactorCodeFromClient As String, Optional secretIsBase32 As Boolean = False) As Boolean
        Return ValidateTwoFactorPIN(accountSecretKey, twoFactorCodeFromClient, _defaultClockDriftTolerance, secretIsBase32)
    End Function
    Public Shared Function ValidateTwoFactorPIN(ByVal accountSecretKey As String, ByVal twoFactorCodeFromClient As String, timeTolerance As TimeSpan, Optional secretIsBase32 As Boolean = False) As Boolean
        Return ValidateTwoFactorPIN(ConvertSecretToBytes(accountSecretKey, secretIsBase32), twoFactorCodeFromClient, timeTolerance)
    End Function
    Public Shared Function ValidateTwoFactorPIN(ByVal accountSecretKey As Byte(), ByVal twoFactorCodeFromClient As String) As Boolean
        Return ValidateTwoFactorPIN(accountSecretKey, twoFactorCodeFromClient, _defaultClockDriftTolerance)
    End Function


    ''' <summary>
    ''' Accepts the client code if it equals any code in the drift window around now, using exact
    ''' string equality. With the default 5 minutes that window holds 21 codes.
    ''' </summary>
    Public Shared Function ValidateTwoFactorPIN(ByVal accountSecretKey As Byte(), ByVal twoFactorCodeFromClient As String, timeTolerance As TimeSpan) As Boolean
        Return GetCurrentPINs(accountSecretKey, timeTolerance).Any(Function(c) Equals(c, twoFactorCodeFromClient))
    End Function
    Public Shared Function GetCurrentPIN(ByVal accountSecretKey As String, Optional secretIsBase32 As Boolean = False) As String
        Return GeneratePINAtInterval(accountSecretKey, GetCurrentCounter(), 6, secretIsBase32)
    End Function
    ''' <summary>
    ''' now is subtracted from the UTC epoch without conversion, so it must already be UTC to agree
    ''' with the overloads that read the clock. The step is fixed at 30 seconds.
    ''' </summary>
    Public Shared Function GetCurrentPIN(ByVal accountSecretKey As String, now As Date, Optional secretIsBase32 As Boolean = False) As String
        Return GeneratePINAtInterval(accountSecretKey, GetCurrentCounter(now, _epoch, 30), 6, secretIsBase32)
    End Function
    Public Shared Function GetCurrentPIN(ByVal accountSecretKey As Byte()) As String
        Return GeneratePINAtInterval(accountSecretKey, GetCurrentCounter())
    End Function
    Public Shared Function GetCurrentPIN(ByVal accountSecretKey As Byte(), ByVal now As Date) As String
        Return GeneratePINAtInterval(accountSecretKey, GetCurrentCounter(now, _epoch, 30))
    End Function
    Public Shared Function GetCurrentPINs(ByVal accountSecretKey As String, Optional secretIsBase32 As Boolean = False) As List(Of String)
        Return GetCurrentPINs(accountSecretKey, _defaultClockDriftTolerance, secretIsBase32)
    End Function
    Public Shared Function GetCurrentPINs(ByVal accountSecretKey As String, timeTolerance As TimeSpan, Optional secretIsBase32 As Boolean = False) As List(Of String)
        Return GetCurrentPINs(ConvertSecretToBytes(accountSecretKey, secretIsBase32), timeTolerance)
    End Function
    Public Shared Function GetCurrentPINs(accountSecretKey As Byte()) As List(Of String)
        Return GetCurrentPINs(accountSecretKey, _defaultClockDriftTolerance)
    End Function
    ''' <summary>
    ''' Tolerances up to 30 seconds give 0 steps, so only the current code is listed. Larger ones
    ''' are divided by 30 and rounded by Convert.ToInt32, which rounds half to even: 45 s gives 1.5
    ''' and then 2 steps, and 75 s gives 2.5 and then 2 steps. Codes are listed from oldest to
    ''' newest.
    ''' </summary>
    Public Shared Function GetCurrentPINs(ByVal accountSecretKey As Byte(), timeTolerance As TimeSpan) As List(Of String)
        Dim codes As New List(Of String)()
        Dim currentCounter As Long = GetCurrentCounter()
        Dim toleranceInSteps As Integer = 0
        If timeTolerance.TotalSeconds > 30 Then
            toleranceInSteps = Convert.ToInt32((timeTolerance.TotalSeconds / 30))
        End If

        Dim minCounter = currentCounter - toleranceInSteps
        Dim maxCounter = currentCounter + toleranceInSteps

        For i As Long = minCounter To maxCounter
            codes.Add(GeneratePINAtInterval(accountSecretKey, i))
        Next
        Return codes
    End Function
    Public Shared Function ConvertSecretToBytes(ByVal secret As String, secretIsBase32 As Boolean) As Byte()
        If secretIsBase32 Then
            Return Base32.FromBase32String(secret, False)
        Else
            Return Encoding.UTF8.GetBytes(secret)
        End If
    End Function
    ''' <summary>
    ''' Reads the current UTC time and uses a 30-second step.
    ''' </summary>
    Public Shared Function GetCurrentCounter() As Long
        Return GetCurrentCounter(DateTime.UtcNow, _epoch, 30)
    End Function
    ''' <summary>
    ''' Times before the epoch give negative counters because Floor rounds down; one second before
    ''' the epoch is counter -1.
    ''' </summary>
    Public Shared Function GetCurrentCounter(ByVal now As DateTime, ByVal epoch As DateTime, ByVal timeStep As Integer) As Long
        ' Whole steps only (RFC 6238), as authenticator apps count them: at 30 s, 59 s is step 1.
        Return CLng(Math.Floor((now - epoch).TotalSeconds / timeStep))
    End Function
    ''' <summary>
    ''' Hashes the counter as 8 big-endian bytes with HMAC-SHA1 under the key, then applies dynamic
    ''' truncation to get a fixed-length decimal code.
    ''' </summary>
    Private Shared Function GenerateHashedCode(ByVal key As Byte(), ByVal iterationNumber As Long, Optional ByVal digits As Integer = 6) As String
        Dim counter As Byte() = BitConverter.GetBytes(iterationNumber)

        ' BitConverter uses the machine's byte order, so on little-endian hosts the bytes are
        ' reversed to make the counter big-endian.
        If BitConverter.IsLittleEndian Then
            Array.Reverse(counter)
        End If

        Dim hmac As HMACSHA1 = New HMACSHA1(key)

        Dim hash As Byte() = hmac.ComputeHash(counter)

        ' The low four bits of the last byte choose an offset from 0 to 15. SHA-1 gives 20 bytes,
        ' so offset+3 is at most 18 and always in range.
        Dim offset As Integer = hash(hash.Length - 1) And &HF
        ' The top bit is cleared with &H7F, so the 31-bit value is never negative before Mod.
        Dim binary As Integer = ((hash(offset) And &H7F) << 24) Or ((hash(offset + 1) And &HFF) << 16) Or ((hash(offset + 2) And &HFF) << 8) Or (hash(offset + 3) And &HFF)

        ' Keeps the last digits decimal digits, and the custom format of zeros pads on the left;
        ' e.g. 1000042 with 6 digits gives 42 and then "000042".
        Dim otp As Integer = binary Mod CInt((Math.Pow(10, digits)))
        Return otp.ToString(New String("0"c, digits))
    End Function
    ''' <summary>
    ''' Strips every character that Char.IsWhiteSpace matches, and is applied to the title after
    ''' escaping.
    ''' </summary>
    Private Shared Function RemoveWhitespace(ByVal value As String) As String
        Return New String(value.Where(Function(c) Not Char.IsWhiteSpace(c)).ToArray)
    End Function
    Private Shared Function UrlEncode(ByVal value As String) As String
        Return Uri.EscapeDataString(value)
    End Function
End Class
End Namespace
