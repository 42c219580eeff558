Imports System.DirectoryServices
Imports System.Text
Imports System.Text.RegularExpressions

Public MustInherit Class AbstractEngine

    Protected Sub New()

    End Sub

#Region "Enums"

    ''' <summary>
    ''' Several names share the values 0, 1 and 2, so comparing against any alias gives the same
    ''' result; for example, ValidCredentials, Valid and Success are all equal to 1.
    ''' </summary>
    Public Enum ValidateCredentialResults
        Invalid = 0
        Success = 1
        Unknown = 2
        ' The names Core reads these results by.
        InvalidCredentials = 0
        ValidCredentials = 1
        Valid = 1
        DomainIsOffline = 2
        ''' <summary>
        ''' The values from here on are filled in only when ValidateAdCredentials parses a number
        ''' out of a directory error's "data" field and casts it into this enum.
        ''' </summary>
        UserNotFound = 525
        NotPermittedToLogonAtThisTime = 530
        NotPermittedToLogonAtThisWorkstation = 531
        PasswordExpired = 532
        AccountDisabled = 533
        NotPermittedToLogonLocally = 534
        AccountExpired = 701
        MustChangePasswordAtNextLogon = 773
        AccountLocked = 775
    End Enum

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Truncates the transaction text to at most 32 characters, not bytes, then XORs its UTF-8
    ''' bytes over the device seed with zero padding at the end. The result is as long as the longer
    ''' input, so seed bytes beyond the text length pass through unchanged.
    ''' </summary>
    Public Shared Function GetTransactionSeed(ByVal deviceSeed As Byte(), ByVal transactionData As String) As Byte()

        If Not String.IsNullOrEmpty(transactionData) AndAlso transactionData.Length > 32 Then
            transactionData = transactionData.Substring(0, 32)
        End If

        Dim transactionBytes As Byte() = New UTF8Encoding().GetBytes(transactionData)
        Return GetXOR(deviceSeed, transactionBytes, False)

    End Function

#End Region

#Region "Protected Methods"

    ''' <summary>
    ''' arrPossibleOTPs is an output list that is cleared first, so any earlier contents are lost.
    ''' The checks are ordered: an empty passcode fails first; then a passcode shorter than the PIN
    ''' fails; then an empty PIN accepts the whole passcode as the only candidate. With
    ''' checkLengths, the passcode must be 6 to 8 characters longer than the PIN. For example, a
    ''' 4-character PIN allows totals of 10 to 12 characters.
    ''' </summary>
    Protected Shared Function ValidateStaticPIN(ByVal enteredChars As String, ByVal pinPosition As Fenrirex.PinPositions, ByVal arrPossibleOTPs As ArrayList, ByVal PIN As String, ByVal checkLengths As Boolean, log As Fenrirex.Logfile) As Boolean

        log.AddHeader2("ValidateStaticPIN")
        arrPossibleOTPs.Clear()

        If String.IsNullOrEmpty(enteredChars) Then

            log.AddText("Passcode received is empty. Return False", True, "ValidateStaticPIN")
            Return False

        ElseIf PIN IsNot Nothing AndAlso enteredChars.Length < PIN.Length Then

            log.AddText("Passcode received is less than OTP and Static PIN combined. Return False", True, "ValidateStaticPIN")
            Return False

        ElseIf String.IsNullOrEmpty(PIN) Then

            arrPossibleOTPs.Add(enteredChars)
            log.AddText("No static Pin required. Return True.", True, "ValidateStaticPIN")
            Return True

        ElseIf checkLengths AndAlso enteredChars.Length < PIN.Length + 6 Then

            log.AddText("Passcode received is less than OTP and Static PIN length. Return False", True, "ValidateStaticPIN")
            Return False

        ElseIf checkLengths AndAlso enteredChars.Length > PIN.Length + 8 Then

            log.AddText("Passcode received is greater than OTP and Static PIN length. Return False", True, "ValidateStaticPIN")
            Return False

        Else

            Dim InStrIntI As Integer
            ' This case is reached only with a non-empty PIN, and the comparison is
            ' case-sensitive.
            InStrIntI = InStr(enteredChars, PIN, CompareMethod.Binary) ' 0 = not present, otherwise the 1-based position of the PIN

            If InStrIntI = 0 Then

                log.AddText("The Static Code doesnt exist in passcode. Return False", True, "ValidateStaticPIN")
                Return False

            Else

                ' Any position not listed here, such as Any, skips the position test. Every
                ' occurrence of the PIN is then still offered as a candidate.
                Select Case pinPosition

                    Case PinPositions.Right

                        ' The start of the last occurrence must equal Length - PIN.Length + 1. For
                        ' example, with "123456ab" and PIN "ab", 8 - 2 + 1 = 7, which is where
                        ' "ab" starts.
                        If InStrRev(enteredChars, PIN, -1, CompareMethod.Binary) = enteredChars.Length - PIN.Length + 1 Then
                            log.AddText("PinPosition is Set to Right Test Passed", True, "ValidateStaticPIN")
                        Else
                            log.AddText("PinPosition is Set to Right Test Failed", True, "ValidateStaticPIN")
                            Return False
                        End If

                    Case PinPositions.Left

                        If InStrIntI = 1 Then
                            log.AddText("PinPosition is Set to Left Test Passed", True, "ValidateStaticPIN")
                        Else
                            log.AddText("PinPosition is Set to Left Test Failed", True, "ValidateStaticPIN")
                            Return False
                        End If

                    Case PinPositions.Middle

                        ' The PIN must neither start the passcode nor end it. For example, with
                        ' "12ab3456" and PIN "ab", InStr gives 3, and 3 is greater than 1 and less
                        ' than 8 - 2 + 1 = 7, so the test passes.
                        If InStrIntI > 1 And InStrIntI < enteredChars.Length - PIN.Length + 1 Then
                            log.AddText("PinPosition is Set to Middle Test Passed", True, "ValidateStaticPIN")
                        Else
                            log.AddText("PinPosition is Set to Middle Test Failed", True, "ValidateStaticPIN")
                            Return False
                        End If

                End Select

                log.AddText("PIN found in Passcode. Evaluating PIN positions in Passcode.", True, "ValidateStaticPIN")

                ' All 1-based positions are collected, including repeats. For example, "ab12ab34"
                ' with PIN "ab" yields positions 1 and 5.
                Dim arrOtpPositions As ArrayList = DetectPinPositionsInPasscode(enteredChars, PIN)

                For i As Integer = 0 To arrOtpPositions.Count - 1

                    ' Remove takes a 0-based index, hence the -1. Continuing the example,
                    ' positions 1 and 5 give the candidates "12ab34" and "ab1234".
                    arrPossibleOTPs.Add(enteredChars.Remove(CInt(arrOtpPositions.Item(i)) - 1, PIN.Length))
                    log.AddText("Potential Passcode to evaluate: " & CStr(arrPossibleOTPs.Item(i)), True, "ValidateStaticPIN")

                Next

                Return True

            End If

        End If

    End Function

    ''' <summary>
    ''' Splits the passcode into a numeric OTP of otpLength characters plus an Active Directory
    ''' password, then tries each candidate password against the directory. arrPossibleOTPs is
    ''' cleared and refilled as output. It keeps every numeric candidate found, not only the one
    ''' whose password validated. failReason is set only on the False paths.
    ''' </summary>
    Protected Shared Function ProcessADPasswordWithPossiblePin(ByVal otpLength As Integer, ByVal enteredChars As String, ByVal pinPosition As Fenrirex.PinPositions, ByVal arrPossibleOTPs As ArrayList, ByVal username As String, ByRef failReason As String, log As Fenrirex.Logfile) As Boolean

        log.AddHeader2("ProcessADPasswordWithPossiblePin")
        Dim arrPossibleAdPasswords As New List(Of String)
        arrPossibleOTPs.Clear()
        Dim working As String

        If String.IsNullOrEmpty(enteredChars) Then

            failReason = "No passcode was entered."
            log.AddText("No passcode was entered. Return False", True, "ProcessADPasswordWithPossiblePin")
            Return False

        ElseIf enteredChars.Length < otpLength Then

            failReason = "The passcode entered was too short."
            log.AddText("Passcode received is less than OTP. Return False", True, "ProcessADPasswordWithPossiblePin")
            Return False

        Else

            ' When the passcode is exactly the OTP, the password candidate is empty.
            ' ValidateAdCredentials returns Invalid for an empty password, so this path ends in
            ' the "incorrect" failure below.
            If enteredChars.Length = otpLength Then

                arrPossibleOTPs.Add(enteredChars)
                arrPossibleAdPasswords.Add("")

                log.AddText("A blank AD Password has been retrieved.", True, "ProcessADPasswordWithPossiblePin")

            Else

                log.AddText("pinPosition: " & pinPosition.ToString, True, "ProcessADPasswordWithPossiblePin")

                Select Case pinPosition

                    ' Both splits are tried, and each split is kept only if its OTP part is
                    ' numeric. For example, with otpLength 6, "Secret123456" gives the OTP
                    ' "123456" and the password "Secret". Taking the left 6 characters gives
                    ' "Secret", which is not numeric, so that split is skipped. If neither part is
                    ' numeric, no candidates are added and the loop below finds nothing.
                    Case PinPositions.Any

                        working = Microsoft.VisualBasic.Right(enteredChars, otpLength)

                        If IsNumeric(working) Then
                            arrPossibleOTPs.Add(working)
                            arrPossibleAdPasswords.Add(Microsoft.VisualBasic.Left(enteredChars, enteredChars.Length - otpLength))
                            log.AddText("AD Password found to the left of the passcode.", True, "ProcessADPasswordWithPossiblePin")
                            log.AddText("OTP found to the right of the passcode: " & working, True, "ProcessADPasswordWithPossiblePin")
                        Else
                            log.AddText("AD Password NOT found to the left of the passcode.", True, "ProcessADPasswordWithPossiblePin")
                        End If

                        working = Microsoft.VisualBasic.Left(enteredChars, otpLength)

                        If IsNumeric(working) Then
                            arrPossibleOTPs.Add(working)
                            arrPossibleAdPasswords.Add(Microsoft.VisualBasic.Right(enteredChars, enteredChars.Length - otpLength))
                            log.AddText("AD Password found to the right of the passcode.", True, "ProcessADPasswordWithPossiblePin")
                            log.AddText("OTP found to the right of the passcode: " & working, True, "ProcessADPasswordWithPossiblePin")
                        Else
                            log.AddText("AD Password NOT found to the right of the passcode.", True, "ProcessADPasswordWithPossiblePin")
                        End If

                    ' Here the password is added even if the OTP turns out non-numeric. That does
                    ' not matter, because the method then returns before any validation.
                    Case PinPositions.Left ' AD Password is to the left and OTP is to the right

                        arrPossibleAdPasswords.Add(Microsoft.VisualBasic.Left(enteredChars, enteredChars.Length - otpLength))
                        working = Microsoft.VisualBasic.Right(enteredChars, otpLength)

                        If IsNumeric(working) Then

                            arrPossibleOTPs.Add(working)
                            log.AddText("AD Password found to the left of the passcode.", True, "ProcessADPasswordWithPossiblePin")
                            log.AddText("OTP found to the right of the passcode: " & working, True, "ProcessADPasswordWithPossiblePin")

                        Else

                            failReason = "The passcode contains invalid characters."
                            log.AddText("OTP contains invalid characters. Return False.", True, "ProcessADPasswordWithPossiblePin")
                            Return False

                        End If

                    Case PinPositions.Right ' AD Password is to the right and OTP is to the left

                        arrPossibleAdPasswords.Add(Microsoft.VisualBasic.Right(enteredChars, enteredChars.Length - otpLength))
                        working = Microsoft.VisualBasic.Left(enteredChars, otpLength)

                        If IsNumeric(working) Then

                            arrPossibleOTPs.Add(working)
                            log.AddText("AD Password found to the right of the passcode.", True, "ProcessADPasswordWithPossiblePin")
                            log.AddText("OTP found to the right of the passcode: " & working, True, "ProcessADPasswordWithPossiblePin")

                        Else

                            failReason = "The passcode contains invalid characters."
                            log.AddText("OTP contains invalid characters. Return False.", True, "ProcessADPasswordWithPossiblePin")
                            Return False

                        End If

                    ' A password cannot be split out of the middle, because only the two ends are
                    ' ever tested.
                    Case PinPositions.Middle

                        failReason = "AD Password cannot be entered in the middle of a passcode."
                        log.AddText("AD Password cannot be entered in the middle of a passcode. Return False.", True, "ProcessADPasswordWithPossiblePin")
                        Return False

                End Select

                log.AddText("Possible AD Passwords: " & arrPossibleAdPasswords.Count & ".", True, "ProcessADPasswordWithPossiblePin")

            End If

            ' For each possible AD Password, validate the AD Credentials.

            For Each item In arrPossibleAdPasswords

                ' Validate AD Password using password and username.

                Dim valCrendResults As ValidateCredentialResults = ValidateAdCredentials(username, item, log)

                ' Only the value 1 counts as success. Every other result, including a locked or
                ' expired account, moves on to the next candidate and finally to the generic
                ' "incorrect" failure.
                If valCrendResults = ValidateCredentialResults.Success Then

                    log.AddText("AD credentials validated successfully.", True, "ProcessADPasswordWithPossiblePin")
                    Return True

                End If

            Next

            ' This message is reached both when every candidate failed and when the Any split
            ' found no numeric OTP at all.
            failReason = String.Format("The Active Directory password for {0} was incorrect.", username)
            log.AddText(String.Format("The Active Directory password for {0} was incorrect.", username), True, "ProcessADPasswordWithPossiblePin")
            Return False

        End If

    End Function

    ''' <summary>
    ''' The pattern needs one or more digits and nothing else, so an empty string returns False.
    ''' </summary>
    Public Shared Function IsNumericOnly(ByVal input As String) As Boolean
        Dim r = New Regex("^\d+$")
        IsNumericOnly = r.IsMatch(input)
    End Function

    ''' <summary>
    ''' Returns the 1-based start of every place where match occurs in primary, including
    ''' overlapping ones. Each character equal to the first character of match triggers a Mid
    ''' comparison. Near the end, Mid returns a shorter string, which cannot equal match. The only
    ''' caller reaches this with a non-empty PIN.
    ''' </summary>
    Protected Shared Function DetectPinPositionsInPasscode(ByVal primary As String, ByVal match As String) As ArrayList

        Dim counter As Integer
        Dim ch As Char

        ch = CChar(Microsoft.VisualBasic.Left(match, 1))
        counter = 1
        DetectPinPositionsInPasscode = New ArrayList

        For Each ch2 As Char In primary
            If ch2 = ch Then
                If Microsoft.VisualBasic.Mid(primary, counter, match.Length) = match Then
                    DetectPinPositionsInPasscode.Add(counter)
                End If
            End If
            counter = counter + 1
        Next

    End Function

    ''' <summary>
    ''' Authenticates by binding to the directory with the given credentials. Success or failure is
    ''' then read from whether the bind throws, and from the error data it carries. Blank inputs are
    ''' rejected before any directory call is made.
    ''' </summary>
    Public Shared Function ValidateAdCredentials(ByVal userAccount As String, ByVal password As String, log As Fenrirex.Logfile) As ValidateCredentialResults

        'Don't look at caching. We want the password validated everytime.

        log.AddHeader1("ValidateAdCredentials")
        log.AddText("Received userAccount: " & userAccount, True, "ValidateAdCredentials")

        If String.IsNullOrEmpty(userAccount) Then

            log.AddText("The supplied userAccount is blank and will not be processed.", True, "ValidateAdCredentials")
            log.AddText("The Active Directory credentials are incorrect. Returning: " & ValidateCredentialResults.UserNotFound.ToString, True, "ValidateAdCredentials")
            Return ValidateCredentialResults.UserNotFound

        ElseIf String.IsNullOrEmpty(password) Then

            log.AddText("The supplied password is blank and will not be processed.", True, "ValidateAdCredentials")
            log.AddText("The Active Directory credentials for " & userAccount & " are incorrect. Returning: " & ValidateCredentialResults.Invalid.ToString, True, "ValidateAdCredentials")
            Return ValidateCredentialResults.Invalid

        Else

            Dim validateCredentialResult As ValidateCredentialResults

            Try

                Dim path As String
                Dim entry As DirectoryEntry

                path = String.Format("LDAP://{0}", userAccount.Split("\"c)(0))
                log.AddText("path: " & path, True, "ValidateAdCredentials")

                entry = New DirectoryEntry(path, userAccount, password, AuthenticationTypes.Secure)
                Using entry
                    Dim obj As Object
                    ' Constructing a DirectoryEntry does not contact the directory. Reading
                    ' NativeObject forces the bind, so this is the step that actually checks the
                    ' password and throws on failure.
                    obj = entry.NativeObject
                    log.AddText("NativeObject Complete", True, "ValidateAdCredentials")
                End Using

                ' Reached only when the bind above did not throw.
                validateCredentialResult = ValidateCredentialResults.Success

            Catch ex As DirectoryServicesCOMException

                ' The result starts as Unknown and stays Unknown unless a "data" part of the
                ' extended message is found and understood.
                validateCredentialResult = ValidateCredentialResults.Unknown
                log.AddText("ExtendedErrorMessage: " & ex.ExtendedErrorMessage, True, "ValidateAdCredentials")

                If Not String.IsNullOrEmpty(ex.ExtendedErrorMessage) Then

                    ' The extended message is split on commas. The first part containing "data" is
                    ' stripped of its "data " prefix and then interpreted.
                    For Each part In ex.ExtendedErrorMessage.Split(","c)

                        If part.Contains("data") Then

                            Dim extendedError As String = part.Trim.Replace("data ", "")
                            log.AddText("extendedError: " & extendedError, True, "ValidateAdCredentials")

                            ' "52e" would not parse as an integer, so it is matched as text and
                            ' mapped straight to Invalid.
                            If extendedError = "52e" Then

                                validateCredentialResult = ValidateCredentialResults.Invalid
                                Exit For

                            Else

                                Dim errorCode As Integer
                                ' Other codes are parsed as decimal integers and cast, for example
                                ' "775" gives AccountLocked. A number with no matching name still
                                ' becomes that numeric value. Text that does not parse leaves the
                                ' result at Unknown.
                                If Integer.TryParse(extendedError, errorCode) Then validateCredentialResult = CType(errorCode, ValidateCredentialResults)
                                Exit For

                            End If

                        End If

                    Next

                End If

            Catch ex As Exception

                If ex.HResult = -2147023570 Then

                    ' Logon failure: unknown user name or bad password.
                    ' Most likely an invalid password has been entered.
                    log.AddText("Invalid password: " & ex.ToString, True, "ValidateAdCredentials")
                    validateCredentialResult = ValidateCredentialResults.Invalid

                Else
                    log.AddText("Unexpected error: " & ex.ToString, True, "ValidateAdCredentials")
                    validateCredentialResult = ValidateCredentialResults.Unknown
                End If

            End Try

            log.AddText("Return: " & validateCredentialResult.ToString, True, "ValidateAdCredentials")
            Return validateCredentialResult

        End If

    End Function

    ''' <summary>
    ''' Pads the shorter array with zero bytes up to the longer length, at the front or the end, and
    ''' then XORs byte by byte. XOR with 0 leaves a byte unchanged. For example, a 3-byte message
    ''' [a, b, c] with a 1-byte mask m and end padding gives [a Xor m, b, c]. With front padding it
    ''' gives [a, b, c Xor m].
    ''' </summary>
    Protected Shared Function GetXOR(ByVal message As Byte(), ByVal mask As Byte(), frontPad As Boolean) As Byte()

        Dim lstMessage As New Collections.Generic.List(Of Byte)
        Dim lstMask As New Collections.Generic.List(Of Byte)
        Dim lstXor As New Collections.Generic.List(Of Byte)
        ' Copying into lists lets the padding be inserted without altering the caller's arrays.
        lstMessage.AddRange(message)
        lstMask.AddRange(mask)

        If frontPad Then

            Do While lstMask.Count < lstMessage.Count
                lstMask.Insert(0, 0)
            Loop

            Do While lstMessage.Count < lstMask.Count
                lstMessage.Insert(0, 0)
            Loop

        Else

            ' This adds padding to end of array.
            Do While lstMask.Count < lstMessage.Count
                lstMask.Add(0)
            Loop

            Do While lstMessage.Count < lstMask.Count
                lstMessage.Add(0)
            Loop

        End If

        For i As Integer = 0 To lstMessage.Count - 1
            lstXor.Add(lstMessage(i) Xor lstMask(i))
        Next

        Return lstXor.ToArray

    End Function

    ''' <summary>
    ''' Returns the 1-based position of the last character in the first run of the given character,
    ''' provided something different follows that run; otherwise it returns 0. For example, "00012"
    ''' with "0" returns 3, "abab" with "a" returns 1, and "000" returns 0 because the run reaches
    ''' the end of the string.
    ''' </summary>
    Protected Shared Function DetermineLastCharOccurencePosition(ByVal input As String, ByVal character As String) As Integer

        ' The loop stops at Length - 2 so that i + 1 is always a valid index. It therefore never
        ' runs for inputs shorter than 2 characters.
        For i = 0 To input.Length - 2

            If input.Substring(i, 1) = character AndAlso input.Substring(i + 1, 1) <> character Then

                Return i + 1

            End If

        Next

        Return 0

    End Function

    ''' <summary>
    ''' Adds padCharacter enough times to reach length, on the left by default or on the right when
    ''' reverse is set. For example, "42" with length 5 and "0" gives "00042". An input already at
    ''' or over length is returned unchanged, not truncated. A multi-character padCharacter is
    ''' repeated whole, so the result can be longer than length.
    ''' </summary>
    Protected Shared Function PadString(input As String, length As Integer, padCharacter As String, Optional reverse As Boolean = False) As String

        Dim working As String = String.Empty

        For x = 1 To length - input.Length

            working = working & padCharacter

        Next

        If reverse Then

            Return input & working

        Else

            Return working & input

        End If

    End Function

#End Region

End Class
