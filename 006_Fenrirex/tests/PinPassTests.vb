Imports Xunit

Public Class PinPassTests

    Private Shared ReadOnly Log As New Logfile()

    <Theory>
    <InlineData(32)>
    <InlineData(64)>
    Public Sub PinAndTimeCodeAreAcceptedOnce(seedLength As Integer)
        ' A 32-byte seed gives HMAC-SHA256 codes, a 64-byte seed HMAC-SHA512 codes.
        Dim seed = SymmetricCrypto.GetRandomBytes(seedLength)
        ' The message is built for a 60-second step, and the code is asked to be six digits long.
        Dim code = PinPass.Engine.GetTOTPToken(seed, PinPass.Engine.GetMessage(60, Nothing, Log), 6)
        Assert.Matches("^\d{6}$", code)
        Dim lastLogins As String() = {}
        Dim offset, position As Integer
        Dim reason As String = Nothing
        ' The static PIN "4321" is expected on the left of the time code. The captured variables
        ' carry state between calls, so the repeat call sees the first login.
        Dim check = Function(entered As String) PinPass.Engine.ValidatePasscode(6, entered, lastLogins, {seed}, 60, 1, 1, Nothing, 0, PinPositions.Left, False, "4321", "alice", offset, position, reason, Log)
        Assert.True(check("4321" & code))
        ' The same PIN-and-code entry is refused the second time.
        Assert.False(check("4321" & code))
        ' With the PIN on the wrong side, the first four characters are not "4321", so the refusal
        ' reason names the static PIN.
        Assert.False(check(code & "4321"))
        Assert.Equal("The Static PIN for alice was incorrect.", reason)
    End Sub

    <Fact>
    Public Sub PinOnTheRightIsFoundAfterATimeCodeHoldingItsDigits()
        Dim seed = SymmetricCrypto.GetRandomBytes(32)
        Dim code = PinPass.Engine.GetTOTPToken(seed, PinPass.Engine.GetMessage(60, Nothing, Log), 6)
        ' The PIN is taken from digits 2 to 5 of the code, so it also appears inside the code.
        ' With the PIN on the right, the engine must match it at the end rather than at its first
        ' occurrence.
        Dim pin = code.Substring(1, 4)
        Dim lastLogins As String() = {}
        Dim offset, position As Integer
        Dim reason As String = Nothing
        Assert.True(PinPass.Engine.ValidatePasscode(6, code & pin, lastLogins, {seed}, 60, 1, 1, Nothing, 0, PinPositions.Right, False, pin, "alice", offset, position, reason, Log))
    End Sub

    ''' <summary>
    ''' In order: with no AD password, an empty entry fails on the PIN; "12345" is too short; an AD
    ''' password cannot sit in the middle; and "x" is not a digit.
    ''' </summary>
    <Theory>
    <InlineData("", False, PinPositions.Left, "The Static PIN for alice was incorrect.")>
    <InlineData("12345", True, PinPositions.Left, "The passcode entered was too short.")>
    <InlineData("pw123456", True, PinPositions.Middle, "AD Password cannot be entered in the middle of a passcode.")>
    <InlineData("pw12345x", True, PinPositions.Left, "The passcode contains invalid characters.")>
    Public Sub MalformedEntryIsRefusedWithItsReason(entered As String, adPassword As Boolean, pinPosition As PinPositions, expectedReason As String)
        Dim lastLogins As String() = {}
        Dim offset, position As Integer
        Dim reason As String = Nothing
        ' A random seed means no code can match, so only the refusal and its reason are checked.
        Assert.False(PinPass.Engine.ValidatePasscode(6, entered, lastLogins, {SymmetricCrypto.GetRandomBytes(32)}, 60, 1, 1, Nothing, 0, pinPosition, adPassword, "4321", "alice", offset, position, reason, Log))
        Assert.Equal(expectedReason, reason)
    End Sub

    <Fact>
    Public Sub PreSentCodeMarksItselfAndLaterCodesUsed()
        Dim seed = SymmetricCrypto.GetRandomBytes(32)
        ' Three pre-sent tokens for a 60-second step, each a message followed by "-" and a used
        ' flag.
        Dim tokens = PinPass.Engine.GeneratePreSendTokens(3, 60, Log)
        ' The code is computed from the message part of the second token, before the "-".
        Dim code = PinPass.Engine.GetTOTPToken(seed, tokens(1).Split("-"c)(0), 6)
        Dim lastLogins As String() = {}
        Dim offset, position As Integer
        Assert.True(PinPass.Engine.ValidateOTP(6, code, lastLogins, {seed}, 60, 1, 1, tokens, 60, offset, position, Log))
        ' After the second token matches, the first two tokens end in "-1" and the third still
        ' ends in "-0".
        Assert.Equal({"-1", "-1", "-0"}, tokens.Select(Function(t) t.Substring(t.Length - 2)))
        ' The last token is still unused, so this reports False.
        Assert.False(PinPass.Engine.LastPreSentKeyUsed(tokens))
        Assert.Matches("^\d{8}$", PinPass.Engine.GenerateRandomPIN(8))
    End Sub

    <Fact>
    Public Sub PushDeviceCodeIsAcceptedOnce()
        ' The seed is derived from the token type, the device name and "REMOTE", so the server can
        ' rebuild it without storing it.
        Dim seed = Token.GetPushSeed(PushTokenTypes.BiometricEnabled, "phone-1", "REMOTE")
        ' The push path uses eight-digit codes, and validation below is called with 8 to match.
        Dim code = PinPass.Engine.GetTOTPToken(seed, PinPass.Engine.GetMessage(60, Nothing, Log), 8)
        Dim lastLogins As String() = {}
        Dim offset, position As Integer
        Assert.True(Push.Engine.ValidateOTP(8, code, lastLogins, {seed}, 60, 1, 1, offset, position, Log))
        ' The repeat of an accepted code is refused.
        Assert.False(Push.Engine.ValidateOTP(8, code, lastLogins, {seed}, 60, 1, 1, offset, position, Log))
        Assert.True(Push.Common.CreateMessageId() >= 0)
    End Sub

    ''' <summary>
    ''' The private IPv4 ranges 10/8, 172.16/12 (172.31 is inside, 172.32 outside) and 192.168/16,
    ''' plus IPv6 loopback and link-local, count as internal; a public address does not.
    ''' </summary>
    <Theory>
    <InlineData("10.20.30.40", True)>
    <InlineData("172.31.0.1", True)>
    <InlineData("172.32.0.1", False)>
    <InlineData("192.168.4.5", True)>
    <InlineData("::1", True)>
    <InlineData("fe80::1", True)>
    <InlineData("8.8.8.8", False)>
    Public Sub PushRelayKnowsInternalAddresses(address As String, internal As Boolean)
        Assert.Equal(internal, Push.Common.IsIpAddressInternal(address))
    End Sub

End Class
