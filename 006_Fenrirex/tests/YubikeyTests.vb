Imports System.Security.Cryptography
Imports Fenrirex.Yubikey.Offline
Imports Xunit

Public Class YubikeyTests

    Private Shared ReadOnly Log As New Logfile()
    Private Const PublicId = "vvcccbdefghi"
    Private Const PrivateId = "a1b2c3d4e5f6"
    Private Const AesKey = "00112233445566778899aabbccddeeff"

    ''' <summary>
    ''' The OTP a key types: its public ID, then in modhex the AES-ECB-encrypted token of private ID,
    ''' session counter, timestamp, use counter, random bytes and CRC-16 (ones' complement, little endian).
    ''' </summary>
    Private Shared Function MakeOtp(sessionCounter As Integer, useCounter As Integer, Optional key As String = AesKey, Optional privateKeyId As String = PrivateId) As String
        ' The token bytes are: a 6-byte private ID, the session counter low byte then high byte,
        ' timestamp bytes 1, 2 and 3, the use counter, and random bytes 7 and 9. That makes 14
        ' bytes, and the CRC brings it to 16, exactly one AES block.
        Dim token = HexBytes(privateKeyId).Concat(New Byte() {CByte(sessionCounter And &HFF), CByte(sessionCounter >> 8), 1, 2, 3, CByte(useCounter), 7, 9}).ToList()
        Dim crc = &HFFFF
        For Each b In token
            crc = crc Xor b
            For bit = 1 To 8
                ' A reflected CRC-16: each bit shifts right and, when the low bit was set, XORs
                ' with &H8408.
                crc = If((crc And 1) <> 0, (crc >> 1) Xor &H8408, crc >> 1)
            Next
        Next
        ' Not applies before And, so this complements the Integer and masks it back to 16 bits.
        crc = Not crc And &HFFFF
        token.AddRange({CByte(crc And &HFF), CByte(crc >> 8)})
        Using cipher = Aes.Create()
            cipher.Mode = CipherMode.ECB
            cipher.Padding = PaddingMode.None
            ' ECB ignores the zero IV. With no padding, the input must be exactly 16 bytes.
            Dim encrypted = cipher.CreateEncryptor(HexBytes(key), New Byte(15) {}).TransformFinalBlock(token.ToArray(), 0, 16)
            ' Each byte becomes two modhex characters, high nibble first, so 16 bytes give 32
            ' characters after the 12-character public ID, 44 in all.
            Return PublicId & String.Concat(encrypted.Select(Function(b) "cbdefghijklnrtuv".Substring(b >> 4, 1) & "cbdefghijklnrtuv".Substring(b And 15, 1)))
        End Using
    End Function

    Private Shared Function HexBytes(hex As String) As Byte()
        ' Reads two hex characters per byte, so the 32-character AES key gives 16 bytes.
        Return Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(2 * i, 2), 16)).ToArray()
    End Function

    Private Shared Function StoredKey() As YubiKeyStorage
        ' A stored key for this public ID, with its last three fields starting at 0.
        Return New YubiKeyStorage($"1,{PublicId},{PrivateId},{AesKey},0,0,0")
    End Function

    <Fact>
    Public Sub OfflineOtpAfterThePinIsAcceptedOnce()
        Dim keys = {StoredKey()}.ToList()
        Dim result As YubiKeyStorage = Nothing
        Dim otp = MakeOtp(1, 1)
        ' The static PIN "4321" comes first, and the OTP follows it.
        Assert.True(Yubikey.Engine.ValidatePasscode("4321" & otp, Nothing, False, "4321", "alice", keys, result, Log))
        ' The stored fields advance to session 1, timestamp 197121 (bytes 1, 2 and 3 read little
        ' endian: 1 + 2×256 + 3×65536) and use counter 1.
        Assert.Equal($"1,{PublicId},{PrivateId},{AesKey},1,197121,1", result.ToString())
        ' The same OTP is refused as a replay against the updated stored key.
        Assert.False(Yubikey.Engine.ValidateOtp(otp, Nothing, keys, result, Log))
        ' A higher use counter is accepted, and so is upper-case input.
        Assert.True(Yubikey.Engine.ValidateOtp(MakeOtp(1, 2).ToUpper(), Nothing, keys, result, Log))
        ' A wrong PIN is refused even though the OTP is new.
        Assert.False(Yubikey.Engine.ValidatePasscode("9999" & MakeOtp(1, 3), Nothing, False, "4321", "alice", keys, result, Log))
        Assert.False(Yubikey.Engine.ValidateOtp("", Nothing, keys, result, Log))
    End Sub

    <Fact>
    Public Sub OfflineCheckRefusesForeignDamagedAndOlderOtps()
        Dim check As New CheckYubiKey(StoredKey())
        ' Under a different AES key the decrypted token is different, and its CRC does not check
        ' out.
        Assert.Throws(Of YubiKeyCRCException)(Sub() check.Validate(MakeOtp(1, 1, key:="ffeeddccbbaa99887766554433221100")))
        Assert.Throws(Of YubiKeyInvalidPrivateID)(Sub() check.Validate(MakeOtp(1, 1, privateKeyId:="000000000000")))
        ' "x" is not a modhex character.
        Assert.Throws(Of YubiKeyInvalidOTPCharacterException)(Sub() check.Validate(PublicId & New String("x"c, 32)))
        ' Dropping one character leaves 43 characters instead of 44.
        Assert.Throws(Of YubiKeyWrongOTPLengthException)(Sub() check.Validate(MakeOtp(1, 1).Substring(1)))
        Assert.Throws(Of YubiKeyStorageExceptionPublicIDNotFound)(Sub() check.Validate("cccccccccccc" & MakeOtp(1, 1).Substring(12)))
        ' Session counter 2 is newer than the stored 0, so it is accepted and becomes the
        ' reference.
        check.Validate(MakeOtp(2, 0))
        Assert.True(check.ValidKey)
        ' Session counter 1 is older than the accepted 2, so it counts as a replay whatever its
        ' use counter.
        Assert.Throws(Of YubiKeyReplayException)(Sub() check.Validate(MakeOtp(1, 9)))
        Assert.False(check.ValidKey)
    End Sub

End Class
