Imports Fenrirex.WDA
Imports Fenrirex.Core
Imports Fenrirex.WDA.Directory
Imports Singleton = Fenrirex.WDA.Directory.Singleton
Imports ServiceWire

Partial Public NotInheritable Class Authenticate

#Region "Constants"

    Private Const MinimumExternalAccessVersion As String = "4.1.3200"
    Private Const MinimumPushVersion As String = "4.2.1000"
    Private Const MinimumYubiKeyOtpVersion As String = "4.3.2100"
    Private Const MinimumRestApiVersion As String = "5.0.1100"

    Private Const PushOtpLength As Integer = 6
    Private Const OathOtpLength As Integer = 6

#End Region
#Region "Global Variables"

    Private Shared _mspUniqueIdData As String
    Private Shared _memoryCache As List(Of String) = New List(Of String)
    Private Shared ReadOnly _memoryCacheLock As New Object

#End Region
#Region "Constructors"

    ''' <summary>
    ''' Every member is Shared; the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region
#Region "Methods"

#Region "Public Authentication Methods"

    ''' <summary>
    ''' Returns Succeeded as soon as one enabled method accepts the passcode. Otherwise it
    ''' returns the code of the last enabled method tried. A bad login is recorded only when the
    ''' loop finishes without success and without an exception.
    ''' </summary>
    Public Shared Function AuthenticateUserLocal(dlUser As DLAUser, passcode As String) As LogonReturnCodes
        Dim result As LogonReturnCodes

        Dim returnCode As LogonReturnCodes = LogonReturnCodes.UnknownError

        Log.AddHeader2("AuthenticateUserLocal")
        ' This check only shapes the log line; the actual rejection of a missing user happens
        ' inside the Try below.
        If dlUser Is Nothing Then
            Log.AddText("Received Values     accountName: Nothing", True, "AuthenticateUserLocal")
        Else
            Log.AddText("Received Values     accountName: " & dlUser.AccountName, True, "AuthenticateUserLocal")
        End If

        Log.AddText("                       passcode: <hidden>", True, "AuthenticateUserLocal")

        Try
            ' Returns before RecordBadLogin, since there is no account to record against.
            If dlUser Is Nothing Then
                Log.AddText("Failed to authenticate user. Unable to find user.", True, "AuthenticateUserLocal")
                result = LogonReturnCodes.AccountRelatedErrors
                Return result
            End If

            ' Check that the account is active/enabled.
            Log.AddText("Calling GetAccountStatus", True, "AuthenticateUserLocal")
            returnCode = GetAccountStatus(dlUser)
            Log.AddText("returnCode: " & returnCode.ToString(), True, "AuthenticateUserLocal")
            ' Only these three codes pass through unchanged; every other status becomes
            ' AccountRelatedErrors. None of these early returns records a bad login.
            Select Case returnCode
                Case LogonReturnCodes.Succeeded
                    Log.AddText("User is valid for authentication. Continuing with eval of entered OTC", True, "AuthenticateUserLocal")
                Case LogonReturnCodes.InvalidAccount, LogonReturnCodes.AccountExpired, LogonReturnCodes.AccountBlocked
                    result = returnCode
                    Return result
                Case Else
                    Log.AddText("Returning AccountRelatedErrors.", True, "AuthenticateUserLocal")
                    result = LogonReturnCodes.AccountRelatedErrors
                    Return result
            End Select
            ' If no method is enabled, this value survives the loop, so a bad login is
            ' recorded and InvalidPIN is returned.
            returnCode = LogonReturnCodes.InvalidPIN
            ' Enum.GetValues yields members sorted by numeric value, so attempts run in enum
            ' value order, not in Case order. Each enabled method overwrites returnCode. An
            ' AccountRelatedErrors from an exception in one method does not stop the methods
            ' after it.
            For Each apl As ApplicationProviderLibraries In [Enum].GetValues(GetType(ApplicationProviderLibraries))
                Select Case apl
                    Case ApplicationProviderLibraries.PINgrid
                        If dlUser.PinGridEnabled() = True Then
                            returnCode = PinGridLocalLogin(dlUser, passcode)
                        End If
                    Case ApplicationProviderLibraries.PINphrase
                        If dlUser.PinPhraseEnabled() = True Then
                            returnCode = PinPhraseLocalLogin(dlUser, passcode)
                        End If
                    Case ApplicationProviderLibraries.OATH
                        If dlUser.PinPassEnabled() = True Then
                            returnCode = PinPassLocalLogin(dlUser, passcode)
                            ' PINpass is tried first. On Succeeded or TokenNotAvailable the
                            ' plain OATH check is skipped; otherwise the OATH result replaces
                            ' the PINpass result.
                            If returnCode = LogonReturnCodes.Succeeded OrElse returnCode = LogonReturnCodes.TokenNotAvailable Then
                                Exit Select
                            End If
                            returnCode = OathLocalLogin(dlUser, passcode)
                        End If
                    Case ApplicationProviderLibraries.YubikeyOTP
                        If dlUser.YubiKeyOtpEnabled() = True Then
                            returnCode = YubiKeyLocalLogin(dlUser, passcode)
                        End If
                    Case ApplicationProviderLibraries.Push
                        ' Push has no Enabled helper here; it is tested as a bit of APL, so
                        ' APL is read as a set of flags.
                        If (CInt(dlUser.APL) And CInt(ApplicationProviderLibraries.Push)) = ApplicationProviderLibraries.Push Then
                            returnCode = PushLocalLogin(dlUser, passcode)
                        End If
                    ' PINpass is checked inside the OATH branch above, so it has no branch of
                    ' its own here.
                    Case ApplicationProviderLibraries.PINpass
                End Select
                ' Concatenating the enum logs its numeric value, unlike the ToString() call
                ' above.
                Log.AddText("AuthenticateUserLocal returnCode: " & returnCode, True, "AuthenticateUserLocal")
                If returnCode = LogonReturnCodes.Succeeded Then
                    Log.AddText("AuthenticateUserLocal complete. Authentication successful.", True, "AuthenticateUserLocal")
                    result = returnCode
                    Return result
                End If
            Next
            Log.AddText("AuthenticateUser complete.", True, "AuthenticateUserLocal")
        Catch ex As Exception
            ' Returns whatever returnCode held when the exception was thrown. That is
            ' UnknownError if GetAccountStatus threw. This path skips the bad-login record.
            Log.AddText("Error. Unexpected error occurred in AuthenticateUser. " & ex.Message, True, "AuthenticateUserLocal")
            result = returnCode
            Return result
        End Try

        ' One bad login is recorded per call, however many methods were tried and failed.
        Try
            Log.AddText("Recording bad login on user account.", True, "AuthenticateUserLocal")
            dlUser.RecordBadLogin()
        Catch ex As Exception
            ' A failure to save is logged and swallowed, so the caller still receives the
            ' authentication result.
            Log.AddText("Error Saving user account Bad login status. " & ex.Message, True, "AuthenticateUserLocal")
        End Try
        result = returnCode
        Return result
    End Function

    ''' <summary>
    ''' dlUser must not be Nothing, because the Exists check would throw. Checks run in a fixed
    ''' order and the first failure wins. Lockout, disabled, outside logon hours and
    ''' not-yet-valid all map to AccountBlocked, so callers cannot tell them apart. Only a
    ''' passed ValidTo gives AccountExpired.
    ''' </summary>
    Public Shared Function GetAccountStatus(dlUser As DLAUser) As LogonReturnCodes
        Dim result As LogonReturnCodes

        Log.AddHeader2("GetAccountStatus")
        Log.AddText($"Received Values     Account: {dlUser}", True, "GetAccountStatus")

        If dlUser.Exists = False Then
            Log.AddText("User does not exist. Returning InvalidAccount.", True, "GetAccountStatus")
            result = LogonReturnCodes.InvalidAccount
        Else
            Log.AddText("Calling LockedOut.", True, "GetAccountStatus")
            If dlUser.LockedOut() Then
                Log.AddText("User is Locked Out. Returning AccountBlocked.", True, "GetAccountStatus")
                result = LogonReturnCodes.AccountBlocked
            Else
                Log.AddText("User is NOT Locked Out.", True, "GetAccountStatus")
                If dlUser.Enabled = False Then
                    Log.AddText("User is Disabled. Returning AccountBlocked.", True, "GetAccountStatus")
                    result = LogonReturnCodes.AccountBlocked
                Else
                    If dlUser.IsValidLogonHours() = False Then
                        Log.AddText("User is attempting logon outside of allowed hours. Returning AccountBlocked.", True, "GetAccountStatus")
                        result = LogonReturnCodes.AccountBlocked
                    Else
                        Log.AddText("UtcNow: " & DateTime.UtcNow.ToLongDateString(), True, "GetAccountStatus")
                        Log.AddText("ValidFrom: " & dlUser.ValidFrom.ToLongDateString(), True, "GetAccountStatus")
                        Log.AddText("ValidTo: " & dlUser.ValidTo.ToLongDateString(), True, "GetAccountStatus")
                        ' DateDiff counts hour boundaries crossed, so the account is usable
                        ' from the start of ValidFrom's hour. For example, with ValidFrom
                        ' 14:45 and now 14:05 the difference is 0 and the user is allowed; at
                        ' 13:59 it is -1 and the user is blocked. ValidFrom and ValidTo are
                        ' compared with UtcNow as stored, with no time-zone conversion.
                        If DateDiff(DateInterval.Hour, dlUser.ValidFrom, DateTime.UtcNow) < 0 Then
                            Log.AddText("User timing ValidFrom invalid: " & DateDiff(DateInterval.Day, dlUser.ValidFrom, DateTime.UtcNow).ToString() & ". Returning AccountBlocked.", True, "GetAccountStatus")
                            result = LogonReturnCodes.AccountBlocked
                        Else
                            ' Day granularity means the account expires only once now falls on
                            ' a later calendar day. With ValidTo 09:00 and now 23:59 the same
                            ' day the difference is 0, so the account is still valid; at 00:00
                            ' the next day it is 1, giving AccountExpired.
                            If DateDiff(DateInterval.Day, dlUser.ValidTo, DateTime.UtcNow) > 0 Then
                                Log.AddText("User timing ValidTo invalid: " & DateDiff(DateInterval.Day, dlUser.ValidTo, DateTime.UtcNow).ToString() & ". Returning AccountExpired.", True, "GetAccountStatus")
                                result = LogonReturnCodes.AccountExpired
                            Else
                                Log.AddText("Account Status is valid. Returning Succeeded.", True, "GetAccountStatus")
                                result = LogonReturnCodes.Succeeded
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Return result
    End Function

#End Region
#Region "Private Authentication Methods"

    ''' <summary>
    ''' Unless 2FA is required, the grid is first checked with the user seed. Then, if 2FA is
    ''' enabled, it is checked with the mobile token seeds. A mismatch gives InvalidPIN; an
    ''' unexpected exception gives AccountRelatedErrors plus an event log entry.
    ''' </summary>
    Private Shared Function PinGridLocalLogin(ByRef dlUser As DLAUser, passcode As String) As LogonReturnCodes
        Dim result As LogonReturnCodes

        Dim dlGlobalSettings As DLAGlobalSettings
        Dim PinGridCoordinateDigitCount As Integer
        Dim PinGridNumberOfSquares As Integer
        Dim dlDesktopLoginAgentPolicy As DesktopLoginAgentPolicy

        Log.AddHeader2("PinGridLocalLogin")

        Log.AddText($"Received Values      Account: {dlUser}", True, "PinGridLocalLogin")
        Log.AddText("                    Passcode: <hidden>", True, "PinGridLocalLogin")
        Try
            Log.AddText("Getting global settings", True, "PinGridLocalLogin")
            dlGlobalSettings = Singleton.Instance.GetGlobalSettings()
            dlDesktopLoginAgentPolicy = Singleton.Instance.GetDesktopLoginAgentPolicyValues()
            Log.AddText($"DevicelessOtpAuthProvider: {dlDesktopLoginAgentPolicy.DevicelessOtpAuthProvider}", True, "PinGridLocalLogin")
            ' A device-less failure does not return; it falls through to the 2FA check, so
            ' either path can succeed.
            If dlUser.PinGridRequire2FA = False Then
                Log.AddText("User can login using device-less OTP authentication", True, "PinGridLocalLogin")
                Log.AddText("AuthUser values", True, "PinGridLocalLogin")
                Log.AddText($"Accountname: {dlUser.AccountName}", True, "PinGridLocalLogin")
                Log.AddText($"Number of squares: {dlUser.PinGridMatrixNumberOfSquares}", True, "PinGridLocalLogin")
                Log.AddText("MIP: <hidden>", True, "PinGridLocalLogin")
                Log.AddText("Passcode: <hidden>", True, "PinGridLocalLogin")
                Log.AddText("Userseed: <hidden>", True, "PinGridLocalLogin")
                Log.AddText("Usersalt: <hidden>", True, "PinGridLocalLogin")
                Log.AddText($"ToleranceLevel: {dlGlobalSettings.ToleranceLevel}", True, "PinGridLocalLogin")
                Log.AddText($"TolerancePeriod: {dlGlobalSettings.TolerancePeriod}", True, "PinGridLocalLogin")
                Log.AddText($"PinGridHASHLevel: {dlGlobalSettings.PinGridHASHLevel}", True, "PinGridLocalLogin")
                Log.AddText("Calling PinGrid.Engine.ValidatePasscode()", True, "PinGridLocalLogin")

                If PinGrid.Engine.ValidatePasscode(dlUser.PinGridMatrixNumberOfSquares, dlUser.PinGridMIP, passcode, dlUser.LastLogins, dlGlobalSettings.ToleranceLevel, dlGlobalSettings.TolerancePeriod, dlUser.UserSeed, dlUser.UserSalt, dlGlobalSettings.PinGridHASHLevel, PinGridCoordinateDigitCount, PinGridNumberOfSquares, Log) Then
                    Log.AddText("Passcode is valid for device-less OTP authentication.", True, "PinGridLocalLogin")
                    result = LogonReturnCodes.Succeeded
                    ' Exit Try skips the failure assignments below, and result is returned
                    ' after End Try.
                    Exit Try
                Else
                    Log.AddText("User failed device-less OTP login attempt.", True, "PinGridLocalLogin")
                End If
            End If

            ' When 2FA is required but not enabled, no check runs at all and the method
            ' returns InvalidPIN.
            If dlUser.PinGridEnable2FA Then
                Dim tokenSeeds As Byte()()
                ' A GetTokenSeeds failure, or a Nothing result throwing on Length, both give
                ' InvalidPIN rather than AccountRelatedErrors and write no event log entry.
                Try
                    tokenSeeds = dlUser.GetTokenSeeds(ApplicationProviderLibraries.PINgrid)
                    Log.AddText("Start of 2FA eval. Mobile device count: " & tokenSeeds.Length, True, "PinGridLocalLogin")
                Catch ex As Exception
                    Log.AddText("No mobile devices set for the user.", True, "PinGridLocalLogin")
                    result = LogonReturnCodes.InvalidPIN
                    Return result
                End Try
                If tokenSeeds IsNot Nothing Then
                    If PinGrid.Engine.ValidatePasscode(dlUser.PinGridMatrixNumberOfSquares, dlUser.PinGridMIP, passcode, dlUser.LastLogins, dlGlobalSettings.ToleranceLevel, dlGlobalSettings.TolerancePeriod, tokenSeeds, dlUser.UserSalt, dlGlobalSettings.PinGridHASHLevel, Nothing, dlGlobalSettings.RealTimeTokenLifespan, PinGridCoordinateDigitCount, PinGridNumberOfSquares, Log) Then
                        Log.AddText("Passcode is valid using mobile device 2 Factor token.", True, "PinGridLocalLogin")
                        result = LogonReturnCodes.Succeeded
                        Exit Try
                    End If
                End If

                Log.AddText("User failed PINgrid 2 factor login attempt.", True, "PinGridLocalLogin")
                result = LogonReturnCodes.InvalidPIN
                Exit Try
            End If
            Log.AddText("User failed PINgrid login. Return InvalidPIN", True, "PinGridLocalLogin")
            result = LogonReturnCodes.InvalidPIN
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred authenticating PINgrid user: {ex.Message}", True, "PinGridLocalLogin")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "An unexpected error occurred authenticating PINgrid user." & Environment.NewLine & ex.Message, EventLogEntryType.[Error], 3550)
            result = LogonReturnCodes.AccountRelatedErrors
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Only the device-less path exists here. When PinPhraseRequire2FA is True the result is
    ''' always InvalidPIN.
    ''' </summary>
    Private Shared Function PinPhraseLocalLogin(ByRef dlUser As DLAUser, passcode As String) As LogonReturnCodes
        Dim result As LogonReturnCodes

        Dim dlGlobalSettings As DLAGlobalSettings
        Dim questionsCount As Integer
        Dim PinPhraseCoordinateDigitCount As Integer
        Dim PinPhraseNumberOfQuestions As Integer
        Dim dlDesktopLoginAgentPolicy As DesktopLoginAgentPolicy

        Log.AddHeader2("PinPhraseLocalLogin")

        Log.AddText($"Received Values         Account: {dlUser}", True, "PinPhraseLocalLogin")
        Log.AddText("                       passcode: <hidden>", True, "PinPhraseLocalLogin")

        ' This call sits outside the Try, so an exception from it reaches the caller's
        ' handler. That handler returns without recording a bad login, instead of this method
        ' producing AccountRelatedErrors.
        dlDesktopLoginAgentPolicy = Singleton.Instance.GetDesktopLoginAgentPolicyValues()
        Try
            Log.AddText($"DevicelessOtpAuthProvider: {dlDesktopLoginAgentPolicy.DevicelessOtpAuthProvider}", True, "PinPhraseLocalLogin")
            If dlUser.PinPhraseRequire2FA = False Then
                Log.AddText("Getting global settings", True, "PinPhraseLocalLogin")
                dlGlobalSettings = Singleton.Instance.GetGlobalSettings()

                Log.AddText("User can login with PINphrase using device-less OTP authentication.", True, "PinPhraseLocalLogin")
                Log.AddText("AuthUser values", True, "PinPhraseLocalLogin")
                Log.AddText($"Accountname: {dlUser.AccountName}", True, "PinPhraseLocalLogin")
                Log.AddText($"PinPhraseCodeLength: {dlUser.PinPhraseCodeLength}", True, "PinPhraseLocalLogin")
                ' A Nothing question list throws here and is reported as AccountRelatedErrors.
                questionsCount = dlGlobalSettings.PinPhraseQuestions.Length
                Log.AddText($"Question Count: {questionsCount}", True, "PinPhraseLocalLogin")
                Log.AddText("Userseed: <hidden>", True, "PinPhraseLocalLogin")
                Log.AddText($"ToleranceLevel: {dlGlobalSettings.ToleranceLevel}", True, "PinPhraseLocalLogin")
                Log.AddText($"TolerancePeriod: {dlGlobalSettings.TolerancePeriod}", True, "PinPhraseLocalLogin")
                Log.AddText($"PinPhraseUseMultipleQuestionsPerLogin: {dlGlobalSettings.PinPhraseUseMultipleQuestionsPerLogin}", True, "PinPhraseLocalLogin")
                Log.AddText("Calling PinPhrase.Engine.ValidatePinPhrase()", True, "PinPhraseLocalLogin")
                If PinPhrase.Engine.ValidatePinPhrase(dlUser.PinPhraseCodeLength, passcode, dlUser.LastLogins, dlUser.UserSeed, dlGlobalSettings.PinPhraseQuestions, dlUser.PinPhraseAnswers, dlGlobalSettings.ToleranceLevel, dlGlobalSettings.TolerancePeriod, Nothing, 0, dlGlobalSettings.PinPhraseUseMultipleQuestionsPerLogin, PinPhraseCoordinateDigitCount, PinPhraseNumberOfQuestions, Log) Then
                    Log.AddText("Passcode is valid for PINphrase device-less OTP authentication.", True, "PinPhraseLocalLogin")
                    result = LogonReturnCodes.Succeeded
                    Exit Try
                Else
                    Log.AddText("User failed PINphrase device-less OTP login attempt.", True, "PinPhraseLocalLogin")
                End If
            End If

            Log.AddText("User failed PINphrase login. Return InvalidPIN", True, "PinPhraseLocalLogin")
            result = LogonReturnCodes.InvalidPIN
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred authenticating PINphrase user: {ex}", True, "PinPhraseLocalLogin")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred authenticating PINphrase user.{Environment.NewLine}{ex.Message}", EventLogEntryType.[Error], 3552)
            result = LogonReturnCodes.AccountRelatedErrors
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Seeds come from GetOathSeeds, not the GetTokenSeeds(OATH) used by PINpass. The code
    ''' length is fixed at OathOtpLength and the time step is 30 seconds.
    ''' </summary>
    Private Shared Function OathLocalLogin(ByRef dlUser As DLAUser, passcode As String) As LogonReturnCodes
        Dim result As LogonReturnCodes

        Dim dlGlobalSettings As DLAGlobalSettings
        Dim tokenSeeds As Byte()()
        Dim oathStartIndex As Integer
        Dim OathNumberOfDigits As Integer

        Log.AddHeader2("OathLocalLogin")

        Log.AddText($"Received Values     Account: {dlUser}", True, "OathLocalLogin")
        Log.AddText("                   Passcode: <hidden>", True, "OathLocalLogin")

        Try
            Log.AddText("Getting global settings", True, "OathLocalLogin")
            dlGlobalSettings = Singleton.Instance.GetGlobalSettings()

            ' No seeds, or a Nothing result throwing on Length, gives InvalidPIN without an
            ' event log entry.
            Try
                tokenSeeds = dlUser.GetOathSeeds()
                Log.AddText("Start of 2FA eval. Mobile device count: " & tokenSeeds.Length, True, "OathLocalLogin")
            Catch ex As Exception
                Log.AddText("No mobile devices set for the user.", True, "OathLocalLogin")
                result = LogonReturnCodes.InvalidPIN
                Return result
            End Try
            Dim seedLogValue As String = String.Empty
            Log.AddText("Converting lastLogins array to oath compliant message array", True, "OathLocalLogin")
            Dim lastLogins As New List(Of Long)
            If dlUser.LastLogins IsNot Nothing Then
                For Each l As String In dlUser.LastLogins
                    ' Uses the same 30-second step as the ValidatePasscode call below; keep
                    ' the two equal. Entries that convert to zero or less are left out of the
                    ' list.
                    Dim counter As Long = Oath.Engine.ConvertStandardMessageToCounter(l, 30, Log)
                    If counter > 0 Then
                        lastLogins.Add(counter)
                    End If
                Next
            End If

            If tokenSeeds IsNot Nothing Then
                If Oath.Engine.ValidatePasscode(OathOtpLength, passcode, lastLogins.ToArray(), tokenSeeds, 30, dlGlobalSettings.ToleranceLevel, dlGlobalSettings.TolerancePeriod, dlGlobalSettings.PinPassPINPosition, dlUser.PinPassPINisADpassword, dlUser.PinPassPIN, dlUser.AccountName, OathNumberOfDigits, oathStartIndex, seedLogValue, Log) Then
                    Log.AddText("Passcode is valid using oath device 2 Factor token.", True, "OathLocalLogin")
                    result = LogonReturnCodes.Succeeded
                    Exit Try
                End If
            End If
            Log.AddText("User failed oath authenticator 2 factor login attempt.", True, "OathLocalLogin")
            result = LogonReturnCodes.InvalidPIN
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred authenticating Oath user. {ex}", True, "OathLocalLogin")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred authenticating Oath user. {vbCrLf}{ex.Message}", EventLogEntryType.[Error], 4409)
            result = LogonReturnCodes.AccountRelatedErrors
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Runs before OathLocalLogin. The code length comes from the user, and the time step is 60
    ''' seconds rather than the 30 used by OATH.
    ''' </summary>
    Private Shared Function PinPassLocalLogin(ByRef dlUser As DLAUser, passcode As String) As LogonReturnCodes
        Dim result As LogonReturnCodes

        Dim dlGlobalSettings As DLAGlobalSettings
        Dim tokenSeeds As Byte()()
        Dim convertedlastLogins() As String
        Dim pinpassStartIndex As Integer
        Dim PinPassNumberOfDigits As Integer

        Log.AddHeader2("PinPassLocalLogin")

        Log.AddText($"Received Values     Account: {dlUser}", True, "PinPassLocalLogin")
        Log.AddText("                   Passcode: <hidden>", True, "PinPassLocalLogin")

        Try
            Log.AddText("Getting global settings", True, "PinPassLocalLogin")
            dlGlobalSettings = Singleton.Instance.GetGlobalSettings()

            ' No seeds, or a Nothing result throwing on Length, gives InvalidPIN, which lets
            ' the caller go on to OathLocalLogin.
            Try
                tokenSeeds = dlUser.GetTokenSeeds(ApplicationProviderLibraries.OATH)
                Log.AddText("Start of 2FA eval. Mobile device count: " & tokenSeeds.Length, True, "PinPassLocalLogin")
            Catch ex As Exception
                Log.AddText("No mobile devices set for the user.", True, "PinPassLocalLogin")
                result = LogonReturnCodes.InvalidPIN
                Return result
            End Try
            Log.AddText("Converting PINpass lastLogins array to Standard message array", True, "PinPassLocalLogin")
            convertedlastLogins = PinPass.Engine.ConvertStandardMessageArrayToPinPassHexMessage(dlUser.LastLogins, Log)

            Log.AddText("Calling PinPass.Engine.ValidatePasscode()", True, "PinPassLocalLogin")
            Dim seedLogValue As String = String.Empty
            If tokenSeeds IsNot Nothing Then
                If PinPass.Engine.ValidatePasscode(dlUser.PinPassOTPLength, passcode, convertedlastLogins, tokenSeeds, 60, dlGlobalSettings.ToleranceLevel, dlGlobalSettings.TolerancePeriod, Nothing, dlGlobalSettings.RealTimeTokenLifespan, dlGlobalSettings.PinPassPINPosition, dlUser.PinPassPINisADpassword, dlUser.PinPassPIN, dlUser.AccountName, PinPassNumberOfDigits, pinpassStartIndex, seedLogValue, Log) Then
                    Log.AddText("Passcode is valid using mobile device 2 Factor token.", True, "PinPassLocalLogin")
                    result = LogonReturnCodes.Succeeded
                    Exit Try
                End If
            End If
            Log.AddText("User failed PINpass 2 factor login attempt.", True, "PinPassLocalLogin")
            result = LogonReturnCodes.InvalidPIN
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred authenticating PINpass user. {ex}", True, "PinPassLocalLogin")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred authenticating PINpass user.{Environment.NewLine}{ex.Message}", EventLogEntryType.[Error], 3553)
            result = LogonReturnCodes.AccountRelatedErrors
        End Try

        Return result
    End Function

#End Region


#End Region

End Class
