' Implements the password policy, password change, mobile QR enrolment and logon-display parts of
' the desktop login agent channel interface. Each method reads shared state from the directory
' Singleton instance, such as server status, the server manager, global settings or policy values.
' Most then check that the server is online and that its reported version meets a minimum before
' calling Authenticate or building the answer locally. Async Authenticate calls are waited on with
' GetAwaiter().GetResult(), so the caller blocks for the whole server round trip. Apart from a few
' calls made before their Try blocks, errors in the first four methods are logged, written to the
' Windows event log and returned as Nothing or False. DeterminePasswordLogonDisplayFields has no
' handler, so its exceptions reach the caller.
Imports System.Text
Imports Fenrirex.Core
Imports Fenrirex.WDA
Imports Fenrirex.WDA.Directory

Partial Public Class DesktopLoginAgentChannel
    Implements IFenrirexWinDLA
    

    ''' <summary>
    ''' Has three distinct outcomes that callers must tell apart: Nothing when the workstation is
    ''' offline or an error occurs, an empty dictionary when the server is too old, and the server's
    ''' policy otherwise.
    ''' </summary>
    Public Function GetPasswordPolicy() As Dictionary(Of String, String) Implements IFenrirexWinDLA.GetPasswordPolicy
        Log.AddHeader1("GetPasswordPolicy")

        ' Parsed outside the Try, so a malformed MinimumSupportPsmVersion string throws to the
        ' caller instead of being logged and turned into Nothing.
        Dim minimumVersion As New Version(MinimumSupportPsmVersion)

        Try
            Log.AddText("Getting Authentication Server Status from Singleton.", True, "GetPasswordPolicy")

            Dim currentStatus As AuthenticationServerStatus = Directory.Singleton.Instance.GetAuthenticationServerStatus
            Log.AddText($"{NameOf(currentStatus)}: {currentStatus}", True, "GetPasswordPolicy")

            ' Checked before the server manager is consulted, because an offline workstation has
            ' no server to report a version or policy.
            If currentStatus = AuthenticationServerStatus.Offline Then
                Log.AddText("Workstation is Offline. Returning Nothing.", True, "GetPasswordPolicy")
                Return Nothing
            End If

            Dim authenticationServerManager As AuthenticationServerManager = Directory.Singleton.Instance.GetAuthenticationServerManager()
            ' Comparing Version objects is done component by component, so 10.2 counts as newer
            ' than 9.9, which a string comparison would get wrong. A malformed server version
            ' string throws here and ends in the Catch, giving Nothing.
            Dim sourceVersion As New Version(authenticationServerManager.CurrentFenrirexServerVersion)
            Log.AddText($"Server version is: {sourceVersion}", True, "GetPasswordPolicy")

            If sourceVersion < minimumVersion Then
                Log.AddText($"Server version is less than minimum required. Returning empty policy values.", True, "GetPasswordPolicy")
                ' Logged as a warning rather than an error, because an old server is an expected
                ' state and not a failure.
                EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Server version {sourceVersion} is less than the version required to get password policy.", EventLogEntryType.Warning, 2569)
                Return New Dictionary(Of String, String)
            End If

            ' Exceptions from the awaited task are rethrown here unwrapped and handled by the
            ' Catch below.
            Return Authenticate.GetPasswordPolicySettings().GetAwaiter().GetResult()

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in GetPasswordPolicy. {ex}. Returning Nothing.", True, "GetPasswordPolicy")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in GetPasswordPolicy.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3569)
        End Try

        ' Reached only after the Catch runs; every successful path has already returned.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the outcome of the AD password change only. When that succeeds, the new password is
    ''' also passed to StoreAdPassword, but a failure there is logged as a warning and does not turn
    ''' the result into False.
    ''' </summary>
    Public Function UpdatePassword(accountName As String, oldPassword As String, newPassword As String) As Boolean Implements IFenrirexWinDLA.UpdatePassword
        Log.AddHeader1("UpdatePassword")
        Log.AddText($"Received values       accountName: {accountName}", True, "UpdatePassword")
        ' Passwords go through Logfile.FormatPassword before logging instead of being written as
        ' received.
        Log.AddText($"                      oldPassword   : {Logfile.FormatPassword(oldPassword, "Windows Desktop Agent")}", True, "UpdatePassword")
        Log.AddText($"                      newPassword   : {Logfile.FormatPassword(newPassword, "Windows Desktop Agent")}", True, "UpdatePassword")

        Try
            ' All three inputs must be non-empty, and Nothing and "" are treated alike. These
            ' checks run before any server contact, so bad input never reaches Authenticate.
            If String.IsNullOrEmpty(accountName) Then
                Log.AddText($"{NameOf(accountName)} is empty. Returning false", True, "UpdatePassword")
                Return False
            End If

            If String.IsNullOrEmpty(oldPassword) Then
                Log.AddText($"{NameOf(oldPassword)} is empty. Returning false", True, "UpdatePassword")
                Return False
            End If

            If String.IsNullOrEmpty(newPassword) Then
                Log.AddText($"{NameOf(newPassword)} is empty. Returning false", True, "UpdatePassword")
                Return False
            End If

            ' Normalised after validation, so an empty name is rejected first. The normalised name
            ' is the one used for both the change and the store.
            accountName = Authenticate.CheckModifyForMspUniqueId(accountName)

            Log.AddText("Getting Authentication Server Status from Singleton.", True, "UpdatePassword")
            Dim currentStatus As AuthenticationServerStatus = Directory.Singleton.Instance.GetAuthenticationServerStatus
            Log.AddText($"{NameOf(currentStatus)}: {currentStatus}", True, "UpdatePassword")

            If currentStatus = AuthenticationServerStatus.Offline Then
                Log.AddText("Workstation is Offline. Returning false", True, "UpdatePassword")
                Return False
            End If

            Dim result As Boolean = Authenticate.ChangeADPassword(accountName, oldPassword, newPassword).GetAwaiter().GetResult()

            Log.AddText($"UpdatePassword complete. Return value: {result}", True, "UpdatePassword")
            Log.AddLineBlank()

            If result = True Then
                ' Kept as its own Try so an exception while storing cannot reach the outer Catch
                ' and replace a successful change with False.
                Try
                    Log.AddText("Processing password via StoreAdPassword.", True, "UpdatePassword")
                    Dim storeResult As LogonReturnCodes = Authenticate.StoreAdPassword(accountName, newPassword).GetAwaiter().GetResult()
                    Log.AddText($"UpdatePassword complete. Return value: {storeResult}", True, "UpdatePassword")
                Catch ex As Exception
                    Log.AddText($"An unexpected error occurred storing the AD password. {ex}", True, "UpdatePassword")
                    EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred storing the AD password.{Environment.NewLine}{ex.Message}", EventLogEntryType.Warning, 2570)
                End Try
            End If

            Return result

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in UpdatePassword. {ex}. Returning False.", True, "UpdatePassword")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in UpdatePassword.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3570)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns a two-element array, the enrolment URL and the remote seed it embeds. It returns
    ''' Nothing for any device type other than iOS or Android, for any version other than 1, or on
    ''' error.
    ''' </summary>
    Public Function GetQrCodeUrl(accountAndDomainName As String, deviceType As DeviceTypes, version As Integer) As String() Implements IFenrirexWinDLA.GetQrCodeUrl
        Log.AddHeader1("GetQrCodeUrl")
        Log.AddText($"accountAndDomainName: {accountAndDomainName}", True, "GetQrCodeUrl")
        Log.AddText($"deviceType: {deviceType}", True, "GetQrCodeUrl")
        Log.AddText($"version: {version}", True, "GetQrCodeUrl")

        ' Runs outside the Try, so an exception from this call propagates to the caller.
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        Try
            ' Serves both as the list of accepted device types and as the map to the dt query
            ' value.
            Dim validDeviceTypes As New Dictionary(Of DeviceTypes, String) From {
                    {DeviceTypes.Ios, "ios"},
                    {DeviceTypes.Android, "android"}
                }
            If validDeviceTypes.ContainsKey(deviceType) = False Then
                Log.AddText($"Device type {deviceType} not valid. Returning nothing.", True, "GetQrCodeUrl")
                Return Nothing
            End If

            If version <> 1 Then
                Log.AddText($"Version {version} not valid. Returning nothing.", True, "GetQrCodeUrl")
                Return Nothing
            End If

            Log.AddText($"Getting global settings.", True, "GetQrCodeUrl")
            Dim gs As DLAGlobalSettings = Directory.Singleton.Instance.GetGlobalSettings()

            Log.AddText("Loading DLA user", True, "GetQrCodeUrl")
            Dim dlaUser As New DLAUser(accountAndDomainName)
            dlaUser.Load()
            Log.AddText($"User {dlaUser} loaded", True, "GetQrCodeUrl")

            ' Always true here, since other versions returned above; this block is the only path
            ' that produces a URL.
            If version = 1 Then
                Dim remoteSeed As String = ""

                Dim authenticationServerManager As AuthenticationServerManager = Directory.Singleton.Instance.GetAuthenticationServerManager()
                Dim sourceVersion As New Version(authenticationServerManager.CurrentFenrirexServerVersion)
                Log.AddText($"Server version is: {sourceVersion}", True, "GetQrCodeUrl")
                Dim BiometricSettingsVersion As New Version(MinimumPushVersion)

                ' Servers older than MinimumPushVersion use the user's stored seed, and only when
                ' the user has remote seeds enabled; otherwise the seed stays empty. Newer servers
                ' get a seed from Device.CreateRemoteSeed on every call.
                If sourceVersion < BiometricSettingsVersion Then
                    Log.AddText($"Server version is is using legacy remote seeds", True, "GetQrCodeUrl")

                    If dlaUser.EnableRemoteSeed = True Then
                        remoteSeed = dlaUser.GetUserRemoteSeed()
                    End If
                Else
                    remoteSeed = Fenrirex.Core.Device.CreateRemoteSeed()
                End If


                ' Boolean settings are encoded as "1" or "0"; for example, biometrics on,
                ' copy-paste off and transaction validation on give ub=1&cp=0&ts=1.
                Dim sb As New StringBuilder
                sb.Append($"https://qr.example?v=1&dt={validDeviceTypes(deviceType)}")
                sb.Append($"&ub={If(gs.AppEnableBiometrics, "1", "0")}")
                sb.Append($"&cp={If(gs.AppOtpCopyPaste, "1", "0")}")
                sb.Append($"&ts={If(gs.AppTransactionValidation, "1", "0")}")
                ' Logo parameters appear only when a logo URL is set. Both values are escaped, and
                ' a Nothing description becomes an empty ld value.
                If Not String.IsNullOrEmpty(gs.AppLogoUrl) Then
                    sb.Append($"&lu={Uri.EscapeDataString(gs.AppLogoUrl)}&ld={Uri.EscapeDataString(If(gs.AppLogoDescription, ""))}")
                End If
                sb.Append($"&sg={If(dlaUser.PinGridEnabled(), "1", "0")}")
                sb.Append($"&sp={If(dlaUser.PinPassEnabled(), "1", "0")}")
                ' Appended without escaping; with no seed the URL carries an empty rs= parameter.
                sb.Append($"&rs={remoteSeed}")
                ' Grid size and code length are included only when the matching PIN feature is
                ' enabled for this user.
                If dlaUser.PinGridEnabled() Then
                    sb.Append($"&gs={dlaUser.PinGridMatrixNumberOfSquares}")
                End If
                If dlaUser.PinPassEnabled() Then
                    sb.Append($"&cl={dlaUser.PinPassOTPLength}")
                End If

                ' Colours are sent only when they differ from the defaults, as four GetQrColor
                ' values separated by commas in quadrant order Q1 to Q4.
                If Fenrirex.PinGrid.GridGraphics.IsDefaultColors(gs.PinGridMatrixColourQ1, gs.PinGridMatrixColourQ2, gs.PinGridMatrixColourQ3, gs.PinGridMatrixColourQ4) = False Then
                    sb.Append($"&cc={GetQrColor(gs.PinGridMatrixColourQ1)},{GetQrColor(gs.PinGridMatrixColourQ2)},{GetQrColor(gs.PinGridMatrixColourQ3)},{GetQrColor(gs.PinGridMatrixColourQ4)}")
                End If

                ' The seed is returned beside the URL so the caller holds the same value the URL
                ' carries.
                Return {sb.ToString, remoteSeed}
            End If

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in GetQrCodeUrl. {ex}. Returning Nothing.", True, "GetQrCodeUrl")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in GetQrCodeUrl.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3571)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the OIDC authority from global settings. Any exception, including one from reading
    ''' IdentityServerSettings, is caught and gives Nothing.
    ''' </summary>
    Public Function GetServerAuthority() As String Implements IFenrirexWinDLA.GetServerAuthority
        Log.AddHeader1("GetServerAuthority")

        Try
            Log.AddText($"Getting global settings.", True, "GetServerAuthority")
            Dim gs As DLAGlobalSettings = Directory.Singleton.Instance.GetGlobalSettings()

            Log.AddText($"Returning authority: {gs.IdentityServerSettings.OidcAuthority}.", True, "GetServerAuthority")
            Return gs.IdentityServerSettings.OidcAuthority

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in GetServerAuthority. {ex}. Returning Nothing.", True, "GetServerAuthority")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in GetServerAuthority.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7070)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a flags value from PasswordLogonDisplayFields telling the logon screen what to show,
    ''' where 0 means password features are off. Checks run in a fixed order: policy disable,
    ''' licence, server status, server version, then per-user expiry and reset flags.
    ''' </summary>
    Public Function DeterminePasswordLogonDisplayFields(accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.DeterminePasswordLogonDisplayFields
        Log.AddHeader1("DeterminePasswordLogonDisplayFields")
        Log.AddText("Received values       accountName: " & accountAndDomainName, True, "DeterminePasswordLogonDisplayFields")
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)
        ' Starts at 0, and each check below adds its flag at most once.
        Dim retVal As Integer

        Log.AddText("Getting shared GPO settings from Singleton.", True, "DeterminePasswordLogonDisplayFields")
        Dim gposettings As DesktopLoginAgentPolicy = Directory.Singleton.Instance.GetDesktopLoginAgentPolicyValues()
        Log.AddText($"GPO DisablePSM: {gposettings.DisablePSM}", True, "DeterminePasswordLogonDisplayFields")
        If gposettings.DisablePSM Then
            Log.AddText("PSM is disabled by policy. Return PSM off.", True, "DeterminePasswordLogonDisplayFields")
            Return 0
        End If

        Log.AddText("Getting global settings from Singleton.", True, "DeterminePasswordLogonDisplayFields")
        Dim gs As DLAGlobalSettings = Directory.Singleton.Instance.GetGlobalSettings()
        If gs.PSMLicenceExists = False Then
            Log.AddText("No PSM licence exists. Return PSM off.", True, "DeterminePasswordLogonDisplayFields")
            Return 0
        End If

        Dim minimumLogonVersion As New Version(MinimumPasswordLogonVersion)

        Log.AddText("Checking Authentication Server status", True, "DeterminePasswordLogonDisplayFields")
        Dim currentStatus As AuthenticationServerStatus = Directory.Singleton.Instance.GetAuthenticationServerStatus
        Log.AddText($"{NameOf(currentStatus)}: {currentStatus}", True, "DeterminePasswordLogonDisplayFields")

        ' When offline, Offline is returned alone, and no user, expiry or reset
        ' flags are computed.
        If currentStatus = AuthenticationServerStatus.Offline Then
            retVal += PasswordLogonDisplayFields.Offline
            Log.AddText($"Status is offline. Returning: {retVal}", True, "DeterminePasswordLogonDisplayFields")
            Return retVal
        End If

        Dim authenticationServerManager As AuthenticationServerManager = Directory.Singleton.Instance.GetAuthenticationServerManager()
        Dim sourceVersion As New Version(authenticationServerManager.CurrentFenrirexServerVersion)
        Log.AddText($"Server version is: {sourceVersion}", True, "DeterminePasswordLogonDisplayFields")

        ' retVal is still 0 here, so a server that is too old gives the same result as password
        ' features being disabled.
        If sourceVersion < minimumLogonVersion Then
            Log.AddText($"Server version is less than password logon version. Returning.", True, "DeterminePasswordLogonDisplayFields")
            Return retVal
        End If

        Log.AddText("Loading DLA user", True, "DeterminePasswordLogonDisplayFields")
        Dim dlaUser As New DLAUser(accountAndDomainName)
        dlaUser.Load()
        Log.AddText($"User {dlaUser} loaded", True, "DeterminePasswordLogonDisplayFields")

        ' Account expiry is considered only when the policy sets a positive day threshold.
        If gposettings.NotifyAdAccountExpireDays > 0 Then
            Log.AddText($" NotifyAdAccountExpireDays: {gposettings.NotifyAdAccountExpireDays}", True, "DeterminePasswordLogonDisplayFields")
            Dim userDate As Date = dlaUser.AccountExpiresAD
            Dim currentDate As Date = Date.Now

            ' MinValue and MaxValue are treated as no usable date. Past dates give a negative
            ' daysLeft, which passes the comparison below, so already expired accounts also get
            ' the flag.
            If userDate < Date.MaxValue AndAlso userDate > Date.MinValue AndAlso gposettings.NotifyAdAccountExpireDays > 0 Then
                ' TimeSpan.Days truncates toward zero; for example, 2 days 23 hours gives 2, and
                ' with a threshold of 2 the flag is added.
                Dim daysLeft As Integer = (userDate - currentDate).Days
                Log.AddText($"Found expiry date. Days left: {daysLeft}", True, "DeterminePasswordLogonDisplayFields")
                If daysLeft <= gposettings.NotifyAdAccountExpireDays Then
                    Log.AddText("Adding PasswordLogonDisplayFields.ShowAccountExpiry", True, "DeterminePasswordLogonDisplayFields")
                    retVal += PasswordLogonDisplayFields.ShowAccountExpiry
                End If
            End If
        End If

        If gposettings.NotifyAdPasswordExpireDays > 0 Then
            Log.AddText($"NotifyAdPasswordExpireDays: {gposettings.NotifyAdPasswordExpireDays}", True, "DeterminePasswordLogonDisplayFields")
            Dim userDate As Date = dlaUser.PasswordExpiryDateAD
            Dim currentDate As Date = Date.Now

            ' Only MinValue is excluded here. A MaxValue date yields a very large daysLeft and so
            ' never adds the flag.
            If userDate <> Date.MinValue AndAlso gposettings.NotifyAdPasswordExpireDays > 0 Then
                Dim daysLeft As Integer = (userDate - currentDate).Days
                Log.AddText($"Found expiry date. Days left: {daysLeft}", True, "DeterminePasswordLogonDisplayFields")
                If daysLeft <= gposettings.NotifyAdPasswordExpireDays Then
                    Log.AddText("Adding PasswordLogonDisplayFields.ShowPasswordExpiry", True, "DeterminePasswordLogonDisplayFields")
                    retVal += PasswordLogonDisplayFields.ShowPasswordExpiry
                End If
            End If
        End If

        ' Reset flags do not depend on expiry. Each contact detail present adds its own flag; for
        ' example, a mobile number plus a primary mail address adds both EnablePasswordResetSms
        ' and EnablePasswordResetEmail.
        If String.IsNullOrEmpty(dlaUser.MobileNumber) = False Then
            Log.AddText("Adding flag for EnablePasswordResetSms.", True, "DeterminePasswordLogonDisplayFields")
            retVal += PasswordLogonDisplayFields.EnablePasswordResetSms
        End If

        If String.IsNullOrEmpty(dlaUser.MailAddress) = False Then
            Log.AddText("Adding flag for EnablePasswordResetEmail.", True, "DeterminePasswordLogonDisplayFields")
            retVal += PasswordLogonDisplayFields.EnablePasswordResetEmail
        End If
        If String.IsNullOrEmpty(dlaUser.MailAddress2) = False Then
            Log.AddText("Adding flag for EnablePasswordResetAlternateEmail.", True, "DeterminePasswordLogonDisplayFields")
            retVal += PasswordLogonDisplayFields.EnablePasswordResetAlternateEmail
        End If

        Log.AddText($"DeterminePasswordLogonDisplayFields complete. Return value: {retVal}", True, "DeterminePasswordLogonDisplayFields")
        Log.AddLineBlank()

        Return retVal
    End Function

End Class
