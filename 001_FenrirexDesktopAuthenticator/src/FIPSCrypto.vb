Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Public Class FIPSCrypto

    Public Enum HashCyphers As Integer
        SHA1 = 1
        SHA256 = 2
        SHA384 = 3
        SHA512 = 4
    End Enum

    Private m_HashCypher As HashCyphers

    Public Property HashCypher() As HashCyphers
        Get
            Return m_HashCypher
        End Get
        Set(ByVal value As HashCyphers)
            m_HashCypher = value
        End Set
    End Property

    Public Sub New()
        ' set the default HashCypher to SHA1
        HashCypher = HashCyphers.SHA1
    End Sub

    Public Function GetHash(ByVal strInput As String) As String
        Select Case HashCypher

            Case HashCyphers.SHA1
                Dim crypto_sha1 As Security.Cryptography.SHA1CryptoServiceProvider
                Dim ByteSourceText As Byte() ' Create a byte array of source text
                Dim ByteHash As Byte() ' Create a byte array to hold the hashed result
                Try
                    crypto_sha1 = New Security.Cryptography.SHA1CryptoServiceProvider

                    ' Create a byte array of source text
                    ByteSourceText = System.Text.Encoding.UTF8.GetBytes(strInput)

                    ' Compute and get the hash result as an array of bytes
                    ByteHash = crypto_sha1.ComputeHash(ByteSourceText)

                    ' Release all resources held by the sha object
                    crypto_sha1.Clear()

                    ' Convert the array of bytes to a human-readable format and store the hashed value in our local variable for returning back to the calling  procedure
                    GetHash = System.Convert.ToBase64String(ByteHash)
                Catch ex As Exception
                    ' Errors - return a 0 length string
                    GetHash = ""
                Finally
                    crypto_sha1 = Nothing
                End Try
                Exit Function

            Case HashCyphers.SHA256
                Dim crypto_sha256 As Security.Cryptography.SHA256CryptoServiceProvider
                Dim ByteSourceText As Byte() ' Create a byte array of source text
                Dim ByteHash As Byte() ' Create a byte array to hold the hashed result
                Try
                    crypto_sha256 = New Security.Cryptography.SHA256CryptoServiceProvider

                    ' Create a byte array of source text
                    ByteSourceText = System.Text.Encoding.UTF8.GetBytes(strInput)

                    ' Compute and get the hash result as an array of bytes
                    ByteHash = crypto_sha256.ComputeHash(ByteSourceText)

                    ' Release all resources held by the sha object
                    crypto_sha256.Clear()

                    ' Convert the array of bytes to a human-readable format and store the hashed value in our local variable for returning back to the calling  procedure
                    GetHash = System.Convert.ToBase64String(ByteHash)
                Catch ex As Exception
                    ' Errors - return a 0 length string
                    GetHash = ""
                Finally
                    crypto_sha256 = Nothing
                End Try
                Exit Function
            Case HashCyphers.SHA384
                Dim crypto_sha384 As Security.Cryptography.SHA384CryptoServiceProvider
                Dim ByteSourceText As Byte() ' Create a byte array of source text
                Dim ByteHash As Byte() ' Create a byte array to hold the hashed result
                Try
                    crypto_sha384 = New Security.Cryptography.SHA384CryptoServiceProvider

                    ' Create a byte array of source text
                    ByteSourceText = System.Text.Encoding.UTF8.GetBytes(strInput)

                    ' Compute and get the hash result as an array of bytes
                    ByteHash = crypto_sha384.ComputeHash(ByteSourceText)

                    ' Release all resources held by the sha object
                    crypto_sha384.Clear()

                    ' Convert the array of bytes to a human-readable format and store the hashed value in our local variable for returning back to the calling  procedure
                    GetHash = System.Convert.ToBase64String(ByteHash)
                Catch ex As Exception
                    ' Errors - return a 0 length string
                    GetHash = ""
                Finally
                    crypto_sha384 = Nothing
                End Try
                Exit Function
            Case HashCyphers.SHA512
                Dim crypto_sha512 As Security.Cryptography.SHA512CryptoServiceProvider
                Dim ByteSourceText As Byte() ' Create a byte array of source text
                Dim ByteHash As Byte() ' Create a byte array to hold the hashed result
                Try
                    crypto_sha512 = New Security.Cryptography.SHA512CryptoServiceProvider

                    ' Create a byte array of source text
                    ByteSourceText = System.Text.Encoding.UTF8.GetBytes(strInput)

                    ' Compute and get the hash result as an array of bytes
                    ByteHash = crypto_sha512.ComputeHash(ByteSourceText)

                    ' Release all resources held by the sha object
                    crypto_sha512.Clear()

                    ' Convert the array of bytes to a human-readable format and store the hashed value in our local variable for returning back to the calling  procedure
                    GetHash = System.Convert.ToBase64String(ByteHash)
                Catch ex As Exception
                    ' Errors - return a 0 length string
                    GetHash = ""
                Finally
                    crypto_sha512 = Nothing
                End Try
                Exit Function

            Case Else
                Return ""

        End Select

    End Function

    Public Function IsHashValid(ByVal OriginalText As String, ByVal HashText As String) As Boolean
        If GetHash(OriginalText) = HashText Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function Encrypt(ByVal TextToBeEncrypted As String, ByVal EncryptionKey As String) As String
        Dim DESalg As SymmetricAlgorithm ' declare the AES algorithm object
        Dim Key As Byte() ' declare the secret key byte array
        Dim IV As Byte() ' declare the IV byte array
        Dim inputByteArray As Byte() ' holds the StringToBeEncrypted converted to a byte array
        Dim sslKeyLength As Integer
        Dim intKeyLength As Integer
        Dim strAddedKey As String
        Dim myIV As Byte() ' initialization vector
        myIV = New Byte(15) {121, 241, 10, 1, 132, 74, 11, 39, 255, 91, 45, 78, 14, 211, 22, 62}
        IV = myIV
        Dim ms As MemoryStream = New MemoryStream
        Dim cs As CryptoStream = Nothing
        ' instantiate the AES algorithm object
        DESalg = New AesCryptoServiceProvider
        ' make sure there are no null characters in the string to be encoded
        TextToBeEncrypted = StripNullCharacters(TextToBeEncrypted)
        ' convert the StringToBeEncrypted to a char array and then into a byte array
        ' this is needed because the CryptoStream class only accept byte arrays
        Try
            inputByteArray = System.Text.Encoding.UTF8.GetBytes(TextToBeEncrypted.ToCharArray)
        Catch ex As Exception
            Return Nothing
        End Try
        ' we shall create our secret key (used to encrypt our StringToBeEncrypted) based off EncryptionKey,
        ' which is a string parameter that was passed to this function
        sslKeyLength = Len(EncryptionKey)
        If sslKeyLength >= 32 Then
            EncryptionKey = Left(EncryptionKey, 32)
        Else
            intKeyLength = Len(EncryptionKey)
            strAddedKey = StrDup(32 - intKeyLength, "X")
            EncryptionKey = EncryptionKey & strAddedKey
        End If
        ' store the ASCII values of our encryption key into a byte array
        ' (this is equal to the number of characters within the keyphrase)
        Key = System.Text.Encoding.ASCII.GetBytes(EncryptionKey.ToCharArray)
        ' encrypt the inputByteArray into the memory stream using the AES object
        Try
            DESalg.Clear()
            DESalg = New AesCryptoServiceProvider
            cs = New CryptoStream(ms, DESalg.CreateEncryptor(Key, IV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            ' convert the memory stream to a byte array
            Dim outString As Byte() = ms.ToArray
            ' close the current memory stream
            ms.Close()
            ' close your connection to the crypto stream
            cs.Close()
            ' convert the encrypted bytes to a Base 64 string
            Return Convert.ToBase64String(outString)
        Catch ex As Exception
            Return Nothing
        Finally
            If cs IsNot Nothing Then cs.Dispose()
            ms.Dispose()
            DESalg.Clear()
        End Try
    End Function
    Public Shared Function Decrypt(ByVal StringToBeDecrypted As String, ByVal DecryptionKey As String) As String
        Dim DESalg As SymmetricAlgorithm ' declare the AES algorithm object
        ' declare the decryption key
        Dim Key As Byte()
        ' declare the IV byte array
        Dim IV As Byte()
        ' declare a byte array to hold the encrypted bytes
        Dim inputByteArray As Byte()
        Dim intKeyLength As Integer
        Dim strAddedKey As String
        Dim myIV As Byte() ' initialization vector
        myIV = New Byte(15) {121, 241, 10, 1, 132, 74, 11, 39, 255, 91, 45, 78, 14, 211, 22, 62}
        IV = myIV
        ' initialize an instance of the Aes Crypto Service Provider
        DESalg = New AesCryptoServiceProvider
        Try
            inputByteArray = Convert.FromBase64String(StringToBeDecrypted)
        Catch ex As Exception
            Return Nothing
        End Try
        ' compute the key from DecryptionKey the same way as in Encrypt
        intKeyLength = Len(DecryptionKey)
        If intKeyLength >= 32 Then
            DecryptionKey = Left(DecryptionKey, 32)
        Else
            intKeyLength = Len(DecryptionKey)
            strAddedKey = StrDup(32 - intKeyLength, "X")
            DecryptionKey = DecryptionKey & strAddedKey
        End If
        Key = System.Text.Encoding.ASCII.GetBytes(DecryptionKey.ToCharArray)
        ' initialize a new byte array based off the length of inputByteArray
        Dim mybyte As Byte() = New Byte(inputByteArray.Length) {}
        Try
            ' pass a decryption pass on the inputByteArray
            Dim ms As New MemoryStream(inputByteArray)
            Dim cStream As New CryptoStream(ms, DESalg.CreateDecryptor(Key, IV), CryptoStreamMode.Read)
            cStream.Read(mybyte, 0, mybyte.Length)
            cStream.Flush()
            ms.Close()
            cStream.Close()
            ' return the decrypted string
            Return StripNullCharacters(System.Text.Encoding.UTF8.GetString(mybyte))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function StripNullCharacters(ByVal StringWithNulls As String) As String

        ' Strip out any junky null characters that may exist
        ' in the input string added by the Encoding process
        Dim p As Integer = 1
        Dim s As String = StringWithNulls

        Do While p > 0
            p = InStr(p, s, vbNullChar)
            If p > 0 Then
                s = Left(s, p - 1) & Right(s, Len(s) - p)
            End If
            If p > s.Length Then
                Exit Do
            End If
        Loop
        Return s
    End Function

    ' read the file as a simple string
    Private Shared Function ReadXML(ByVal strFile As String) As String
        Try
            Dim objReader As New StreamReader(strFile)
            Dim xmlDoc As String = objReader.ReadToEnd()
            objReader.Close()
            Return xmlDoc
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
