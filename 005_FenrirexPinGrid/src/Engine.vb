''' <summary>
''' Generates and checks grid passcodes. A seed keys an HMAC-SHA256 over a time message. The seed
''' comes either from a built-in per-platform GUID pair XORed with a device identifier and an
''' optional remote seed, or from a GUID or hex string. The time message is the UTC minute as
''' yyyyMMddHHmm followed by a four-digit use counter. The hash's decimal digits are spread into a
''' gridSize by gridSize string of digit symbols, the CAP. A user's pattern is stored by GetMIPHash
''' as concatenated SHA1 Base64 hashes of comma-joined cell numbers. Validation rebuilds CAPs for
''' the current and neighbouring minutes, maps each passcode character back to the cells holding it,
''' and searches those cells recursively for a combination whose hash matches, recording the
''' accepted message in a caller-held lastLogins array that GetMessage then reads for the next
''' counter value. Every member is Shared, and the only shared state is the read-only seed strings.
''' </summary>
Public Class Engine

    ''' <summary>
    ''' Bits128 makes GenerateUserSeed return one 36-character GUID string and Bits256 two
    ''' concatenated ones (72 characters), the two GUID lengths SeedStringToByteArray accepts.
    ''' </summary>
    Public Enum SeedLength
        Bits128
        Bits256
    End Enum

    ''' <summary>
    ''' Picks which built-in GUID pair GenerateVerificationCode and GetSeed combine with the device
    ''' identifier; Unspecified makes both throw an ApplicationException.
    ''' </summary>
    Public Enum TokenTypes
        Unspecified
        WindowsDesktop
        WindowsStore
        WindowsPhone
        Android
        AppleiOS
        AppleMacOS
        BlackBerry
        NokiaSymbian
    End Enum

    ''' <summary>
    ''' Layout of one three-cell run when the non-complex GenerateRandomMIP builds a pattern;
    ''' DetermineMIPDirection picks it and the matching *Start helper clamps the run to the grid.
    ''' </summary>
    Private Enum Direction
        None
        Horizontal
        Vertical
        Diagonal
    End Enum

    ''' <summary>
    ''' Values are distinct powers of two, so they can be OR-ed together and tested as bit flags.
    ''' </summary>
    Private Enum KeyProcessMethods
        None = 0
        Seed = 1
        IMEINumberOnly = 2
        IMEINumberAndSeed = 4
        GUIDOnly = 8
        GUIDandSeed = 16
        Name = 32
    End Enum

    Public Enum PinPositions
        Any = 0
        Left = 1
        Middle = 2
        Right = 3
    End Enum

    Private Structure UserOTPPosition
        Dim Username As String
        Dim Count As Integer
    End Structure

#Region "SeedGuids"
    ''' <summary>
    ''' Each seed is two 36-character GUID strings written back to back (72 characters);
    ''' GetDeviceSeed and GetSeed split them at offset 36 and join the two 16-byte Guid.ToByteArray
    ''' results into a 32-byte key base.
    ''' </summary>
    Private Shared seedWindowsDesktop As String = "00000000-0000-0000-0000-00000000000100000000-0000-0000-0000-000000000002"
    Private Shared seedWindowsStore As String = "00000000-0000-0000-0000-00000000000300000000-0000-0000-0000-000000000004"
    Private Shared seedWindowsPhone As String = "00000000-0000-0000-0000-00000000000500000000-0000-0000-0000-000000000006"
    Private Shared seedAndroid As String = "00000000-0000-0000-0000-00000000000700000000-0000-0000-0000-000000000008"
    Private Shared seedAppleiOS As String = "00000000-0000-0000-0000-00000000000900000000-0000-0000-0000-00000000000a"
    Private Shared seedAppleMacOS As String = "00000000-0000-0000-0000-00000000000b00000000-0000-0000-0000-00000000000c"
    Private Shared seedBlackBerry As String = "00000000-0000-0000-0000-00000000000d00000000-0000-0000-0000-00000000000e"
    Private Shared seedNokiaSymbian As String = "00000000-0000-0000-0000-00000000000f00000000-0000-0000-0000-000000000010"

