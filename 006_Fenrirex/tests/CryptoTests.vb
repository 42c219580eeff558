Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.X509
Imports Xunit

''' <summary>
''' These tests cover Token's seeds, SymmetricCrypto's keys, hashes and ciphers, the Luhn digit, and
''' AsymmetricCrypto's certificate handling.
''' </summary>
Public Class CryptoTests

    Private Shared ReadOnly Utf8 As Text.Encoding = Text.Encoding.UTF8

    <Fact>
    Public Sub DeviceSeedsDependOnPlatformBiometricsAndIdentifier()
        Dim android = Token.GetSeed(DeviceTypes.Android, "device-1", False, "REMOTE")
        ' For Android without biometrics, Token builds its seed from AndroidSeed through PinGrid's
        ' device-seed masking.
        Assert.Equal(PinGrid.Engine.GetDeviceSeed(Token.AndroidSeed, "device-1", "REMOTE"), android)
        Assert.NotEqual(android, Token.GetSeed(DeviceTypes.Android, "device-1", True, "REMOTE"))
        Assert.NotEqual(android, Token.GetSeed(DeviceTypes.AppleiOS, "device-1", False, "REMOTE"))
        Assert.NotEqual(Token.GetPushSeed(PushTokenTypes.BiometricDisabled, "device-1", ""), Token.GetPushSeed(PushTokenTypes.BiometricEnabled, "device-1", ""))
        ' The last two bytes are XORed with "A" (65) and "B" (66): 3 Xor 65 gives 66, and 4 Xor 66
        ' gives 70.
        Assert.Equal(New Byte() {1, 2, 66, 70}, Token.GetSeed(New Byte() {1, 2, 3, 4}, "AB"))
        ' YubiKey and OATH devices carry no seed, so asking for one throws instead of returning a
        ' value.
        For Each seedless In {DeviceTypes.YubiKey, DeviceTypes.OathAuthenticator}
            Assert.False(Token.TokenTypeHasSeed(seedless))
            Assert.Throws(Of ApplicationException)(Function() Token.GetSeed(seedless, "device-1", False))
        Next
        ' An empty device identifier is refused as well.
        Assert.Throws(Of ApplicationException)(Function() Token.GetSeed(DeviceTypes.Android, "", False))
    End Sub

    <Theory>
    <InlineData("short key")>
    <InlineData("0123456789abcdef0123456789abcdef and more")>
    <InlineData("Schlüssel für den Cache, länger als 32 Zeichen")>
    Public Sub CompressedBlobOpensOnlyWithItsKey(key As String)
        ' A key under 32 characters is stretched with PBKDF2; a longer one is cut to its first 32 bytes.
        Dim xml = "<user name=""alice"">" & New String("x"c, 500) & "</user>"
        Dim blob = SymmetricCrypto.EncryptCompressed(xml, key)
        ' Every blob carries the "a2z:" prefix.
        Assert.StartsWith("a2z:", blob)
        Assert.Equal(xml, SymmetricCrypto.DecryptCompressed(blob, key))
        ' A wrong key gives an empty string rather than an exception.
        Assert.Equal("", SymmetricCrypto.DecryptCompressed(blob, "!" & key))
    End Sub

    <Fact>
    Public Sub GcmMessageOpensOnlyWithItsAssociatedData()
        Dim key = SymmetricCrypto.CreateEncryptionKeyBytes()
        Dim sealedMessage = SymmetricCrypto.EncryptWithKey(Utf8.GetBytes("approve login"), key, Utf8.GetBytes("msg-42"))
        Dim nonce As Byte() = Nothing, cypher As Byte() = Nothing
        ' GetPayload splits the sealed message into its nonce and ciphertext and returns the
        ' associated data stored with them.
        Dim associated = SymmetricCrypto.GetPayload(sealedMessage, nonce, cypher)
        Assert.Equal("approve login", Utf8.GetString(SymmetricCrypto.DecryptWithKey(nonce, cypher, associated, key)))
        ' Changing the associated data makes the GCM tag check fail, even though the key and the
        ' nonce are right.
        Assert.Throws(Of Org.BouncyCastle.Crypto.InvalidCipherTextException)(Function() SymmetricCrypto.DecryptWithKey(nonce, cypher, Utf8.GetBytes("msg-43"), key))
        ' The second argument is the key, and New Byte(15) holds sixteen bytes, which is a length
        ' the method refuses.
        Assert.Throws(Of ArgumentException)(Function() SymmetricCrypto.EncryptWithKey(key, New Byte(15) {}))
    End Sub

    <Fact>
    Public Sub PasswordsAndIdentifiersAreRecognised()
        Dim hash = SymmetricCrypto.HashPassword("correct horse")
        Assert.True(SymmetricCrypto.ValidatePassword("correct horse", hash))
        ' A change in the case of one letter is enough to fail the check.
        Assert.False(SymmetricCrypto.ValidatePassword("correct horsE", hash))
        Assert.True(SymmetricCrypto.IsRandomPassword(SymmetricCrypto.CreateRandomPassword()))
        Assert.False(SymmetricCrypto.IsRandomPassword("fenrirex-chosen-by-a-person"))
        Dim hardwareId = SymmetricCrypto.GenerateSecureHardwareId()
        Assert.Matches("^\d{16}$", hardwareId)
        ' The sixteenth digit is the Luhn check digit of the first fifteen.
        Assert.Equal(hardwareId, CheckDigitExtension.AppendCheckDigit(hardwareId.Substring(0, 15)))
        ' Working from the right, the doubled digits 1, 8, 3, 2 and 9 add 2, 7, 6, 4 and 9. The
        ' others add 7, 9, 7, 9 and 7. The sum is 67, so the check digit is (10 - 7) Mod 10 = 3.
        Assert.Equal("79927398713", CheckDigitExtension.AppendCheckDigit("7992739871"))
    End Sub

    <Fact>
    Public Sub NewKeysSpreadOverAllAsciiCharacters()
        ' 320 random characters hold about 2 question marks when each is one of the 128 alike.
        Dim keys = String.Concat(Enumerable.Range(0, 5).Select(Function(i) SymmetricCrypto.CreateEncryptionKeyString() & New String(SymmetricCrypto.CreateEncryptionKeyChars())))
        ' At 2.5 expected question marks in 320 characters, the bound of 31 fails only on a much
        ' larger count.
        Assert.InRange(keys.Count(Function(c) c = "?"c), 0, 31)
    End Sub

    ''' <summary>A self-signed RSA certificate with its key, as a PFX file protected by "pw".</summary>
    Private Shared Function MakePfx(bits As Integer) As Byte()
        Dim generator As New RsaKeyPairGenerator()
        ' bits is a parameter so that the tests can also make the 1024-bit key that
        ' AsymmetricCrypto refuses.
        generator.Init(New Org.BouncyCastle.Crypto.KeyGenerationParameters(New Org.BouncyCastle.Security.SecureRandom(), bits))
        Dim keys = generator.GenerateKeyPair()
        Dim builder As New X509V3CertificateGenerator()
        builder.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.One)
        builder.SetIssuerDN(New Org.BouncyCastle.Asn1.X509.X509Name("CN=Fenrirex Test"))
        ' The issuer equals the subject, so the certificate signs itself.
        builder.SetSubjectDN(New Org.BouncyCastle.Asn1.X509.X509Name("CN=Fenrirex Test"))
        builder.SetNotBefore(DateTime.UtcNow.AddDays(-1))
        ' The certificate is valid from a day before now to a day after, so it is current whatever
        ' the clock's time zone.
        builder.SetNotAfter(DateTime.UtcNow.AddDays(1))
        builder.SetPublicKey(keys.Public)
        Dim certificate = builder.Generate(New Asn1SignatureFactory("SHA256WithRSA", keys.Private))
        Dim store = New Pkcs12StoreBuilder().Build()
        store.SetKeyEntry("key", New AsymmetricKeyEntry(keys.Private), {New X509CertificateEntry(certificate)})
        Using stream As New MemoryStream()
            ' "pw" is the password the tests give to the X509Certificate2 constructors.
            store.Save(stream, "pw".ToCharArray(), New Org.BouncyCastle.Security.SecureRandom())
            Return stream.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub CertificateEncryptsForItsPrivateKeyOnly()
        Using owner As New AsymmetricCrypto(), sender As New AsymmetricCrypto(), weak As New AsymmetricCrypto()
            owner.FromX509Cert(New X509Certificate2(MakePfx(2048), "pw", X509KeyStorageFlags.Exportable))
            Assert.True(owner.HasPrivateKey)
            ' The public part, as another server receives it.
            sender.FromBase64Cert(owner.GetBase64Cert(X509ContentType.Cert))
            Assert.False(sender.HasPrivateKey)
            Dim secret = sender.EncryptString("shared secret")
            Assert.Equal("shared secret", owner.DecryptString(secret))
            ' Three hundred characters exceed what a single 2048-bit RSA operation can carry.
            Assert.Throws(Of ArgumentException)(Function() sender.EncryptString(New String("x"c, 300)))
            ' A certificate with a 1024-bit key is refused when it is loaded.
            Assert.Throws(Of CryptographicException)(Sub() weak.FromX509Cert(New X509Certificate2(MakePfx(1024), "pw")))
        End Using
    End Sub

    <Fact>
    Public Sub AFailedLoadLeavesNoCertificateInUse()
        Using crypto As New AsymmetricCrypto()
            crypto.FromX509Cert(New X509Certificate2(MakePfx(2048), "pw"))
            Assert.Throws(Of IndexOutOfRangeException)(Sub() crypto.FromFriendlyName("No Such Fenrirex Certificate"))
            Assert.Throws(Of CryptographicException)(Sub() crypto.FromX509Cert(New X509Certificate2(MakePfx(1024), "pw")))
            ' After the two failed loads, the certificate loaded first is no longer used, so
            ' encryption has no key to work with.
            Assert.Throws(Of MethodAccessException)(Function() crypto.EncryptString("shared secret"))
        End Using
    End Sub

    <Fact>
    Public Sub AnUntrustedSelfSignedCertificateIsNotInAValidChain()
        Using crypto As New AsymmetricCrypto()
            crypto.FromX509Cert(New X509Certificate2(MakePfx(2048), "pw"))
            ' A self-signed certificate that no trusted root on this machine issued does not build
            ' a valid chain.
            Assert.False(crypto.IsCertificateInValidChain(crypto.GetBase64Cert(X509ContentType.Cert)))
        End Using
    End Sub

End Class
