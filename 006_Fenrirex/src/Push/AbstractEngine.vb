' Provides helpers for push authentication: short parameter keys, random message ids, a
' private-address test and one-time-code checking, plus value types for authentication results,
' key setup data and pairing results. Code checking runs from ValidateOTP, which screens its
' inputs and then hands each token seed in turn to PerformValidation. PerformValidation builds
' messages and codes through Fenrirex.PinPass.Engine for the current time and nearby minutes. On a
' match it records the login in lastLogins. ValidateOTP then reports the match back through its
' ByRef validTokenPosition and validTimeOffset arguments.
Imports System.Net
Imports Newtonsoft.Json
Imports System.Security.Cryptography

Namespace Push
Public Class Common
    ''' <summary>
    ''' Short keys, all sixteen distinct, so each can identify one setting.
    ''' </summary>
    Public Const CustomColorsParameter = "cc"
    Public Const CodeLengthParameter = "cl"
    Public Const UseCodeCopyParameter = "cp"
    Public Const DeviceTypeParameter = "dt"
    Public Const GridSizeParameter = "gs"
    Public Const LogoUrlParameter = "lu"
    Public Const LogoDescriptionParameter = "ld"
    Public Const RemoteSeedParameter = "rs"
    Public Const ShowPinGridParameter = "sg"
    Public Const ShowPinPassParameter = "sp"
    Public Const UseTransactionSigningParameter = "ts"
    Public Const UseBiometricsParameter = "ub"
    Public Const UsePushParameter = "up"
    Public Const RequireBiometricsParameter = "rb"
    Public Const ProfileNameParameter = "pn"
    Public Const PushBaseUrlParameter = "bu"

    ''' <summary>
    ''' Math.Abs keeps the random value non-negative.
    ''' </summary>
    Public Shared Function CreateMessageId() As Long
        Return Math.Abs(SymmetricCrypto.GetRandomLong())
    End Function

    ''' <summary>
    ''' IPAddress.Parse throws FormatException for text that is not an address, so callers must pass
    ''' a valid address.
    ''' </summary>
    Public Shared Function IsIpAddressInternal(testIp As String) As Boolean
        ' The IPv6 loopback is matched as text before parsing.
        If testIp = "::1" Then Return True

        Dim ip = IPAddress.Parse(testIp)
        If ip.IsIPv6LinkLocal Then Return True

        Dim b As Byte() = ip.GetAddressBytes
        Select Case b(0)
            Case 10, 127
                Return True
            Case 172
                Return b(1) >= 16 AndAlso b(1) < 32
            Case 192
                Return b(1) = 168
            Case Else
                Return False
        End Select
    End Function

End Class

Public Structure PushAuthenticationResult
    Public Otp As String
    Public Status As PushResponse
    Public Nonce As String
    Public Success As Boolean
    Public Cancelled As Boolean
    Public TimedOut As Boolean
    Public MessageId As String
    ''' <summary>
    ''' Cancelled and TimedOut are left out, and MessageId is printed under the label PairingId.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"Otp: {Otp}, Status: {Status}, Nonce: {Nonce}, Success: {Success}, PairingId: {MessageId}"

    End Function
End Structure

