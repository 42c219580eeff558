Imports Xunit

Public Class OathTests

    Private Shared ReadOnly Log As New Logfile()
    ''' <summary>The secret of the RFC 4226 and RFC 6238 test vectors.</summary>
    Private Shared ReadOnly RfcSecret As Byte() = Text.Encoding.ASCII.GetBytes("12345678901234567890")

    <Fact>
    Public Sub SetupCodeCarriesTheSecretInBase32()
        Dim setup = Oath.Engine.GenerateSetupCode("Fenrirex Corp", "alice@example.com", RfcSecret)
        Assert.Equal("GEZDGNBVGY3TQOJQGEZDGNBVGY3TQOJQ", setup.ManualEntryKey)
        Assert.Equal("otpauth://totp/Fenrirex%20Corp:alice%40example.com?secret=GEZDGNBVGY3TQOJQGEZDGNBVGY3TQOJQ&issuer=Fenrirex%20Corp", setup.QrCodeSetupImageUrl)
        Assert.Equal(32, Base32.FromBase32String(Oath.SetupCode.CreateNewSecret()).Length)
        Assert.Throws(Of ArgumentNullException)(Function() Oath.Engine.GenerateSetupCode("Fenrirex Corp", " ", RfcSecret))
    End Sub

    <Theory>
    <InlineData(59L, "287082")>
    <InlineData(1111111109L, "081804")>
    Public Sub CurrentPinFollowsRfc6238(unixSeconds As Long, expected As String)
        Dim now = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(unixSeconds)
        Assert.Equal(expected, Oath.Engine.GetCurrentPIN(RfcSecret, now))
    End Sub

    <Fact>
    Public Sub AuthenticatorCodeIsAcceptedOnceAndOnlyAtItsLength()
        Dim secret = Base32.FromBase32String(Oath.SetupCode.CreateNewSecret())
        Dim code = Oath.Engine.GetCurrentPIN(secret)
        Dim lastLogins As Long() = {}
        Dim offset, position As Integer
        Dim reason As String = Nothing
        ' All three calls share the captured lastLogins, offset, position and reason variables, so
        ' whatever the accepted call records is still there when the same code is entered again.
        Dim check = Function(entered As String) Oath.Engine.ValidatePasscode(6, entered, lastLogins, {secret}, 30, 1, 1, PinPositions.Any, False, Nothing, "alice", offset, position, reason, Log)
        ' Appending a digit makes a seven-character entry, which is refused when six digits are
        ' expected, even though it begins with the valid code.
        Assert.False(check(code & "0"))
        Assert.True(check(code))
        ' Entering the same code a second time is refused, so acceptance depends on the state the
        ' first call left behind.
        Assert.False(check(code))
    End Sub

    <Theory>
    <InlineData(-2, True)>
    <InlineData(3, False)>
    Public Sub ToleranceWindowReachesTwoStepsEachWay(steps As Integer, accepted As Boolean)
        ' A fresh 20-byte secret for each case, so only the counter shift decides the result.
        Dim secret = SymmetricCrypto.GetRandomBytes(20)
        Dim lastLogins As Long() = {}
        Dim offset, position As Integer
        ' Builds the code for a counter that lies steps intervals away from the current one, so -2
        ' is two intervals in the past and 3 is three in the future.
        Dim code = Oath.Engine.GeneratePINAtInterval(secret, Oath.Engine.GetCurrentCounter() + steps)
        Assert.Equal(accepted, Oath.Engine.ValidateOTP(6, code, lastLogins, {secret}, 30, 1, 1, offset, position, Log))
        ' On acceptance the offset reports how many steps away the matching code was; on refusal
        ' it is expected to stay 0.
        Assert.Equal(If(accepted, steps, 0), offset)
    End Sub

    <Theory>
    <InlineData("f", "MY======")>
    <InlineData("foob", "MZXW6YQ=")>
    <InlineData("fooba", "MZXW6YTB")>
    <InlineData("foobar", "MZXW6YTBOI======")>
    Public Sub Base32FollowsRfc4648(plain As String, encoded As String)
        ' Output is padded with "=" to a multiple of eight characters: one byte gives two
        ' characters plus six padding, and four bytes (32 bits) give seven characters plus one.
        Assert.Equal(encoded, Base32.ToBase32String(Text.Encoding.ASCII.GetBytes(plain)))
        ' Decoding the encoded form must give back the original bytes, padding included.
        Assert.Equal(plain, Text.Encoding.ASCII.GetString(Base32.FromBase32String(encoded)))
    End Sub

End Class
