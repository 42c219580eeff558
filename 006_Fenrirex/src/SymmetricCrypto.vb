Imports System.Security.Cryptography
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.modes
Imports Org.BouncyCastle.Crypto.engines
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Crypto.parameters
Imports Org.BouncyCastle.Crypto.paddings

''' <summary>
''' Shared helpers for hashing, password storage, AES text encryption, AES-GCM messages,
''' one-time-password block decryption and random values; they share only the constants below and no
''' mutable state.
''' </summary>
Public Class SymmetricCrypto

#Region "SHA1 PasswordKey Hashing"
    ''' <summary>
    ''' Returns the raw 20-byte SHA-1 digest of the UTF-8 bytes of the input, not a hex string.
    ''' </summary>
    Public Shared Function GetHashBytes(input As String) As Byte()

        Dim m_byteBuffer As Byte()

        Using m_cryptoServiceProvider As New SHA1CryptoServiceProvider

            m_byteBuffer = m_cryptoServiceProvider.ComputeHash(System.Text.Encoding.UTF8.GetBytes(input))

        End Using

        Return m_byteBuffer
    End Function


    ''' <summary>
    ''' Same pattern as GetHashBytes but with SHA-256, so the result is always 32 bytes.
    ''' </summary>
    Public Shared Function GetHashBytesSha256(value As String) As Byte()
        Dim hash As Byte()
        Using hashAlgorithm As SHA256 = SHA256.Create()
            ' Convert the input string to a byte array and compute the hash. 
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(value)
            hash = hashAlgorithm.ComputeHash(data)
        End Using
        Return hash
    End Function

    ''' <summary>
    ''' Uses SHA1 to generate a short seed hash
    ''' </summary>
    Public Shared Function GetRemoteSeedHash(userSeed As String) As String
        Dim seedHash As String = String.Empty
        Using m_cryptoServiceProvider As New SHA1CryptoServiceProvider

            Dim HashBytes = m_cryptoServiceProvider.ComputeHash(System.Text.Encoding.UTF8.GetBytes(userSeed))

            ' Each byte becomes two lowercase hex digits, so the 20-byte digest gives 40
            ' characters; the return keeps the first 10, which is 5 bytes or 40 bits, uppercased,
            ' for example "3f2a..." becomes "3F2A...".
            For Each Hbyte In HashBytes
                seedHash += Hbyte.ToString("x2")
            Next

        End Using
        ''reduce bit usage to 40bits
        Return seedHash.Substring(0, 10).ToUpper
    End Function


    Public Shared Function GetSha1PasswordHash(ByVal password As String) As String


        Dim hash As String

        Using sha1Managed As New SHA1Managed

            ' BitConverter writes uppercase byte pairs joined by hyphens ("A1-B2-..."), 59
            ' characters for a SHA-1 digest; removing the hyphens below leaves 40 uppercase hex
            ' digits.
            hash = BitConverter.ToString(
            sha1Managed.ComputeHash(System.Text.Encoding.UTF8.GetBytes(password)))

        End Using

        hash = hash.Replace("-", "")
        Return hash
    End Function
    ''' <summary>
    ''' Used by password hashing and by the a2z key derivation; a2z text does not record the count,
    ''' so changing it stops short-key a2z text from decrypting, while pbkdf2 hashes carry their own
    ''' count.
    ''' </summary>
    Private Const PBKDF2_HASH_ITERATIONS As Integer = 10000

    Public Shared Function HashPassword(ByVal password As String) As String
        ' A fresh 8-byte salt per call means the same password hashes to a different string each
        ' time.
        Dim salt As Byte() = GetRandomBytes(8)
        Return HashPassword(password, salt)
    End Function

    Public Shared Function HashPassword(ByVal password As String, salt As Byte()) As String
        Dim passwordHash As Byte()
        Using controller As New System.Security.Cryptography.Rfc2898DeriveBytes(password, salt, PBKDF2_HASH_ITERATIONS)
            passwordHash = controller.GetBytes(16)
        End Using
        ' Produces "pbkdf2:10000:<salt>:<hash>"; Base64 never contains a colon, so
        ' ValidatePassword can split on it (8 salt bytes give 12 characters, 16 hash bytes give
        ' 24).
        Return String.Format("pbkdf2:{0}:{1}:{2}", PBKDF2_HASH_ITERATIONS, Convert.ToBase64String(salt), Convert.ToBase64String(passwordHash))
    End Function

    Public Shared Function ValidatePassword(ByVal password As String, hashSequence As String) As Boolean
        Dim hashAlgorithm As String
        Dim hashParts = hashSequence.Split(":")
        hashAlgorithm = hashParts(0)

        If hashAlgorithm = "pbkdf2" Then
            ' The iteration count comes from the stored string rather than the constant, so hashes
            ' made with another count still verify.
            Dim iterations As Integer = Integer.Parse(hashParts(1))
            Dim salt As Byte() = System.Convert.FromBase64String(hashParts(2))
            Dim hash As Byte() = System.Convert.FromBase64String(hashParts(3))

            Dim testHash As Byte()
            Using pbkdf2 As New Rfc2898DeriveBytes(password, salt, iterations)
                testHash = pbkdf2.GetBytes(16)
            End Using


            ' Recomputes PBKDF2 with the stored salt and count and compares the 16 bytes; any
            ' other prefix returns False, but a pbkdf2 string with missing parts or bad Base64
            ' throws instead.
            Return hash.SequenceEqual(testHash)
        Else
            Return False
        End If
    End Function

#End Region

#Region "Compressed AES Encryption"

    Public Shared Function EncryptCompressed(ByVal textToBeEncrypted As String, ByVal encryptionKey As String) As String

        If (encryptionKey Is Nothing) Then
            Throw New ArgumentNullException("encryptionKey")
        End If

        Dim plainTextBytes As Byte()
        Dim derivedEncryptionKey As Byte()
        Dim encryptedBytes As Byte() = Nothing
        Dim iv As Byte()

        ' Null characters are removed before encoding, so decryption never gives them back.
        textToBeEncrypted = textToBeEncrypted.Replace(Chr(0), "")


        plainTextBytes = System.Text.Encoding.UTF8.GetBytes(textToBeEncrypted.ToCharArray)

        Using plainTextStream As New MemoryStream(plainTextBytes),
              aesProvider As New AesCryptoServiceProvider,
              encryptedStream As New MemoryStream

            ' A new random IV per call makes the output differ each time even for the same text
            ' and key.
            aesProvider.GenerateIV()
            iv = aesProvider.IV


            ' The test counts characters, not bytes; shorter keys are stretched to 32 bytes by
            ' PBKDF2, longer ones use their first 32 UTF-8 bytes directly, giving AES-256 either
            ' way.
            If (encryptionKey.Length < 32) Then

                ' The IV doubles as the PBKDF2 salt; DecryptCompressed reads it back from the
                ' output string to derive the same key.
                Using controller As New Rfc2898DeriveBytes(encryptionKey, aesProvider.IV, PBKDF2_HASH_ITERATIONS)
                    derivedEncryptionKey = controller.GetBytes(32)
                End Using
            Else
                derivedEncryptionKey = System.Text.Encoding.UTF8.GetBytes(encryptionKey).Take(32).ToArray()
            End If

            '//write the encrypted bytes to a memory stream
            Using cryptoStream As CryptoStream = New CryptoStream(encryptedStream, aesProvider.CreateEncryptor(derivedEncryptionKey, iv), System.Security.Cryptography.CryptoStreamMode.Write)

                ' The text is compressed first and the compressed bytes encrypted; closing gzip
                ' before the crypto stream flushes the gzip trailer ahead of the final padded
                ' block, so this nesting order must stay.
                Using gzip As New GZipStream(cryptoStream, CompressionMode.Compress)
                    plainTextStream.CopyTo(gzip)
                End Using
            End Using

            ' Taken after both inner streams are disposed so the final block is included;
            ' MemoryStream.ToArray still works after CryptoStream has closed it.
            encryptedBytes = encryptedStream.ToArray()
        End Using
        '//return encrypted bytes
        Return String.Format("a2z:{0}:{1}", Convert.ToBase64String(iv), Convert.ToBase64String(encryptedBytes))

    End Function

    Public Shared Function DecryptCompressed(ByVal stringToBeDecrypted As String, ByVal decryptionKey As String) As String

        If decryptionKey Is Nothing Then
            Throw New ArgumentNullException("decryptionKey")
        End If


        Dim decryptedBytes As Byte()
        Dim derivedDecryptionKey As Byte()

        Dim inputtedParts = stringToBeDecrypted.Split(":")

        ' Base64 contains no colons, so a valid a2z string always splits into exactly three parts.
        If inputtedParts.Length <> 3 Then
            Throw New ArgumentException("stringToBeDecrypted", "stringToBeDecrypted is not in the correct format.")
        End If

        Dim decryptMode = inputtedParts(0)

        If decryptMode = "a2z" Then

            Dim iv As Byte() = Convert.FromBase64String(inputtedParts(1))
            Dim bytesToBeDecrypted As Byte() = Convert.FromBase64String(inputtedParts(2))

            ' Must mirror the key choice in EncryptCompressed exactly, including using the IV as
            ' salt, or a different key is derived.
            If decryptionKey.Length < 32 Then
                Using controller As New Rfc2898DeriveBytes(decryptionKey, iv, PBKDF2_HASH_ITERATIONS)
                    derivedDecryptionKey = controller.GetBytes(32)
                End Using
            Else
                derivedDecryptionKey = System.Text.Encoding.UTF8.GetBytes(decryptionKey).Take(32).ToArray()
            End If

            Using decryption As MemoryStream = New MemoryStream()
                Try
                    Using aesProvider As New AesCryptoServiceProvider
                        Using encryptedContent As MemoryStream = New MemoryStream(bytesToBeDecrypted)
                            Using cryptoStream As CryptoStream = New CryptoStream(encryptedContent, aesProvider.CreateDecryptor(derivedDecryptionKey, iv), System.Security.Cryptography.CryptoStreamMode.Read)
                                Using gzip As New GZipStream(cryptoStream, CompressionMode.Decompress)
                                    ' Reverses encryption order: bytes are decrypted as they are
                                    ' read, then decompressed into the memory stream.
                                    gzip.CopyTo(decryption)
                                End Using
                            End Using
                            decryptedBytes = decryption.ToArray()
                        End Using
                    End Using
                Catch ex As Exception
                    ' Any failure here, such as a wrong key, bad padding or corrupt gzip data,
                    ' gives an empty string instead of an exception, so callers get the same
                    ' result as for encrypted empty text; format errors above still throw.
                    Return String.Empty
                End Try
            End Using
            Return System.Text.Encoding.UTF8.GetString(decryptedBytes)
        Else
            Throw New ArgumentException("stringToBeDecrypted", "specified encryption format is not supported.")
        End If

    End Function

    ''' <summary>
    ''' The older form of DecryptCompressed (022's caches): the same "a2z:iv:cypher" text and key,
    ''' with the cypher holding the text itself, not compressed.
    ''' </summary>
    Public Shared Function Decrypt(ByVal stringToBeDecrypted As String, ByVal decryptionKey As String) As String
        ' Unlike DecryptCompressed, a wrong key or damaged cypher throws from TransformFinalBlock
        ' instead of giving an empty string.
        If decryptionKey Is Nothing Then Throw New ArgumentNullException("decryptionKey")
        Dim parts = stringToBeDecrypted.Split(":"c)
        If parts.Length <> 3 OrElse parts(0) <> "a2z" Then Throw New ArgumentException("stringToBeDecrypted", "stringToBeDecrypted is not in the correct format.")
        Dim iv As Byte() = Convert.FromBase64String(parts(1))
        Dim key As Byte()
        ' Same key derivation as the compressed form, so one key string serves both formats.
        If decryptionKey.Length < 32 Then
            Using controller As New Rfc2898DeriveBytes(decryptionKey, iv, PBKDF2_HASH_ITERATIONS)
                key = controller.GetBytes(32)
            End Using
        Else
            key = System.Text.Encoding.UTF8.GetBytes(decryptionKey).Take(32).ToArray()
        End If
        Using aesProvider As New AesCryptoServiceProvider, decryptor = aesProvider.CreateDecryptor(key, iv)
            Dim cypher As Byte() = Convert.FromBase64String(parts(2))
            ' TransformFinalBlock decrypts the whole cypher and strips the padding in one call,
            ' since there is no stream to decompress.
            Return System.Text.Encoding.UTF8.GetString(decryptor.TransformFinalBlock(cypher, 0, cypher.Length))
        End Using
    End Function

#End Region

#Region "Secure Message Encryption Decryption"

    ''' <summary>
    ''' A 256-bit key means the key array must be exactly 32 bytes.
    ''' </summary>
    Private Const AesGcmKeyBitSize As Integer = 256

    ''' <summary>
    ''' A 128-bit tag adds 16 bytes to every cipher text.
    ''' </summary>
    Private Const AesGcmMacBitSize As Integer = 128

    ''' <summary>
    ''' Matches the 16-byte nonce arrays created in EncryptWithKey.
    ''' </summary>
    Private Const AesGcmNonceBitSize As Integer = 128

    ''' <summary>
    ''' Encrypt some text, an optional nonSecretPayload string can be included in cleartext with the encrypted package.
    ''' length of 'key' in bytes must be = AesGcmKeyBitSize /8
    ''' </summary>
    ''' <param name="nonSecretPayload">Optional cleartext payload, authenticated but not encrypted</param>
    Public Shared Function EncryptWithKey(messageToEncrypt As Byte(), key As Byte(),
                                                                                Optional nonSecretPayload As Byte() = Nothing) As String

        ' A null key also lands here; the message then shows an empty actual size because
        ' key?.Length is Nothing.
        If key Is Nothing OrElse key.Length <> AesGcmKeyBitSize / 8 Then
            Throw New ArgumentException(String.Format("Key needs to be {0} bit, actual:{1}", AesGcmKeyBitSize, key?.Length * 8), "key")
        End If

        If (nonSecretPayload Is Nothing) Then

            ' Null becomes an empty array so the associated data matches on decryption, where null
            ' is normalized the same way.
            nonSecretPayload = New Byte() {}
        End If

        Dim nonce(0 To 15) As Byte
        Dim random = New Org.BouncyCastle.Security.SecureRandom()
        ' A random nonce per message keeps each key and nonce pair distinct across calls.
        random.NextBytes(nonce, 0, nonce.Length)

        Dim cipher = New GcmBlockCipher(New AesEngine())
        ' nonSecretPayload is bound into the tag as associated data: it is not encrypted, but any
        ' change to it makes decryption fail.
        Dim parameters = New AeadParameters(New KeyParameter(key), AesGcmMacBitSize, nonce, nonSecretPayload)
        cipher.Init(True, parameters)

        '//Generate Cipher Text With Auth Tag
        Dim cipherText = New Byte(0 To cipher.GetOutputSize(messageToEncrypt.Length) - 1) {}
        Dim len = cipher.ProcessBytes(messageToEncrypt, 0, messageToEncrypt.Length, cipherText, 0)
        ' DoFinal appends the 16-byte tag after the encrypted bytes, so a 10-byte message gives 26
        ' bytes; the string returned is "aes-gcm:<nonce>:<cipher+tag>:<payload>".
        cipher.DoFinal(cipherText, len)
        '//Return combined text
        Return String.Format("aes-gcm:{0}:{1}:{2}", Convert.ToBase64String(nonce), Convert.ToBase64String(cipherText), Convert.ToBase64String(nonSecretPayload))

    End Function

    ''' <summary>
    ''' Simple decryption When the nonSecretPayload is not being used, and was not provided Is empty array or null
    ''' </summary>
    ''' <param name="nonce">System.Convert.FromBase64String Nonce Value</param>
    ''' <param name="cypher">System.Convert.FromBase64String Cipher Block Payload</param>
    Public Shared Function DecryptWithKey(nonce As Byte(), cypher As Byte(),
                                                                                    nonSecretPayload() As Byte,
                                                                             key As Byte()) As Byte()

        ' Same 32-byte key rule as EncryptWithKey.
        If key Is Nothing OrElse key.Length <> AesGcmKeyBitSize / 8 Then
            Throw New ArgumentException((String.Format("Key needs to be {0} bit, actual:{1}", AesGcmKeyBitSize, key?.Length * 8)), "key")
        End If

        If (nonSecretPayload Is Nothing) Then

            nonSecretPayload = New Byte() {}
        End If

        Using cipherStream = New MemoryStream(cypher)

            Using cipherReader = New BinaryReader(cipherStream)

                Dim cipher = New GcmBlockCipher(New AesEngine())
                ' Nonce, key and associated data must be the same as those used to encrypt, or tag
                ' checking fails.
                Dim parameters = New AeadParameters(New KeyParameter(key), AesGcmMacBitSize, nonce, nonSecretPayload)
                cipher.Init(False, parameters)
                Dim cipherText As Byte() = cipherReader.ReadBytes(cypher.Length)
                ' For decryption GetOutputSize removes the tag, so 26 input bytes give a 10-byte
                ' plain text.
                Dim plainText As Byte() = New Byte(0 To cipher.GetOutputSize(cipherText.Length) - 1) {}

                Dim len = cipher.ProcessBytes(cipherText, 0, cipherText.Length, plainText, 0)

                ' DoFinal checks the tag and throws from BouncyCastle on a mismatch, so tampered
                ' or wrongly keyed input never returns plain text.
                cipher.DoFinal(plainText, len)

                Return plainText
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Parses EncryptWithKey output: fills nonce and cypher through ByRef and returns the payload,
    ''' so the usual order is GetPayload followed by DecryptWithKey(nonce, cypher, payload, key).
    ''' </summary>
    Public Shared Function GetPayload(encryptedMessage As String, ByRef nonce() As Byte, ByRef cypher() As Byte) As Byte()

        Dim inputtedParts = encryptedMessage.Split(":")
        ' An empty payload is written as an empty last field, which still gives four parts and
        ' decodes to an empty array.
        If inputtedParts.Length <> 4 Then
            Throw New ArgumentException("Incorrect message item length", "encryptedMessage")
        End If

        If inputtedParts(0) <> "aes-gcm" Then
            Throw New ArgumentException("Incorrect message format", "encryptedMessage")
        End If

        nonce = Convert.FromBase64String(inputtedParts(1))
        cypher = Convert.FromBase64String(inputtedParts(2))

        Return Convert.FromBase64String(inputtedParts(3))

    End Function