Public Class Engine
    Inherits AbstractEngine
    ''VALIDATION
    Public Shared Function ValidateOTP(pincodeLength As Integer, enteredChars As String, ByRef lastLogins As String(), tokenseeds As Byte()(), timeStep As Integer, toleranceLevel As Integer, tolerancePeriod As Integer, ByRef validTimeOffset As Integer, ByRef validTokenPosition As Integer, log As Logfile) As Boolean
        log.AddHeader1("ValidateOTP")

        log.AddText($"pincodeLength         {pincodeLength}", True, "ValidateOTP")
        log.AddText($"enteredChars          {Logfile.FormatPassword(enteredChars, "")}", True, "ValidateOTP")
        log.AddText($"timeStep              {timeStep}", True, "ValidateOTP")
        log.AddText($"toleranceLevel        {toleranceLevel}", True, "ValidateOTP")
        log.AddText($"tolerancePeriod       {tolerancePeriod}", True, "ValidateOTP")

        If String.IsNullOrEmpty(enteredChars) Then
            log.AddText("Passcode received is empty. Return False", True, "ValidateOTP")
            Return False
        End If

        If tokenseeds Is Nothing OrElse tokenseeds.Length = 0 Then
            log.AddText("tokenSeeds received are empty. Return False", True, "ValidateOTP")
            Return False
        End If

        ' Any length other than pincodeLength is rejected, whether the code is longer or shorter.
        If enteredChars.Length <> pincodeLength Then
            log.AddText("Passcode received is less than pincode length. Return False", True, "ValidateOTP")
            Return False
        End If

        Dim numTokenSeeds As Integer = tokenseeds.Count
        log.AddText($"Performing Passcode testing for {numTokenSeeds} tokenseeds.", True, "ValidateOTP")

        For Each s As Byte() In tokenseeds
            Try
                If PerformValidation(pincodeLength, enteredChars, s, lastLogins, timeStep, toleranceLevel, tolerancePeriod, validTimeOffset, log) Then
                    log.AddText($"Valid token found at position: {validTokenPosition}", True, "ValidateOTP")
                    Return True
                End If

                ' Adds one to the caller's starting value for each seed that does not match, also
                ' when its validation throws.
                validTokenPosition += 1
            Catch ex As Exception
                log.AddText($"Exception performing validation. {ex}", True, "ValidateOTP")
                validTokenPosition += 1
            End Try
        Next

        ' When no seed matches, both outputs are reset to zero, whatever their starting values.
        validTokenPosition = 0
        validTimeOffset = 0
        Return False
    End Function

    ''' <summary>
    ''' Returns the number of whole seconds since a fixed start date, as text. CLng rounds the
    ''' value, so 90.6 seconds gives "91".
    ''' </summary>
    Public Shared Function GetPushTimestamp() As String
        Dim startDate As DateTime = New DateTime(2020, 1, 1)
        Dim secondsSinceBegin As Long = CLng((DateTime.UtcNow - startDate).TotalSeconds)
        Dim sSinceBegin = secondsSinceBegin.ToString()

        Return sSinceBegin
    End Function

    ''' <summary>
    ''' Tries the current time first. Then, for each i, it tries i minutes earlier and then i
    ''' minutes later. The step is in minutes whatever timeStep is, because timeStep is only passed
    ''' on to GetMessage. With toleranceLevel 1, the offsets tried are 0, -1, +1, -2 and +2, which
    ''' is five candidates in all.
    ''' </summary>
    Private Shared Function PerformValidation(pincodeLength As Integer, enteredChars As String, seed As Byte(), ByRef lastLogins As String(), timeStep As Integer, toleranceLevel As Integer, tolerancePeriod As Integer, ByRef validTimeOffset As Integer, log As Logfile) As Boolean
        log.AddHeader2("PerformValidation")
        Dim now As DateTime = DateTime.UtcNow
        Dim message As String
        Dim totp As String

        message = Fenrirex.PinPass.Engine.GetMessage(now, timeStep, lastLogins, log)
        totp = Fenrirex.PinPass.Engine.GetTOTPToken(seed, message, pincodeLength, False)
        If enteredChars = totp Then
            'codes match for given time. 
            Fenrirex.PinPass.Engine.AppendLastLogin(toleranceLevel, tolerancePeriod, message, lastLogins, timeStep)

            validTimeOffset = 0
            Return True
        End If


        For i As Integer = 1 To toleranceLevel + 1
            log.AddText("Evaluating previous period", True, "PerformValidation")
            message = Fenrirex.PinPass.Engine.GetMessage(Dates.DateAdd(Dates.DateInterval.Minute, -i, now), timeStep, lastLogins, log)
            totp = Fenrirex.PinPass.Engine.GetTOTPToken(seed, message, pincodeLength, False)
            If enteredChars = totp Then
                'codes match for given time. 
                Fenrirex.PinPass.Engine.AppendLastLogin(toleranceLevel, tolerancePeriod, message, lastLogins, timeStep)

                ' A negative offset means the code matched an earlier minute.
                validTimeOffset = -i
                Return True
            End If

            log.AddText("Previous Evaluation failed", True, "PerformValidation")
            log.AddText("Evaluating next period", True, "PerformValidation")
            message = Fenrirex.PinPass.Engine.GetMessage(Dates.DateAdd(Dates.DateInterval.Minute, i, now), timeStep, lastLogins, log)
            totp = Fenrirex.PinPass.Engine.GetTOTPToken(seed, message, pincodeLength, False)
            If enteredChars = totp Then
                'codes match for given time. 
                Fenrirex.PinPass.Engine.AppendLastLogin(toleranceLevel, tolerancePeriod, message, lastLogins, timeStep)

                ' A positive offset means the code matched a later minute.
                validTimeOffset = i
                Return True
            End If

            log.AddText("Post Evaluation failed", True, "PerformValidation")
        Next

        validTimeOffset = 0
        Return False
    End Function
End Class

Public Structure KeySetupParameters
    'P, G, PublicKey, PrivateKey will only come together with Secret
    Public PrivateKey As String
    Public P As String
    Public G As String
    Public PublicKey As String
    Public Secret As String

    ''' <summary>
    ''' The default value, with every field Nothing.
    ''' </summary>
    Public Shared ReadOnly Property Empty() As KeySetupParameters
        Get
            Return CType(Nothing, KeySetupParameters)
        End Get
    End Property

    ''' <summary>
    ''' In Visual Basic, the &lt;&gt; operator treats Nothing and "" as equal. So a value whose
    ''' fields are all empty strings also counts as empty.
    ''' </summary>
    Public Function IsEmpty() As Boolean
        Return Equals(Empty)
    End Function

    ''' <summary>
    ''' If obj is not a KeySetupParameters, CType throws. The exception is caught and the method
    ''' returns False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then Return False
        Try
            Dim s As KeySetupParameters = CType(obj, KeySetupParameters)

            If s.P <> P Then Return False
            If s.G <> G Then Return False
            If s.PublicKey <> PublicKey Then Return False
            If s.PrivateKey <> PrivateKey Then Return False
            If s.Secret <> Secret Then Return False

            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    Public Overrides Function ToString() As String
        If IsEmpty Then
            Return "Empty"
        ElseIf Secret IsNot Nothing Then 'Only output secret ignore other parameters
            Return $"Secret: {Secret}"
        End If

        Return $"P:{P}, G:{G}, PublicKey:{PublicKey}, PrivateKey: {PrivateKey}"
    End Function
End Structure

Public Structure PairResult
    Public DeviceId As String
    Public DeviceName As String
    Public PushNotificationId As String
    Public SharedKey As Byte()

    ''' <summary>
    ''' A pairing is valid only when DeviceId is set and SharedKey is exactly 32 bytes long.
    ''' DeviceName and PushNotificationId are not checked.
    ''' </summary>
    Public Function IsValid() As Boolean
        If DeviceId Is Nothing Then Return False
        If SharedKey Is Nothing OrElse SharedKey.Length <> 32 Then Return False
        Return True
    End Function
End Structure
End Namespace