#End Region

    'Helper functions
    Public Shared Function GenerateVerificationCode(ByVal matrixSize As Integer, ByVal timeOffSet As Integer, ByVal tokentype As TokenTypes, ByVal deviceID As String, Optional ByRef log As String = Nothing) As String
        'Defaults to Row 1

        Return GenerateVerificationCode(1, matrixSize, timeOffSet, tokentype, deviceID, "", log)
    End Function

    ''' <summary>
    ''' Resolves the token type to its GUID pair, derives the device seed from deviceID and
    ''' remoteSeed through GetDeviceSeed, then hands the bytes to the byte-array overload, so a code
    ''' made here matches a check made through the TokenTypes overload of ValidatePasscode for the
    ''' same identifier and remote seed.
    ''' </summary>
    Public Shared Function GenerateVerificationCode(ByVal row As Integer, ByVal matrixSize As Integer, ByVal timeOffSet As Integer, ByVal tokentype As TokenTypes, ByVal deviceID As String, ByVal remoteSeed As String, Optional ByRef log As String = Nothing) As String

        Dim deviceSeed As Byte()

        Select Case tokentype
            Case TokenTypes.Android
                deviceSeed = GetDeviceSeed(seedAndroid, deviceID, remoteSeed)
            Case TokenTypes.AppleiOS
                deviceSeed = GetDeviceSeed(seedAppleiOS, deviceID, remoteSeed)
            Case TokenTypes.AppleMacOS
                deviceSeed = GetDeviceSeed(seedAppleMacOS, deviceID, remoteSeed)
            Case TokenTypes.BlackBerry
                deviceSeed = GetDeviceSeed(seedBlackBerry, deviceID, remoteSeed)
            Case TokenTypes.NokiaSymbian
                deviceSeed = GetDeviceSeed(seedNokiaSymbian, deviceID, remoteSeed)
            Case TokenTypes.WindowsDesktop
                deviceSeed = GetDeviceSeed(seedWindowsDesktop, deviceID, remoteSeed)
            Case TokenTypes.WindowsPhone
                deviceSeed = GetDeviceSeed(seedWindowsPhone, deviceID, remoteSeed)
            Case TokenTypes.WindowsStore
                deviceSeed = GetDeviceSeed(seedWindowsStore, deviceID, remoteSeed)
            Case Else
                ' Unspecified and any value outside the enum both end here before any seed work is
                ' done.
                Throw New ApplicationException("Token type was not specified.")
        End Select

        Return GenerateVerificationCode(row, matrixSize, timeOffSet, deviceSeed, log)

    End Function

    ''' <summary>
    ''' Builds the CAP for the current UTC minute shifted by timeOffSet minutes and returns one row
    ''' of it prefixed by the row number. No lastLogins are passed, so the message counter is 0000.
    ''' Example: matrixSize 4 and row 2 take Substring(4, 4), the second group of four characters,
    ''' giving "2,xxxx".
    ''' </summary>
    Public Shared Function GenerateVerificationCode(ByVal row As Integer, ByVal matrixSize As Integer, ByVal timeOffSet As Integer, ByVal deviceSeed As Byte(), Optional ByRef log As String = Nothing) As String

        Dim strMessage As String
        Dim strCAP As String
        Dim strReturn As String
        Dim messageBuilder As System.Text.StringBuilder
        Dim sectionLength As Integer
        Dim loggingEnabled As Boolean
        Dim message As System.DateTime
        Dim stringPosition As Integer

        ' The same pattern runs through the class: logging is on only when the caller passed a
        ' non-null log string, even an empty one, and each Logging call then appends to it.
        loggingEnabled = (log IsNot Nothing)

        Logging(log, "GenerateVerificationCode", "Received values : row                  = " & row.ToString, loggingEnabled)
        Logging(log, "GenerateVerificationCode", "                : matrixSize           = " & matrixSize, loggingEnabled)
        Logging(log, "GenerateVerificationCode", "                : timeOffSet           = " & timeOffSet, loggingEnabled)
        ' Concatenating a Byte() this way writes its type name (System.Byte[]), not the key bytes.
        Logging(log, "GenerateVerificationCode", "                : deviceSeed           = " & deviceSeed.ToString, loggingEnabled)

        'Set the date/time period
        message = DateAdd(DateInterval.Minute, timeOffSet, System.DateTime.UtcNow)

        'Get the message (timeperiod/Offset)
        strMessage = GetMessage(message, Nothing)

        'Generate the cap/Key
        strCAP = GenerateCAP(matrixSize, strMessage, deviceSeed, log)

        'Capture the verification row. Defaults to row 1.
        Try
            ' Rows are 1-based. A row below 1 makes the start index negative, and a row above
            ' matrixSize runs past the end of the grid; both make Substring throw, which leads to
            ' the fallback below.
            strReturn = row.ToString & "," & strCAP.Substring((row - 1) * matrixSize, matrixSize)
        Catch ex As Exception
            Logging(log, "GenerateVerificationCode", "An unexpected issue was encountered returning Verification Row (" & Err.Number & ")" & ex.Message, loggingEnabled)
            ' On a bad row the caller still gets the "row," prefix but no symbols, instead of an
            ' exception.
            strReturn = row.ToString & ","
        End Try

        Return strReturn

    End Function

    ''' <summary>
    ''' Turns a message and key into the grid: GenerateCodeString gives the HMAC digits, and
    ''' ParseCodeString lays them out so that each symbol 0 to matrixSize-1 appears matrixSize
    ''' times.
    ''' </summary>
    Public Shared Function GenerateCAP(ByVal matrixSize As Integer, ByVal message As String, ByVal seed As Byte(), Optional ByRef log As String = Nothing) As String
        'Generate a CAP Passcode 
        Dim strGUIDHex As String
        Dim strCAP As String
        Dim loggingEnabled As Boolean

        loggingEnabled = (log IsNot Nothing)

        Logging(log, "GenerateCAP", "Received values : matrixSize           = " & matrixSize.ToString, loggingEnabled)
        Logging(log, "GenerateCAP", "                : message              = " & message, loggingEnabled)
        Logging(log, "GenerateCAP", "                : matrixSize           = " & matrixSize.ToString, loggingEnabled)

        'Generate the GUID-ed password string from strPassphrase as HEX value
        strGUIDHex = GenerateCodeString(message, seed)

        Logging(log, "GenerateCAP", "Code String= " & strGUIDHex.ToString, loggingEnabled)

        ' The grid width comes from matrixSize here, and ValidateUserPattern later recovers it as
        ' the square root of the CAP length, so both sides must use the same size.
        strCAP = ParseCodeString(matrixSize, strGUIDHex)

        Logging(log, "GenerateCAP", "CAP = " & strCAP.ToString, loggingEnabled)

        Return strCAP

    End Function

    ''' <summary>
    ''' Parses the seed with SeedStringToByteArray first, so only 36 or 72 GUID characters or 32 or
    ''' 64 hex characters are accepted; any other length throws FormatException.
    ''' </summary>
    Public Shared Function GenerateCAP(ByVal matrixSize As Integer, ByVal message As String, ByVal seed As String, Optional ByRef log As String = Nothing) As String
        'Generate a CAP/Password
        Return GenerateCAP(matrixSize, message, SeedStringToByteArray(seed), log)
    End Function

    ''' <summary>
    ''' Same derivation with no remote seed; the result equals calling the three-argument form with
    ''' an empty string.
    ''' </summary>
    Public Shared Function GetDeviceSeed(ByVal deviceTypeSeed As String, ByVal hardwareInfo As String) As Byte()
        Return GetDeviceSeed(deviceTypeSeed, hardwareInfo, "")
    End Function

    ''' <summary>
    ''' Device key = GUID pair bytes XOR (UTF-8 of hardwareInfo followed by UTF-8 of remoteSeed),
    ''' front-padded. With a 10-byte identifier and no remote seed, 22 zero bytes are put before it,
    ''' so the first 22 bytes of the 32-byte result are plain GUID bytes and only the last 10 are
    ''' mixed. Inputs longer than 32 bytes make the result that long, with the GUID bytes aligned to
    ''' its end.
    ''' </summary>
    Public Shared Function GetDeviceSeed(ByVal deviceTypeSeed As String, ByVal hardwareInfo As String, ByVal remoteSeed As String) As Byte()
        Dim bintSeedByteArray As Byte()
        Dim bintRemoteSeedByteArray As Byte()

        Dim encoding As New System.Text.UTF8Encoding()

        ' deviceTypeSeed must hold at least 72 characters, each half a parseable GUID, or the
        ' Substring or Guid constructor throws.
        Dim guid1 As New System.Guid(deviceTypeSeed.Substring(0, 36))
        Dim guid2 As New System.Guid(deviceTypeSeed.Substring(36, 36))

        Dim binaryList1 As New List(Of Byte)
        Dim binaryList2 As New List(Of Byte)

        ' Guid.ToByteArray stores the first three GUID fields little-endian, so these bytes differ
        ' in order from the text form of the GUID.
        binaryList1.AddRange(guid1.ToByteArray)
        binaryList1.AddRange(guid2.ToByteArray)

        bintSeedByteArray = encoding.GetBytes(hardwareInfo)

        ' A null remote seed is made empty so that GetBytes below receives a string; both cases
        ' add no bytes.
        If String.IsNullOrEmpty(remoteSeed) Then
            remoteSeed = ""
        End If

        bintRemoteSeedByteArray = encoding.GetBytes(remoteSeed)

        binaryList2.AddRange(bintSeedByteArray)
        binaryList2.AddRange(bintRemoteSeedByteArray)

        ' GetSeed repeats this same XOR, so both routes give identical bytes for the same type,
        ' identifier and remote seed.
        Return GetXOR(binaryList1.ToArray, binaryList2.ToArray, True)

    End Function

    ''' <summary>
    ''' Mixes transaction data into a device seed with rear padding, so the data bytes line up with
    ''' the start of the seed, unlike the front-aligned device derivation. An empty transactionData
    ''' XORs with zeros only and returns the seed bytes unchanged.
    ''' </summary>
    Public Shared Function GetTransactionSeed(ByVal deviceSeed As Byte(), ByVal transactionData As String) As Byte()

        Dim encoding As New System.Text.UTF8Encoding()

        'Check that the transactionData is 32 bytes otherwise make it so by trimming off excess characters
        If Not String.IsNullOrEmpty(transactionData) Then
            ' The cut counts characters, not bytes, so data with multi-byte UTF-8 characters can
            ' still give more than 32 bytes below.
            If transactionData.Length > 32 Then
                transactionData = transactionData.Substring(0, 32)
            End If
        End If

        Dim byteTransactionData As Byte() = encoding.GetBytes(transactionData)
        ' When the data is longer than the seed, the seed is padded with trailing zeros and the
        ' result takes the longer length.
        Return GetXOR(deviceSeed, byteTransactionData, False)

    End Function

    'Token and OTP Password/Passcode Validation - Start
    'These functions are used to validate the OTP against a live OTP from a registered user.

    Public Shared Function ValidatePasscode(ByVal gridSize As Integer, ByVal MIP As String, ByVal passcode As String,
                                            ByRef lastLogins As String(), ByVal MIPToleranceLevel As Integer, ByVal MIPTolerancePeriod As Integer,
                                            ByVal token As TokenTypes, ByVal tokenIdentifier As String, ByVal remoteSeed As String,
                                            ByVal salt As String, ByVal splitPositions As Integer,
                                            ByRef validTimeOffSet As Integer, ByRef validTokenPosition As Integer,
                                            Optional ByRef log As String = Nothing) As Boolean

        ' Overload for registered tokens. It derives one seed from the token type and identifier,
        ' then runs the full validation with no pre-sent token and a zero token lifespan.
        Dim loggingEnabled As Boolean
        Dim tokenSeeds As List(Of Byte())

        loggingEnabled = (log IsNot Nothing)

        'Receive the values.
        Logging(log, "", "--------------------------------ValidatePasscode start 1---------------------------------", loggingEnabled)
        Logging(log, "ValidatePasscode", "Received values : matrixSize   = " & gridSize, loggingEnabled)
        Logging(log, "ValidatePasscode", "                  MIP   = (hidden)", loggingEnabled)
        Logging(log, "ValidatePasscode", "                  Passcode = (hidden)", loggingEnabled)
        Logging(log, "ValidatePasscode", "                  lastLogins   = " & If(lastLogins Is Nothing, 0, lastLogins.Count), loggingEnabled)
        Logging(log, "ValidatePasscode", "                  Token = " & token.ToString, loggingEnabled)
        Logging(log, "ValidatePasscode", "                  remoteSeed = (hidden)", loggingEnabled)
        Logging(log, "ValidatePasscode", "                  MIPToleranceLevel = " & MIPToleranceLevel, loggingEnabled)
        Logging(log, "ValidatePasscode", "                  MIPTolerancePeriod = " & MIPTolerancePeriod, loggingEnabled)
        Logging(log, "ValidatePasscode", "                  salt = (hidden)", loggingEnabled)
        Logging(log, "ValidatePasscode", "                  splitPositions = " & splitPositions, loggingEnabled)

        'Get the token seed. Guaranteed to only return one entry 
        tokenSeeds = New List(Of Byte())
        ' GetSeed throws for an empty identifier or an Unspecified type, and nothing here catches
        ' it, so those errors reach the caller instead of returning False.
        tokenSeeds.Add(GetSeed(token, tokenIdentifier, remoteSeed))

        ' Passing Nothing as preSendToken skips the pre-sent branch, so only live time-window
        ' checks run.
        Return ValidatePasscode(gridSize, MIP, passcode, lastLogins, MIPToleranceLevel, MIPTolerancePeriod, tokenSeeds.ToArray, salt, splitPositions, Nothing,
                                Nothing, validTimeOffSet, validTokenPosition, log)

    End Function

    ''' <summary>
    ''' Overload for stored seeds. A seed string that is empty or null is rejected with False before
    ''' any parsing.
    ''' </summary>
    Public Shared Function ValidatePasscode(ByVal gridSize As Integer, ByVal MIP As String, ByVal passcode As String,
                                            ByRef lastLogins As String(), ByVal MIPToleranceLevel As Integer, ByVal MIPTolerancePeriod As Integer,
                                            ByVal seed As String, ByVal salt As String, ByVal splitPositions As Integer,
                                            ByRef validTimeOffSet As Integer, ByRef validTokenPosition As Integer,
                                            Optional ByRef log As String = Nothing) As Boolean

        Dim loggingEnabled As Boolean
        Dim tokenSeeds As List(Of Byte())

        loggingEnabled = (log IsNot Nothing)

        Logging(log, "", "--------------------------------ValidatePasscode start 2---------------------------------", loggingEnabled)
        Logging(log, "ValidatePasscode", "Received values : gridSize   = " & gridSize, loggingEnabled)
        Logging(log, "ValidatePasscode", "                  MIP   = (hidden)", loggingEnabled)
        Logging(log, "ValidatePasscode", "                  Passcode = (hidden)", loggingEnabled)
        Logging(log, "ValidatePasscode", "                  lastLogins   = " & If(lastLogins Is Nothing, 0, lastLogins.Count), loggingEnabled)
        Logging(log, "ValidatePasscode", "                  Seed = (hidden)", loggingEnabled)
        Logging(log, "ValidatePasscode", "                  MIPToleranceLevel = " & MIPToleranceLevel, loggingEnabled)
        Logging(log, "ValidatePasscode", "                  MIPTolerancePeriod = " & MIPTolerancePeriod, loggingEnabled)
        Logging(log, "ValidatePasscode", "                  salt = (hidden)", loggingEnabled)
        Logging(log, "ValidatePasscode", "                  splitPositions = " & splitPositions, loggingEnabled)

        'Ensure that the seed is not empty otherwise don't even attempt to validate as it's an invalid request.
        If Not String.IsNullOrEmpty(seed) AndAlso seed.Length > 0 Then
            'Get the token seed. Guaranteed to only return one entry 
            tokenSeeds = New List(Of Byte())
            ' A non-empty seed of the wrong length makes SeedStringToByteArray throw
            ' FormatException, which is not caught here.
            tokenSeeds.Add(SeedStringToByteArray(seed))

            Return ValidatePasscode(gridSize, MIP, passcode, lastLogins, MIPToleranceLevel, MIPTolerancePeriod, tokenSeeds.ToArray, salt, splitPositions, Nothing,
                               Nothing, validTimeOffSet, validTokenPosition, log)

        Else
            Logging(log, "ValidatePasscode", "Seed is nothing or empty.", loggingEnabled)
            Logging(log, "", "--------------------------------ValidatePasscode complete 2. Return False ------------------", loggingEnabled)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Main check. It first tries an unused pre-sent token, then falls back to live validation over
    ''' every seed, returning the matching minute offset and counting failed seed attempts in
    ''' validTokenPosition. A passcode that matches writes the accepted message into lastLogins
    ''' through ValidateUserPattern, so the next CAP in that minute uses a higher counter.
    ''' </summary>
    Public Shared Function ValidatePasscode(ByVal gridSize As Integer, ByVal MIP As String, ByVal passcode As String,
                                            ByRef lastLogins As String(), ByVal MIPToleranceLevel As Integer, ByVal MIPTolerancePeriod As Integer,
                                            ByVal tokenSeeds As Byte()(), ByVal salt As String, ByVal splitPositions As Integer,
                                            ByRef preSendToken As String, ByVal tokenLifeSpanInMinutes As Integer,
                                            ByRef validTimeOffSet As Integer, ByRef validTokenPosition As Integer,
                                            Optional ByRef log As String = Nothing) As Boolean

        Dim keyMethodCount As Integer
        Dim tokenSeed As Byte()
        Dim loggingEnabled As Boolean

        loggingEnabled = (log IsNot Nothing)

        'Receive the values.
        Logging(log, "", "--------------------------------ValidatePasscode start 3---------------------------------", loggingEnabled)
        Logging(log, "ValidatePasscode", "Received values : gridSize   = " & gridSize, loggingEnabled)
        Logging(log, "ValidatePasscode", "                  MIP   = (hidden)", loggingEnabled)
        Logging(log, "ValidatePasscode", "                  Passcode = (hidden)", loggingEnabled)
        Logging(log, "ValidatePasscode", "                  lastLogins   = " & If(lastLogins Is Nothing, 0, lastLogins.Count), loggingEnabled)
        Logging(log, "ValidatePasscode", "                  tokenSeeds = " & If(tokenSeeds Is Nothing, 0, tokenSeeds.Length), loggingEnabled)
        Logging(log, "ValidatePasscode", "                  MIPToleranceLevel = " & MIPToleranceLevel, loggingEnabled)
        Logging(log, "ValidatePasscode", "                  MIPTolerancePeriod = " & MIPTolerancePeriod, loggingEnabled)
        Logging(log, "ValidatePasscode", "                  salt = (hidden)", loggingEnabled)
        Logging(log, "ValidatePasscode", "                  splitPositions = " & splitPositions, loggingEnabled)

        'Check if the Passcode is empty.
        If String.IsNullOrEmpty(passcode) Then
            Logging(log, "ValidatePasscode", "Passcode received is empty. Return False", loggingEnabled)
            ' An empty passcode is rejected before any seed, pre-sent token or lastLogins work.
            Return False
        End If

        'Check if the array contains an actual seed value
        If tokenSeeds Is Nothing OrElse tokenSeeds.Length = 0 Then
            Logging(log, "ValidatePasscode", "tokenSeeds received are empty. Return False", loggingEnabled)
            ' With no seeds there is nothing to build a CAP from, so the result is False and the
            ' ByRef outputs are left as passed.
            Return False
        End If

        'Check for pre-sent token key
        If Not preSendToken Is Nothing AndAlso preSendToken.Contains("-") Then
            ' A pre-sent token has the form "<message>-<flag>", where the message is a GetMessage
            ' value and the flag is "0" for unused and "1" for used.
            Logging(log, "ValidatePasscode", "Potential pre-sent token passcode to evaluate.", loggingEnabled)
            'A token key was pre-sent. Evaluate. 1-NotUsed, 0-Used
            Try

                ' A token with no text after the dash, or any other error in this branch, is
                ' swallowed by the outer Catch, and validation continues with the live checks.
                If preSendToken.Split("-"c)(1).ToString = "0" Then
                    'Pre-sent token hasn't been used. Process and ensure it's within the timeframe window

                    Dim expectedMessage As String = preSendToken.Split("-"c)(0).ToString
                    Dim tokenTime As DateTime

                    ' DateDiff gives token minute minus now. With a 5-minute lifespan, a token
                    ' from 4 minutes ago gives -4 and passes, one from 6 minutes ago gives -6 and
                    ' fails, and future minutes pass. A message that cannot be parsed becomes
                    ' DateTime.MinValue and counts as expired.
                    If DateDiff(DateInterval.Minute, DateTime.UtcNow, GetDateTimefromMessage(expectedMessage)) >= -tokenLifeSpanInMinutes Then
                        Logging(log, "ValidatePasscode", "Pre-sent token has a valid message. Performing validation. Message=" & expectedMessage, loggingEnabled)

                        'within the timespan. Now validate the key
                        For Each deviceSeed As Byte() In tokenSeeds
                            ' Each seed is checked against the exact pre-sent message, with no
                            ' time window, so only the grid that was pre-sent can match.
                            Try
                                'Perform validation. Message check is also bypassed if message length is 0 or not passed.
                                If ValidateOTP(gridSize, MIP, passcode, deviceSeed, MIPToleranceLevel, MIPTolerancePeriod, lastLogins, salt, splitPositions, expectedMessage, log) Then

                                    'Passcode is found. Set the the key as used.
                                    preSendToken = SetPresendKeyAsUsed(expectedMessage, preSendToken)

                                    'Initialise the ByRef values.
                                    validTimeOffSet = 0
                                    ' A pre-sent match reports offset 0 and position 0, because no
                                    ' live minute or seed search took place.
                                    validTokenPosition = 0

                                    'Exit the procedure
                                    Logging(log, "ValidatePasscode", "Pre-sent token is valid. Returning True", loggingEnabled)
                                    Return True
                                End If
                            Catch ex As Exception
                                Logging(log, "ValidatePasscode", "An unexpected error occurred validating a seed. " & ex.Message, loggingEnabled)
                                'Catch any errors. No table lookups must be performed therefore failure of the validateOTP procedure would 
                                'be through mathematical errors and faulty data.
                                'Operation shoud continue though to evaluate all other tokens
                            End Try
                        Next


                    Else
                        ' An expired unused pre-sent token ends validation with False at once;
                        ' live checks are not tried. A token whose flag is not "0", or one whose
                        ' seeds all fail, goes on to the live loop instead.
                        Logging(log, "ValidatePasscode", "Live token has expired return false. Message=" & expectedMessage, loggingEnabled)
                        Logging(log, "", "--------------------------------ValidatePasscode complete. Result False------------------", loggingEnabled)
                        validTokenPosition = 0
                        validTimeOffSet = 0
                        Return False
                    End If
                End If

            Catch ex As Exception
                'Do nothing
            End Try
        End If

        'Loop from the first method to the MIPToleranceLevel for all methods until a result
        'is found or all tokens exhaused. A token key was not pre-sent or a valid live token was not used.
        'Move forward across all possible methods and time periods
        For keyMethodCount = 0 To MIPToleranceLevel

            ' Runs MIPToleranceLevel + 1 passes; a negative level gives no passes and the result
            ' is False. The pass counter is not handed to ValidateOTP, so each pass repeats the
            ' same seed checks, while validTokenPosition keeps counting.
            Logging(log, "ValidatePasscode", "Performing Passcode testing.", loggingEnabled)

            'Move through each of the token seeds for each keyMethodCount. 
            For Each tokenSeed In tokenSeeds
                'Perform the key validation for the keys
                Try
                    'Message isnt passed as we validate on a live manner.
                    If ValidateOTP(gridSize, MIP, passcode, tokenSeed, MIPToleranceLevel, MIPTolerancePeriod, lastLogins, salt, splitPositions, Nothing,
                                   validTimeOffSet, log) Then
                        ' validTimeOffSet has already been set by ValidateOTP to the minute offset
                        ' whose CAP matched.
                        Return True
                    End If
                Catch ex As Exception
                    Logging(log, "ValidatePasscode", "An unexpected error occurred validating a seed. " & ex.Message, loggingEnabled)
                    'Catch any errors. No table lookups must be performed therefore failure of the validateOTP procedure would be through mathematical errors
                    'Operation should continue to try other keys for the pattern.
                End Try

                ' Counts up from whatever value the caller passed, once per seed that did not
                ' match. With three seeds and a match on the second seed in the first pass, a
                ' caller starting at 0 reads 1.
                validTokenPosition = validTokenPosition + 1

            Next

            Logging(log, "ValidatePasscode", "Moving to next evauluation period sequence", loggingEnabled)

        Next

        Logging(log, "", "--------------------------------ValidatePasscode complete. Result False------------------", loggingEnabled)

        'Reset the validation variables if validation was unsuccessful.
        validTokenPosition = 0
        ' Both outputs are zeroed only on failure, so callers should read them only after a True
        ' result.
        validTimeOffSet = 0

        Return False

    End Function

    ''' <summary>
    ''' Checks one seed against a given message with level and period fixed at 1. An empty message
    ''' switches ValidateOTP to live mode, which tries the current minute and then minutes -1, +1,
    ''' -2 and +2. A failure or an exception ends the function without a Return, giving the default
    ''' False.
    ''' </summary>
    Public Shared Function ValidatePasscode(ByVal gridSize As Integer, ByVal MIP As String, ByVal passcode As String,
                                            ByRef lastLogins As String(),
                                            ByVal tokenSeed As Byte(), ByVal salt As String, ByVal splitPositions As Integer, ByRef message As String,
                                            Optional ByRef log As String = Nothing) As Boolean

        Dim loggingEnabled As Boolean

        loggingEnabled = (log IsNot Nothing)

        Logging(log, "", "--------------------------------ValidatePasscode start 1---------------------------------", loggingEnabled)
        Logging(log, "ValidatePasscode", "Received values : Passcode = (hidden)", loggingEnabled)

        'Check if the Passcode is empty.
        If String.IsNullOrEmpty(passcode) Then
            Logging(log, "ValidatePasscode", "Passcode received is empty. Return False", loggingEnabled)
            Return False
        End If

        'Check if the array contains an actual seed value
        If tokenSeed Is Nothing OrElse tokenSeed.Length = 0 Then
            Logging(log, "ValidatePasscode", "tokenSeed received are empty. Return False", loggingEnabled)
            Return False
        End If

        Logging(log, "ValidatePasscode", "Performing validation. Message=" & message, loggingEnabled)

        ' Exceptions from grid building or hashing are absorbed so that bad data yields False
        ' instead of an error.
        Try
            'Perform validation. Message check is also bypassed if message length is 0 or not passed.
            If ValidateOTP(gridSize, MIP, passcode, tokenSeed, 1, 1, lastLogins, salt, splitPositions, message, log) Then
                Logging(log, "ValidatePasscode", "Token is valid. Returning True", loggingEnabled)
                Return True
            End If
        Catch ex As Exception
            'Catch any errors. No table lookups must be performed therefore failure of the validateOTP procedure would 
            'be through mathematical errors and faulty data.
            'Operation shoud continue though to evaluate all other tokens
        End Try

    End Function

    ''' <summary>
    ''' Convenience form for callers that do not need to know which minute matched; the offset is
    ''' kept in a local and dropped.
    ''' </summary>
    Private Shared Function ValidateOTP(ByVal gridSize As Integer, ByVal MIP As String, ByVal OTP As String, ByVal seed As Byte(), ByVal MIPToleranceLevel As Integer,
                                        ByVal MIPTolerancePeriod As Integer, ByRef lastLogins As String(), ByVal salt As String,
                                        ByVal splitPositions As Integer, ByVal message As String,
                                        Optional ByRef log As String = Nothing) As Boolean

        Dim validTimeOffSet As Integer
        ' Tries one seed over one message or a window of minutes. With a message, only that CAP is
        ' tested. Without one, it builds messages from UTC minutes plus the lastLogins counter and
        ' tests now first, then alternates back and forward. Example: MIPTolerancePeriod 2 tests
        ' 0, -1, +1, -2, +2, -3, +3, so seven grids. If nothing matches, it falls off the end and
        ' returns the default False.
        Return ValidateOTP(gridSize, MIP, OTP, seed, MIPToleranceLevel, MIPTolerancePeriod, lastLogins, salt, splitPositions, message, validTimeOffSet, log)

    End Function

    Private Shared Function ValidateOTP(ByVal gridSize As Integer, ByVal MIP As String, ByVal OTP As String, ByVal seed As Byte(), ByVal MIPToleranceLevel As Integer,
                                        ByVal MIPTolerancePeriod As Integer, ByRef lastLogins As String(), ByVal salt As String,
                                        ByVal splitPositions As Integer, ByVal message As String, ByRef validTimeOffset As Integer,
                                        Optional ByRef log As String = Nothing) As Boolean

        Dim strCAP As String
        Dim loggingEnabled As Boolean
        Dim countPeriod As Integer
        Dim currentTimePeriod As DateTime

        loggingEnabled = (log IsNot Nothing)
        ' The time is captured once so that every backward and forward offset in the loop is
        ' measured from the same instant.
        currentTimePeriod = DateTime.UtcNow

        'Live/Present token process if token value is passed. Else it's the message value. Always process live if message isn't available.
        If Not String.IsNullOrEmpty(message) Then
            ' Used for pre-sent tokens, where the message already carries its own minute and
            ' counter.
            strCAP = GenerateCAP(gridSize, message, seed, log)
            Logging(log, "ValidateOTP", "Evaluating Live/present token CAP : " & strCAP, loggingEnabled)
            If ValidateUserPattern(MIP, OTP, strCAP, message, lastLogins, MIPToleranceLevel, MIPTolerancePeriod, salt, splitPositions, log) Then
                ' An explicit message has no offset of its own, so a match reports 0.
                validTimeOffset = 0
                Return True
            End If
            Logging(log, "ValidateOTP", "Evaluating Live/present CAP : " & strCAP & " failed", loggingEnabled)
        Else
            'Generate the live message.
            message = GetMessage(DateTime.UtcNow, lastLogins)
            ' GetMessage adds the count of lastLogins entries already recorded for this minute, so
            ' a passcode accepted once produces a different grid for the next attempt in the same
            ' minute.
            strCAP = GenerateCAP(gridSize, message, seed, log)
            Logging(log, "ValidateOTP", "Evaluating CAP : " & strCAP, loggingEnabled)
            If ValidateUserPattern(MIP, OTP, strCAP, message, lastLogins, MIPToleranceLevel, MIPTolerancePeriod, salt, splitPositions, log) Then
                validTimeOffset = 0
                Return True
            End If

            Logging(log, "ValidateOTP", "Evaluating CAP : " & strCAP & " failed", loggingEnabled)

            'Test for each period moving first back based on tolerance and then forward base on tolerance.
            For countPeriod = 1 To MIPTolerancePeriod + 1
                'Performing tests for BACKWARD movement of periods. 
                message = GetMessage(DateAdd(DateInterval.Minute, -countPeriod, currentTimePeriod), lastLogins)
                ' The counter is looked up again for each shifted minute, so an older minute that
                ' already has accepted logins uses its own count.
                strCAP = GenerateCAP(gridSize, message, seed, log)

                Logging(log, "ValidateOTP", "Evaluating CAP previous period: " & strCAP, loggingEnabled)
                If ValidateUserPattern(MIP, OTP, strCAP, message, lastLogins, MIPToleranceLevel, MIPTolerancePeriod, salt, splitPositions, log) Then
                    ' A negative offset means the passcode matched a grid from that many minutes
                    ' before now.
                    validTimeOffset = -countPeriod
                    Logging(log, "ValidateOTP", "Validation correct for period : " & -countPeriod, loggingEnabled)
                    Return True
                End If
                Logging(log, "ValidateOTP", "Evaluating CAP : " & strCAP & " failed", loggingEnabled)

                Logging(log, "ValidateOTP", "Evaluating CAP next period: " & strCAP, loggingEnabled)

                'Performing tests for FORWARD movement of periods. 
                message = GetMessage(DateAdd(DateInterval.Minute, countPeriod, currentTimePeriod), lastLogins)
                strCAP = GenerateCAP(gridSize, message, seed, log)
                ' This forward check passes no log, so ValidateUserPattern writes nothing for it.
                If ValidateUserPattern(MIP, OTP, strCAP, message, lastLogins, MIPToleranceLevel, MIPTolerancePeriod, salt, splitPositions) Then
                    ' A positive offset means the passcode matched a grid from that many minutes
                    ' after now.
                    validTimeOffset = countPeriod
                    Logging(log, "ValidateOTP", "Validation correct for period : " & countPeriod, loggingEnabled)
                    Return True
                End If
                Logging(log, "ValidateOTP", "Evaluating CAP : " & strCAP & " failed", loggingEnabled)
            Next
        End If

    End Function

    ''' <summary>
    ''' Runs one complexity check with parameter 0.
    ''' </summary>
    Public Shared Function CheckPatternComplexity(ByVal MIP As String, ByVal matrixSize As Integer,
                                                  ByVal complexityCheck As MIPComplexity.ComplexityChecks,
                                                  Optional ByRef log As String = Nothing) As Boolean

        ' Delegates to the full overload; the log string is passed on by reference.
        Return CheckPatternComplexity(MIP, matrixSize, complexityCheck, 0, log)

    End Function

    ''' <summary>
    ''' Runs one MIPComplexity rule on a comma-separated pattern and returns True when the pattern
    ''' does not exceed it. value is the limit for the two restrict checks and is ignored by the
    ''' block checks.
    ''' </summary>
    Public Shared Function CheckPatternComplexity(ByVal MIP As String, ByVal matrixSize As Integer,
                                                  ByVal complexityCheck As MIPComplexity.ComplexityChecks,
                                                  ByVal value As Integer,
                                                  Optional ByRef log As String = Nothing) As Boolean

        Dim blnReturn As Boolean
        Dim loggingEnabled As Boolean
        Dim objMIPComplexity As MIPComplexity

        ' None passes before the pattern or grid size is looked at, so even an empty pattern
        ' succeeds here.
        If complexityCheck = MIPComplexity.ComplexityChecks.None Then Return True

        loggingEnabled = Not (log Is Nothing)

        Logging(log, "", "--------------------------------CheckPatternComplexity start---------------------------------", loggingEnabled)
        Logging(log, "CheckPatternComplexity", "Received values : MIP                   = (hidden)", loggingEnabled)
        Logging(log, "CheckPatternComplexity", "                : MatrixHSize           = " & matrixSize, loggingEnabled)
        Logging(log, "CheckPatternComplexity", "                : ValidityCheck         = " & complexityCheck.ToString, loggingEnabled)
        Logging(log, "CheckPatternComplexity", "                : Value                 = " & value, loggingEnabled)

        ' An empty pattern or a zero grid size fails before MIPComplexity is built.
        If MIP.Length = 0 Then Return False

        If matrixSize = 0 Then Return False

        Try
            ' A check value that matches no Case below leaves blnReturn at False.
            objMIPComplexity = New MIPComplexity(matrixSize, MIP)
            Select Case complexityCheck
                Case MIPComplexity.ComplexityChecks.RestrictCellRepeatUsage
                    Logging(log, "CheckPatternComplexity", "Evaluating pattern  " & complexityCheck.ToString, loggingEnabled)
                    ' The MIPComplexity methods report whether a limit is exceeded, so each result
                    ' is negated: not exceeded means the pattern passes.
                    blnReturn = Not (objMIPComplexity.CellRepeatsExceeded(value))

                Case MIPComplexity.ComplexityChecks.RestrictSequentialLinearAdjacencies
                    Logging(log, "CheckPatternComplexity", "Evaluating pattern  " & complexityCheck.ToString, loggingEnabled)
                    blnReturn = Not (objMIPComplexity.SequencialLinearAdjancenciesExceeded(value))
                Case MIPComplexity.ComplexityChecks.BlockSequentialStraightLines
                    Logging(log, "CheckPatternComplexity", "Evaluating pattern  " & complexityCheck.ToString, loggingEnabled)
                    blnReturn = Not (objMIPComplexity.SequencialLinearExceeded())

                Case MIPComplexity.ComplexityChecks.BlockSinglePlane
                    Logging(log, "CheckPatternComplexity", "Evaluating pattern  " & complexityCheck.ToString, loggingEnabled)
                    blnReturn = Not (objMIPComplexity.IsSinglePlane(False))

            End Select
        Catch ex As Exception
            ' blnReturn keeps its default False when anything throws, so an error during checking
            ' makes the pattern fail.
            Logging(log, "CheckPatternComplexity", "An unexpected issue was encountered checking MIP complexity (" & Err.Number & ")" & ex.Message, loggingEnabled)
            'Allow user to go in even if an error was encountered during checks. Log the error.
        Finally
            objMIPComplexity = Nothing
        End Try

        ' Also the value GenerateRandomMIP's complex overload loops on, retrying until every
        ' enabled check returns True.
        Return blnReturn

    End Function

    ''' <summary>
    ''' Non-complex path: builds the pattern from three-cell horizontal or vertical runs that do not
    ''' share a cell, then keeps the first MIPLength cells. complexPattern True delegates to the
    ''' distinct-random-cell overload instead.
    ''' </summary>
    Public Shared Function GenerateRandomMIP(ByVal gridSize As Integer, ByVal MIPLength As Integer, ByVal complexPattern As Boolean, Optional ByRef log As String = Nothing) As String

        Dim strT1 As String
        Dim strReturn As String = ""
        Dim position As String
        Dim blnComplexOK As Boolean
        Dim blnUnique As Boolean
        Dim count As Integer
        Dim strPattern As String
        Dim objCol As System.Collections.ObjectModel.Collection(Of String)
        Dim intRecc As Integer
        Dim i As Integer
        Dim intVectorSize As Integer = 3
        Dim kmDirection As Direction
        Dim loggingEnabled As Boolean

        loggingEnabled = (log IsNot Nothing)

        Logging(log, "", "--------------------------------GenerateRandomMIP start---------------------------------", loggingEnabled)
        Logging(log, "GenerateRandomMIP", "Received values : gridSize             = " & gridSize, loggingEnabled)
        Logging(log, "GenerateRandomMIP", "                : MIPLength            = " & MIPLength, loggingEnabled)
        Logging(log, "GenerateRandomMIP", "                : complexPattern       = " & complexPattern.ToString, loggingEnabled)

        ' The complex form picks cells independently with no run structure.
        If complexPattern Then
            Return GenerateRandomMIP(gridSize, MIPLength, log)
        End If

        ' Dividing with / and storing in an Integer rounds to nearest with ties to even. MIPLength
        ' 8 gives 3, so four runs (up to 12 cells) are tried; MIPLength 4 gives 1, so two runs (up
        ' to 6 cells).
        intRecc = MIPLength / intVectorSize
        count = 0

        Do
            objCol = New System.Collections.ObjectModel.Collection(Of String)
            ' The whole run set is rebuilt until it holds at least MIPLength cells; a run that
            ' shares any cell with cells already taken is dropped, so the collection holds no
            ' duplicates.
            Do While objCol.Count < MIPLength
                objCol.Clear()
                For i = 0 To intRecc
                    Dim objChildCollection As System.Collections.ObjectModel.Collection(Of String)
                    Dim blnValueExists As Boolean
                    Dim start As Integer

                    objChildCollection = New System.Collections.ObjectModel.Collection(Of String)

                    ' NextRandom's upper bound is exclusive, so the random anchor lies in 1 to
                    ' gridSize² - 1.
                    position = NextRandom(1, gridSize * gridSize).ToString

                    ' Each call sleeps 250 ms, so building a pattern here takes at least a quarter
                    ' second per run attempt.
                    kmDirection = DetermineMIPDirection()

                    'Determine the MIP Traversal
                    Select Case kmDirection
                        Case Direction.Horizontal
                            ' The run is shifted left so that its three cells stay in the anchor's
                            ' row.
                            start = HorizontalStart(gridSize, CInt(position), intVectorSize)

                            'Add to the collection
                            For iterationCount As Integer = 0 To intVectorSize - 1
                                objChildCollection.Add((start + iterationCount).ToString)
                            Next
                        Case Direction.Diagonal
                            ' DiagonalStart returns 0 when a down-right run of three would leave
                            ' the grid, and such a run is skipped.
                            start = DiagonalStart(gridSize, CInt(position), intVectorSize)

                            'Add to the collection
                            'If start is diagonal then don't add it
                            If start > 0 Then
                                ' Each step moves one row down (gridSize) and one column right
                                ' (1). In a 4-wide grid, a start of 2 gives cells 2, 7, 12.
                                For iterationCount As Integer = 0 To intVectorSize - 1
                                    objChildCollection.Add((start + (iterationCount * gridSize) + iterationCount).ToString)
                                Next
                            End If
                        Case Direction.Vertical
                            ' The run is shifted up so that its three cells stay in the anchor's
                            ' column.
                            start = VerticalStart(gridSize, CInt(position), intVectorSize)

                            'Add to the collection
                            For iterationCount As Integer = 0 To intVectorSize - 1
                                objChildCollection.Add((start + (iterationCount * gridSize)).ToString)
                            Next
                    End Select

                    'If there are entries in the child collection transfer into the key collection
                    If objChildCollection.Count > 0 Then
                        ' Any single overlap rejects the whole run, so the cells taken stay
                        ' unique.
                        blnValueExists = False
                        'Check if any child elements already exists within the key collection
                        'Hence attempt to reduce a consistent matrix symbol form
                        For Each strValue As String In objChildCollection
                            If objCol.Contains(strValue) Then
                                blnValueExists = True
                            End If
                        Next
                        'If none of the values exists in the collection add the value
                        If blnValueExists = False Then
                            For Each strValue As String In objChildCollection
                                objCol.Add(strValue)
                            Next
                        End If
                    Else
                        ' A rejected diagonal start does not use up one of the run iterations.
                        i -= 1
                    End If
                Next
            Loop

            ' Cells beyond gridSize² force the whole pattern to be rebuilt; otherwise the first
            ' MIPLength cells are joined with commas.
            blnComplexOK = True
            strReturn = ""
            count = 0
            For Each strValue As String In objCol
                If CInt(strValue) > (gridSize * gridSize) Then
                    blnComplexOK = False
                    Exit For
                End If
                If count < MIPLength Then
                    strReturn &= strValue & ","
                    count += 1
                End If
            Next
        Loop Until blnComplexOK = True

        ' Drops the trailing comma left by the join, giving a list such as "5,6,7,10".
        If Right(strReturn, 1) = "," Then
            strReturn = Left(strReturn, (strReturn.Length - 1))
        End If

        Return strReturn

    End Function

    ''' <summary>
    ''' Picks MIPLength distinct cells uniformly at random and joins them with commas in the order
    ''' they were picked. MIPLength must not exceed gridSize², or the retry loop cannot find a new
    ''' cell and does not end.
    ''' </summary>
    Public Shared Function GenerateRandomMIP(ByVal gridSize As Integer, ByVal MIPLength As Integer, Optional ByRef log As String = Nothing) As String

        Dim strReturn As String
        Dim strSeparator As String = ","
        Dim count As Integer
        Dim strSymbol As String
        Dim strTemp As String
        Dim symbolCollection As System.Collections.ObjectModel.Collection(Of String)
        Dim symbolCount As Integer
        Dim loggingEnabled As Boolean

        loggingEnabled = (log IsNot Nothing)
        Logging(log, "", "--------------------------------GenerateRandomMIP start---------------------------------", loggingEnabled)
        Logging(log, "GenerateRandomMIP", "Received values : gridSize              = " & gridSize, loggingEnabled)
        Logging(log, "GenerateRandomMIP", "                : MIPLength             = " & MIPLength, loggingEnabled)

        'Define the return variable
        strReturn = ""

        'Initialise the collection.
        symbolCollection = New System.Collections.ObjectModel.Collection(Of String)

        'Build the pattern
        For count = 0 To MIPLength - 1
            ' The +1 makes the exclusive upper bound include the last cell, so the range is 1 to
            ' gridSize².
            symbolCount = NextRandom(1, (gridSize * gridSize) + 1)
            strSymbol = symbolCount.ToString
            ' A repeated cell is discarded and the step is repeated by lowering count, so the
            ' result holds exactly MIPLength cells.
            If Not symbolCollection.Contains(strSymbol) Then

                Logging(log, "GenerateRandomMIP", "Random position chosen : (hidden)", loggingEnabled)
                symbolCollection.Add(strSymbol)
            Else
                'Do this loopthrough again
                count -= 1
            End If
        Next

        'Convert into array
        For Each strTemp In symbolCollection
            strReturn &= strTemp & strSeparator
        Next

        'Strip the last character of the seperator if it exists from strReturn
        If Right(strReturn, 1) = "," Then
            ' Drops the trailing separator left by the join loop.
            strReturn = Left(strReturn, (strReturn.Length - 1))
        End If

        Logging(log, "GenerateRandomMIP", "Unencoded  Random MIP : (hidden)", loggingEnabled)
        Logging(log, "", "--------------------------------GenerateRandomMIP Complete---------------------------------", loggingEnabled)

        Return strReturn

    End Function

    ''' <summary>
    ''' Generates distinct-cell patterns until every enabled restriction passes through
    ''' CheckPatternComplexity. The checks run in order, and each one runs only if the earlier ones
    ''' passed. If the enabled limits cannot be met by any pattern of this length on this grid, the
    ''' loop keeps retrying.
    ''' </summary>
    Public Shared Function GenerateRandomMIP(ByVal gridSize As Integer, ByVal MIPLength As Integer, ByVal blockSequentialLines As Boolean, ByVal blockSinglePlane As Boolean,
                                             ByVal restrictCellRepeatUsage As Boolean, ByVal restrictSequentialLinearAdjacencies As Boolean, ByVal restrictCellRepeatParam As Integer,
                                             ByVal restrictSequentialLinearAdjParam As Integer,
                                             Optional ByRef log As String = Nothing) As String

        Dim strReturn As String
        Dim blnComplexOK As Boolean
        Dim loggingEnabled As Boolean

        loggingEnabled = (log IsNot Nothing)

        Logging(log, "", "--------------------------------GenerateRandomMIP start---------------------------------", loggingEnabled)
        Logging(log, "GenerateRandomMIP", "Received values : gridSize                           = " & gridSize, loggingEnabled)
        Logging(log, "GenerateRandomMIP", "                : MIPLength                          = " & MIPLength, loggingEnabled)

        Logging(log, "GenerateRandomMIP", "Validity        : BlockSequentialLines               = " & blockSequentialLines, loggingEnabled)
        Logging(log, "GenerateRandomMIP", "                : BlockSinglePlane                   = " & blockSinglePlane, loggingEnabled)
        Logging(log, "GenerateRandomMIP", "                : RestrictSequentialLinearAdjacencies= " & restrictSequentialLinearAdjacencies, loggingEnabled)
        Logging(log, "GenerateRandomMIP", "                : RestrictCellRepeatUsage            = " & restrictCellRepeatUsage, loggingEnabled)
        Logging(log, "GenerateRandomMIP", "                : RestrictCellRepeatParam            = " & restrictCellRepeatParam, loggingEnabled)
        Logging(log, "GenerateRandomMIP", "                : RestrictSequentialLinearAdjParam   = " & restrictSequentialLinearAdjParam, loggingEnabled)

        ' blnComplexOK starts False, so at least one pattern is always generated.
        While Not blnComplexOK
            'first generate a MIP based on the randomness factor. After this evaluate its complexity
            If Not blockSequentialLines And Not blockSinglePlane And Not restrictSequentialLinearAdjacencies And Not restrictCellRepeatUsage Then
                blnComplexOK = True
            End If

            ' This call passes no log, so the candidate itself is never written to the log.
            strReturn = GenerateRandomMIP(gridSize, MIPLength)
            blnComplexOK = True

            'Check sequential lines
            If blockSequentialLines Then
                ' Uses the overload without a value, so the check runs with a limit of 0.
                blnComplexOK = CheckPatternComplexity(strReturn, gridSize, MIPComplexity.ComplexityChecks.BlockSequentialStraightLines, log)
            End If

            'Check block single plane
            If blockSinglePlane And blnComplexOK Then
                blnComplexOK = CheckPatternComplexity(strReturn, gridSize, MIPComplexity.ComplexityChecks.BlockSinglePlane, log)
            End If

            'Check for restriction of repeats
            If restrictCellRepeatUsage And blnComplexOK Then
                blnComplexOK = CheckPatternComplexity(strReturn, gridSize, MIPComplexity.ComplexityChecks.RestrictCellRepeatUsage, restrictCellRepeatParam, log)
            End If

            'Restriction of sequential linear adjacencies
            If restrictSequentialLinearAdjacencies And blnComplexOK Then
                blnComplexOK = CheckPatternComplexity(strReturn, gridSize, MIPComplexity.ComplexityChecks.RestrictSequentialLinearAdjacencies, restrictSequentialLinearAdjParam, log)
            End If
        End While

        Logging(log, "GenerateRandomMIP", "Unencoded  Random MIP : (hidden)", loggingEnabled)
        Logging(log, "", "--------------------------------GenerateRandomMIP Complete---------------------------------", loggingEnabled)

        Return strReturn

    End Function

    ''' <summary>
    ''' Time part of a message for the current UTC minute.
    ''' </summary>
    Public Shared Function GetDateTime(Optional ByRef log As String = Nothing) As String
        Return GetDateTime(DateTime.UtcNow, log)
    End Function

    ''' <summary>
    ''' Formats a time as yyyyMMddHHmm after ToUniversalTime. A Utc-kind value is kept as it is,
    ''' while Unspecified and Local values are treated as local time and shifted.
    ''' </summary>
    Public Shared Function GetDateTime(ByVal timeFrame As DateTime, Optional ByRef log As String = Nothing) As String

        Dim strReturn As String
        Dim loggingEnabled As Boolean

        loggingEnabled = (log IsNot Nothing)
        ' Seconds are dropped, so all calls within the same UTC minute give the same 12 characters
        ' and therefore the same grid.
        strReturn = timeFrame.ToUniversalTime.ToString("yyyyMMddHHmm")
        Logging(log, "GetDateTime", "Time period for " & timeFrame.ToString & " = " & strReturn, loggingEnabled)

        Return strReturn

    End Function

    ''' <summary>
    ''' Reads the first 12 characters of a message as yyyyMMddHHmm; the counter digits after them
    ''' are ignored.
    ''' </summary>
    Private Shared Function GetDateTimefromMessage(ByVal message As String, Optional ByRef log As String = Nothing) As DateTime

        'Convert message into date time
        Dim year As Integer
        Dim month As Integer
        Dim day As Integer
        Dim hour As Integer
        Dim minute As Integer
        Dim returnDate As DateTime
        Dim loggingEnabled As Boolean

        loggingEnabled = (log IsNot Nothing)

        Try
            Logging(log, "GetDateTimefromMessage", "Message = " & message, loggingEnabled)

            ' Substring throws on a message shorter than 12 characters, and CInt or the DateTime
            ' constructor throws on non-digits or out-of-range fields; each case goes to the
            ' Catch.
            year = CInt(message.Substring(0, 4))
            month = CInt(message.Substring(4, 2))
            day = CInt(message.Substring(6, 2))
            hour = CInt(message.Substring(8, 2))
            minute = CInt(message.Substring(10, 2))

            ' The result has Kind Unspecified, and the pre-sent check compares it with UtcNow
            ' using DateDiff.
            returnDate = New DateTime(year, month, day, hour, minute, 0)

            Logging(log, "GetDateTimefromMessage", "ReturnDate = " & returnDate.ToString, loggingEnabled)
            Return returnDate
        Catch ex As Exception
            Logging(log, "GetDateTimefromMessage", "Unable to retrieve DateTime from message." & ex.Message, loggingEnabled)
            ' MinValue lies far in the past, so the pre-sent lifespan check treats an unreadable
            ' message as expired.
            Return DateTime.MinValue
        End Try

    End Function

    ''' <summary>
    ''' Marks a pre-sent token as used when the part before its first dash equals key, returning
    ''' "&lt;key&gt;-1". Any other token, including Nothing, comes back unchanged.
    ''' </summary>
    Private Shared Function SetPresendKeyAsUsed(ByVal key As String, ByVal presendKey As String) As String
        'Check if token key is the same as the pre-sent key. Set used flag to 1 if match
        If Not presendKey Is Nothing AndAlso presendKey.Contains("-") Then
            ' The whole message must match exactly; a prefix match is not enough.
            If presendKey.Split("-"c)(0) = key Then
                presendKey = key & "-" & "1"
            End If
        End If

        Return presendKey
    End Function

    ''' <summary>
    ''' Turns a seed string into key bytes by its length: 36 means one GUID (16 bytes), 72 means two
    ''' GUIDs (32 bytes), and 32 or 64 means hex (16 or 32 bytes).
    ''' </summary>
    Public Shared Function SeedStringToByteArray(ByVal seed As String, Optional ByRef log As String = Nothing) As Byte()

        Dim returnBuffer As Byte()
        Dim loggingEnabled As Boolean

        loggingEnabled = (log IsNot Nothing)
        Logging(log, "SeedStringToByteArray", "Received value. Seed = (hidden)", loggingEnabled)

        ' A null seed throws NullReferenceException here, before any length case is chosen.
        Select Case seed.Length
            Case 36
                'Seed is a single guid. Turn to byte array and return
                Logging(log, "SeedStringToByteArray", "Returning 128 bit byte array from a single GUID", loggingEnabled)
                ' GUID text goes through Guid.ToByteArray, so the bytes follow its mixed-endian
                ' layout, which matches ConvertGUIDStringtoHEXString.
                Dim seedGuid As New Guid(seed)
                returnBuffer = seedGuid.ToByteArray
            Case 72
                'Seed is a double Guid
                Logging(log, "SeedStringToByteArray", "Returning 256 bit byte array from a double GUID", loggingEnabled)
                Dim guid1 As Byte()
                Dim guid2 As Byte()

                ' Left and Right split the 72 characters into the two 36-character GUIDs.
                guid1 = New Guid(Left(seed, 36)).ToByteArray

                guid2 = New Guid(Right(seed, 36)).ToByteArray

                returnBuffer = guid1.Concat(guid2).ToArray

            Case 32
                'Seed is 128 bit length in hex format code.
                Logging(log, "SeedStringToByteArray", "Returning as a 128Bit byte array from HEX string", loggingEnabled)
                ' Hex seeds return at once and skip the shared Return at the end.
                Return ConvertHEXStringToByteArray(seed)

            Case 64
                'Seed is 256 bit length in hex format code.
                Logging(log, "SeedStringToByteArray", "Returning as a 256Bit byte array from HEX string", loggingEnabled)
                Return ConvertHEXStringToByteArray(seed)

            Case Else
                Logging(log, "SeedStringToByteArray", "An invalid byte array type received", loggingEnabled)
                ' Any other length, including an empty string, is rejected here.
                Throw New System.FormatException("Seed should contain either 32 or 64 HEX characters or single or double GUIDs as string.")
        End Select

        Return returnBuffer

    End Function

    ''' <summary>
    ''' Gives two uppercase hex digits per byte with BitConverter's dashes removed, the form
    ''' SeedStringToByteArray accepts back at 32 or 64 characters.
    ''' </summary>
    Public Shared Function ConvertByteArrayToHEXString(ByVal arrByte As Byte()) As String
        Return System.BitConverter.ToString(arrByte).Replace("-", "")
    End Function

    ''' <summary>
    ''' Parses two hex characters per byte. The input must have even length and hold only hex
    ''' digits, or Convert.ToByte throws FormatException.
    ''' </summary>
    Public Shared Function ConvertHEXStringToByteArray(ByVal HEXString As String) As Byte()

        Dim byteArray As Byte()
        Dim hexLen As Integer
        Dim position As Integer

        hexLen = HEXString.Length

        ' hexLen / 2 is a Double; CInt turns it back into a byte count, so "A1B2" gives a
        ' two-element array.
        ReDim byteArray(CInt(hexLen / 2) - 1)

        For position = 0 To (hexLen - 2) Step 2
            ' position / 2 maps character offsets 0, 2, 4 to byte indexes 0, 1, 2.
            byteArray(CInt(position / 2)) = Convert.ToByte(HEXString.Substring(position, 2), 16)
        Next

        Return byteArray

    End Function

    ''' <summary>
    ''' Reports whether the first pre-sent key is already used. It returns True for a null or empty
    ''' array or a "-1" flag. Any other flag, or a key without a dash (its index error is
    ''' swallowed), ends without a Return, giving the default False.
    ''' </summary>
    Public Shared Function LastPreSentKeyUsed(ByVal presendKeys As String()) As Boolean

        Try

            ' Only element 0 is read, so callers must keep the most recent key first.
            If presendKeys Is Nothing OrElse presendKeys.Length = 0 OrElse presendKeys(0).Split("-"c)(1) = "1" Then
                Return True
            End If

        Catch ex As Exception
            'Do nothing
        End Try

    End Function

    ''' <summary>
    ''' Matches a passcode against a stored pattern hash for one CAP. MIPHash holds one 28-character
    ''' Base64 SHA1 per group of splitPositions cells. For each group, the matching passcode
    ''' characters are mapped to every CAP cell holding them, and MatchHash searches those cells for
    ''' a combination whose hash matches. Only when every group matches is the message recorded in
    ''' lastLogins and True returned.
    ''' </summary>
    Private Shared Function ValidateUserPattern(ByVal MIPHash As String, ByVal passcode As String, ByVal CAP As String,
                                                ByVal lastLoginAttempt As String, ByRef lastLogins As String(),
                                                ByVal MIPToleranceLevel As Integer, ByVal MIPTolerancePeriod As Integer, ByVal salt As String, ByVal splitPositions As Integer,
                                                Optional ByRef log As String = Nothing) As Boolean

        'Perform the user specific validation on the passcode received 
        Dim sha1 As New System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim arrPositions(,) As Integer
        Dim strUserEncoded As String
        Dim loggingEnabled As Boolean
        Dim intPosition As Integer
        Dim intCAPRowSize As Integer
        Dim intLoopCount As Integer

        loggingEnabled = (log IsNot Nothing)

        Logging(log, "ValidateUserPattern", "Received values : MIPHash              = (hidden)", loggingEnabled)
        Logging(log, "ValidateUserPattern", "                : Passcode             = (hidden)", loggingEnabled)
        Logging(log, "ValidateUserPattern", "                : CAP                  = " & CAP, loggingEnabled)
        Logging(log, "ValidateUserPattern", "                : Salt                 = (hidden)", loggingEnabled)

        If String.IsNullOrEmpty(passcode) Then
            Logging(log, "ValidateUserPattern", "Passcode is empty. Returning false.", loggingEnabled)
            Return False
        End If

        If String.IsNullOrEmpty(CAP) Then
            Logging(log, "ValidateUserPattern", "matrixChars is empty. Returning false.", loggingEnabled)
            Return False
        End If

        ' ParseCodeString places each symbol exactly gridSize times, so the square root of the CAP
        ' length (4 for a 16-character grid) is both the grid width and the most cells any one
        ' symbol can occupy.
        intCAPRowSize = CInt(System.Math.Sqrt(CAP.Length))

        Try

            Dim sPincode As String
            Dim strUserPasscode As String
            Dim char1 As Char
            Dim intPinCellCount As Integer

            'To accomodate for variable length MIp's the HashedMIP should be a multiple of 28
            Logging(log, "ValidateUserPattern", "Determining Required loop count.", loggingEnabled)
            ' A SHA1 digest is 20 bytes, which is 28 Base64 characters, so a 56-character MIPHash
            ' holds two groups.
            intLoopCount = CInt(Len(MIPHash) / 28)

            Logging(log, "ValidateUserPattern", "Loop count = " & intLoopCount, loggingEnabled)

            ' A hash shorter than one digest has no group to compare, so the passcode fails.
            If intLoopCount < 1 Then
                Return False
            End If

            ' Groups are compared in order, and the first group that does not match ends the check
            ' with False.
            For i As Integer = 0 To intLoopCount - 1

                ' With splitPositions 0 or less, the whole passcode is one group; this fits
                ' GetMIPHash, which treats 0 as a single group.
                If splitPositions > 0 Then
                    ' Group i uses characters i * splitPositions + 1 onward. With splitPositions
                    ' 4, group 1 uses characters 5 to 8.
                    strUserPasscode = Mid(passcode, (i * splitPositions) + 1, splitPositions)
                Else
                    strUserPasscode = passcode
                End If

                ' A passcode too short to reach group i yields an empty slice and fails, so the
                ' passcode must cover every stored group.
                If String.IsNullOrEmpty(strUserPasscode) Then
                    Return False
                End If

                'Cut the hash field for comparison. (Sha1 encoded)
                strUserEncoded = Mid(MIPHash, (i * 28) + 1, 28)

                'Declare the array
                ReDim arrPositions(Len(strUserPasscode) - 1, intCAPRowSize - 1)
                ' arrPositions was just resized to one row per passcode character and one column
                ' per possible occurrence, all zero. Positions are 1-based, so 0 marks an empty
                ' slot.
                Logging(log, "ValidateUserPattern", "***********Array declared at " & Len(strUserPasscode) - 1 & " " & intCAPRowSize, loggingEnabled)
                Logging(log, "ValidateUserPattern", "***********(hidden)***********", loggingEnabled)

                ' sPincode stays empty and becomes the starting prefix for MatchHash's recursion.
                intPinCellCount = 0
                sPincode = ""

                For Each char1 In strUserPasscode
                    intPosition = 0
                    ' Records every 1-based CAP position holding this character. A character that
                    ' does not appear in the grid leaves its row all zero, and MatchHash then
                    ' finds no path.
                    For intCountChar As Integer = 1 To Len(CAP)
                        If char1 = Mid(CAP, intCountChar, 1) Then
                            ' A character found more often than intCAPRowSize overruns the column
                            ' bound; the Catch below turns that into False.
                            arrPositions(intPinCellCount, intPosition) = intCountChar
                            intPosition = intPosition + 1
                        End If
                    Next
                    intPinCellCount = intPinCellCount + 1
                Next

                Logging(log, "ValidateUserPattern", "Matching hashes.", loggingEnabled)
                Logging(log, "ValidateUserPattern", "Passing to MatchHash.   Code   =   " & sPincode, loggingEnabled)
                Logging(log, "ValidateUserPattern", "                Ubound(arrPositions)   =   " & UBound(arrPositions).ToString, loggingEnabled)
                Logging(log, "ValidateUserPattern", "               strHashSubSet   =   (hidden)", loggingEnabled)

                ' The shared SHA1 instance and salt are reused for every candidate combination
                ' within this group.
                If MatchHash(sPincode, arrPositions, strUserEncoded, intCAPRowSize, sha1, salt) Then
                    Logging(log, "ValidateUserPattern", "Result of MatchHash = True", loggingEnabled)
                Else
                    Logging(log, "ValidateUserPattern", "Result of MatchHash = False", loggingEnabled)
                    'Entire combination match not found, return false
                    Return False
                End If

            Next

            ' lastLoginAttempt is the message that produced this CAP. Storing it raises the
            ' counter GetMessage returns for that minute, so the same grid is not produced again
            ' in that minute.
            If Not lastLogins Is Nothing Then
                'Set a time offset based on MIPToleranceLevel. Set last login stats based on account name only.
                'Check if the OTP has already been previously used then exit the validation process
                Logging(log, "ValidateUserPattern", "Setting user lastloginattempt = " & lastLoginAttempt, loggingEnabled)
                ' An exception here, for example an unreadable stored entry, is caught below, and
                ' the whole validation returns False even though every hash matched.
                AppendLastLogin(MIPToleranceLevel, MIPTolerancePeriod, lastLoginAttempt, lastLogins)
            End If

        Catch ex As Exception

            Logging(log, "ValidateUserPattern", "An unexpected error occurred in ValidateUserPattern. (" & Err.Number & ")" & ex.Message, loggingEnabled)
            ' Index, parsing and hashing errors all end as a plain False.
            Return False

        End Try

        Logging(log, "ValidateUserPattern", "Result of MatchHash = True", loggingEnabled)
        ' Reached only when every group matched, and after lastLogins has been updated when one
        ' was supplied.
        Return True

    End Function

    ''' <summary>
    ''' Removes the position-th (1-based) occurrence of userStoredPin from passcode. Example: pin
    ''' "12", passcode "a12b12", position 2 gives "a12b". The presence test ignores case, but the
    ''' later matching compares exactly, so a match that differs only in case leaves the passcode
    ''' unchanged.
    ''' </summary>
    Private Shared Function StripPinfromPassCode(ByVal userStoredPin As String, ByVal passcode As String, ByVal position As Integer,
                                                 Optional ByRef log As String = Nothing) As String

        Dim varCharPin As Char
        Dim intCount As Integer
        Dim intPinLength As Integer
        Dim intCurrentPosition As Integer
        Dim intOriginalStart As Integer
        Dim loggingEnabled As Boolean

        loggingEnabled = (log IsNot Nothing)

        Logging(log, "StripPinfromPassCode", "Received values : UserStoredPin    = " & userStoredPin, loggingEnabled)
        Logging(log, "StripPinfromPassCode", "                : Passcode         = " & passcode, loggingEnabled)
        Logging(log, "StripPinfromPassCode", "                : Position         = " & position, loggingEnabled)


        'Check if the userstored pin exists in the passcode
        If InStr(passcode, userStoredPin, CompareMethod.Text) > 0 Then
            'Exists, Strip the first symbol and perform wild positioning
            Logging(log, "StripPinfromPassCode", "Static PIN found in Passcode", loggingEnabled)
        Else
            'Does not exists, return the passcode as it is.
            Logging(log, "StripPinfromPassCode", "Static PIN doesn't exist in Passcode", loggingEnabled)
            ' A passcode that does not contain the pin is returned as it is, with no removal.
            Return passcode
        End If

        'Pin is stored as numeric
        intPinLength = userStoredPin.Length
        ' intCurrentPosition counts pin occurrences found so far, while intOriginalStart tracks
        ' the 1-based character index being scanned.
        intCurrentPosition = 1
        ' Checking the first pin character first avoids a substring comparison at most positions.
        varCharPin = CChar(Left(userStoredPin, 1))
        intOriginalStart = 1

        ' The loop runs over the original string; the passcode is rebuilt only once, right before
        ' Exit For, so the indexes do not go stale.
        For Each varCharCode As Char In passcode
            'Strip the original start of the first loop from the passcode
            If varCharCode = varCharPin AndAlso Mid(passcode, intOriginalStart, intPinLength) = userStoredPin Then
                'match high level pattern at this char
                If position = intCurrentPosition Then
                    'This pattern is part of the pattern. Remove the part
                    passcode = Mid(passcode, 1, intOriginalStart - 1) & Mid(passcode, intOriginalStart + intPinLength)
                    ' Only one occurrence is removed; later copies of the pin stay in the
                    ' passcode.
                    Exit For
                End If
                intCurrentPosition = intCurrentPosition + 1
                'Increment after big if statement has evaluated
            End If
            intOriginalStart = intOriginalStart + 1
        Next

        Logging(log, "StripPinfromPassCode", "PIN exist in passcode. Returning Passcode = " & passcode, loggingEnabled)
        Return passcode

    End Function

    ''' <summary>
    ''' Makes a fresh random seed string in the GUID forms SeedStringToByteArray parses. A value
    ''' outside the enum returns Nothing.
    ''' </summary>
    Public Shared Function GenerateUserSeed(ByVal seedLength As SeedLength) As String

        Select Case seedLength
            Case Engine.SeedLength.Bits128
                'Generate 128bit GUID
                Dim userGuid As Guid = Guid.NewGuid

                ' The default "D" format is 36 characters, which selects the single-GUID case when
                ' the seed is parsed.
                Return userGuid.ToString

            Case Engine.SeedLength.Bits256
                'Generate 256bit GUID. Concatenate 2 guids
                Dim userGuid As Guid = Guid.NewGuid

                ' Two GUIDs concatenated without a separator make 72 characters, the double-GUID
                ' case.
                Return userGuid.ToString & System.Guid.NewGuid.ToString

        End Select

    End Function

    ''' <summary>
    ''' Uses the UTF-8 bytes of the seed text as the HMAC key. This differs from GenerateCAP's
    ''' string overload, which parses the GUID or hex into bytes, so the same seed string yields
    ''' different codes through the two routes.
    ''' </summary>
    Public Shared Function GenerateCodeString(ByVal message As String, ByVal seed As String) As String

        'HMAC SHA256 the message using the token. Cater for 128 or 256 bits seed length (GUIDs).
        Dim encoding As New System.Text.UTF8Encoding
        ' The key length here is the text length in bytes, for example 36 bytes for a single GUID
        ' string.
        Return GenerateCodeString(message, encoding.GetBytes(seed))

    End Function

    ''' <summary>
    ''' Same as passing Guid.ToByteArray directly, so the key is the 16 raw GUID bytes.
    ''' </summary>
    Public Shared Function GenerateCodeString(ByVal message As String, ByVal GUID As Guid) As String
        'Hmac the message with GUID value
        Return GenerateCodeString(message, GUID.ToByteArray)
    End Function

    ''' <summary>
    ''' HMAC-SHA256 of the message read as a 64-bit integer, returned as the decimal text of each
    ''' hash byte with no padding. The message must be numeric and fit in Int64; a 16-digit
    ''' GetMessage value does, and a non-numeric one makes Convert.ToInt64 throw.
    ''' </summary>
    Public Shared Function GenerateCodeString(ByVal message As String, ByVal arrByte As Byte()) As String

        Dim arrByteData As Byte()
        Dim arrByteHash As Byte()

        'GUID-based password generation
        arrByteData = System.BitConverter.GetBytes(Convert.ToInt64(message))

        ' The key can be any length; HMACSHA256 hashes keys longer than its 64-byte block and
        ' zero-pads shorter ones.
        Dim shaM As System.Security.Cryptography.HMACSHA256 = New System.Security.Cryptography.HMACSHA256(arrByte)
        arrByteHash = shaM.ComputeHash(arrByteData)

        ''''''''''''''WARNING - only change the code below if the
        '''''''''''''' password generation algorithm has been changed
        Dim strHex As String = ""
        ' Each of the 32 bytes becomes 1 to 3 digits, so bytes 7 and 200 give "7200" and the whole
        ' string is 32 to 96 digits. ParseCodeString reads it one digit at a time.
        For Each b As Byte In arrByteHash
            strHex &= b.ToString
        Next

        Return strHex

    End Function

    ''' <summary>
    ''' Builds the stored pattern hash. The comma-separated cells are split into groups of
    ''' splitPositions, and each group's "c1,c2,..." text is hashed with SHA1, optionally XORed with
    ''' a salt trimmed to the group's length. The Base64 digests are then concatenated. Example:
    ''' "3,7,12,5" with splitPositions 2 hashes "3,7" and "12,5", giving 56 characters.
    ''' ValidateUserPattern and MatchHash rebuild the same text from grid positions.
    ''' </summary>
    Public Shared Function GetMIPHash(ByVal MIP As String, ByVal salt As String, ByVal splitPositions As Integer, Optional ByRef log As String = Nothing) As String

        Dim arrPosition As String()
        Dim iCounter As Integer
        Dim iseriesCount As Integer
        Dim strReturn As String
        Dim strDblValue As String
        Dim loggingEnabled As Boolean
        Dim blnUseSalt As Boolean

        loggingEnabled = (log IsNot Nothing)

        Logging(log, "GetMIPHash", "Received value.  User            = (hidden)", loggingEnabled)
        Logging(log, "GetMIPHash", "                 SplitPositions  = " & splitPositions, loggingEnabled)
        Logging(log, "GetMIPHash", "                 Salt            = (hidden)", loggingEnabled)

        If Right(MIP, 1) = "," Then
            ' A trailing comma would add an empty last cell, which would change the final group's
            ' hashed text.
            MIP = MIP.Substring(0, MIP.Length - 1)
        End If

        Dim intSibLimit As Integer
        Dim separator As String
        Dim strSubstringsibset As String
        Dim salts As String

        ' When the salt is empty, salts stays Nothing and GetHash skips the XOR.
        blnUseSalt = Not String.IsNullOrEmpty(salt)

        Try

            ' Cells are kept as text, so any spaces or leading zeros become part of the hashed
            ' value.
            arrPosition = Split(MIP, ",")

            ' 0 means one group holding the whole pattern.
            If splitPositions = 0 Then
                splitPositions = arrPosition.Length
            End If

            intSibLimit = CInt(RoundUp(UBound(arrPosition) / splitPositions, 1))

            iCounter = 0

            'intiseriesCount represents the position in the process
            iseriesCount = 1
            MIP = ""

            For J As Integer = 1 To arrPosition.Length
                ' J / (iseriesCount * splitPositions) stays at or below 1 while J is still inside
                ' the current group. With splitPositions 2, J = 3 gives 1.5, which closes the
                ' group "3,7".
                If (J / (iseriesCount * splitPositions) <= 1) Then
                    strDblValue = strDblValue & arrPosition(J - 1) & ","
                Else
                    ' The salt is cut to the group text's length (strDblValue less its trailing
                    ' comma) only when it is longer than that text. CompareValues applies the same
                    ' rule, so both sides XOR the same bytes.
                    If blnUseSalt Then
                        If salt.Length >= strDblValue.Length Then
                            salts = salt.Substring(0, strDblValue.Length - 1)
                        Else
                            salts = salt
                        End If
                    End If
                    ' The trailing comma is removed before hashing, so the hashed text has no
                    ' trailing separator.
                    MIP = MIP & GetHash(Left(strDblValue, Len(strDblValue) - 1), salts)
                    ' The cell that closed the group opens the next one.
                    strDblValue = arrPosition(J - 1) & ","
                    iseriesCount += 1
                End If
            Next

            If blnUseSalt Then
                If salt.Length >= strDblValue.Length Then
                    salts = salt.Substring(0, strDblValue.Length - 1)
                Else
                    salts = salt
                End If
            End If

            If Not String.IsNullOrEmpty(strDblValue) Then
                ' Hashes the last group, which may be shorter than splitPositions; a 5-cell
                ' pattern with splitPositions 2 ends with a one-cell group.
                MIP = MIP & GetHash(Left(strDblValue, Len(strDblValue) - 1), salts)
            End If

            Logging(log, "GetMIPHash", "Returning MIP  = (hidden)", loggingEnabled)

            arrPosition = Nothing

            strReturn = MIP

        Catch ex As Exception
            Logging(log, "GetMIPHash", "An unexpected error occurred encoding pattern.(" & Err.Number & ")" & ex.Message, loggingEnabled)
            ' The error is logged and re-raised as a general Exception carrying the original
            ' message, so callers never receive a partial hash.
            Throw New Exception("An unexpected error occurred encoding pattern.(" & Err.Number & ")" & ex.Message)
        End Try

        Return strReturn

    End Function

    ''' <summary>
    ''' Rebuilds lastLoginAttempts as a new 100-slot array. It keeps earlier entries whose minute
    ''' lies within MIPToleranceLevel * MIPTolerancePeriod minutes of now (past or future) and adds
    ''' lastLoginAttempt if it is not already present. Entries are GetMessage strings: 12 digits of
    ''' minute followed by a counter.
    ''' </summary>
    Private Shared Sub AppendLastLogin(ByVal MIPToleranceLevel As Integer, ByVal MIPTolerancePeriod As Integer, ByVal lastLoginAttempt As String, ByRef lastLoginAttempts As String())

        Dim collection As String()
        Dim entry As String
        Dim position As Integer
        Dim lastLogin As Date
        Dim timeoutperiod As Integer

        ' The array has a fixed size of 100, so more than 100 kept entries make an index error,
        ' which ValidateUserPattern turns into False.
        collection = New String(99) {}
        position = 0
        ' Example: level 2 and period 3 keep entries from within 6 minutes; a level or period of 0
        ' keeps only entries from the current minute.
        timeoutperiod = MIPToleranceLevel * MIPTolerancePeriod

        ' Entries are scanned in order, and the scan stops at the first empty or short entry, so
        ' anything after it is dropped.
        For Each entry In lastLoginAttempts
            If String.IsNullOrEmpty(entry) Then
                'Reached the end of the array
                Exit For
            End If

            ' Entries need at least the 12 characters of yyyyMMddHHmm for the date parse below;
            ' non-digit text there throws instead.
            If entry.Length < 12 Then
                'Only store entries with the correct date format
                Exit For
            End If

            'Set the date
            lastLogin = New DateTime(CInt(Left(entry, 4)), CInt(Mid(entry, 5, 2)), CInt(Mid(entry, 7, 2)), CInt(Mid(entry, 9, 2)), CInt(Mid(entry, 11, 2)), 0)

            'Ensure the login was within the timeframe
            If Math.Abs(DateDiff(DateInterval.Minute, lastLogin, DateTime.UtcNow)) <= timeoutperiod Then
                ' Kept entries stay in their original order, packed from slot 0.
                collection(position) = entry
                position = position + 1
            End If
        Next

        ' Contains compares whole strings, so a message with the same minute but a different
        ' counter is still added.
        If Not collection.Contains(lastLoginAttempt) Then
            collection(position) = lastLoginAttempt
        End If

        ' The caller's array is replaced, so the next GetMessage call in the same validation sees
        ' the new entry.
        lastLoginAttempts = collection

    End Sub

    ''' <summary>
    ''' Depth-first search over candidate cells. Row k of positions lists the CAP cells holding
    ''' passcode character k. The method extends patternSequence with each non-zero cell in turn and
    ''' hashes the full "c1,c2,..." string once the last character is reached. It returns True on
    ''' the first match and falls through to False otherwise. A 4-wide grid and 4 characters can
    ''' take up to 4^4 = 256 hash checks.
    ''' </summary>
    Private Shared Function MatchHash(ByVal patternSequence As String, ByVal positions(,) As Integer, ByVal testdata As String, ByVal maxSymbolCount As Integer,
                                      ByRef sha As System.Security.Cryptography.SHA1CryptoServiceProvider, ByRef salt As String) As Boolean

        Dim intXCount As Integer
        Dim intYCount As Integer
        Dim intYMax As Integer
        Dim intLimit As Integer

        'intLimit represents the total number of sublevels required.
        intLimit = Split(patternSequence, ",", , CompareMethod.Text).Length - 1

        'Define the loop controls for the arrays y axis
        intYMax = (positions.Length \ maxSymbolCount) - 1

        ' intLimit is the number of commas in the prefix: 0 for "" and 1 for "5,". It is therefore
        ' the index of the passcode character to place next, and intYMax is the last character's
        ' index.
        For intXCount = 0 To maxSymbolCount - 1
            ' Zero slots are unused columns, because real positions start at 1.
            If positions(intLimit, intXCount) <> 0 Then
                ' At the last character, the prefix plus this cell forms the full candidate, with
                ' no trailing comma, as GetMIPHash hashes it.
                If intLimit = intYMax Then
                    'End the loop here as you've reached the end of thsi specific branch
                    If CompareValues(testdata, patternSequence & positions(intLimit, intXCount), sha, salt) Then
                        Return True
                    End If
                Else
                    'Keep looping, you haven't reached the end of this branch yet
                    If MatchHash(patternSequence & positions(intLimit, intXCount) & ",", positions, testdata, maxSymbolCount, sha, salt) Then
                        Return True
                    End If
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Formats the time with GetDateTime, so any input that is not UTC-kind is converted as local
    ''' time first.
    ''' </summary>
    Public Shared Function GetMessage(ByVal currentTimePeriod As DateTime, ByVal lastLogins As String(), Optional ByRef log As String = Nothing) As String
        Return GetMessage(GetDateTime(currentTimePeriod), lastLogins, log)
    End Function

    ''' <summary>
    ''' Builds a message as the 12-character minute followed by a four-digit count of lastLogins
    ''' entries that share that minute. Example: two stored entries beginning with the same 12
    ''' digits give "&lt;minute&gt;0002". No lastLogins gives "&lt;minute&gt;0000".
    ''' </summary>
    Public Shared Function GetMessage(ByVal currentTimePeriod As String, ByVal lastLogins As String(), Optional ByRef log As String = Nothing) As String
        'Build the message used to generate the password
        'Pass nothing as the otp field in order to obtain the recent next otp field.
        'Pass the current time and a count otherwise
        Dim nextOTPField As Integer
        Dim collection As Generic.List(Of String)
        Dim entry As String
        Dim loggingEnabled As Boolean
        Dim lastPeriodExists As Boolean

        collection = New Generic.List(Of String)

        loggingEnabled = (log IsNot Nothing)

        Logging(log, "GetMessage", "Received values : currentTimePeriod           = " & currentTimePeriod.ToString, loggingEnabled)

        ' Null or empty history means no earlier use, so the counter is 0000.
        If lastLogins Is Nothing Then Return currentTimePeriod & "0000"

        If lastLogins.Length = 0 Then Return currentTimePeriod & "0000"

        'Remove empty lines and fill collection collection
        For Each entry In lastLogins
            ' Empty slots from AppendLastLogin's fixed 100-slot array are skipped.
            If Not String.IsNullOrEmpty(entry) Then collection.Add(entry)
        Next

        'Sort the collection
        collection.Sort()

        loggingEnabled = (log IsNot Nothing)
        Logging(log, "GetMessage", "Received value. CurrentTimePeriod  = " & currentTimePeriod, loggingEnabled)

        If collection Is Nothing Then
            Logging(log, "GetMessage", "Next OTP field               = 0000", loggingEnabled)
            Return currentTimePeriod & "0000"
        End If

        If collection.Count = 0 Then
            Logging(log, "GetMessage", "Next OTP field               = 0000", loggingEnabled)
            Return currentTimePeriod & "0000"
        End If

        'Get the current time period 
        lastPeriodExists = False

        ' Sorting does not change the count; every entry is compared with the current minute.
        For Each entry In collection
            'Check for null. If null, then no previously acceed login for this interval. Reset nextOTPField to 0
            If String.IsNullOrEmpty(entry) Then Exit For

            'Check if the next field is used. if empty or count is zero then it's not used.
            If StrComp(Left(entry, 12), Left(currentTimePeriod, 12), CompareMethod.Text) = 0 Then
                ' Each stored entry for this minute raises the counter by one, so each accepted
                ' login in a minute moves the next grid along.
                nextOTPField = nextOTPField + 1
                lastPeriodExists = True
            End If
        Next

        ' With no matching entry the counter stays 0.
        If Not lastPeriodExists Then nextOTPField = 0

        Logging(log, "GetMessage", "Next OTP field               = " & nextOTPField.ToString, loggingEnabled)

        ' PadString pads to four digits but does not cut, so a count of 10000 or more gives a
        ' longer message.
        Return currentTimePeriod & PadString(nextOTPField.ToString, 4, "0"c)

    End Function

    ''' <summary>
    ''' Rounds a positive number up to the next step of dblRoundTo above its whole part. Example:
    ''' 2.5 with step 1 gives 3, and 2.0 comes back as it is.
    ''' </summary>
    Private Shared Function RoundUp(ByVal dblNumber As Double, ByVal dblRoundTo As Double) As Double
        Dim dblResult As Double

        ' Fix drops the fractional part toward zero, giving the starting point for the steps.
        dblResult = Fix(dblNumber)
        If dblResult = dblNumber Then Return dblResult
        ' Steps up until the result passes dblNumber or lands exactly on it.
        Do While dblNumber >= dblResult
            If dblResult = dblNumber Then Exit Do
            dblResult += dblRoundTo
        Loop

        Return dblResult

    End Function

    ''' <summary>
    ''' Builds the grid from the HMAC digits. Digits 0 to gridSize-1 are taken in the order they
    ''' appear, each up to gridSize times, and written into a gridSize² string in a strided order.
    ''' The grid ends up holding each symbol exactly gridSize times. Symbols are single decimal
    ''' digits, so gridSize must be at most 10.
    ''' </summary>
    Private Shared Function ParseCodeString(ByVal gridSize As Integer, ByVal codeString As String) As String

        Dim strCAP As String
        Dim codeLimit As Integer
        Dim arrValues As Integer()
        Dim strArray As String()
        Dim i As Integer
        Dim columnOffset As Integer
        Dim startPosition As Integer
        Dim listCount As Integer

        ' codeLimit is the number of cells, for example 16 for a 4-wide grid.
        codeLimit = gridSize * gridSize

        ' arrValues(d) counts how many times digit d has been placed so far.
        ReDim arrValues(gridSize - 1)

        'Insert any values not existing in the CODESTRING.
        For i = 0 To gridSize - 1
            ' Appending each missing symbol makes every digit from 0 to gridSize-1 appear at least
            ' once, so every count can reach gridSize and the loop below ends.
            If Not codeString.Contains(i.ToString) Then
                codeString &= i.ToString
            End If
        Next

        'Now build the array holding the presence of each entry.
        ReDim strArray(codeLimit - 1)
        i = 0
        columnOffset = 0
        'Start Position logic to deal with cell repeats. Start on a new column
        listCount = CInt(gridSize / 2)
        ' listCount is gridSize / 2 rounded to nearest with ties to even: 2 for a width of 4, 2
        ' for 5, 3 for 6.
        startPosition = 0

        ' Each pass over the digit string places at least one more copy of every symbol still
        ' below its quota, so at most gridSize passes fill all cells.
        While i < codeLimit
            For Each value As Char In codeString
                ' Digits at or above gridSize, and symbols that already have gridSize copies, are
                ' skipped.
                If CInt(value.ToString) < gridSize AndAlso arrValues(CInt(value.ToString)) < gridSize Then
                    If MinumumValuesHit(arrValues, gridSize) Then Exit While
                    arrValues(CInt(value.ToString)) += 1
                    ' When the stride runs past the last cell, filling starts again from the next
                    ' column offset.
                    If startPosition * listCount >= codeLimit Then
                        columnOffset += 1
                        startPosition = 0
                    End If
                    ' For width 4 (listCount 2), placements go to cells 0, 2, ..., 14 and then 1,
                    ' 3, ..., 15, so consecutive digits of the hash do not end up next to each
                    ' other.
                    strArray(startPosition * listCount + columnOffset) = value.ToString
                    startPosition += 1
                    i += 1
                End If
            Next
        End While

        For i = 0 To UBound(strArray)
            strCAP &= strArray(i)
        Next

        ' strCAP is already codeLimit characters long once every cell is filled.
        Return Left(strCAP, codeLimit)

    End Function

    Private Shared Function MinumumValuesHit(ByVal arrPopulatedValues As Integer(), ByVal minAndMaxSymbolCount As Integer) As Boolean

        Dim count As Integer

        For count = 0 To UBound(arrPopulatedValues) - 1
            If arrPopulatedValues(count) < minAndMaxSymbolCount Then Return False
        Next

    End Function

    ''' <summary>
    ''' Hashes one candidate "c1,c2,..." string the same way GetMIPHash does (UTF-8, optional salt
    ''' XOR, SHA1, Base64) and compares it with the stored group hash. Any error counts as no match.
    ''' </summary>
    Private Shared Function CompareValues(ByVal hash As String, ByVal value As String, ByRef sha As System.Security.Cryptography.SHA1CryptoServiceProvider, ByRef salt As String) As Boolean
        'Hashes the cell values passed in value using sha1 and compares them with the hash
        Dim arrByteHashValue As Byte()
        Dim arrByteDataValue As Byte()

        Try
            arrByteDataValue = System.Text.Encoding.UTF8.GetBytes(value)
            ' A null or empty salt leaves the bytes unsalted, which matches GetMIPHash for the
            ' same salt.
            If Not String.IsNullOrEmpty(salt) Then
                ' A salt longer than the candidate is cut to the candidate's length, the same
                ' trimming GetMIPHash applies, so both sides XOR the same bytes.
                If salt.Length < value.Length Then
                    arrByteDataValue = GetXOR(arrByteDataValue, System.Text.Encoding.UTF8.GetBytes(salt), True)
                Else
                    arrByteDataValue = GetXOR(arrByteDataValue, System.Text.Encoding.UTF8.GetBytes(salt.Substring(0, value.Length)), True)
                End If
            End If
            ' The same SHA1 instance is reused by every call in one group search.
            arrByteHashValue = sha.ComputeHash(arrByteDataValue)

            ' An ordinal string comparison of the two 28-character Base64 digests.
            Return (hash = Convert.ToBase64String(arrByteHashValue))
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Left-pads input to padLength with padCharacter. Example: ("7", 4, "0") gives "0007". Input
    ''' that is already long enough is returned untruncated.
    ''' </summary>
    Private Shared Function PadString(ByVal input As String, ByVal padLength As Integer, ByVal padCharacter As Char) As String

        Dim X As Integer
        Dim strReturn As String

        If input.Length < padLength Then
            For X = 0 To padLength - input.Length - 1
                strReturn &= padCharacter
            Next
            strReturn &= input
        Else
            strReturn = input
        End If

        Return strReturn

    End Function

    ''' <summary>
    ''' Returns the 1-based start index of every occurrence of match in primary, overlapping ones
    ''' included. Example: "1111" and "11" give 1, 2, 3.
    ''' </summary>
    Private Shared Function PinPositionsInPasscode(ByVal primary As String, ByVal match As String) As ArrayList

        'This routine determines the positions of the pin within a passcode and returns an arraylist listing those positions.
        Dim varCharPin As Char
        Dim intCurrentPosition As Integer
        Dim intOriginalStart As Integer
        Dim arrPositions As ArrayList

        varCharPin = CChar(Left(match, 1))
        intCurrentPosition = 1
        arrPositions = New ArrayList

        For Each strPasscodeChar As Char In primary
            ' Comparing the first character first avoids a Mid comparison at most positions.
            If strPasscodeChar = varCharPin AndAlso Mid(primary, intCurrentPosition, match.Length) = match Then
                'Match found at intCurrentPosition
                arrPositions.Add(intCurrentPosition)

            End If
            intCurrentPosition = intCurrentPosition + 1
        Next

        Return arrPositions

    End Function

    ''' <summary>
    ''' Converts one GUID (any length other than 72) or two GUIDs (exactly 72) into uppercase hex of
    ''' their Guid.ToByteArray bytes, 32 or 64 characters. The result parses through
    ''' SeedStringToByteArray's hex cases into the same bytes its GUID cases produce.
    ''' </summary>
    Public Shared Function ConvertGUIDStringtoHEXString(ByVal GUIDString As String) As String
        'Convert GUID to either 128 bit or 256 bit HEX depending on the length of the GUID string
        Dim GUIDByte As List(Of Byte)
        Dim returnHex As String
        Dim byteArray1 As Byte()
        Dim byteArray2 As Byte()
        Dim guid1 As Guid
        Dim guid2 As Guid

        GUIDByte = New List(Of Byte)

        guid1 = New Guid(GUIDString.Substring(0, 36))
        GUIDByte.AddRange(guid1.ToByteArray)

        ' Only a length of exactly 72 reads the second GUID; longer strings contribute only their
        ' first 36 characters.
        If GUIDString.Length = 72 Then
            'Seed is 256 bit. Therefore double GUID
            guid2 = New Guid(GUIDString.Substring(36, 36))
            GUIDByte.AddRange(guid2.ToByteArray)
        End If

        For i As Integer = 0 To GUIDByte.Count - 1
            ' Convert.ToString(b, 16) drops the leading zero, so PadString restores two digits per
            ' byte, for example 0x0A as "0a" before the uppercasing.
            returnHex = returnHex & PadString(Convert.ToString(GUIDByte(i), 16), 2, "0"c)
        Next

        Return returnHex.ToUpper


    End Function

    ''' <summary>
    ''' SHA1 of the UTF-8 text, XORed with the salt first when one is given, returned as
    ''' 28-character Base64. Any failure returns an empty string.
    ''' </summary>
    Private Shared Function GetHash(ByVal input As String, ByVal salt As String) As String
        'Hashes text string using SHA1

        Dim sha1 As System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim arrByteData As Byte()
        Dim arrByteHash As Byte()

        Try
            sha1 = New System.Security.Cryptography.SHA1CryptoServiceProvider
            arrByteData = System.Text.Encoding.UTF8.GetBytes(input)
            If Not String.IsNullOrEmpty(salt) Then
                ' The salt is front-padded against the input, so a salt shorter than the text
                ' mixes only the text's last bytes.
                arrByteData = GetXOR(arrByteData, System.Text.Encoding.UTF8.GetBytes(salt), True)
            End If
            arrByteHash = sha1.ComputeHash(arrByteData)
            ' Base64 keeps each digest at exactly 28 characters, which ValidateUserPattern relies
            ' on to split MIPHash.
            Return System.Convert.ToBase64String(arrByteHash)
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Appends one line of "time,function,message" plus CRLF to the caller's log when logging is
    ''' enabled; nothing is written otherwise.
    ''' </summary>
    Private Shared Sub Logging(ByRef log As String, ByVal callingFunction As String, ByVal message As String, ByVal loggingEnabled As Boolean)
        If loggingEnabled Then
            ' Now is local time, while messages and grids use UTC, so log times and message
            ' minutes can differ by the local offset.
            log = log & Now.ToString & "," & callingFunction & "," & message & vbCrLf
        End If
    End Sub

    ''' <summary>
    ''' Derives a short remote seed from a user seed: the first 10 characters of its uppercase hex
    ''' SHA1, as returned by the System.Web FormsAuthentication helper. Any failure is re-raised as
    ''' an ApplicationException.
    ''' </summary>
    Public Shared Function GetRemoteSeed(ByVal userSeed As String) As String
        Dim strSHA1Hash As String

        Try
            ' The helper returns 40 hex characters for SHA1, so the substring below always has
            ' enough characters.
            strSHA1Hash = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(userSeed, "SHA1")
            ' Ten hex characters become 10 UTF-8 bytes when GetDeviceSeed or GetSeed appends them
            ' after the device identifier.
            Return strSHA1Hash.Substring(0, 10).ToUpper
        Catch ex As Exception
            Throw New ApplicationException("Unable to generate a remote seed. " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' XORs two byte arrays after padding the shorter one with zeros, so the result has the longer
    ''' length. frontPad aligns the ends: message [A,B,C] with mask [M] gives [A,B,C xor M]. Without
    ''' it the starts line up: [A xor M,B,C].
    ''' </summary>
    Private Shared Function GetXOR(ByVal message As Byte(), ByVal mask As Byte(), ByVal frontPad As Boolean) As Byte()

        Dim maskList As List(Of Byte)
        Dim messageList As List(Of Byte)
        Dim returnList As List(Of Byte)

        maskList = New List(Of Byte)
        messageList = New List(Of Byte)
        returnList = New List(Of Byte)

        messageList.AddRange(message)
        maskList.AddRange(mask)

        'Pad the array with 0s from the rear. The array with the fewer entries will be padded
        'Argument passed to define whether front or rear padding is done. Front padding is when the seed is prepended with the hashed login pattern
        If frontPad Then
            ' Only one of each pair of loops does any work, since only the shorter list gets
            ' padded.
            While maskList.Count < messageList.Count
                maskList.Insert(0, 0)
            End While
            While messageList.Count < maskList.Count
                messageList.Insert(0, 0)
            End While
        Else
            ' Rear padding leaves the leading bytes aligned, which GetTransactionSeed uses to mix
            ' data into the start of the seed.
            While maskList.Count < messageList.Count
                maskList.Add(0)
            End While
            While messageList.Count < maskList.Count
                messageList.Add(0)
            End While
        End If

        'Loop through the 2 arrays
        For i As Integer = 0 To messageList.Count - 1
            ' Xor on two Bytes stays in 0 to 255, so CByte cannot overflow.
            returnList.Add(CByte(messageList(i) Xor maskList(i)))
        Next

        Return returnList.ToArray()

    End Function

    ''' <summary>
    ''' Picks a run direction for the non-complex pattern generator. NextRandom(1, 4) yields 1, 2 or
    ''' 3; 1 maps to Horizontal and 2 and 3 to Vertical.
    ''' </summary>
    Private Shared Function DetermineMIPDirection() As Direction
        ' The 250 ms pause runs on every call and blocks the calling thread.
        System.Threading.Thread.Sleep(250)

        Select Case NextRandom(1, 4)
            Case 3
                Return Direction.Vertical
            Case 1
                Return Direction.Horizontal
            Case 2
                Return Direction.Vertical
        End Select

    End Function

    ''' <summary>
    ''' Returns the first cell of a horizontal run of length cells that contains cell, shifted left
    ''' so the run stays in the same row. Example, width 4 and length 3: cell 5 stays 5 (cells 5, 6,
    ''' 7), while cell 7 becomes 6 (cells 6, 7, 8).
    ''' </summary>
    Private Shared Function HorizontalStart(ByVal matrixSize As Integer, ByVal cell As Integer, ByVal length As Integer) As Integer
        'Determine row and columns for the passed cell
        Dim Col As Integer
        Dim Row As Integer : Row = cell \ matrixSize + 1
        Col = cell Mod matrixSize

        If Col = 0 Then
            Row = matrixSize
        Else
            Row = Col
        End If

        'Determine the starting block of the row
        Dim Block As Integer : Block = CInt(Math.Ceiling(cell / matrixSize))
        Dim startBlock As Integer
        Dim endBlock As Integer

        If Block = 0 Then Block = Block + 1

        'Startblock is the starting plance for the given row
        startBlock = Block * matrixSize

        ' startBlock is the last cell of the cell's row, for example 8 for any cell from 5 to 8 in
        ' a 4-wide grid, so a run from cell up to startBlock - length + 1 still fits.
        If cell <= (startBlock - length + 1) Then
            'Block len least and positionEnd - len is within current block then do NOT increment the block
            Return cell
        End If

        Return (startBlock - length + 1)

    End Function

    ''' <summary>
    ''' Returns cell when a down-right diagonal of length cells starting there fits inside the grid,
    ''' otherwise 0. Example, width 4 and length 3: cell 2 fits (cells 2, 7, 12), and cell 3 gives
    ''' 0.
    ''' </summary>
    Private Shared Function DiagonalStart(ByVal matrixSize As Integer, ByVal cell As Integer, ByVal length As Integer) As Integer

        Dim Col As Integer
        Dim Row As Integer = cell \ matrixSize + 1
        Col = cell Mod matrixSize

        'Added to shift the start point backwards
        If Col = 0 Then
            Row = Row - 1
            Col = matrixSize
        End If

        ' Both row and column must be at most matrixSize - length + 1 (2 for width 4 and length 3)
        ' so that the run stays inside the grid.
        If Row <= (matrixSize - length + 1) And Col <= (matrixSize - length + 1) Then
            Return cell
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Returns the first cell of a downward run of length cells in the cell's column, moved up when
    ''' the run would pass the last row. Example, width 4 and length 3: cell 14 becomes 6 (cells 6,
    ''' 10, 14), and cell 8 stays 8 (cells 8, 12, 16).
    ''' </summary>
    Private Shared Function VerticalStart(ByVal matrixSize As Integer, ByVal cell As Integer, ByVal length As Integer) As Integer
        'Determine row and columns for the passed cell
        Dim Col As Integer
        Dim Row As Integer = cell \ matrixSize + 1
        Dim positionColEnd As Integer
        Col = cell Mod matrixSize

        'Corrected to ensure a start in the last bottom right square does not extend in an impossible manner
        positionColEnd = (matrixSize * matrixSize) - matrixSize + Col

        ' positionColEnd is the bottom-row cell of the same column, and subtracting length - 1
        ' rows gives the lowest start that still fits.
        If cell <= positionColEnd - (matrixSize * (length - 1)) Then
            Return cell
        End If

        ' Cells in the last column have Col 0, so positionColEnd lands one row too high;
        ' subtracting one row fewer makes up for that.
        If Col = 0 Then
            Return positionColEnd - (matrixSize * (length - 2))
        End If

        Return positionColEnd - (matrixSize * (length - 1))

    End Function

    ''' <summary>
    ''' Derives the key for a registered token: the selected GUID pair XOR (identifier bytes
    ''' followed by remote-seed bytes), front-padded exactly as in GetDeviceSeed. It throws an
    ''' ApplicationException for an empty identifier and for an Unspecified or unknown type.
    ''' </summary>
    Private Shared Function GetSeed(ByVal tokenType As TokenTypes, ByVal tokenIdentifier As String, Optional ByVal remoteSeed As String = "") As Byte()
        'Purpose of this sub is to encapsulate the call to engine.getdeviceseed and treat the token value as the user.
        Dim encoding As New System.Text.UTF8Encoding()
        Dim guid1 As System.Guid
        Dim guid2 As System.Guid
        Dim binaryList1 As New List(Of Byte)
        Dim binaryList2 As New List(Of Byte)

        ' The identifier is checked before the type, so an empty identifier is reported even when
        ' the type is also missing.
        If String.IsNullOrEmpty(tokenIdentifier) Then
            Throw New ApplicationException("A Token Identifier was not specified.")
        End If

        'Retrieve the tokenseed based on the type of device nominated
        Select Case tokenType
            Case TokenTypes.Unspecified
                Throw New ApplicationException("Token type was not specified.")

            Case TokenTypes.WindowsDesktop
                guid1 = New Guid(seedWindowsDesktop.Substring(0, 36))
                guid2 = New Guid(seedWindowsDesktop.Substring(36, 36))

            Case TokenTypes.WindowsStore
                guid1 = New Guid(seedWindowsStore.Substring(0, 36))
                guid2 = New Guid(seedWindowsStore.Substring(36, 36))

            Case TokenTypes.WindowsPhone
                guid1 = New Guid(seedWindowsPhone.Substring(0, 36))
                guid2 = New Guid(seedWindowsPhone.Substring(36, 36))

            Case TokenTypes.Android
                guid1 = New Guid(seedAndroid.Substring(0, 36))
                guid2 = New Guid(seedAndroid.Substring(36, 36))

            Case TokenTypes.AppleiOS
                guid1 = New Guid(seedAppleiOS.Substring(0, 36))
                guid2 = New Guid(seedAppleiOS.Substring(36, 36))

            Case TokenTypes.AppleMacOS
                guid1 = New Guid(seedAppleMacOS.Substring(0, 36))
                guid2 = New Guid(seedAppleMacOS.Substring(36, 36))

            Case TokenTypes.BlackBerry
                guid1 = New Guid(seedBlackBerry.Substring(0, 36))
                guid2 = New Guid(seedBlackBerry.Substring(36, 36))

            Case TokenTypes.NokiaSymbian
                guid1 = New Guid(seedNokiaSymbian.Substring(0, 36))
                guid2 = New Guid(seedNokiaSymbian.Substring(36, 36))

            Case Else
                Throw New ApplicationException("An invalid Token type was specified.")

        End Select

        ' 32 bytes of GUID material; identifiers plus remote seed longer than 32 bytes make the
        ' key longer, with these bytes aligned to its end.
        binaryList1.AddRange(guid1.ToByteArray)
        binaryList1.AddRange(guid2.ToByteArray)

        binaryList2.AddRange(encoding.GetBytes(tokenIdentifier))
        binaryList2.AddRange(encoding.GetBytes(remoteSeed))

        ' Front padding matches GetDeviceSeed, so codes made by GenerateVerificationCode validate
        ' through this path.
        Return GetXOR(binaryList1.ToArray, binaryList2.ToArray, True)

    End Function

    ''' <summary>
    ''' Returns a uniform integer from minValue up to but not including maxValue, using the platform
    ''' cryptographic generator and rejection sampling. Example: (1, 4) yields 1, 2 or 3.
    ''' </summary>
    Private Shared Function NextRandom(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        If minValue > maxValue Then _
            Throw New ArgumentOutOfRangeException("minValue")

        ' Equal bounds return minValue without reading random bytes, even though the range is
        ' otherwise exclusive.
        If minValue = maxValue Then Return minValue

        ' diff is computed as a Long, so wide ranges such as Integer.MinValue to Integer.MaxValue
        ' do not overflow.
        Dim diff As Long = maxValue - minValue
        Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider
        While True
            ' Buffer big enough for Int64 and UInt32 
            Dim randomBytes(4) As Byte
            ' Makes sure the diff I will be using to mod the result is as big as the result 
            Dim rngCoeff As Int64 = &H100000000
            ' Five bytes are filled, but only the first four are read as the UInt32.
            rng.GetBytes(randomBytes)

            ' Gives a value from 0 to 2^32 - 1.
            Dim randomResult As UInt32 = BitConverter.ToUInt32(randomBytes, 0)

            ' maxCoeff is the largest multiple of diff not above 2^32. For diff 3, 2^32 mod 3 is
            ' 1, so only the single top value is rejected.
            Dim maxCoeff As Int64 = rngCoeff - (rngCoeff Mod diff)

            ' Rejecting values at or above maxCoeff gives every remainder the same number of
            ' sources, so results are unbiased; a rejected draw simply loops for new bytes.
            If randomResult < maxCoeff Then _
                Return CInt(minValue + (randomResult Mod diff))
        End While

    End Function

End Class
