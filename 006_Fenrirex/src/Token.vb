Imports System.Text

Public Class Token


    'There can only be one valid seed per device type. These seeds are used below to generate a global key for each device.
    '
    'These seeds should never be changed as once changed the generated seed will never be consitent and communication with 
    'off-line devices will be broken!

    'Device seeds based on the SEED function
    Public Const WindowsDesktopSeed As String = "dab35163-9f4d-4928-b37f-42b51a4fe92f456df29d-8013-4406-ae9e-e2adc62bf7e5"
    Public Const WindowsStoreSeed As String = "85ED3E52-34B6-46F4-8C23-35BBFBFE50096FA5C327-8C3C-4472-888C-650F469E5212"
    Public Const WindowsPhoneSeed As String = "656b60f1-a44c-41a3-a55a-f1956ae34305069224f1-157c-4c33-accc-5d263d60a2e9"
    Public Const AndroidSeed As String = "177196e6-4488-44ae-ae78-39f6eb54a1c23a3f86da-5959-44f9-9a3c-a3a987d3e68b"
    Public Const AppleiOSSeed As String = "e3061f0b-7a7d-49cf-857d-641d3f58069610aeb739-5ada-442d-80a5-0f556e53c738"
    Public Const AppleMacOSSeed As String = "f3f55214-b7d2-45b5-a893-3b61c8e157f6ddbedafd-26ea-4465-8188-79835872ae99"
    Public Const BlackBerrySeed As String = "d528869c-71c7-454d-9632-4af2aae808621fec5eae-42a9-4f50-b0a6-e65960a4afa3"
    Public Const YubiKeySeed As String = ""

    'Device seeds based on the SEED function but to include BIOMETRIC
    Public Const AppleiOSBiometricSeed As String = "cc66349e-27f5-43f5-a39c-b324a81b6c53993c78df-fe34-464c-971f-05ed1c3ce139"
    Public Const AndroidBiometricSeed As String = "a1e30943-a2c8-4953-9ede-d2f03e0a75f8c5c27464-bc67-4a23-baa2-bf0b86be1e8a"

    Public Const BiometricDisabledSeed As String = "8d922f14-fa02-4511-aac0-617a54202fedb0844608-68f4-4e6f-914e-41802ec2cca0"
    Public Const BiometricEnabledSeed As String = "5c6b37c4-a30b-4f28-ad14-581d438775c386f65ffb-2a72-4b2f-b06e-1bc9bbc102cf"

    ''' <summary>
    ''' Generates a seed from a specified seed and token identifier. This seed is used by the key derivitive function (or HMAC) in determining the current OTP code. 
    ''' This function should be used when there is an existing known seed by which to create a message code (such as a yubikey seed).
    ''' </summary>
    ''' <param name="seed">A known seed (YubiKey secret or PIN)</param>
    ''' <param name="tokenIdentifier">The identifier of the device in question (token serial number, username, etc)</param>
    ''' <returns>La seed</returns>
    Public Shared Function GetSeed(ByVal seed As Byte(), ByVal tokenIdentifier As String) As Byte()

        Dim encoding As New UTF8Encoding

        'Set up the lists
        Dim lstTokenData As New List(Of Byte)

        'Check items for required values
        If String.IsNullOrEmpty(tokenIdentifier) Then
            Throw New ApplicationException("A Token Identifier was not specified.")
        End If

        'Add the identifier to the data list
        lstTokenData.AddRange(encoding.GetBytes(tokenIdentifier))

        'Ensure that the seed used is the same length as that of the PIN provided (shouldn't be, just a safe guard).
        If lstTokenData.Count > seed.Length Then
            lstTokenData.RemoveRange(seed.Length, lstTokenData.Count - seed.Length)
        End If

        'XOR the token seed together with the token data to get the result
        Return GetXOR(seed, lstTokenData.ToArray)

    End Function

    ''' <summary>
    ''' Generates a seed from a specified seed, token identifier and token type. This seed is used by the key derivitive function (or HMAC) in determining the current OTP code. 
    ''' </summary>
    ''' <param name="tokenType">The special seed to use based on token paltform asset type</param>
    ''' <param name="tokenIdentifier">The identifier of the device in question (token serial number, username, etc)</param>
    ''' <param name="remoteSeed">The seed to use. This defaults to string.empty if not provided</param>
    ''' <returns>La seed</returns>
    Public Shared Function GetSeed(ByVal tokenType As DeviceTypes, ByVal tokenIdentifier As String, ByVal biometric As Boolean, Optional ByVal remoteSeed As String = "") As Byte()

        Dim encoding As New UTF8Encoding

        Dim deviceSpecificSeed As Guid
        Dim tokenTypeSeed As Guid

        'Set up the lists
        Dim lstToken As New List(Of Byte)
        Dim lstTokenData As New List(Of Byte)

        'Check items for required values
        If tokenIdentifier = "" Then
            Throw New ApplicationException("A Token Identifier was not specified.")
        End If

        'Provide default key if one is not provided.
        If remoteSeed Is Nothing Then
            remoteSeed = ""
        End If

        'Set up the token specific seed based on the type of token
        Select Case tokenType

            Case DeviceTypes.Unspecified
                Throw New ApplicationException("Token type was not specified.")

            Case DeviceTypes.WindowsDesktop
                deviceSpecificSeed = New Guid(WindowsDesktopSeed.Substring(0, Guid.Empty.ToString.Length))
                tokenTypeSeed = New Guid(WindowsDesktopSeed.Substring(Guid.Empty.ToString.Length, Guid.Empty.ToString.Length))

            Case DeviceTypes.WindowsStore
                deviceSpecificSeed = New Guid(WindowsStoreSeed.Substring(0, Guid.Empty.ToString.Length))
                tokenTypeSeed = New Guid(WindowsStoreSeed.Substring(Guid.Empty.ToString.Length, Guid.Empty.ToString.Length))

            Case DeviceTypes.WindowsPhone
                deviceSpecificSeed = New Guid(WindowsPhoneSeed.Substring(0, Guid.Empty.ToString.Length))
                tokenTypeSeed = New Guid(WindowsPhoneSeed.Substring(Guid.Empty.ToString.Length, Guid.Empty.ToString.Length))

            Case DeviceTypes.Android
                If biometric Then
                    deviceSpecificSeed = New Guid(AndroidBiometricSeed.Substring(0, Guid.Empty.ToString.Length))
                    tokenTypeSeed = New Guid(AndroidBiometricSeed.Substring(Guid.Empty.ToString.Length, Guid.Empty.ToString.Length))
                Else
                    deviceSpecificSeed = New Guid(AndroidSeed.Substring(0, Guid.Empty.ToString.Length))
                    tokenTypeSeed = New Guid(AndroidSeed.Substring(Guid.Empty.ToString.Length, Guid.Empty.ToString.Length))
                End If

            Case DeviceTypes.AppleiOS
                If biometric Then
                    deviceSpecificSeed = New Guid(AppleiOSBiometricSeed.Substring(0, Guid.Empty.ToString.Length))
                    tokenTypeSeed = New Guid(AppleiOSBiometricSeed.Substring(Guid.Empty.ToString.Length, Guid.Empty.ToString.Length))
                Else
                    deviceSpecificSeed = New Guid(AppleiOSSeed.Substring(0, Guid.Empty.ToString.Length))
                    tokenTypeSeed = New Guid(AppleiOSSeed.Substring(Guid.Empty.ToString.Length, Guid.Empty.ToString.Length))
                End If

            Case DeviceTypes.AppleMacOS
                deviceSpecificSeed = New Guid(AppleMacOSSeed.Substring(0, Guid.Empty.ToString.Length))
                tokenTypeSeed = New Guid(AppleMacOSSeed.Substring(Guid.Empty.ToString.Length, Guid.Empty.ToString.Length))

            Case DeviceTypes.BlackBerry
                deviceSpecificSeed = New Guid(BlackBerrySeed.Substring(0, Guid.Empty.ToString.Length))
                tokenTypeSeed = New Guid(BlackBerrySeed.Substring(Guid.Empty.ToString.Length, Guid.Empty.ToString.Length))

            Case DeviceTypes.YubiKey
                Throw New ApplicationException("YubiKey is not a supported token type for the GetSeed function.")

            Case DeviceTypes.OathAuthenticator
                Throw New ApplicationException("OathAuthenticator is not a supported token type for the GetSeed function.")

            Case Else
                Throw New ApplicationException("An invalid Token type was specified.")
        End Select

        'Add the Device Specific and Token Type Specific seeds together
        lstToken.AddRange(deviceSpecificSeed.ToByteArray)
        lstToken.AddRange(tokenTypeSeed.ToByteArray)

        'Add the data to the list
        lstTokenData.AddRange(encoding.GetBytes(tokenIdentifier))
        lstTokenData.AddRange(encoding.GetBytes(remoteSeed))

        'XOR the token seed together with the token data to get the result
        Return GetXOR(lstToken.ToArray, lstTokenData.ToArray)

    End Function

    ''' <summary>
    ''' Generates a seed from a specified seed, token identifier and token type. This seed is used by the key derivitive function (or HMAC) in determining the current OTP code. 
    ''' </summary>
    ''' <param name="tokenType">The special seed to use based on token paltform asset type</param>
    ''' <param name="tokenIdentifier">The identifier of the device in question (token serial number, username, etc)</param>
    ''' <param name="remoteSeed">The seed to use. This defaults to string.empty if not provided</param>
    ''' <returns>La seed encoded to base 32</returns>
    Public Shared Function GetPushSeed(ByVal tokenType As PushTokenTypes, ByVal tokenIdentifier As String, ByVal remoteSeed As String) As Byte()

        Dim encoding As New UTF8Encoding

        Dim deviceSpecificSeed As Guid
        Dim tokenTypeSeed As Guid

        'Set up the lists
        Dim lstToken As New List(Of Byte)
        Dim lstTokenData As New List(Of Byte)

        'Check items for required values
        If tokenIdentifier = "" Then
            Throw New ApplicationException("A Token Identifier was not specified.")
        End If

        'Provide default key if one is not provided.
        If remoteSeed Is Nothing Then
            remoteSeed = ""
        End If

        'Set up the token specific seed based on the type of token
        Select Case tokenType

            Case PushTokenTypes.BiometricDisabled
                deviceSpecificSeed = New Guid(BiometricDisabledSeed.Substring(0, Guid.Empty.ToString.Length))
                tokenTypeSeed = New Guid(BiometricDisabledSeed.Substring(Guid.Empty.ToString.Length, Guid.Empty.ToString.Length))

            Case PushTokenTypes.BiometricEnabled
                deviceSpecificSeed = New Guid(BiometricEnabledSeed.Substring(0, Guid.Empty.ToString.Length))
                tokenTypeSeed = New Guid(BiometricEnabledSeed.Substring(Guid.Empty.ToString.Length, Guid.Empty.ToString.Length))

            Case Else
                Throw New ApplicationException("An invalid Push Token type was specified.")
        End Select

        'Add the Device Specific and Token Type Specific seeds together
        lstToken.AddRange(deviceSpecificSeed.ToByteArray)
        lstToken.AddRange(tokenTypeSeed.ToByteArray)

        'Add the data to the list
        lstTokenData.AddRange(encoding.GetBytes(tokenIdentifier))
        lstTokenData.AddRange(encoding.GetBytes(remoteSeed))

        'XOR the token seed together with the token data to get the result
        Return GetXOR(lstToken.ToArray, lstTokenData.ToArray)

    End Function

    ''' <summary>
    ''' Determines if a DeviceType supports seeds
    ''' </summary>
    ''' <param name="tokenType"></param>
    ''' <returns>Boolean</returns>
    Public Shared Function TokenTypeHasSeed(ByVal tokenType As DeviceTypes) As Boolean
        Select Case tokenType
            Case DeviceTypes.YubiKey, DeviceTypes.OathAuthenticator
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Bitwise XOR of a message against a mask
    ''' </summary>
    ''' <param name="message">The message being encoded</param>
    ''' <param name="mask">The mask being used to encode the message</param>
    ''' <returns>the encoded message</returns>
    ''' <remarks>If the mask and message are not of equal length, then leading zero will be applied as is needed.</remarks>
    ''' <summary>The name a token type is shown by, as TokenToType reads it back; a number without a name gives the number.</summary>
    Public Shared Function TokenToString(ByVal tokenType As TokenTypes) As String
        Select Case tokenType
            Case TokenTypes.Unspecified : Return "Unspecified"
            Case TokenTypes.WindowsDesktop : Return "Windows Desktop"
            Case TokenTypes.WindowsStore : Return "Windows Store"
            Case TokenTypes.WindowsPhone : Return "Windows Phone"
            Case TokenTypes.Android : Return "Google Android"
            Case TokenTypes.AppleiOS : Return "Apple iOS"
            Case TokenTypes.AppleMacOS : Return "Apple macOS"
            Case TokenTypes.BlackBerry : Return "BlackBerry"
            Case TokenTypes.YubiKey : Return "Yubico YubiKey"
            Case Else : Return CInt(tokenType).ToString()
        End Select
    End Function

    ''' <summary>The token type TokenToString names so (or whose number the text is); Unspecified for any other text.</summary>
    Public Shared Function TokenToType(ByVal tokenString As String) As TokenTypes
        For Each tokenType As TokenTypes In [Enum].GetValues(GetType(TokenTypes))
            If TokenToString(tokenType) = tokenString Then Return tokenType
        Next
        Dim number As Integer
        If Integer.TryParse(tokenString, number) Then Return CType(number, TokenTypes)
        Return TokenTypes.Unspecified
    End Function

    Private Shared Function GetXOR(ByVal message As Byte(), ByVal mask As Byte()) As Byte()

        Dim mskList As New List(Of Byte)
        Dim outputList As New List(Of Byte)
        Dim encodedList As New List(Of Byte)

        mskList.AddRange(message)
        outputList.AddRange(mask)

        While outputList.Count < mskList.Count
            outputList.Insert(0, 0)
        End While

        While mskList.Count < outputList.Count
            mskList.Insert(0, 0)
        End While

        For X As Integer = 0 To mskList.Count - 1
            encodedList.Add(mskList(X) Xor outputList(X))
        Next

        Return encodedList.ToArray

    End Function

End Class
