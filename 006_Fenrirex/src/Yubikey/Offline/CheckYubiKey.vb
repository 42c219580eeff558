Namespace Yubikey.Offline
    ''' <summary>
    ''' Checks a YubiKey OTP without the validation service: the OTP is the key's public ID and 32
    ''' modhex characters of a token AES-encrypted with the slot's key. The token holds the private
    ''' ID (6 bytes), the session counter (2), the timestamp (3), the use counter (1), random (2)
    ''' and a CRC-16 (2). A valid OTP moves Storage's counters on, so the same OTP is then a replay.
    ''' </summary>
    Public Class CheckYubiKey

        Private Const ModHexAlphabet As String = "cbdefghijklnrtuv"
        Private Const TokenLength As Integer = 32
        Private Const CrcResidue As Integer = &HF0B8

        Public ReadOnly Property Storage As YubiKeyStorage
        Public ReadOnly Property ValidKey As Boolean

        Public Sub New(storage As YubiKeyStorage)
            Me.Storage = storage
        End Sub

        Public Shared Function GetPublicIdFromOtp(otp As String) As String
            If otp Is Nothing OrElse otp.Length < TokenLength Then Throw New YubiKeyWrongOTPLengthException($"The OTP must have at least {TokenLength} characters.")
            Return otp.Substring(0, otp.Length - TokenLength)
        End Function

        Public Sub Validate(otp As String)
            _ValidKey = False
            If otp Is Nothing OrElse otp.Length <> Engine.OtpLength Then Throw New YubiKeyWrongOTPLengthException($"The OTP must have {Engine.OtpLength} characters.")
            If GetPublicIdFromOtp(otp) <> Storage.PublicId Then Throw New YubiKeyStorageExceptionPublicIDNotFound($"The OTP is not from the key {Storage.PublicId}.")

            Dim token = SymmetricCrypto.DecryptYubikeyOtp(ModHexDecode(otp.Substring(otp.Length - TokenLength)), HexDecode(Storage.AesPrivateKey))
            If Crc16(token) <> CrcResidue Then Throw New YubiKeyCRCException("The OTP does not decrypt with the key's AES key.")
            If Not String.Equals(BitConverter.ToString(token, 0, 6).Replace("-", ""), Storage.PrivateId, StringComparison.OrdinalIgnoreCase) Then
                Throw New YubiKeyInvalidPrivateID("The OTP's private ID does not match the key's.")
            End If

            Dim sessionCounter = CUShort(token(6) Or (CInt(token(7)) << 8))
            Dim timeStamp = CUInt(token(8) Or (CInt(token(9)) << 8) Or (CInt(token(10)) << 16))
            Dim useCounter = token(11)
            If sessionCounter < Storage.SessionCounter OrElse (sessionCounter = Storage.SessionCounter AndAlso useCounter <= Storage.UseCounter) Then
                Throw New YubiKeyReplayException("The OTP was used before.")
            End If

            Storage.UpdateValues(sessionCounter, timeStamp, useCounter)
            _ValidKey = True
        End Sub

        Private Shared Function ModHexDecode(value As String) As Byte()
            Dim result(value.Length \ 2 - 1) As Byte
            For i = 0 To result.Length - 1
                Dim high = ModHexAlphabet.IndexOf(value(2 * i)), low = ModHexAlphabet.IndexOf(value(2 * i + 1))
                If high < 0 OrElse low < 0 Then Throw New YubiKeyInvalidOTPCharacterException("The OTP holds a character that is not modhex.")
                result(i) = CByte(high * 16 + low)
            Next
            Return result
        End Function

        Private Shared Function HexDecode(value As String) As Byte()
            Return Enumerable.Range(0, value.Length \ 2).Select(Function(i) Convert.ToByte(value.Substring(2 * i, 2), 16)).ToArray()
        End Function

        ''' <summary>CRC-16 (ISO 13239) over the token; a whole token with its CRC gives the residue.</summary>
        Private Shared Function Crc16(data As Byte()) As Integer
            Dim crc = &HFFFF
            For Each b In data
                crc = crc Xor b
                For bit = 1 To 8
                    crc = If((crc And 1) <> 0, (crc >> 1) Xor &H8408, crc >> 1)
                Next
            Next
            Return crc
        End Function

    End Class
End Namespace