#End Region

#Region "Yubikey OTP Decode Function "
    ''' <summary>
    ''' ''Decode AES OTP value using key 
    ''' </summary>
    ''' <param name="AESEncryptedOTP">AES Hash converted to Byte()</param>
    ''' <param name="AESKey">User specific key HEX string converted to byte()</param>
    ''' <returns>Decrypted bytes</returns>
    ''' <remarks>AES-KEY 128Bit</remarks>
    Public Shared Function DecryptYubikeyOtp(ByVal AESEncryptedOTP() As Byte, ByRef AESKey As Byte()) As Byte()
        ' ECB uses no IV, so this zeroed array only fills the parameter.
        Dim initVector(15) As Byte

        Dim decryptedArray() As Byte

        Using R As Rijndael = Rijndael.Create()
            ' With no padding, the input length must be a whole number of 16-byte AES blocks, for
            ' example one 16-byte OTP block.
            R.Padding = PaddingMode.None
            R.Mode = CipherMode.ECB
            Using Decryptor As ICryptoTransform = R.CreateDecryptor(AESKey, initVector)

                ReDim decryptedArray(AESEncryptedOTP.Length - 1) ' Decrypted output 
                Dim handle As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(decryptedArray, System.Runtime.InteropServices.GCHandleType.Pinned)
                ' With padding off, TransformBlock writes all output at once; the empty final call
                ' only closes the transform.
                Decryptor.TransformBlock(AESEncryptedOTP, 0, AESEncryptedOTP.Length, decryptedArray, 0)
                Decryptor.TransformFinalBlock(AESEncryptedOTP, 0, 0)
                handle.Free()


            End Using
        End Using
        Return decryptedArray
    End Function

#End Region
#Region "Security Predefined values"
    ''' <summary>
    ''' 32 bytes private key
    ''' </summary>
    ''' <returns>32bytes char array</returns>
    Public Shared Function CreateEncryptionKeyChars() As Char()
        ' 32 ASCII characters from GetRandomChars.
        Return GetRandomChars(32)
    End Function

    ''' <summary>
    ''' 32 bytes private key
    ''' </summary>
    ''' <returns>32bytes string</returns>
    Public Shared Function CreateEncryptionKeyString() As String
        ' 32 ASCII characters encode to 32 UTF-8 bytes, so EncryptCompressed uses such a key
        ' directly rather than through PBKDF2.
        Return GetRandomString(32)
    End Function

    ''' <summary>
    ''' 32 bytes Private Key 256bit
    ''' </summary>
    ''' <returns>32bytes Byte()</returns>
    Public Shared Function CreateEncryptionKeyBytes() As Byte()
        ' 32 random bytes, the size EncryptWithKey and DecryptWithKey require.
        Return GetRandomBytes(32)
    End Function


    Public Shared Function GetRandomChars(ByVal length As Integer) As Char()

        ' Clearing the top bit of each random byte keeps it in 0 to 127, so every byte maps to one
        ' ASCII character, control characters included.
        Return System.Text.Encoding.ASCII.GetChars(GetRandomBytes(length).Select(Function(b) CByte(b And &H7F)).ToArray)

    End Function

    Public Shared Function GetRandomString(ByVal length As Integer) As String

        Return New String(GetRandomChars(length))

    End Function

    Public Shared Function GetRandomBytes(ByVal length As Integer) As Byte()

        ' length - 1 is the upper bound in VB, so length 0 gives an empty array.
        Dim m_returnValue(length - 1) As Byte

        Using m_cryptoProvider As New RNGCryptoServiceProvider

            m_cryptoProvider.GetBytes(m_returnValue)

        End Using

        Return m_returnValue

    End Function

    Public Shared Function GetRandomLong() As Long
        ' The result covers the whole Int64 range, negatives included.
        Return BitConverter.ToInt64(GetRandomBytes(9), 0)

    End Function
    Public Shared Function CreateCryptographicallyStrongGuid() As Guid
        ' All 16 bytes of the Guid come from the random generator.
        Dim data(15) As Byte

        Using crypto = New RNGCryptoServiceProvider()

            crypto.GetBytes(data)
        End Using

        Return New Guid(data)

    End Function
    Public Shared Function CreateRandomPassword() As String
        ' "fenrirex-" (9 characters) plus two 36-character Guid strings gives the 81 characters
        ' IsRandomPassword checks for.
        Return "fenrirex-" & CreateCryptographicallyStrongGuid.ToString & CreateCryptographicallyStrongGuid.ToString
    End Function
    Public Shared Function GenerateSecureHardwareId() As String
        Using secureRandom = New RNGCryptoServiceProvider()

            Dim gidArray(15) As Byte
            secureRandom.GetBytes(gidArray)

            Dim gidString = New StringBuilder()

            For Each Hbyte As Byte In gidArray
                ' Each byte is written as a decimal number of one to three digits, so 16 bytes
                ' always give at least 16 digits and the 15-character substring below cannot fail;
                ' for example bytes 7, 200, 45 start "720045".
                gidString.Append(Hbyte.ToString())
            Next
            Return CheckDigitExtension.AppendCheckDigit(gidString.ToString.Substring(0, 15))
        End Using
    End Function
    Public Shared Function IsRandomPassword(ByVal password As String) As Boolean
        If String.IsNullOrEmpty(password) Then
            Return False
        End If

        If password.Length = 81 Then
            If password.Substring(0, 9) = "fenrirex-" Then
                ' A generated password has one hyphen after the prefix and four in each Guid, with
                ' the Guids joined directly, so splitting on hyphens gives exactly 10 pieces.
                Return password.Split("-").Length = 10
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Returns a random integer.
    ''' </summary>
    ''' <param name="minValue">The inclusive lower bound of the random number returned.</param>
    ''' <param name="maxValue">The exclusive upper bound of the random number returned.  
    ''' maxValue must be greater than or equal to minValue.</param>
    ''' <returns>A random integer from minValue up to but not including maxValue, or minValue when both are equal.</returns>
    ''' <remarks>
    ''' This method is an alternative to Next() that uses RNGCryptoServiceProvider 
    ''' instead of System.Random, because it provides a better random seed.
    ''' </remarks>

    Public Shared Function NextRandom(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer

        ' The upper bound is exclusive: NextRandom(5, 15) returns 5 to 14.
        If minValue > maxValue Then Throw New ArgumentOutOfRangeException("minValue")

        'Handle the trivial case where minValue And maxValue are the same
        If minValue = maxValue Then Return minValue

        ' Held as Long because maxValue - minValue can exceed Integer, as with Integer.MinValue to
        ' Integer.MaxValue.
        Dim deltaValue As Long = maxValue - minValue

        Using rng = New RNGCryptoServiceProvider()
            Dim fourbytes() As Byte

            'Generate four random bytes
            Dim seed As UInt32
            Dim maxSeedMultiple, remainder As Long

            Do
                fourbytes = New Byte(4) {}
                rng.GetBytes(fourbytes)

                'Convert the four bytes into one 32-bit number
                seed = BitConverter.ToUInt32(fourbytes, 0)

                'Evaluate remainder here so the division gets done in 64bit space
                maxSeedMultiple = UInt32.MaxValue + 1L
                ' Seeds at or above the largest multiple of the range are rejected so every result
                ' is equally likely; for a range of 10, 2^32 mod 10 is 6, so seeds 4294967290 to
                ' 4294967295 are redrawn and each digit keeps 429496729 seeds.
                remainder = maxSeedMultiple Mod deltaValue
            Loop While seed >= maxSeedMultiple - remainder

            'Convert the random seed to N, and adjust the random number so it falls within range of minValue and maxValue
            Return minValue + seed Mod deltaValue

        End Using
    End Function

#End Region

    ''' <summary>
    ''' Removes every Chr(0) using 1-based InStr positions; an input without nulls comes back
    ''' unchanged.
    ''' </summary>
    Private Shared Function StripNullCharacters(
     stringWithNulls As String) As String
        ' returns string with all Null characters ("Chr(0)") removed

        Dim zeroPos As Integer = 1
        Dim returnString As String = stringWithNulls
        Dim nullCharacter As Char

        nullCharacter = Chr(0)

        ' Continue as long as we keep finding Nulls

        While zeroPos > 0

            ' Search for the next null

            zeroPos = InStr(zeroPos, returnString, nullCharacter)

            ' After a removal the search restarts at the same position, which now holds the next
            ' character, so runs of nulls are caught: "a", null, null, "b" becomes "ab" in two
            ' passes.
            If zeroPos > 0 Then

                ' Found a null, so get the string left of the
                ' null and the string right of the null and join
                ' them together - effectively stripping out the null.

                returnString = Left(returnString, zeroPos - 1) &
                         Right(returnString, Len(returnString) - zeroPos)
            End If

            ' When the removed null was the last character, the position now lies past the end, so
            ' the loop stops without searching again.
            If zeroPos > returnString.Length Then Exit While

        End While

        Return returnString

    End Function


End Class
