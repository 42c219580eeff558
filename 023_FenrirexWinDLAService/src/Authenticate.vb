' Checks desktop logon credentials, either locally against a cached user record or online through
' the shared authentication server manager, and builds the PINgrid and PINphrase challenges a
' logon screen shows. A local check runs GetAccountStatus first, then tries the provider libraries
' enabled in the user's APL flags, and records a bad login when none succeeds. CAPs, grid images
' and PINphrase challenges come from the same cached user record and global settings that the
' local validators read. The online methods post or get through the manager and pair each result
' with a server status. AD passwords go to the online vault and then to the offline vault or to an
' in-memory list of certificate-encrypted entries, which ChangeUserPatternAsync reads back when it
' needs the password to call the server.
Imports System.IO

Public Class Authenticate

#Region "Constants"
    ''' <summary>
    ''' Friendly name of the local certificate loaded to encrypt and decrypt memory cache entries
    ''' whenever global settings hold no trusted root certificate; when that setting has a value the
    ''' base64 root chain is loaded instead.
    ''' </summary>
    Public Const FenrirexDesktopLogonAgentCert = "Fenrirex Desktop Logon Agent Cert"
#End Region

#Region "Private Variables"
    ''' <summary>
    ''' Holds one encrypted string per cached account, each the encryption of the lowercased account
    ''' name, a pipe and the password. AddCredentialsToMemoryCache removes an account's earlier
    ''' entry before adding the new one, and GetPasswordFromMemoryCache must decrypt every entry to
    ''' find a match because nothing is stored in clear. The list belongs to this instance, so
    ''' another instance of the class does not see these entries.
    ''' </summary>
    Private _memoryCache As New List(Of String)
    ''' <summary>
    ''' Set once in the constructor. Later calls read AllowLocalSAMAccounts, DisableOfflineLogons,
    ''' the legacy-servers flag and DevicelessOtpAuthProvider from this stored object rather than
    ''' asking the Singleton again.
    ''' </summary>
    Private _desktopLoginAgentPolicy As Fenrirex.WinDLA.Directory.DesktopLoginAgentPolicy
#End Region

    Public Sub New()
        Service.Log.AddHeader2("Authenticate New")

        'Get shared GPO settings from Singleton.
        Service.Log.AddText("Getting shared GPO settings from Singleton.", True)

        ' The policy is fetched from the shared Singleton once per instance, whereas global
        ' settings are fetched anew by each method that needs them, so settings values can differ
        ' between calls on the same instance while the policy object stays the same.
        Me._desktopLoginAgentPolicy = Directory.Singleton.Instance.GetDesktopLoginAgentPolicyValues()

        Service.Log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Returns the first success from the enabled providers, or an account or PIN failure code.
    ''' Account-level failures from GetAccountStatus return before any passcode is checked and
    ''' without recording a bad login; only the path where every enabled provider fails reaches
    ''' RecordBadLogin at the end.
    ''' </summary>
    Public Function AuthenticateUserLocal(dlUser As Directory.DLAUser, passcode As String) As Fenrirex.Core.RadiusReturnCodes
        ' ServiceNotAvailable is what the Catch below returns if an exception occurs before
        ' GetAccountStatus has assigned a value.
        Dim returnCode As Core.RadiusReturnCodes = Core.RadiusReturnCodes.ServiceNotAvailable

        Service.Log.AddHeader2("AuthenticateUserLocal")

        If dlUser Is Nothing Then
            Service.Log.AddText("Received Values     accountName: Nothing", True)
        Else
            Service.Log.AddText("Received Values     accountName: " & dlUser.AccountName, True)
        End If

        Service.Log.AddText("                       passcode: " & Logfile.FormatPassword(passcode, "WinDLA"), True)

        Try
            If dlUser Is Nothing Then
                Service.Log.AddText("Failed to authenticate user. Unable to find user.", True)
                ' A Nothing user returns AccountRelatedErrors here, inside the Try, before the
                ' bad-login step, since there is no record to update.
                Return Core.RadiusReturnCodes.AccountRelatedErrors
            End If

            Service.Log.AddText("Calling GetAccountStatus", True)
            returnCode = Me.GetAccountStatus(dlUser)
            Service.Log.AddText("returnCode: " & returnCode.ToString, True)

            ' Only Succeeded continues to the passcode checks. AccountExpired, InvalidAccount and
            ' AccountBlocked are passed to the caller unchanged; any other status is folded into
            ' AccountRelatedErrors. GetAccountStatus as written returns only these four codes, so
            ' the Case Else branch is not reached with it.
            Select Case returnCode
                Case Core.RadiusReturnCodes.Succeeded
                    Service.Log.AddText("User is valid for authentication. Continuing with eval of entered OTC", True)
                Case Core.RadiusReturnCodes.AccountExpired, Core.RadiusReturnCodes.InvalidAccount, Core.RadiusReturnCodes.AccountBlocked
                    Return returnCode
                Case Else
                    Service.Log.AddText("Returning AccountRelatedErrors.", True)
                    Service.Log.AddLineBlank()
                    Return Core.RadiusReturnCodes.AccountRelatedErrors
            End Select

            ' InvalidPIN is the result when the user has no enabled provider bits: the loop then
            ' calls no validator, and this value reaches RecordBadLogin and the final return.
            returnCode = Core.RadiusReturnCodes.InvalidPIN

            ' [Enum].GetValues yields the values in ascending order of their unsigned numeric
            ' value, so providers are tried in that order. Each enabled validator overwrites
            ' returnCode, so after a failed loop the caller sees the code from the last provider
            ' tried; for example, if PINgrid returns InvalidPIN and PINpass then fails in its own
            ' Catch, AccountRelatedErrors is what reaches the caller.
            For Each prod As Core.ApplicationProviderLibraries In [Enum].GetValues(GetType(Core.ApplicationProviderLibraries))
                Select Case prod
                    Case Core.ApplicationProviderLibraries.PinGrid
                        ' APL is tested as a bit field: each provider runs when its own bit is
                        ' set, whatever other bits are also set, so a user with several bits has
                        ' several validators tried in turn.
                        If (dlUser.APL And Core.ApplicationProviderLibraries.PinGrid) = Core.ApplicationProviderLibraries.PinGrid Then
                            Service.Log.AddText("Calling PinGridLocalLogin", True)
                            returnCode = Me.PinGridLocalLogin(dlUser, passcode)
                            Service.Log.AddLineBlank()
                        End If
                    Case Core.ApplicationProviderLibraries.PinPhrase
                        If (dlUser.APL And Core.ApplicationProviderLibraries.PinPhrase) = Core.ApplicationProviderLibraries.PinPhrase Then
                            Service.Log.AddText("Calling PinPhraseLocalLogin", True)
                            returnCode = Me.PinPhraseLocalLogin(dlUser, passcode)
                            Service.Log.AddLineBlank()
                        End If
                    Case Core.ApplicationProviderLibraries.PinPass
                        If (dlUser.APL And Core.ApplicationProviderLibraries.PinPass) = Core.ApplicationProviderLibraries.PinPass Then
                            Service.Log.AddText("Calling PinPassLocalLogin", True)
                            returnCode = Me.PinPassLocalLogin(dlUser, passcode)
                            Service.Log.AddLineBlank()
                        End If
                    Case Core.ApplicationProviderLibraries.YubiKey
                        ' YubiKey is tried only when both the PinPass and the YubiKey bits are
                        ' set; a user whose APL has the YubiKey bit alone never reaches
                        ' YubiKeyLocalLogin.
                        If (dlUser.APL And Core.ApplicationProviderLibraries.PinPass) = Core.ApplicationProviderLibraries.PinPass AndAlso (dlUser.APL And Core.ApplicationProviderLibraries.YubiKey) = Core.ApplicationProviderLibraries.YubiKey Then
                            Service.Log.AddText("Calling YubiKeyLocalLogin", True)
                            ' YubiKeyLocalLogin is Shared, so it is called through the class name
                            ' and does not read this instance's policy snapshot or memory cache.
                            returnCode = Authenticate.YubiKeyLocalLogin(dlUser, passcode)
                            Service.Log.AddLineBlank()
                        End If
                    Case Else 'Do nothing
                End Select

                Service.Log.AddText("returnCode: " & returnCode, True)
                ' The comparison is against the numeric value zero, which this loop treats as
                ' successful authentication: it returns at once, later providers are not tried and
                ' no bad login is recorded.
                If returnCode = 0 Then
                    Service.Log.AddText("AuthenticateUser complete. Authentication successful.", True)
                    Return returnCode
                End If
            Next

            Service.Log.AddText("AuthenticateUser complete.", True)
        Catch ex As Exception
            ' An exception here returns the current returnCode and skips the bad-login step.
            ' Exceptions from GetAccountStatus land here, for example, while each validator
            ' handles errors inside its own Try and returns AccountRelatedErrors instead.
            Service.Log.AddText("Error. Unexpected error occurred in AuthenticateUser. " & ex.Message, True)
            Return returnCode
        End Try

        Try
            Service.Log.AddText("Recording bad login on user account.", True)
            ' The bad login is recorded in its own Try so a failure to save the user record is
            ' only logged and does not replace the failure code being returned.
            dlUser.RecordBadLogin()
        Catch ex As Exception
            Service.Log.AddText("Error Saving user account Bad login status. " & ex.Message, True)
        End Try

        Service.Log.AddLineBlank()
        Return returnCode
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and the first failure wins: not provisioned gives
    ''' InvalidAccount; locked out, disabled, outside logon hours or not yet valid give
    ''' AccountBlocked; past ValidTo gives AccountExpired. The user must not be Nothing, since
    ''' ToString is called on it in the first log line; AuthenticateUserLocal and both cache methods
    ''' check for Nothing before calling.
    ''' </summary>
    Public Function GetAccountStatus(dlUser As Directory.DLAUser) As Core.RadiusReturnCodes
        Dim returnCode As Core.RadiusReturnCodes = Core.RadiusReturnCodes.InvalidAccount

        Service.Log.AddHeader2("GetAccountStatus")
        Service.Log.AddText("Received Values     Account: " & dlUser.ToString, True)

        'check they exist as a Desktop Logon Agent provisioned account
        If dlUser.Exists = False Then
            Service.Log.AddText("User does not exist. Returning InvalidAccount.", True)
            Service.Log.AddLineBlank()
            Return Core.RadiusReturnCodes.InvalidAccount
        End If

        'check the account is not locked out (bad logons)
        Service.Log.AddText("Calling LockedOut.", True)
        ' LockedOut is tested before Enabled, so a disabled account that is also locked out is
        ' logged as locked out; both give AccountBlocked, so the caller cannot tell them apart.
        If dlUser.LockedOut = True Then
            Service.Log.AddText("User is Locked Out. Returning AccountBlocked.", True)
            Service.Log.AddLineBlank()
            Return Core.RadiusReturnCodes.AccountBlocked
        End If

        Service.Log.AddText("User is NOT Locked Out.", True)


        'check account is enabled
        If dlUser.Enabled = False Then
            Service.Log.AddText("User is Disabled. Returning AccountBlocked.", True)
            Service.Log.AddLineBlank()
            Return Core.RadiusReturnCodes.AccountBlocked
        End If

        'check authorized logon hours
        If dlUser.IsValidLogonHours() = False Then
            Service.Log.AddText("User is attempting logon outside of allowed hours. Returning AccountBlocked.", True)
            Service.Log.AddLineBlank()
            Return Core.RadiusReturnCodes.AccountBlocked
        End If

        'check the account is valid based on account validity dates
        Service.Log.AddText("UtcNow: " & Date.UtcNow.ToLongDateString, True)
        Service.Log.AddText("ValidFrom: " & dlUser.ValidFrom.ToLongDateString, True)
        Service.Log.AddText("ValidTo: " & dlUser.ValidTo.ToLongDateString, True)

        ' ValidFrom is compared in hours and ValidTo in days, both against the current UTC time. A
        ' ValidFrom two days ahead gives an hour difference of -48 and AccountBlocked; a ValidTo
        ' three days past gives a day difference of 3 and AccountExpired. Because of ElseIf, a
        ' ValidFrom in the future reports AccountBlocked even if ValidTo has also passed. The
        ' ValidFrom log line shows a day difference, which can read 0 when the hour test failed by
        ' less than a day.
        If DateDiff(DateInterval.Hour, dlUser.ValidFrom, Date.UtcNow) < 0 Then
            Service.Log.AddText("User timing ValidFrom invalid: " & DateDiff(DateInterval.Day, dlUser.ValidFrom, Date.UtcNow).ToString & ". Returning AccountBlocked.", True)
            Service.Log.AddLineBlank()
            Return Core.RadiusReturnCodes.AccountBlocked 'Different error code for account that exist but are blocked
        ElseIf DateDiff(DateInterval.Day, dlUser.ValidTo, Date.UtcNow) > 0 Then
            Service.Log.AddText("User timing ValidTo invalid: " & DateDiff(DateInterval.Day, dlUser.ValidTo, Date.UtcNow).ToString & ". Returning AccountExpired.", True)
            Service.Log.AddLineBlank()
            Return Core.RadiusReturnCodes.AccountExpired
        End If

        Service.Log.AddText("Account Status is valid. Returning Succeeded.", True)
        Service.Log.AddLineBlank()
        Return Core.RadiusReturnCodes.Succeeded
    End Function

    ''' <summary>
    ''' Tries up to two checks of the same passcode. Unless PINgrid 2FA is required, it is first
    ''' checked as a device-less OTP from the user's seed; if that fails and 2FA is enabled, it is
    ''' checked again against the seeds of the user's mobile tokens. Success from either returns
    ''' Succeeded, any other outcome InvalidPIN, and an exception AccountRelatedErrors with event
    ''' 3550. Example: Require2FA True with Enable2FA False means neither check runs and InvalidPIN
    ''' is returned.
    ''' </summary>
    Private Function PinGridLocalLogin(ByRef dlUser As Directory.DLAUser, passcode As String) As Fenrirex.Core.RadiusReturnCodes
        Service.Log.AddHeader2("PinGridLocalLogin")
        Service.Log.AddText("Received Values      Account: " & dlUser.ToString, True)
        Service.Log.AddText("                    Passcode: " & Logfile.FormatPassword(passcode, "WinDLA"), True)

        Dim returnCode As Core.RadiusReturnCodes

        Dim reasonText As String = String.Empty
        Try
            'Get global settings
            Service.Log.AddText("Getting global settings", True)
            ' Global settings are read fresh on each call; ToleranceLevel, TolerancePeriod and
            ' PinGridHASHLevel from them are passed to the engine alongside the user's LastLogins
            ' in both checks below.
            Dim globalSettings As Directory.DLAGlobalSettings = Directory.Singleton.Instance().GetGlobalSettings()
            Dim failCount, failTime As Integer

            Service.Log.AddText("DevicelessOtpAuthProvider: " & CStr(_desktopLoginAgentPolicy.DevicelessOtpAuthProvider), True)

            If Not dlUser.PinGridRequire2FA Then
                Service.Log.AddText("User can login using device-less OTP authentication", True)
                Service.Log.AddText("AuthUser values", True)
                Service.Log.AddText("Accountname: " & dlUser.AccountName, True)
                Service.Log.AddText("Number of squares: " & dlUser.PinGridMatrixNumberOfSquares, True)
                Service.Log.AddText("MIP: " & Logfile.FormatPassword(dlUser.PinGridMIP, "WinDLA"), True)
                Service.Log.AddText("Passcode: " & Logfile.FormatPassword(passcode, "WinDLA"), True)
                Service.Log.AddText("Userseed: " & Logfile.FormatPassword(dlUser.UserSeed, "WinDLA"), True)
                Service.Log.AddText("Usersalt: " & Logfile.FormatPassword(dlUser.UserSalt, "WinDLA"), True)
                Service.Log.AddText("ToleranceLevel: " & globalSettings.ToleranceLevel, True)
                Service.Log.AddText("TolerancePeriod: " & globalSettings.TolerancePeriod, True)
                Service.Log.AddText("PinGridHASHLevel: " & globalSettings.PinGridHASHLevel, True)
                Service.Log.AddText("Calling PinGrid.Engine.ValidatePasscode()", True)
                ' This overload validates against the single UserSeed and UserSalt pair. A True
                ' result ends the method with Succeeded; False logs the failure and falls through
                ' to the 2FA check.
                If PinGrid.Engine.ValidatePasscode(
                dlUser.PinGridMatrixNumberOfSquares,
                dlUser.PinGridMIP,
                passcode,
                dlUser.LastLogins,
                globalSettings.ToleranceLevel,
                globalSettings.TolerancePeriod,
                dlUser.UserSeed,
                dlUser.UserSalt,
                globalSettings.PinGridHASHLevel,
                failCount,
                failTime,
                Service.Log) = True Then
                    Service.Log.AddText(reasonText, True)
                    Service.Log.AddText("Passcode is valid for device-less OTP authentication.", True)
                    Service.Log.AddLineBlank()
                    Return Core.RadiusReturnCodes.Succeeded
                End If

                Service.Log.AddText("User failed device-less OTP login attempt.", True)
            End If

            ' 2FA runs after a failed device-less attempt or when device-less login is not
            ' allowed; when Enable2FA is False the method goes straight to the final InvalidPIN
            ' below.
            If dlUser.PinGridEnable2FA Then
                Dim mobileTokens As Byte()()
                Try
                    ' A failure in GetTokenSeeds is treated as the user having no mobile devices
                    ' and returns InvalidPIN. A Nothing result lands in the same Catch, because
                    ' the log line reads its Length.
                    mobileTokens = dlUser.GetTokenSeeds(Core.ApplicationProviderLibraries.PinGrid)
                    Service.Log.AddText("Start of 2FA eval. Mobile device count: " & mobileTokens.Length, True)
                Catch ex As Exception
                    Service.Log.AddText("No mobile devices set for the user.", True)
                    Service.Log.AddLineBlank()
                    Return Core.RadiusReturnCodes.InvalidPIN
                End Try

                If mobileTokens IsNot Nothing Then
                    ' The token overload takes the array of device seeds in place of UserSeed,
                    ' plus RealTimeTokenLifespan from global settings; a False result here returns
                    ' InvalidPIN without trying anything else.
                    If PinGrid.Engine.ValidatePasscode(
                        dlUser.PinGridMatrixNumberOfSquares,
                        dlUser.PinGridMIP,
                        passcode,
                        dlUser.LastLogins,
                        globalSettings.ToleranceLevel,
                        globalSettings.TolerancePeriod,
                        mobileTokens,
                        dlUser.UserSalt,
                        globalSettings.PinGridHASHLevel,
                        Nothing,
                        globalSettings.RealTimeTokenLifespan,
                        failCount,
                        failTime,
                        Service.Log) = True Then
                        Service.Log.AddText(reasonText, True)
                        Service.Log.AddText("Passcode is valid using mobile device 2 Factor token.", True)
                        Service.Log.AddLineBlank()
                        Return Core.RadiusReturnCodes.Succeeded
                    End If
                End If

                Service.Log.AddText(reasonText, True)
                Service.Log.AddText("User failed PINgrid 2 factor login attempt.", True)
                Service.Log.AddLineBlank()

                Return Core.RadiusReturnCodes.InvalidPIN 'Return error code on 2 factor auth fail
            End If

            'Invalid PINgrid passcode login

            Service.Log.AddText("User failed PINgrid login. Return InvalidPIN", True)
            Service.Log.AddLineBlank()
            Return Core.RadiusReturnCodes.InvalidPIN
        Catch ex As Exception
            Service.Log.AddText("An unexpected error occurred authenticating PINgrid user: " & ex.Message, True)
            ' Event ID 3550 marks PINgrid failures; the PINphrase, PINpass and YubiKey validators
            ' write 3552, 3553 and 3858, so each validator's errors can be told apart in the
            ' Windows event log.
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "An unexpected error occurred authenticating PINgrid user." & Environment.NewLine & ex.Message, EventLogEntryType.Error, 3550)
            Service.Log.AddLineBlank()
            Return Core.RadiusReturnCodes.AccountRelatedErrors
        End Try
    End Function

    ''' <summary>
    ''' Has only a device-less path: when PinPhraseRequire2FA is True no check is made and
    ''' InvalidPIN is returned. Otherwise the passcode is validated against the user's seed, stored
    ''' answers and the global question list, with the same PinPhraseUseMultipleQuestionsPerLogin
    ''' and PinPhraseCodeLength that GetPINphraseFromCache uses to build the challenge, so the two
    ''' must be read from the same settings. Exceptions return AccountRelatedErrors with event 3552.
    ''' </summary>
    Private Function PinPhraseLocalLogin(ByRef dlUser As Directory.DLAUser, passcode As String) As Core.RadiusReturnCodes
        Service.Log.AddHeader2("PinPhraseLocalLogin")
        Service.Log.AddText("Received Values         Account: " & dlUser.ToString, True)
        Service.Log.AddText("                       passcode: " & Logfile.FormatPassword(passcode, "WinDLA"), True)

        Dim returnCode As Core.RadiusReturnCodes
        Dim reasonText As String = String.Empty

        Try
            Dim failCount, failTime As Integer

            Service.Log.AddText("DevicelessOtpAuthProvider: " & CStr(_desktopLoginAgentPolicy.DevicelessOtpAuthProvider), True)

            If Not dlUser.PinPhraseRequire2FA Then

                'Get global settings
                Service.Log.AddText("Getting global settings", True)
                ' Global settings are loaded only inside this branch, since the required-2FA path
                ' needs none of them.
                Dim globalSettings As Directory.DLAGlobalSettings = Directory.Singleton.Instance().GetGlobalSettings()

                Service.Log.AddText("User can login with PINphrase using device-less OTP authentication.", True)
                Service.Log.AddText("AuthUser values", True)
                Service.Log.AddText("Accountname: " & dlUser.AccountName, True)
                Service.Log.AddText("PinPhraseCodeLength: " & dlUser.PinPhraseCodeLength, True)
                Service.Log.AddText("Question Count: " & globalSettings.PinPhraseQuestions.Length, True)
                Service.Log.AddText("Userseed: " & Logfile.FormatPassword(dlUser.UserSeed, "WinDLA"), True)
                Service.Log.AddText("ToleranceLevel: " & globalSettings.ToleranceLevel, True)
                Service.Log.AddText("TolerancePeriod: " & globalSettings.TolerancePeriod, True)
                Service.Log.AddText("PinPhraseUseMultipleQuestionsPerLogin: " & globalSettings.PinPhraseUseMultipleQuestionsPerLogin, True)
                Service.Log.AddText("Calling PinPhrase.Engine.ValidatePinPhrase()", True)
                ' Nothing and 0 fill two engine parameters that this local check does not supply;
                ' a True result returns Succeeded at once, and False falls to InvalidPIN below.
                If PinPhrase.Engine.ValidatePinPhrase(
                    dlUser.PinPhraseCodeLength,
                    passcode,
                    dlUser.LastLogins,
                    dlUser.UserSeed,
                    globalSettings.PinPhraseQuestions,
                    dlUser.PinPhraseAnswers,
                    globalSettings.ToleranceLevel,
                    globalSettings.TolerancePeriod,
                    Nothing,
                    0,
                    globalSettings.PinPhraseUseMultipleQuestionsPerLogin,
                    failCount,
                    failTime,
                    Service.Log) = True Then
                    Service.Log.AddText(reasonText, True)
                    Service.Log.AddText("Passcode is valid for PINphrase device-less OTP authentication.", True)
                    Service.Log.AddLineBlank()
                    Return Core.RadiusReturnCodes.Succeeded
                End If

                Service.Log.AddText("User failed PINphrase device-less OTP login attempt.", True)
            End If

            'Invalid PINphrase passcode login

            Service.Log.AddText("User failed PINphrase login. Return InvalidPIN", True)
            Service.Log.AddLineBlank()
            Return Core.RadiusReturnCodes.InvalidPIN
        Catch ex As Exception
            Service.Log.AddText("An unexpected error occurred authenticating PINphrase user: " & ex.Message, True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "An unexpected error occurred authenticating PINphrase user." & vbCrLf & ex.Message, EventLogEntryType.Error, 3552)
            Service.Log.AddLineBlank()
            Return Core.RadiusReturnCodes.AccountRelatedErrors
        End Try
    End Function

    ''' <summary>
    ''' PINpass always needs a mobile token: seeds come from GetTokenSeeds, and a failure to get
    ''' them returns InvalidPIN without an event log entry. There is no device-less path. The stored
    ''' PIN, the PinPassPINisADpassword flag and the account name go to the engine with the PIN
    ''' position from global settings; an exception elsewhere returns AccountRelatedErrors with
    ''' event 3553.
    ''' </summary>
    Private Function PinPassLocalLogin(ByRef dlUser As Directory.DLAUser, passcode As String) As Core.RadiusReturnCodes
        Service.Log.AddHeader2("PinPassLocalLogin")
        Service.Log.AddText("Received Values     Accountname: " & dlUser.ToString, True)
        Service.Log.AddText("                       Passcode: " & Logfile.FormatPassword(passcode, "WinDLA"), True)

        Dim returnCode As Core.RadiusReturnCodes
        Dim reasonText As String = String.Empty

        Try
            Dim failCount, failTime As Integer
            'Get global settings
            Service.Log.AddText("Getting global settings", True)

            Dim globalSettings As Directory.DLAGlobalSettings = Directory.Singleton.Instance().GetGlobalSettings()

            Dim mobileTokens As Byte()()
            Try
                ' As in PINgrid, a Nothing seed array throws on Length and is handled here as a
                ' user with no devices.
                mobileTokens = dlUser.GetTokenSeeds(Core.ApplicationProviderLibraries.PinPass)
                Service.Log.AddText("Start of 2FA eval. Mobile device count: " & mobileTokens.Length, True)
            Catch ex As Exception
                Service.Log.AddText("No mobile devices set for the user.", True)
                Return Core.RadiusReturnCodes.InvalidPIN
            End Try

            Service.Log.AddText("Converting PINpass lastLogins array to Standard message array", True)
            ' LastLogins is converted before validation because the engine below is given the
            ' converted array rather than the user's stored LastLogins.
            Dim logins = PinPass.Engine.ConvertStandardMessageArrayToPinPassHexMessage(dlUser.LastLogins, Service.Log)

            Service.Log.AddText("Calling PinPass.Engine.ValidatePasscode()", True)
            If mobileTokens IsNot Nothing Then
                ' reasonText is passed to the engine here and then logged on both outcomes. A
                ' False result, or a Nothing token array, leads to InvalidPIN.
                If PinPass.Engine.ValidatePasscode(
                dlUser.PinPassOTPLength,
                passcode,
                logins,
                mobileTokens,
                60,
                globalSettings.ToleranceLevel,
                globalSettings.TolerancePeriod,
                Nothing,
                globalSettings.RealTimeTokenLifespan,
                globalSettings.PinPassPINPosition,
                dlUser.PinPassPINisADpassword,
                dlUser.PinPassPIN,
                dlUser.AccountName,
                failCount,
                failTime,
                reasonText, Service.Log) = True Then
                    Service.Log.AddText(reasonText, True)
                    Service.Log.AddText("Passcode is valid using mobile device 2 Factor token.", True)
                    Service.Log.AddLineBlank()
                    Return Core.RadiusReturnCodes.Succeeded
                End If
            End If

            Service.Log.AddText(reasonText, True)
            Service.Log.AddText("User failed PINpass 2 factor login attempt.", True)
            Service.Log.AddLineBlank()

            Return Core.RadiusReturnCodes.InvalidPIN
        Catch ex As Exception
            Service.Log.AddText("An unexpected error occurred authenticating PINpass user. " & ex.Message, True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "An unexpected error occurred authenticating PINpass user." & vbCrLf & ex.Message, EventLogEntryType.Error, 3553)
            Service.Log.AddLineBlank()
            Return Core.RadiusReturnCodes.AccountRelatedErrors
        End Try
    End Function

    ''' <summary>
    ''' Gathers the user's enabled YubiKey device IDs as online tokens and the stored offline
    ''' YubiKey records, then has the engine check the passcode against both along with the PIN
    ''' settings. On success the offline token variable, passed in as Nothing, is handed to
    ''' RecordYubiKeyOfflineLogin. A failure reading either token list returns InvalidPIN; other
    ''' exceptions return AccountRelatedErrors with event 3858.
    ''' </summary>
    Private Shared Function YubiKeyLocalLogin(ByRef dlUser As Directory.DLAUser, passcode As String) As Core.RadiusReturnCodes
        Service.Log.AddHeader2("YubiKeyLocalLogin")
        Service.Log.AddText("Received Values     Accountname: " & dlUser.ToString, True)
        Service.Log.AddText("                       Passcode: " & Logfile.FormatPassword(passcode, "WinDLA"), True)

        Dim returnCode As Core.RadiusReturnCodes
        Dim reasonText As String = String.Empty

        Try
            'Get global settings
            Service.Log.AddText("Getting global settings", True)
            Dim globalSettings As Directory.DLAGlobalSettings = Directory.Singleton.Instance().GetGlobalSettings()

            Dim ykonlinetokens As New List(Of String)
            Dim ykofflinetoken As Yubikey.Offline.YubiKeyStorage = Nothing
            Dim pinPosition As PinPositions = globalSettings.PinPassPINPosition

            'Get user's online tokens
            Try
                ' A Nothing device list throws on Length and returns InvalidPIN, as does any error
                ' reading the IDs; the full exception text is logged here, not just its message.
                Dim ykDeviceIds As String() = dlUser.GetEnabledDeviceIds(TokenTypes.YubiKey)
                Service.Log.AddText($"YubiKey online tokens count: {ykDeviceIds.Length}", True)

                ykonlinetokens.AddRange(ykDeviceIds)
            Catch ex As Exception
                Service.Log.AddText($"Error getting YubiKey online token devices for the user: {ex}", True)
                Return Core.RadiusReturnCodes.InvalidPIN
            End Try

            'Get the user's offline tokens
            Dim ykofflinetokens As List(Of Yubikey.Offline.YubiKeyStorage)

            Try
                ' The same rule holds for offline tokens: a Nothing list fails on Count and
                ' returns InvalidPIN before the engine is called.
                ykofflinetokens = dlUser.GetYubiKeyOfflineTokens()
                Service.Log.AddText($"YubiKey offline tokens count: {ykofflinetokens.Count}", True)
            Catch ex As Exception
                Service.Log.AddText($"Error getting YubiKey offline tokens for the user: {ex}", True)
                Return Core.RadiusReturnCodes.InvalidPIN
            End Try

            Service.Log.AddText("Calling Yubikey.Engine.ValidatePasscode()", True)
            If Yubikey.Engine.ValidatePasscode(passcode, ykonlinetokens, dlUser.PinPassPINisADpassword, dlUser.PinPassPIN, dlUser.AccountName, ykofflinetokens, ykofflinetoken, Service.Log) = True Then
                Service.Log.AddText(reasonText, True)
                Service.Log.AddText("Passcode is valid using YubiKey MFA token.", True)

                Service.Log.AddText("Calling dlUser.RecordYubiKeyOfflineLogin()", True)
                ' Runs only after a successful validation; if it throws, the outer Catch turns the
                ' already accepted passcode into AccountRelatedErrors.
                dlUser.RecordYubiKeyOfflineLogin(ykofflinetoken)

                Service.Log.AddLineBlank()
                Return Core.RadiusReturnCodes.Succeeded
            End If

            Service.Log.AddText(reasonText, True)
            Service.Log.AddText("User failed YubiKey MFA login attempt.", True)
            Service.Log.AddLineBlank()

            Return Core.RadiusReturnCodes.InvalidPIN
        Catch ex As Exception
            Service.Log.AddText("An unexpected error occurred authenticating YubiKey user." & vbCrLf & ex.ToString, True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "An unexpected error occurred authenticating YubiKey user." & vbCrLf & ex.Message, EventLogEntryType.Error, 3858)
            Service.Log.AddLineBlank()
            Return Core.RadiusReturnCodes.AccountRelatedErrors
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when AllowLocalSAMAccounts is on and the name has a part before a
    ''' backslash that is either "." or this computer's NetBIOS name, compared case-insensitively.
    ''' On a computer named PC01, "pc01\alice" and ".\alice" give True, while "CORP\alice" and
    ''' "alice@corp" give False. A Nothing name throws on Contains and ends up False through the
    ''' Catch, which also writes event 3893.
    ''' </summary>
    Public Function IsValidLocalSAMAccount(accountName As String) As Boolean
        Service.Log.AddHeader2("IsValidLocalSAMAccount")
        Try
            If Me._desktopLoginAgentPolicy.AllowLocalSAMAccounts Then
                Service.Log.AddText("AllowLocalSAMAccounts is allowed. Checking to see if username is localserver account.", True)

                If accountName.Contains("\") Then
                    ' Split keeps only the text before the first backslash; the account part after
                    ' it is not examined here.
                    Dim domainName = accountName.Split("\"c)(0)
                    Service.Log.AddText($"Computer / Domain name received: {domainName}", True)
                    If domainName = "." OrElse String.Compare(domainName, Core.ActiveDirectoryTools.GetComputerNetBiosName(), True) = 0 Then
                        Service.Log.AddText("Local SAM detected. Return True.", True)
                        Service.Log.AddLineBlank()
                        Return True
                    End If
                Else
                    Service.Log.AddText("No Computer / Domain name received in accountName.", True)
                End If
            Else
                Service.Log.AddText("AllowLocalSAMAccounts policy is disabled.", True)
            End If
        Catch ex As Exception
            Service.Log.AddText($"An unexpected error occurred in IsValidLocalSAMAccount. {ex}", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"An unexpected error occurred in IsValidLocalSAMAccount. {vbCrLf}{ex.Message}", EventLogEntryType.Error, 3893)
        End Try

        Service.Log.AddText("Return False", True)
        Service.Log.AddLineBlank()

        Return False
    End Function

    ''' <summary>
    ''' Encrypts "lowercased account|password" with the agent certificate and appends it, after
    ''' removing an entry already held for the same account, so each account keeps one current
    ''' password. Any failure, such as a missing certificate or an entry that will not decrypt, is
    ''' logged and stops the work at that step; the caller is not told.
    ''' </summary>
    Public Sub AddCredentialsToMemoryCache(accountAndDomainName As String, password As String)
        Dim existingEntry As String = String.Empty
        Dim newEntry As String
        Dim globalSettings As Directory.DLAGlobalSettings

        Service.Log.AddHeader2("AddCredentialsToMemoryCache")
        Service.Log.AddText("Received Values     accountName: " & accountAndDomainName, True)
        Service.Log.AddText("                       password: " & Logfile.FormatPassword(password, "WinDLA"), True)
        Try
            Service.Log.AddText("Getting global settings", True)
            globalSettings = Directory.Singleton.Instance().GetGlobalSettings()
            Dim certX509 As New AsymmetricCrypto

            Try
                Service.Log.AddText("Loading Desktop Logon Agent Certificate", True)
                ' The certificate source follows global settings: the trusted root chain when one
                ' is configured, otherwise the local certificate found by the friendly-name
                ' constant. GetPasswordFromMemoryCache applies the same rule, so both sides load
                ' the same certificate.
                If String.IsNullOrEmpty(globalSettings.FenrirexServerTrustedRootCertificate) Then
                    certX509.FromFriendlyName(FenrirexDesktopLogonAgentCert)
                Else
                    certX509.FromBase64RootCertChain(globalSettings.FenrirexServerTrustedRootCertificate)
                End If
                Service.Log.AddText("MemoryCache Count: " & _memoryCache.Count.ToString, True)
                If _memoryCache.Count > 0 Then
                    Service.Log.AddText("Reload Certificate From Store", True)
                    ' ReloadCertificateFromStore is called only when existing entries need
                    ' decrypting; encrypting the new entry below does not depend on this call.
                    certX509.ReloadCertificateFromStore()

                    'Look for an existing accountName in cache.
                    Service.Log.AddText("Checking existing entries", True)
                    For Each credential As String In _memoryCache
                        Dim userEntry As String = certX509.DecryptString(credential)

                        ' Entry keys were lowercased when stored and the incoming name is
                        ' lowercased too, so "CORP\Alice" and "corp\alice" match the same entry.
                        ' The loop does not stop at a match; existingEntry holds the last one
                        ' found.
                        If userEntry.Split("|"c)(0) = accountAndDomainName.ToLower Then
                            Service.Log.AddText("Existing accountName entry found", True)
                            existingEntry = credential
                        End If
                    Next

                    If String.IsNullOrEmpty(existingEntry) = False Then
                        Service.Log.AddText("Removing entry", True)
                        ' Removing after the loop, not inside it, avoids changing the list while
                        ' For Each is enumerating it, which would throw InvalidOperationException.
                        _memoryCache.Remove(existingEntry)
                    End If
                End If

                Service.Log.AddText("Encrypting credentials", True)

                ' Example: "CORP\Alice" with password "p|w" is stored as the encryption of
                ' "corp\alice|p|w"; GetPasswordFromMemoryCache splits at the first pipe only, so
                ' the password comes back as "p|w".
                newEntry = certX509.EncryptString(accountAndDomainName.ToLower & "|" & password)
                Service.Log.AddText("Adding credentials to MemoryCache", True)
                _memoryCache.Add(newEntry)
            Finally
                If certX509 IsNot Nothing Then
                    certX509.Dispose()
                End If
            End Try
        Catch ex As Exception
            Service.Log.AddText("Error: " & ex.Message, True)
        End Try

        Service.Log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Decrypts every cached entry and returns the password of the last one whose account part
    ''' equals the lowercased name, or an empty string when none matches, the cache is empty or an
    ''' error occurs before a match. An error partway through keeps any password already found. An
    ''' empty result is the signal ChangeUserPatternAsync uses to stop with InvalidOldPassword.
    ''' </summary>
    Private Function GetPasswordFromMemoryCache(accountAndDomainName As String) As String
        Dim returnPassword As String = String.Empty
        Dim credentialText As String
        Dim globalSettings As Directory.DLAGlobalSettings

        Service.Log.AddHeader2("GetPasswordFromMemoryCache")
        Service.Log.AddText("Received Values     accountName: " & accountAndDomainName, True)

        Try
            Service.Log.AddText("MemoryCache Count: " & _memoryCache.Count.ToString, True)
            If _memoryCache.Count > 0 Then
                Service.Log.AddText("Getting global settings", True)
                globalSettings = Directory.Singleton.Instance().GetGlobalSettings()

                'Decrypt the password
                Service.Log.AddText("Attempting to decrypt password from MemoryCache", True)
                Dim certX509 As New AsymmetricCrypto

                Try
                    Service.Log.AddText("Loading Desktop Logon Agent Certificate", True)
                    If String.IsNullOrEmpty(globalSettings.FenrirexServerTrustedRootCertificate) Then
                        certX509.FromFriendlyName(FenrirexDesktopLogonAgentCert)
                    Else
                        certX509.FromBase64RootCertChain(globalSettings.FenrirexServerTrustedRootCertificate)
                    End If
                    Service.Log.AddText("Reload Certificate From Store", True)
                    ' Here the store reload always runs, since execution only reaches this point
                    ' when there is at least one entry to decrypt.
                    certX509.ReloadCertificateFromStore()
                    Service.Log.AddText("Certificate reloaded", True)

                    For Each credential As String In _memoryCache
                        credentialText = certX509.DecryptString(credential)

                        If credentialText.Split("|"c)(0) = accountAndDomainName.ToLower Then
                            Service.Log.AddText("Password found in memory cache for " & accountAndDomainName, True)
                            ' Split with a count of 2 cuts only at the first pipe, so a password
                            ' that itself contains pipes is returned whole.
                            returnPassword = credentialText.Split({"|"c}, 2)(1)
                        End If
                    Next
                Finally
                    If certX509 IsNot Nothing Then
                        certX509.Dispose()
                    End If
                End Try
            End If
        Catch ex As Exception
            Service.Log.AddText("Error: " & ex.Message, True)
        End Try

        If String.IsNullOrEmpty(returnPassword) Then Service.Log.AddText("Password NOT found for " & accountAndDomainName & " in memory cache.", True)

        Service.Log.AddLineBlank()
        Return returnPassword
    End Function

    ''' <summary>
    ''' Renders a PINgrid image as BMP bytes. A non-empty CAP is drawn with the theme, DPI and four
    ''' quadrant colours from global settings; an empty CAP gives a blank grid of
    ''' PinGridMatrixMinNumberOfSquares, or a default GridGraphics with 6 when that setting is 0 or
    ''' less. Returns Nothing only when an exception is caught; a blank-grid generator that returns
    ''' Nothing yields an empty byte array instead.
    ''' </summary>
    Function GenerateGridFromCAP(CAP As String, DPI As Integer) As Byte()
        Dim grphMatrix As Drawing.Bitmap = Nothing
        Dim GridImage As Byte() = Nothing

        Service.Log.AddHeader2("GenerateGridFromCAP")
        Service.Log.AddText("Received values  CAP: " & CAP, True)
        Service.Log.AddText("                 DPI: " & DPI, True)

        'Get global settings
        Service.Log.AddText("Getting global settings", True)
        Dim globalSettings As Directory.DLAGlobalSettings = directory.Singleton.Instance().GetGlobalSettings()

        Service.Log.AddText("PinGridMatrixColourQ1 :" & globalSettings.PinGridMatrixColourQ1.ToString, True)
        Service.Log.AddText("PinGridMatrixColourQ2 :" & globalSettings.PinGridMatrixColourQ2.ToString, True)
        Service.Log.AddText("PinGridMatrixColourQ3 :" & globalSettings.PinGridMatrixColourQ3.ToString, True)
        Service.Log.AddText("PinGridMatrixColourQ4 :" & globalSettings.PinGridMatrixColourQ4.ToString, True)

        Try
            Using imageStream As New MemoryStream()
                If String.IsNullOrEmpty(CAP) Then
                    Service.Log.AddText("CAP is empty.", True)

                    ' The minimum-squares value is taken as the sign that global settings hold
                    ' data: 0 or less uses the constructor that takes only DPI, ignoring theme and
                    ' colours.
                    If globalSettings.PinGridMatrixMinNumberOfSquares > 0 Then
                        Service.Log.AddText("Coresettings contains valid data. Generating a blank grid.", True)
                        grphMatrix = New PinGrid.GridGraphics(globalSettings.PinGridMatrixTheme, DPI, globalSettings.PinGridMatrixColourQ1, globalSettings.PinGridMatrixColourQ2, globalSettings.PinGridMatrixColourQ3, globalSettings.PinGridMatrixColourQ4).GenerateMatrix(globalSettings.PinGridMatrixMinNumberOfSquares, Service.Log)
                    Else
                        Service.Log.AddText("Core settings is empty so generate a blank grid using manually inserted default values.", True)
                        grphMatrix = New PinGrid.GridGraphics(DPI).GenerateMatrix(6, Service.Log)
                    End If
                Else
                    'Generate the Grid Image
                    '___________________________________________________________________________

                    Service.Log.AddText("Calling GenerateMatrix()", True)
                    grphMatrix = New PinGrid.GridGraphics(globalSettings.PinGridMatrixTheme, DPI, globalSettings.PinGridMatrixColourQ1, globalSettings.PinGridMatrixColourQ2, globalSettings.PinGridMatrixColourQ3, globalSettings.PinGridMatrixColourQ4).GenerateMatrix(CAP, Service.Log)
                    Service.Log.AddText("Grid for user generated. grphMatrix Size:" & grphMatrix.Size.ToString, True)
                End If

                If grphMatrix Is Nothing Then
                    Service.Log.AddText("grphMatrix: Nothing", True)
                Else
                    Service.Log.AddText("grphMatrix size   : " & grphMatrix.Size.ToString, True)
                    Service.Log.AddText("grphMatrix Height : " & grphMatrix.Height.ToString, True)
                    Service.Log.AddText("grphMatrix Width  : " & grphMatrix.Width.ToString, True)

                    ' The bitmap is written to the stream and disposed at once; only the stream's
                    ' bytes leave this method, so callers never hold the Bitmap.
                    grphMatrix.Save(imageStream, System.Drawing.Imaging.ImageFormat.Bmp)

                    grphMatrix.Dispose()
                End If

                'Extract the data from the memorystream. 
                Try
                    Service.Log.AddText("Image stream size: " & imageStream.Length.ToString, True)
                Catch ex As Exception
                    Service.Log.AddText("An unexpected error occurred generating grid image. " & ex.ToString, True)
                End Try

                If imageStream Is Nothing Then
                    Service.Log.AddText("imageStream is nothing.", True)

                Else
                    Service.Log.AddText("Valid imageStream retrieved. imageStream size: " & imageStream.Length.ToString, True)

                    Service.Log.AddText("GenerateGrid complete.", True)
                    Service.Log.AddLineBlank()

                    ' ToArray copies the stream contents, which is zero bytes when no bitmap was
                    ' saved above.
                    GridImage = imageStream.ToArray()
                End If
            End Using
        Catch ex As Exception
            Service.Log.AddText("An unexpected error occurred while generating the grid graphic: " & ex.ToString, True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "An unexpected error occurred while generating the grid graphic." & vbCrLf & ex.Message, EventLogEntryType.Error, 3865)
        End Try

        Return GridImage
    End Function

    ''' <summary>
    ''' Builds the PINgrid CAP for a user from the local cache only, without contacting a server. An
    ''' empty string comes back for an empty name, a user that cannot be constructed, a user whose
    ''' status is not Succeeded or who has no UserSeed, or an error while generating; a user with
    ''' PINgrid disabled also gets an empty string, after the completion log lines.
    ''' </summary>
    Public Function GetPINgridCAPFromCache(accountAndDomainName As String) As String
        Dim returnCap As String = String.Empty
        Dim dlUser As Directory.DLAUser = Nothing

        Service.Log.AddHeader2("GetPINgridCAPFromCache")
        Service.Log.AddText("Received values  accountName: " & accountAndDomainName, True)

        If String.IsNullOrEmpty(accountAndDomainName) Then
            Service.Log.AddText("accountName is empty. Return empty cap.", True)
            Return String.Empty
        End If

        'Load user properties
        'Get User data
        '_______________________

        'Load the DLUser information.
        Try
            Service.Log.AddText("Loading User Settings.", True)
            ' dlUser is assigned before Load, so it stays Nothing only when the constructor
            ' throws; if Load throws, the method goes on with the constructed but unloaded object.
            dlUser = New Directory.DLAUser(accountAndDomainName)
            dlUser.Load()
            Service.Log.AddText($"User {dlUser.ToString} loaded.", True)
        Catch ex As Exception
            Service.Log.AddText($"An unexpected error occurred loading user information. {ex}", True)
        End Try


        If dlUser Is Nothing Then
            Service.Log.AddText("dlUser is Nothing. Return empty cap.", True)
            Return String.Empty
        End If

        Service.Log.AddText("PinGridEnabled: " & dlUser.PinGridEnabled.ToString, True)

        'Create MatrixGrid.
        '___________________________________________________________________________________________
        Try
            If dlUser.PinGridEnabled Then
                Dim authResult As Core.RadiusReturnCodes

                authResult = Me.GetAccountStatus(dlUser)

                ' The status check reuses GetAccountStatus, so locked, disabled, out-of-hours,
                ' not-yet-valid and expired users get no CAP. Both conditions are evaluated
                ' because And does not short-circuit.
                If authResult = Core.RadiusReturnCodes.Succeeded And String.IsNullOrEmpty(dlUser.UserSeed) = False Then 'Don't create webgrids for Admin accounts that do not have OTC policy.
                    Service.Log.AddText("UserSeed: " & Logfile.FormatPassword(dlUser.UserSeed, "WinDLA"), True)


                    'Create the PIN grid. Using the values from the User information. 
                    'This is generated from User information, not from RADIUS information.
                    Service.Log.AddText("Creating PINgrid grid generated using user information from Local cache", True)
                    Service.Log.AddText("PinGridMatrixNumberOfSquares: " & dlUser.PinGridMatrixNumberOfSquares, True)
                    Try
                        Service.Log.AddText("LastLogins.Length: " & dlUser.LastLogins.Length, True)
                    Catch ex As Exception
                        Service.Log.AddText("LastLogins is Null", True)
                    End Try

                    'Get global settings
                    Service.Log.AddText("Getting global settings", True)
                    Dim globalSettings As Directory.DLAGlobalSettings = directory.Singleton.Instance().GetGlobalSettings()
                    Service.Log.AddText("PinGridMatrixTheme: " & globalSettings.PinGridMatrixTheme.ToString, True)

                    ' The CAP is generated from the number of squares, a message from
                    ' PinGrid.Engine.GetMessage built from local time (Now) and the user's
                    ' LastLogins, and the user seed; GetAccountStatus above compares against UTC
                    ' instead.
                    returnCap = PinGrid.Engine.GenerateCAP(
                    dlUser.PinGridMatrixNumberOfSquares,
                    PinGrid.Engine.GetMessage(Now, dlUser.LastLogins, Service.Log),
                    dlUser.userSeed,
                    Service.Log)
                    Service.Log.AddText("CAP: " & returnCap, True)
                Else : Return String.Empty 'Return empty cap
                End If
            End If
        Catch ex As Exception
            Service.Log.AddText("An unexpected error occurred generating CAP from local cache. " & vbCrLf & ex.ToString, True)
        End Try

        Service.Log.AddText("GetPINgridCAPFromCache complete.", True)
        Service.Log.AddLineBlank()

        Return returnCap
    End Function

    ''' <summary>
    ''' Returns a challenge beginning "What is " for the logon screen. A valid PINphrase user with a
    ''' seed gets one built from their own seed and answers; anyone else gets one built from
    ''' placeholder data keyed on the account name, so the caller receives a challenge of the same
    ''' form either way. An empty string comes back for an empty name, a user that cannot be
    ''' constructed, or a failure on the placeholder path.
    ''' </summary>
    Public Function GetPINphraseFromCache(accountAndDomainName As String) As String
        Dim returnPhrase As String = String.Empty
        Dim useUserChallenge As Boolean
        Dim userhasDefinedChallenge As Boolean = False
        Dim dlUser As Directory.DLAUser = Nothing

        Service.Log.AddHeader2("GetPINphraseFromCache")
        Service.Log.AddText("Received values  accountName: " & accountAndDomainName, True)

        If String.IsNullOrEmpty(accountAndDomainName) Then
            Service.Log.AddText("accountName is empty. Return empty Phrase.", True)
            Return String.Empty
        End If

        'Load user properties
        'Get User data
        '_______________________

        'Load the DLUser information.
        Try
            Service.Log.AddText("Loading User Settings.", True)
            dlUser = New Directory.DLAUser(accountAndDomainName)
            dlUser.Load()
            Service.Log.AddText("User " & dlUser.ToString & " loaded.", True)
        Catch ex As Exception
            Service.Log.AddText("An unexpected error occurred loading user information. " & ex.Message, True)
        End Try


        If dlUser Is Nothing Then
            Service.Log.AddText("dlUser is Nothing. Return empty phrase.", True)
            Return String.Empty
        End If

        Service.Log.AddText("PinPhraseEnabled: " & dlUser.PinPhraseEnabled.ToString, True)
        ' And evaluates both sides, so GetAccountStatus runs even when PINphrase is disabled; its
        ' result only matters when PinPhraseEnabled is True.
        If dlUser.PinPhraseEnabled And GetAccountStatus(dlUser) = Core.RadiusReturnCodes.Succeeded Then
            useUserChallenge = True
            Service.Log.AddText("User is valid for PINphrase.", True)
        Else
            Service.Log.AddText("User is NOT valid for PINphrase.", True)
        End If


        'Get global settings
        Service.Log.AddText("Getting global settings", True)
        Dim globalSettings As Directory.DLAGlobalSettings = Directory.Singleton.Instance().GetGlobalSettings()

        'Create the PINphrase challenge (question list).
        '_______________________________________________________________________

        If useUserChallenge = False Or String.IsNullOrEmpty(dlUser.UserSeed) Then
            Service.Log.AddText("Creating PINphrase challenge from pseudo-information.", True)
            Dim pseudoQuestions As String()
            Try
                Service.Log.AddText("Pseudo questions = " & globalSettings.PinPhraseQuestions.Length.ToString, True)
                ' The loop below ends with max(CInt(length / 3), 3): it starts from the rounded
                ' third of the name length and adds 1, 2 and so on until the value reaches 3.
                ' "corp\al" has 7 characters, so CInt(2.33) is 2 and the second pass gives 3; a
                ' 30-character name gives 10 on the first pass. The result is passed where a real
                ' user's code length would go.
                Dim DivisibleByThreeIterations As Integer
                Dim Iterations As Integer
                Do Until DivisibleByThreeIterations >= 3
                    DivisibleByThreeIterations = CInt(accountAndDomainName.Length / 3) + Iterations
                    Iterations = Iterations + 1
                Loop
                ' Iterations is reset because it is reused below as the index into
                ' pseudoQuestions.
                Iterations = 0

                Try
                    ReDim pseudoQuestions(globalSettings.PinPhraseQuestions.Length - 1)

                    For Each question As String In globalSettings.PinPhraseQuestions
                        ' Every question gets the same fixed placeholder answer, so the array has
                        ' one entry per global question, matching what the engine receives as
                        ' answers for a real user.
                        pseudoQuestions(Iterations) = "1234567890Abcd"
                        Iterations = Iterations + 1
                    Next

                    ' The account name is passed where a real user's seed would go, so the
                    ' placeholder challenge depends on the name, the current time and LastLogins.
                    returnPhrase = "What is " & PinPhrase.Engine.GenerateChallengeMessage(DivisibleByThreeIterations, PinPhrase.Engine.GetMessage(Now, dlUser.LastLogins, Service.Log), accountAndDomainName, globalSettings.PinPhraseQuestions, pseudoQuestions, globalSettings.PinPhraseUseMultipleQuestionsPerLogin)
                Catch ex As Exception
                    Service.Log.AddText("Error generating pseudo PINphrase challenge. " & ex.ToString, True)
                    ' returnPhrase stays empty on this path, so the caller receives an empty
                    ' string rather than a challenge.
                    ReDim pseudoQuestions(1)
                    pseudoQuestions(0) = "1234567890Abcd"
                End Try
            Catch ex As Exception
                Service.Log.AddText("Error writing out DLASettings value. " & ex.Message, True)
            End Try
        Else
            Service.Log.AddText("Creating PINphrase phrase generated using user information from user settings.", True)

            'Server side: Create the PIN Grid using only the information we know at this point.
            'There is no need to query the domain controller for this information.
            If dLUser.PinPhraseAnswers.Length = 0 Then
                ' A valid user with no stored answers still gets a challenge: one placeholder
                ' answer made from the account name plus a fixed suffix stands in for real
                ' answers.
                Dim pseudoAnswers As String() = {accountAndDomainName & "dummy1nf0"}
                returnPhrase = "What is " & PinPhrase.Engine.GenerateChallengeMessage(dlUser.PinPhraseCodeLength, PinPhrase.Engine.GetMessage(Now, dLUser.LastLogins, Service.Log), dlUser.userSeed, globalSettings.PinPhraseQuestions, pseudoAnswers, globalSettings.PinPhraseUseMultipleQuestionsPerLogin)
            Else
                returnPhrase = "What is " & PinPhrase.Engine.GenerateChallengeMessage(dlUser.PinPhraseCodeLength, PinPhrase.Engine.GetMessage(Now, dlUser.LastLogins, Service.Log), dlUser.userSeed, globalSettings.PinPhraseQuestions, dlUser.PinPhraseAnswers, globalSettings.PinPhraseUseMultipleQuestionsPerLogin)
                ' A code length of 0 means the full answer is asked for, so the wording naming a
                ' count of characters is cut out. Replace needs the exact text, both spaces
                ' included; if the engine's wording differs, the phrase is returned unchanged.
                If dlUser.PinPhraseCodeLength = 0 Then
                    Service.Log.AddText("PINPhrase configured to provide the full answer. Modifying challenge accordingly.", True)
                    returnPhrase = returnPhrase.Replace("  characters from", "")
                End If
            End If
        End If

        Service.Log.AddText("Phrase returned: " & returnPhrase, True)
        Service.Log.AddLineBlank()

        Return returnPhrase
    End Function

    ''' <summary>
    ''' Splits a logon name into account and domain for use as HTTP credentials: Item1 is the
    ''' account, Item2 the domain. Names with "@" and plain names are returned whole with an empty
    ''' domain; "CORP\alice" gives ("alice", "CORP"). Only the text between the first and second
    ''' backslash is kept as the account, so "A\B\C" gives ("B", "A"). A Nothing name throws on
    ''' Contains.
    ''' </summary>
    Private Function GetAccountAndDomainNameValues(accountAndDomainName As String) As Tuple(Of String, String)
        Dim accountName, domainName As String

        'Get the accountName and domainName values
        If accountAndDomainName.Contains("@") Then
            domainName = String.Empty
            accountName = accountAndDomainName
        ElseIf accountAndDomainName.Contains("\") Then
            domainName = accountAndDomainName.Split("\"c)(0)
            accountName = accountAndDomainName.Split("\"c)(1)
        Else
            domainName = String.Empty
            accountName = accountAndDomainName
        End If

        Return Tuple.Create(accountName, domainName)
    End Function

#Region "GetServerOtp"
    ''' <summary>
    ''' Posts the account name, passcode and a base64 certificate to AuthenticateUserAdPasswordless
    ''' and returns the parsed response text with the manager's status. The certificate's form field
    ''' is named "certificate" for legacy servers and "base64Cert" otherwise, chosen from the
    ''' manager's own policy rather than this instance's snapshot. The result is parsed without
    ''' branching on response.Success, and there is no Try, so exceptions reach the caller.
    ''' </summary>
    Public Async Function AuthenticateUserOnlineAdPasswordlessAsync(accountName As String, passcode As String, base64Cert As String) As Task(Of Tuple(Of String, Core.AuthenticationServerStatus))
        Service.Log.AddHeader2("AuthenticateUserOnlineAdPasswordlessAsync")

        Service.Log.AddText("                         accountName: " & accountName, True)
        Service.Log.AddText("                            passcode: " & Logfile.FormatPassword(passcode, "WinDLA"), True)

        If String.IsNullOrEmpty(base64Cert) Then
            Service.Log.AddText("                   base64Cert length: Nothing", True)
        Else
            Service.Log.AddText("                   base64Cert length: " & base64Cert.Length, True)
        End If

        Service.Log.AddText("Getting Authentication Server Manager from Singleton.", True)
        Dim authenticationServerManager As Core.AuthenticationServerManager = Directory.Singleton.Instance().GetAuthenticationServerManager()

        Dim postData As New Dictionary(Of String, String) From {
            {"accountName", accountName},
            {"passcode", passcode}
        }

        Service.Log.AddText($"UseLegacyFenrirexServers: {authenticationServerManager.AsmPolicy.UseLegacyFenrirexServers}", True)
        If authenticationServerManager.AsmPolicy.UseLegacyFenrirexServers Then
            postData.Add("certificate", base64Cert)
        Else
            postData.Add("base64Cert", base64Cert)
        End If

        'Get the OTP from the server
        Service.Log.AddText("Calling PostDataToServerAsync()", True)
        Dim response As Core.ServerResponse = Await authenticationServerManager.PostDataToServerAsync("AuthenticateUserAdPasswordless", postData)

        Service.Log.AddText($"Returned data from url: {response}", True)

        Dim otp As String = response.ParseResult()

        Service.Log.AddLineBlank()
        ' GetStatusAsync is waited on with GetAwaiter().GetResult() inside this Async method,
        ' whereas AuthenticateUserOnlineAsync awaits the same call.
        Return Tuple.Create(otp, authenticationServerManager.GetStatusAsync().GetAwaiter().GetResult())
    End Function

    ''' <summary>
    ''' Posts the account name and passcode to AuthenticateUser and maps the server's reply to a
    ''' RadiusReturnCodes value through Directory.Common.GetReturnCode. Exceptions from the post are
    ''' not caught here and reach the caller.
    ''' </summary>
    Public Async Function AuthenticateUserOnlineAsync(accountName As String, passcode As String) As Task(Of Tuple(Of Core.RadiusReturnCodes, Core.AuthenticationServerStatus))
        Dim returnCode As Core.RadiusReturnCodes
        Service.Log.AddHeader2("AuthenticateUserOnlineAsync")

        Service.Log.AddText("                         accountName: " & accountName, True)
        Service.Log.AddText("                            passcode: " & Logfile.FormatPassword(passcode, "WinDLA"), True)

        returnCode = Core.RadiusReturnCodes.ServiceNotAvailable

        Service.Log.AddText("Getting Authentication Server Manager from Singleton.", True)
        Dim authenticationServerManager As Core.AuthenticationServerManager = Directory.Singleton.Instance().GetAuthenticationServerManager()

        Dim postData As New Dictionary(Of String, String) From {
            {"accountName", accountName},
            {"passcode", passcode}
        }

        'Authenticate the user with the server
        Service.Log.AddText("Calling PostDataToServerAsync()", True)
        Dim response As Core.ServerResponse = Await authenticationServerManager.PostDataToServerAsync("AuthenticateUser", postData)

        Service.Log.AddText($"Returned data from url: {response}", True)

        ' A response without Success gives ServiceNotAvailable paired with Disabled, without
        ' asking the manager for its status.
        If response.Success Then
            returnCode = Directory.Common.GetReturnCode(response.ParseResult())

            Service.Log.AddText("returnCode: " & returnCode.ToString, True)
            Service.Log.AddLineBlank()
            Return Tuple.Create(returnCode, Await authenticationServerManager.GetStatusAsync())
        Else
            returnCode = Core.RadiusReturnCodes.ServiceNotAvailable
            Service.Log.AddLineBlank()
            Return Tuple.Create(returnCode, Core.AuthenticationServerStatus.Disabled)
        End If
    End Function

    ''' <summary>
    ''' Asks the server by GET to send a real-time token for the account. Any exception returns
    ''' ServiceNotAvailable, or the code GetReturnCode has already produced, paired with Disabled.
    ''' </summary>
    Public Async Function SendRealTimeTokenOnlineAsync(accountName As String) As Task(Of Tuple(Of Core.RadiusReturnCodes, Core.AuthenticationServerStatus))
        Service.Log.AddHeader2("SendRealTimeTokenOnlineAsync")

        Service.Log.AddText("                         accountName: " & accountName, True)

        Dim returnCode As Core.RadiusReturnCodes = Core.RadiusReturnCodes.ServiceNotAvailable

        Try
            Service.Log.AddText("Getting Authentication Server Manager from Singleton.", True)
            Dim authenticationServerManager As Core.AuthenticationServerManager = Directory.Singleton.Instance().GetAuthenticationServerManager()

            'Build the policy server url.
            Dim uriRelativePathAndQuery As String = "SendRealTimeToken?accountName=" & System.Web.HttpUtility.UrlEncode(accountName)

            ' UrlEncode keeps characters such as "\" and "@" from breaking the query; "CORP\alice"
            ' becomes "SendRealTimeToken?accountName=CORP%5calice".
            Service.Log.AddText($"uriRelativePathAndQuery: {uriRelativePathAndQuery}", True)

            'Get the authentication servers response.
            Dim response As Core.ServerResponse = Await authenticationServerManager.GetDataFromServerAsync(uriRelativePathAndQuery)

            Service.Log.AddText($"Got data from url: {response}", True)

            If response.Success Then
                returnCode = Directory.Common.GetReturnCode(response.ParseResult)
                Service.Log.AddText("returnCode: " & returnCode, True)
            Else
                returnCode = Core.RadiusReturnCodes.ServiceNotAvailable
            End If

            Service.Log.AddLineBlank()
            Return Tuple.Create(returnCode, authenticationServerManager.GetStatusAsync().GetAwaiter().GetResult())
        Catch ex As Exception
            Service.Log.AddText("Exception occurred sending realtime token. " & ex.ToString, True)
            Return Tuple.Create(returnCode, Core.AuthenticationServerStatus.Disabled)
        End Try
    End Function

    ''' <summary>
    ''' Gets the data to create a PIN grid or pinphrase from the online vault. 
    ''' </summary>
    ''' <param name="prod">The identifier of the requested product.</param>
    ''' <param name="accountName"></param>
    ''' <returns></returns>
    Public Async Function GetPinTokenOnlineAsync(prod As Core.ApplicationProviderLibraries, accountName As String) As Task(Of Tuple(Of String, Core.AuthenticationServerStatus))
        Service.Log.AddHeader2("GetPinTokenOnlineAsync")

        Service.Log.AddText("Received Values                 prod: " & prod.ToString, True)
        Service.Log.AddText("                         accountName: " & accountName, True)

        Service.Log.AddText("Getting Authentication Server Manager from Singleton.", True)
        Dim authenticationServerManager As Core.AuthenticationServerManager = Directory.Singleton.Instance().GetAuthenticationServerManager()

        'Create the requestIdentifyer
        Dim requestIdentifyer As String
        ' The path follows this instance's legacy-servers policy value, while
        ' AuthenticateUserOnlineAdPasswordlessAsync reads the flag of the same name from the
        ' manager's policy.
        If Me._desktopLoginAgentPolicy.UseLegacyFenrirexServers Then
            Service.Log.AddText($"Building Legacy URL for product {prod.ToString}", True)
            Select Case prod
                Case Core.ApplicationProviderLibraries.PinGrid
                    requestIdentifyer = "GetPinGridToken.ashx?format=txt"
                Case Core.ApplicationProviderLibraries.PinPass
                    requestIdentifyer = "GetPinPassToken.ashx?"
                Case Core.ApplicationProviderLibraries.PinPhrase
                    requestIdentifyer = "GetPinPhraseToken.ashx?"
                Case Else
                    requestIdentifyer = String.Empty
            End Select
        Else
            Service.Log.AddText($"Building URL for product {prod.ToString}", True)
            Select Case prod
                Case Core.ApplicationProviderLibraries.PinGrid
                    requestIdentifyer = "GetToken.ashx?type=pingrid&format=txt"
                Case Core.ApplicationProviderLibraries.PinPass
                    requestIdentifyer = "GetToken.ashx?type=pinpass"
                Case Core.ApplicationProviderLibraries.PinPhrase
                    requestIdentifyer = "GetToken.ashx?type=pinphrase"
                Case Else
                    requestIdentifyer = String.Empty
            End Select
        End If

        ' The account parameter is always appended with a leading "&". PINgrid on current servers
        ' gives "GetToken.ashx?type=pingrid&format=txt&accountName=..."; legacy PINpass gives
        ' "GetPinPassToken.ashx?&accountName=..."; a product with no case, such as YubiKey, gives
        ' just "&accountName=...".
        Dim uriRelativePathAndQuery As String = $"{requestIdentifyer}&accountName={System.Web.HttpUtility.UrlEncode(accountName)}"

        Service.Log.AddText($"uriRelativePathAndQuery: {uriRelativePathAndQuery}", True)

        'Get the authentication servers response.
        Dim response As Core.ServerResponse = Await authenticationServerManager.GetDataFromServerAsync(uriRelativePathAndQuery)
        ' A failed request yields an empty string with Disabled, without querying the manager's
        ' status; exceptions from the GET are not caught and reach the caller.
        If response.Success Then
            Service.Log.AddText($"Got data from url: {response.ToString}", True)

            Service.Log.AddLineBlank()
            Return Tuple.Create(response.ParseResult(), Await authenticationServerManager.GetStatusAsync())
        Else 'Response failed
            Service.Log.AddLineBlank()
            Service.Log.AddLineBlank()
            Return Tuple.Create("", Core.AuthenticationServerStatus.Disabled)
        End If
    End Function

    ''' <summary>
    ''' Calls the authentication servers UpdatePinGridMIP web service method. If successful the method updates the MIP locally and returns 0 (success).
    ''' </summary>
    ''' <param name="accountAndDomainName"></param>
    ''' <param name="matrixSize"></param>
    ''' <param name="pattern"></param>
    ''' <returns></returns>
    Public Async Function ChangeUserPatternAsync(accountAndDomainName As String, matrixSize As Integer, pattern As String) As Task(Of Tuple(Of Core.ComplexityCheckReturnCodes, Core.AuthenticationServerStatus))
        Dim postValues As New Dictionary(Of String, String)

        Service.Log.AddHeader2("ChangeUserPatternAsync")
        Service.Log.AddText($"                accountAndDomainName: {accountAndDomainName}", True)
        Service.Log.AddText($"                          matrixSize: {matrixSize}", True)
        Service.Log.AddText($"                             pattern: {Logfile.FormatPassword(pattern, "WinDLA")}", True)

        'Replace any spaces in pattern with nothing.
        pattern = pattern.Replace(" ", "")

        ' After spaces are removed, one trailing comma is dropped: "1, 5, 9," becomes "1,5,9". The
        ' cleaned pattern is both posted as MIP and later stored by PinGridUpdateMIPinCache.
        If pattern.EndsWith(",") Then pattern = pattern.Substring(0, pattern.Length - 1)

        Try
            postValues.Add("accountName", accountAndDomainName)
            postValues.Add("gridSize", matrixSize.ToString)
            postValues.Add("MIP", pattern)

            Dim password As String = String.Empty
            Dim dlUser As Directory.DLAUser = Nothing

            'Get global settings
            Service.Log.AddText("Getting global settings", True)
            Dim globalSettings As Directory.DLAGlobalSettings = directory.Singleton.Instance().GetGlobalSettings()
            Service.Log.AddText($"Password Vault Enabled: {globalSettings.PasswordVaultEnabled}", True)
            Service.Log.AddText($"Offline Logons Enabled: {Not Me._desktopLoginAgentPolicy.DisableOfflineLogons}", True)

            ' The password used as the HTTP credential comes from the offline vault when the vault
            ' is enabled and offline logons are allowed, otherwise from the memory cache. These
            ' conditions match where StoreAdPassword keeps the password, so each branch reads the
            ' store that StoreAdPassword wrote under the same settings.
            If globalSettings.PasswordVaultEnabled And Not Me._desktopLoginAgentPolicy.DisableOfflineLogons Then
                'Load the user's current password from the offline password vault
                Service.Log.AddText("Loading User Settings.", True)
                dlUser = New Directory.DLAUser(accountAndDomainName)
                dlUser.Load()
                Service.Log.AddText($"User {accountAndDomainName} loaded.", True)

                Try
                    Service.Log.AddText("Getting AD Password from Offline Vault.", True)
                    ' A failure reading the vault is only logged and the server call still goes
                    ' ahead with an empty password, while the memory-cache branch stops when no
                    ' password is found.
                    password = dlUser.GetADpassword
                    Service.Log.AddText("Using password stored in the Offline Vault.", True)
                Catch ex As Exception
                    Service.Log.AddText($"Error loading user password: {ex.Message}", True)
                End Try
            Else
                'Try to get the password from the memory cache
                Service.Log.AddText("Calling GetPasswordFromMemoryCache", True)
                password = Me.GetPasswordFromMemoryCache(accountAndDomainName)
                If String.IsNullOrEmpty(password) Then
                    Service.Log.AddText("Unable to continue as AD password is not available to authenticate to the WSAPI.", True)
                    Service.Log.AddLineBlank()

                    ' Without a password the server is not called; InvalidOldPassword and Disabled
                    ' are returned.
                    Return Tuple.Create(Core.ComplexityCheckReturnCodes.InvalidOldPassword, Core.AuthenticationServerStatus.Disabled)
                End If
            End If

            Service.Log.AddText($"WsApi password: {Logfile.FormatPassword(password, "WinDLA")}", True)

            'Get the accountName and domainName values

            Dim accountNameAndDomain = GetAccountAndDomainNameValues(accountAndDomainName)
            Dim accountName = accountNameAndDomain.Item1
            Dim domainName = accountNameAndDomain.Item2

            Service.Log.AddText($"accountName: {accountName}", True)
            Service.Log.AddText($"domainName: {domainName}", True)

            Service.Log.AddText("Getting Authentication Server Manager from Singleton.", True)
            Dim authenticationServerManager As Core.AuthenticationServerManager = Directory.Singleton.Instance().GetAuthenticationServerManager()

            'Get the authentication servers response.
            Service.Log.AddText("Calling PostDataToServerAsync()", True)
            ' The full account name goes in the form values, while the split account and domain,
            ' with the password, act as credentials for the server call.
            Dim response As Core.ServerResponse = Await authenticationServerManager.PostDataToServerAsync("PinGridChangeMIP", postValues, accountName, domainName, password)

            Service.Log.AddText($"Got data from url {response}", True)
            Dim complexityCode As Core.ComplexityCheckReturnCodes = Core.ComplexityCheckReturnCodes.ServiceNotAvailable
            If response.Success Then
                complexityCode = Directory.Common.GetComplexityReturnCode(response.ParseResult())

                Service.Log.AddText($"complexityCode: {complexityCode}", True)

                ' The local MIP changes only after the server accepts the new pattern, and only
                ' when offline logons are allowed; the user is loaded here if the vault branch did
                ' not already load it.
                If complexityCode = Core.ComplexityCheckReturnCodes.Succeeded Then
                    If Not Me._desktopLoginAgentPolicy.DisableOfflineLogons Then
                        Service.Log.AddText("Calling PinGridUpdateMIPinCache", True)
                        If dlUser Is Nothing Then
                            Service.Log.AddText("Loading User Settings.", True)
                            dlUser = New Directory.DLAUser(accountAndDomainName)
                            dlUser.Load()
                            Service.Log.AddText($"User {accountAndDomainName} loaded.", True)
                        End If
                        dlUser.PinGridUpdateMIPinCache(matrixSize, pattern)
                    End If
                End If
            Else
                ' A response without Success is reported as InvalidOldPassword rather than
                ' ServiceNotAvailable.
                complexityCode = Core.ComplexityCheckReturnCodes.InvalidOldPassword
            End If
            Service.Log.AddText($"Return Code: {complexityCode}", True)

            Service.Log.AddLineBlank()
            Return Tuple.Create(complexityCode, authenticationServerManager.GetStatusAsync().GetAwaiter().GetResult())
        Catch ex As Exception
            ' Any exception, including one from Load or PinGridUpdateMIPinCache after the server
            ' has accepted the change, returns InvalidOldPassword with Disabled, so a change
            ' accepted by the server can still be reported as a failure.
            Service.Log.AddText($"An unexpected error occurred calling Url. {ex.Message}", True)
            Service.Log.AddLineBlank()
            Return Tuple.Create(Core.ComplexityCheckReturnCodes.InvalidOldPassword, Core.AuthenticationServerStatus.Disabled)
        End Try
    End Function
#End Region

#Region "SetServerOtp"
    ''' <summary>
    ''' With the vault enabled, this returns Succeeded even when the offline store failed inside.
    ''' An exception from SetOnlineVaultAdPassword, such as a missing certificate or a failed post,
    ''' skips both the memory cache and the offline vault and reaches the caller. With the vault disabled,
    ''' the credentials go only to the memory cache and ServiceNotAvailable is returned.
    ''' </summary>
    Public Async Function StoreAdPassword(accountAndDomainName As String, plainTextPassword As String) As Task(Of Core.RadiusReturnCodes)
        Service.Log.AddHeader2("StoreAdPassword")
        Service.Log.AddText("Received Values     accountName: " & accountAndDomainName, True)
        Service.Log.AddText("                       password: " & Logfile.FormatPassword(plainTextPassword, "WinDLA"), True)

        'Get global settings
        Service.Log.AddText("Getting global settings", True)
        Dim globalSettings As Directory.DLAGlobalSettings = Directory.Singleton.Instance().GetGlobalSettings()

        Service.Log.AddText("Password Vault Enabled: " & globalSettings.PasswordVaultEnabled.ToString, True)
        Service.Log.AddText("Disable Offline Logons: " & Me._desktopLoginAgentPolicy.DisableOfflineLogons.ToString, True)

        If globalSettings.PasswordVaultEnabled Then
            Service.Log.AddText("Calling SetOnlineVaultAdPassword.", True)
            ' The online vault is written first, so the offline vault or memory cache below is
            ' only updated once the server has stored the password.
            Await SetOnlineVaultAdPassword(accountAndDomainName, plainTextPassword)
            Service.Log.AddText("Password save to Server Vault complete.", True)

            'Add Credentials to memory cache if offline logons are disabled. 
            If Me._desktopLoginAgentPolicy.DisableOfflineLogons Then
                ' With offline logons disabled the password is kept in this instance's memory
                ' cache, which is where ChangeUserPatternAsync looks for it under the same policy.
                Service.Log.AddText("Calling AddCredentialsToMemoryCache()", True)
                AddCredentialsToMemoryCache(accountAndDomainName, plainTextPassword)
            Else
                Try
                    'Set offline password vault
                    Dim dlUser = New Directory.DLAUser(accountAndDomainName)

                    ' The user is constructed without calling Load before
                    ' SetOfflineVaultAdPassword; any failure here is only logged and the method
                    ' still returns Succeeded.
                    Service.Log.AddText("Calling SetOfflineVaultAdPassword(" & Logfile.FormatPassword(plainTextPassword, "WinDLA") & ")", True)
                    dlUser.SetOfflineVaultAdPassword(plainTextPassword)
                    Service.Log.AddText("AD Password save to Offline Vault complete.", True)
                Catch ex As Exception
                    Service.Log.AddText("Error: " & ex.Message, True)
                End Try
            End If

            Service.Log.AddLineBlank()
            Return Core.RadiusReturnCodes.Succeeded
        Else
            ' Credentials are cached before ServiceNotAvailable is returned, so
            ' ChangeUserPatternAsync can still find the password while the vault is off.
            Service.Log.AddText("Calling AddCredentialsToMemoryCache()", True)
            AddCredentialsToMemoryCache(accountAndDomainName, plainTextPassword)
            Service.Log.AddText("Password Vault NOT Enabled. Returning ServiceNotAvailable.", True)
            Return Core.RadiusReturnCodes.ServiceNotAvailable
        End If
    End Function

    ''' <summary>
    ''' Encrypts the AD password and sends it to the online vault to be stored.
    ''' </summary>
    ''' <param name="accountAndDomainName">The accountName of the account to set the password for.</param>
    ''' <param name="plainTextPassword">The data to base64Encode and encrypt.</param>
    ''' <returns></returns>
    Private Async Function SetOnlineVaultAdPassword(accountAndDomainName As String, plainTextPassword As String) As Task
        ' The server certificate is required even for schema 8 and later, where it is not used to
        ' encrypt here. The account's own password is sent as the HTTP credentials. Errors from
        ' the post are logged and rethrown.
        Service.Log.AddHeader2("SetOnlineVaultAdPassword")
        Service.Log.AddText("Received Values     accountName: " & accountAndDomainName, True)
        Service.Log.AddText("              plainTextPassword: " & Logfile.FormatPassword(plainTextPassword, "WinDLA"), True)
        Service.Log.AddLineBlank()

        Dim getData As New Dictionary(Of String, String)
        Dim cypherTextPassword As String = String.Empty

        'Get global settings
        Service.Log.AddText("Getting global settings", True)
        Dim globalSettings As Directory.DLAGlobalSettings = Directory.Singleton.Instance().GetGlobalSettings

        If String.IsNullOrEmpty(globalSettings.FenrirexServerCertificate) Then
            Service.Log.AddText("DLASettings.OnlineVaultCertificate: {Empty}.", True)
            Service.Log.AddLineBlank()
            Throw New ApplicationException("No Online Vault Certificate is available in Global Settings.")
        End If

        ' Schemas below 8 get the password encrypted with the server certificate under the field
        ' cypherTextPassword; schema 8 and later send it as plainTextPassword. A blank password,
        ' or an encryption error that is only logged, leaves cypherTextPassword empty, and that
        ' empty value is still posted.
        If globalSettings.SchemaVersion < 8 Then
            If String.IsNullOrEmpty(plainTextPassword) Then
                Service.Log.AddText("The supplied password is blank and will not be encrypted.", True)
                cypherTextPassword = String.Empty
            Else
                Try
                    Using certX509 As New AsymmetricCrypto
                        Service.Log.AddText("Loading Online Vault Certificate: " & globalSettings.FenrirexServerCertificate, True)
                        certX509.FromBase64Cert(globalSettings.FenrirexServerCertificate)
                        Service.Log.AddText("Encrypting password", True)
                        cypherTextPassword = certX509.EncryptString(plainTextPassword)
                    End Using
                Catch ex As Exception
                    Service.Log.AddText("Error: " & ex.Message, True)
                End Try
            End If
            Service.Log.AddText("cypherTextPassword: " & cypherTextPassword, True)
            getData.Add("cypherTextPassword", cypherTextPassword)
        Else
            getData.Add("plainTextPassword", plainTextPassword)
        End If

        'Get the accountName and domainName values
        Dim accountNameAndDomain = GetAccountAndDomainNameValues(accountAndDomainName)
        ' The credentials use the split account and domain, while the accountName form field added
        ' below keeps the full name as given.
        Dim httpClientDomainName = accountNameAndDomain.Item2
        Dim httpClientAccountName = accountNameAndDomain.Item1

        Service.Log.AddText("httpClientDomainName: " & httpClientDomainName, True)
        Service.Log.AddText("httpClientAccountName: " & httpClientAccountName, True)

        'Get the Shared GPO settings
        Service.Log.AddText("Getting shared GPO settings from Singleton.", True)

        Service.Log.AddText("Getting GPO Settings and Authentication Server Manager from Singleton.", True)
        Dim authenticationServerManager As Core.AuthenticationServerManager = Directory.Singleton.Instance().GetAuthenticationServerManager()

        'Add the account name to the http post method which will be used to send values to the server.
        getData.Add("accountName", accountAndDomainName)

        'Set the password in the online vault
        Try
            Service.Log.AddText("Calling PostDataToServerAsync()", True)
            Dim response As Core.ServerResponse = Await authenticationServerManager.PostDataToServerAsync("SetOnlineVaultAdPassword", getData, httpClientAccountName, httpClientDomainName, plainTextPassword)

            Service.Log.AddText($"Got data from url: {response}", True)
            Service.Log.AddLineBlank()
            ' A response without Success is turned into an ApplicationException carrying
            ' response.Result, so an unsuccessful reply and a transport failure both reach
            ' StoreAdPassword as exceptions.
            If Not response.Success Then Throw New ApplicationException($"The server did not set the Online Vault password: {response.Result}")
        Catch ex As Exception
            Service.Log.AddText("Error: " & ex.Message, True)
            Throw
        End Try
    End Function

#End Region

End Class
