' Answers the desktop login agent's interface calls about what the login UI should show. The calls
' cover pattern-grid colours, a challenge phrase, LAN and service readiness, which login fields
' and links appear, which form buttons appear, and storing an AD password in the online vault.
' Each method reads shared state from Directory.Singleton.Instance: the GPO policy values, the
' global settings and the authentication server status. DLAUser loads per-user data only where a
' decision needs it. DetermineDisplayFields and DetermineFormDisplayFields build their results by
' adding enum values to an Integer, so callers decode the sum. Account names first go through
' Authenticate.CheckModifyForMspUniqueId, so caches and lookups use the adjusted name.
Imports Fenrirex.Core
Imports Fenrirex.WDA.Directory

Partial Public Class DesktopLoginAgentChannel
    Implements IFenrirexWinDLA


#Region " Private Constants "
#End Region

#Region " Private Shared Fields "
#End Region

#Region " Public Methods "

#Region " Grid Values "
    ''' <summary>
    ''' Returns a five-element list whose order is the contract: indexes 0 to 3 are the pin grid
    ''' colours for quadrants Q1 to Q4, and index 4 is the minimum number of squares. A caller
    ''' reading by position breaks if the order of the Add calls changes.
    ''' </summary>
    Public Function GetGridSettings() As List(Of Integer) Implements IFenrirexWinDLA.GetGridSettings
        Log.AddHeader1("GetGridSettings")

        Dim returnValue As New List(Of Integer)

        Log.AddText("Getting global settings", True, "GetGridSettings")
        Dim globalSettings As DLAGlobalSettings = Directory.Singleton.Instance.GetGlobalSettings

        Log.AddText("PinGridMatrixColourQ1 :" & globalSettings.PinGridMatrixColourQ1.ToString, True, "GetGridSettings")
        Log.AddText("PinGridMatrixColourQ2 :" & globalSettings.PinGridMatrixColourQ2.ToString, True, "GetGridSettings")
        Log.AddText("PinGridMatrixColourQ3 :" & globalSettings.PinGridMatrixColourQ3.ToString, True, "GetGridSettings")
        Log.AddText("PinGridMatrixColourQ4 :" & globalSettings.PinGridMatrixColourQ4.ToString, True, "GetGridSettings")
        returnValue.Add(globalSettings.PinGridMatrixColourQ1)
        returnValue.Add(globalSettings.PinGridMatrixColourQ2)
        returnValue.Add(globalSettings.PinGridMatrixColourQ3)
        returnValue.Add(globalSettings.PinGridMatrixColourQ4)

        ' The square count goes after the four colours, at index 4, so the colour indexes stay 0
        ' to 3.
        returnValue.Add(globalSettings.PinGridMatrixMinNumberOfSquares)

        Log.AddText("Returning colours", True, "GetGridSettings")
        Log.AddLineBlank()

        Return returnValue
    End Function
#End Region


#Region " GeneratePhrase "
    ''' <summary>
    ''' Generates a challenge phrase for the DLA UI to display.
    ''' If there is a problem with the call or an error occurs an empty
    ''' string is returned.
    ''' </summary>
    Public Function GeneratePhrase(accountAndDomainName As String) As String Implements IFenrirexWinDLA.GeneratePhrase
        ' Empty input returns String.Empty before any lookup. Otherwise the phrase comes from the
        ' quick cache, or it is generated and cached, and an empty result is also logged and
        ' written to the event log.
        Log.AddHeader1("GeneratePhrase")
        Log.AddText("Received values         accountName: " & accountAndDomainName, True, "GeneratePhrase")

        If String.IsNullOrEmpty(accountAndDomainName) Then
            Log.AddText("accountName not specified. Returning empty string.", True, "GeneratePhrase")
            Log.AddLineBlank()
            Return String.Empty
        End If

        ' The name is adjusted before the cache lookup, so cache keys and phrase generation both
        ' use the same adjusted form.
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        ' A cached empty phrase counts as a miss, so a failed generation is retried on the next
        ' call rather than served from the cache.
        Dim phrase As String = GetQuickCacheData(_quickCachePhrase, accountAndDomainName)
        If String.IsNullOrEmpty(phrase) Then
            phrase = Authenticate.GeneratePhrase(accountAndDomainName)
            AddQuickCacheEntry(_quickCachePhrase, accountAndDomainName, phrase)
        End If

        Log.AddText($"phrase: {phrase}", True, "GeneratePhrase")

        ' An empty phrase is still returned to the caller; the only extra effect is the Error
        ' event with id 3897.
        If String.IsNullOrEmpty(phrase) Then
            Log.AddText("Unable to generate a PINphrase logon challenge as the required user information is not available.", True, "GeneratePhrase")
            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "Unable to generate a PINphrase logon challenge as the required user information is not available.", EventLogEntryType.Error, 3897)
        End If

        Log.AddText("Returning Phrase", True, "GeneratePhrase")
        Log.AddLineBlank()
        Return phrase
    End Function
#End Region

#Region " WorkstationOnLan : Checks if agent is on LAN "
    ''' <summary>
    ''' Checks if this is the Workstation is Live on the Lan
    ''' </summary>
    Public Function WorkstationOnLan() As Boolean Implements IFenrirexWinDLA.WorkstationOnLan
        ' True only when the server status equals AuthenticationServerStatus.Online; every other
        ' status, and any exception while reading it, gives False.
        Log.AddHeader1("WorkstationOnLan")

        Try

            Dim currentStatus As AuthenticationServerStatus = Directory.Singleton.Instance.GetAuthenticationServerStatus
            Log.AddText($"currentStatus: {currentStatus}", True, "WorkstationOnLan")

            Dim returnValue As Boolean = currentStatus = AuthenticationServerStatus.Online
            Log.AddText($"Returning: {returnValue}", True, "WorkstationOnLan")
            Log.AddLineBlank()

            Return returnValue

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred. {ex}. Returning 0.", True, "WorkstationOnLan")
            ' The event log entry carries only ex.Message, while the log file above gets the full
            ' exception text.
            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 4401)
            Log.AddLineBlank()
            Return False
        End Try
    End Function
#End Region
    

#Region " Service Operational: Checks if Global Settings has been configured yet "
    ''' <summary>
    ''' Checks if the service is operational
    ''' </summary>
    ''' <returns>1 if the server is fully Operational, 2 if it is not operational.</returns>
    Public Function ServiceOperational() As Integer Implements IFenrirexWinDLA.ServiceOperational
        ' Maps the presence of global settings to an Integer rather than a Boolean: 1 when
        ' HasGlobalSettings is true, 2 otherwise.
        Log.AddHeader1("ServiceOperational")

        Log.AddText("checking if global settings have been created yet...", True, "ServiceOperational")
        Dim DLASettingsLoaded As Boolean = Directory.Singleton.Instance.HasGlobalSettings

        Log.AddText("DLASettings Loaded: " & DLASettingsLoaded.ToString, True, "ServiceOperational")
        Dim reviewProduction As Integer
        If DLASettingsLoaded Then
            reviewProduction = 1
        Else
            reviewProduction = 2
        End If

        Log.AddText("Returning ServiceOperational: " & reviewProduction, True, "ServiceOperational")
        Log.AddLineBlank()

        Return reviewProduction
    End Function
#End Region

#Region " DetermineDisplayFields: Determines which login fields and links are displayed "
    ''' <summary>
    ''' Determines which fields and links on the login form must be displayed.
    ''' </summary>
    Public Function DetermineDisplayFields(accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.DetermineDisplayFields
        ' returnValue starts at 0 and gathers DisplayFields values by addition. Returning 0 means
        ' MFA is off.
        Dim returnValue As Integer
        ' currentStatus is read from the server only when DisableWDAOnLAN,
        ' DisableOfflineDevicelessOtpAuth or EnableSendMeAToken is set. Each later test of
        ' currentStatus is paired with the same policy flag, so the unread default value is never
        ' the deciding factor.
        Dim currentStatus As AuthenticationServerStatus

        Log.AddHeader1("DetermineDisplayFields")
        Log.AddText("Received values       accountName: " & accountAndDomainName, True, "DetermineDisplayFields")
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)
        ' dlaUser is loaded lazily and shared by the expiry and non-OTP branches, so Load runs at
        ' most once on this thread per call.
        Dim dlaUser As DLAUser = Nothing

        Log.AddText("Getting shared GPO settings from Singleton.", True, "DetermineDisplayFields")
        Dim gpoPolicy As DesktopLoginAgentPolicy = Directory.Singleton.Instance.GetDesktopLoginAgentPolicyValues
        Log.AddText($"GPO DisableMFA: {gpoPolicy.DisableMFA}", True, "DetermineDisplayFields")
        Log.AddText($"GPO DisableWDAOnLAN: {gpoPolicy.DisableWDAOnLAN}", True, "DetermineDisplayFields")
        Log.AddText($"GPO DisableOfflineDevicelessOtpAuth: {gpoPolicy.DisableOfflineDevicelessOtpAuth}", True, "DetermineDisplayFields")
        Log.AddText($"GPO EnableSendMeAToken: {gpoPolicy.EnableSendMeAToken}", True, "DetermineDisplayFields")
        Log.AddText($"GPO AllowUsernameAndPasswordNonOTP: {gpoPolicy.AllowUsernameAndPasswordNonOTP}", True, "DetermineDisplayFields")
        Log.AddText($"GPO AllowLocalSAMAccounts: {gpoPolicy.AllowLocalSAMAccounts}", True, "DetermineDisplayFields")

        ' Policy is checked before the licence. Either one returns 0 before the server status is
        ' read or any user is loaded.
        If gpoPolicy.DisableMFA Then
            Log.AddText("MFA is disabled by policy. Return MFA off.", True, "DetermineDisplayFields")
            Return 0
        End If

        Log.AddText("Getting global settings from Singleton.", True, "DetermineDisplayFields")
        If Not Directory.Singleton.Instance.GetGlobalSettings.MFALicenceExists Then
            Log.AddText("No MFA licence exists. Return MFA off.", True, "DetermineDisplayFields")
            Return 0
        End If

        If gpoPolicy.DisableWDAOnLAN OrElse gpoPolicy.DisableOfflineDevicelessOtpAuth OrElse gpoPolicy.EnableSendMeAToken Then
            Log.AddText("Checking Authentication Server status", True, "DetermineDisplayFields")
            currentStatus = Directory.Singleton.Instance.GetAuthenticationServerStatus
            Log.AddText($"currentStatus: {currentStatus}", True, "DetermineDisplayFields")
        End If

        ' With local SAM accounts allowed, a local account gets ADPassword alone. This return
        ' comes before the expiry checks, so no expiry flags are added for such users.
        If gpoPolicy.AllowLocalSAMAccounts Then
            Log.AddText("AllowLocalSAMAccounts is enabled so check to see if the user is a Local User account.", True, "DetermineDisplayFields")
            If Authenticate.IsLocalSAMAccount(accountAndDomainName) Then
                Log.AddText("User is a Local user account so allow user to login using Password only. Return ADPAssword.", True, "DetermineDisplayFields")
                Return DisplayFields.ADPassword
            End If
        End If

        If gpoPolicy.NotifyAdAccountExpireDays > 0 Then
            Log.AddText($"NotifyAdAccountExpireDays: {gpoPolicy.NotifyAdAccountExpireDays}", True, "DetermineDisplayFields")
            If dlaUser Is Nothing Then
                Log.AddText("Loading DLA user in NotifyAdAccountExpireDays", True, "DetermineDisplayFields")
                dlaUser = New DLAUser(accountAndDomainName)
                dlaUser.Load()
                Log.AddText($"User {dlaUser} loaded", True, "DetermineDisplayFields")
            End If
            ' The account expiry date counts only when it lies strictly between DateTime.MinValue
            ' and DateTime.MaxValue, which excludes both of those values.
            Dim accountExpires As DateTime = dlaUser.AccountExpiresAD
            Dim currentDate As DateTime = DateTime.Now
            If accountExpires < DateTime.MaxValue AndAlso accountExpires > DateTime.MinValue AndAlso gpoPolicy.NotifyAdAccountExpireDays > 0 Then
                ' TimeSpan.Days truncates toward zero. For example, 3.8 days left gives 3, and
                ' with NotifyAdAccountExpireDays = 5 the flag is added because 3 <= 5. An account
                ' that expired 2 days ago gives -2, which also passes.
                Dim daysLeft As Integer = (accountExpires - currentDate).Days
                Log.AddText($"Found account expiry date. Days left: {daysLeft}", True, "DetermineDisplayFields")
                If daysLeft <= gpoPolicy.NotifyAdAccountExpireDays Then
                    Log.AddText("Adding DisplayFields.ShowAccountExpiry", True, "DetermineDisplayFields")
                    returnValue += DisplayFields.ShowAccountExpiry
                End If
            End If
        End If

        If gpoPolicy.NotifyAdPasswordExpireDays > 0 Then
            Log.AddText($"NotifyAdPasswordExpireDays: {gpoPolicy.NotifyAdPasswordExpireDays}", True, "DetermineDisplayFields")
            If dlaUser Is Nothing Then
                Log.AddText("Loading DLA user in NotifyAdPasswordExpireDays", True, "DetermineDisplayFields")
                dlaUser = New DLAUser(accountAndDomainName)
                dlaUser.Load()
                Log.AddText($"User {dlaUser} loaded", True, "DetermineDisplayFields")
            End If
            ' Unlike the account check, only DateTime.MinValue is excluded here, so a MaxValue
            ' expiry gives a very large daysLeft and never passes the threshold.
            Dim passwordExpires As DateTime = dlaUser.PasswordExpiryDateAD
            Dim currentDate As DateTime = DateTime.Now
            If passwordExpires <> DateTime.MinValue AndAlso gpoPolicy.NotifyAdPasswordExpireDays > 0 Then
                ' Same truncation as for the account: passwordExpires 10.2 days away gives
                ' daysLeft 10. With NotifyAdPasswordExpireDays = 14 ShowPasswordExpiry is added,
                ' and with 7 it is not.
                Dim daysLeft As Integer = (passwordExpires - currentDate).Days
                Log.AddText($"Found password expiry date. Days left: {daysLeft}", True, "DetermineDisplayFields")
                If daysLeft <= gpoPolicy.NotifyAdPasswordExpireDays Then
                    Log.AddText("Adding DisplayFields.ShowPasswordExpiry", True, "DetermineDisplayFields")
                    returnValue += DisplayFields.ShowPasswordExpiry
                End If
            End If
        End If

        ' The local SAM test is repeated here because this branch is also reached when
        ' AllowLocalSAMAccounts is off; local accounts never take this non-OTP shortcut.
        If gpoPolicy.AllowUsernameAndPasswordNonOTP AndAlso Not Authenticate.IsLocalSAMAccount(accountAndDomainName) Then
            Try
                If dlaUser Is Nothing Then
                    Log.AddText("Loading DLA user in AllowUsernameAndPasswordNonOTP", True, "DetermineDisplayFields")
                    dlaUser = New DLAUser(accountAndDomainName)
                    dlaUser.Load()
                    Log.AddText($"User {dlaUser} loaded", True, "DetermineDisplayFields")
                    Log.AddText($"User APL {dlaUser.APL}", True, "DetermineDisplayFields")
                End If
                ' A user with no application provider library is treated as a non-MFA user and
                ' gets ADPassword alone. This return discards any expiry flags already summed into
                ' returnValue.
                If dlaUser.APL = ApplicationProviderLibraries.None Then
                    Log.AddText("AllowUsernameAndPasswordNonOTP is enabled and User is NOT an MFA user, allow AD password login. Return ADPAssword", True, "DetermineDisplayFields")
                    Return DisplayFields.ADPassword
                End If
            Catch ex As Exception
                Log.AddText($"Error: {ex}", True, "DetermineDisplayFields")
            End Try
        End If

        ' When the agent is disabled on the LAN and the server is Online, the result is ADPassword
        ' alone, again dropping any expiry flags gathered earlier.
        If gpoPolicy.DisableWDAOnLAN AndAlso currentStatus = AuthenticationServerStatus.Online Then
            Log.AddText("DisableWDAOnLAN is true and AuthenticationServerStatus is Online. Turning DLA Components off.", True, "DetermineDisplayFields")
            If dlaUser Is Nothing Then
                Try
                    ' The user load is started on a background task and not awaited. The method
                    ' returns before it finishes, and its result is not read in this call.
                    Task.Run(Sub()
                                 dlaUser = New DLAUser(accountAndDomainName)
                                 dlaUser.Load()
                             End Sub)
                Catch ex As Exception
                    Log.AddText($"Error: {ex}", True, "DetermineDisplayFields")
                End Try
            End If
            Log.AddText($"DetermineDisplayFields complete. Return value: {DisplayFields.ADPassword}", True, "DetermineDisplayFields")
            Log.AddLineBlank()
            Return DisplayFields.ADPassword
        End If

        Log.AddText("WorkstationOnLan is false or DisableWDAOnLAN is false. Turning Fenrirex DLA on.", True, "DetermineDisplayFields")
        ' From here OTC is always included, and the remaining checks add links and the AD password
        ' field on top of it.
        returnValue += DisplayFields.OTC

        Log.AddText($"GPO DevicelessOtpAuthProvider: {gpoPolicy.DevicelessOtpAuthProvider}", True, "DetermineDisplayFields")
        ' A provider value above 0 turns on the device-less OTP link. It is left out only when
        ' offline use is disabled by policy and the server status is Offline.
        If gpoPolicy.DevicelessOtpAuthProvider > 0 Then
            Log.AddText("Device-less OTP authentication is enabled. Determining whether or not we display the link.", True, "DetermineDisplayFields")
            If gpoPolicy.DisableOfflineDevicelessOtpAuth AndAlso currentStatus = AuthenticationServerStatus.Offline Then
                Log.AddText("DisableOfflineDevicelessOtpAuth is true and Workstation is offline. Disable Device-less OTP authentication link.", True, "DetermineDisplayFields")
            Else
                Log.AddText("Enable Device-less OTP authentication link.", True, "DetermineDisplayFields")
                returnValue += DisplayFields.DevicelessOtpLink
            End If
        End If

        ' The send-a-token link needs the policy and any status other than Offline. An Online
        ' status is not required.
        If gpoPolicy.EnableSendMeAToken AndAlso currentStatus <> AuthenticationServerStatus.Offline Then
            Log.AddText("Enable Send me a Token Link", True, "DetermineDisplayFields")
            returnValue += DisplayFields.SendMeATokenLink
        End If

        Log.AddText($"GPO EnableAdPasswordless: {gpoPolicy.EnableAdPasswordless}", True, "DetermineDisplayFields")
        ' The AD password field is left out only when passwordless is enabled, the offline vault
        ' certificate exists, and the vault holds the user's password or no specific user is
        ' named. In every other case ADPassword is added.
        If gpoPolicy.EnableAdPasswordless Then
            Dim offlineVaultCertExists As Boolean = Directory.Common.OfflineVaultCertExists()
            Log.AddText($"OfflineVaultCertExists: {offlineVaultCertExists}", True, "DetermineDisplayFields")
            If offlineVaultCertExists Then
                Log.AddText("Check to see if the accountExists and that the user has a saved password.", True, "DetermineDisplayFields")
                ' An empty name, or one containing "Other user", has no account to look up, so the
                ' vault is assumed to hold a password and the field stays hidden.
                If String.IsNullOrEmpty(accountAndDomainName) OrElse accountAndDomainName.Contains("Other user") Then
                    Log.AddText("Accountname is empty. Assuming there is a password in the vault for the unknown user.", True, "DetermineDisplayFields")
                ElseIf AdPasswordExistsInVault(accountAndDomainName) Then
                    Log.AddText("A password is in the vault for the user.", True, "DetermineDisplayFields")
                Else
                    Log.AddText("A password was not found in the vault for the user. Showing the AD Password field.", True, "DetermineDisplayFields")
                    returnValue += DisplayFields.ADPassword
                End If
            Else
                Log.AddText("offlineVaultCertExists is false. Display AD Password field.", True, "DetermineDisplayFields")
                returnValue += DisplayFields.ADPassword
            End If
        Else
            Log.AddText("EnableAdPasswordless is false. Display AD Password field.", True, "DetermineDisplayFields")
            returnValue += DisplayFields.ADPassword
        End If

        Log.AddText($"DetermineDisplayFields complete. Return value: {returnValue}", True, "DetermineDisplayFields")
        Log.AddLineBlank()

        Return returnValue
    End Function
#End Region

#Region " DetermineFormDisplayFields: Determines Which Login buttons are displayed "
    ''' <summary>
    ''' Determines which fields on the initial login form must be displayed. 
    ''' </summary>
    Public Function DetermineFormDisplayFields(accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.DetermineFormDisplayFields
        ' Same policy-then-licence gate as DetermineDisplayFields, returning 0 for MFA off. The
        ' result here is a sum of FormDisplayFields values describing form buttons.
        Log.AddHeader1("DetermineFormDisplayFields")
        Log.AddText("Received values       accountName: " & accountAndDomainName, True, "DetermineFormDisplayFields")
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        Log.AddText("Getting shared GPO settings from Singleton.", True, "DetermineFormDisplayFields")

        Dim gpoPolicy As DesktopLoginAgentPolicy = Directory.Singleton.Instance.GetDesktopLoginAgentPolicyValues
        Log.AddText($"GPO DisableMFA: {gpoPolicy.DisableMFA}", True, "DetermineFormDisplayFields")

        If gpoPolicy.DisableMFA Then
            Log.AddText("MFA is disabled by policy. Return MFA off.", True, "DetermineFormDisplayFields")
            Return 0
        End If

        Log.AddText("Getting global settings from Singleton.", True, "DetermineFormDisplayFields")
        Dim globalSettings As DLAGlobalSettings = Directory.Singleton.Instance.GetGlobalSettings
        If Not globalSettings.MFALicenceExists Then
            Log.AddText("No MFA licence exists. Return MFA off.", True, "DetermineFormDisplayFields")
            Return 0
        End If

        Log.AddText("Checking Authentication Server status", True, "DetermineFormDisplayFields")
        Dim currentStatus As AuthenticationServerStatus = Directory.Singleton.Instance.GetAuthenticationServerStatus
        Log.AddText($"currentStatus: {currentStatus}", True, "DetermineFormDisplayFields")

        Dim returnValue As Integer
        ' Offline returns the Offline value alone, without checking the server version or loading
        ' the user.
        If currentStatus = AuthenticationServerStatus.Offline Then
            returnValue += FormDisplayFields.Offline
            Log.AddText($"Status is offline. Returning: {returnValue}", True, "DetermineFormDisplayFields")
            Return returnValue
        End If

        Dim serverManager As AuthenticationServerManager = Directory.Singleton.Instance.GetAuthenticationServerManager
        ' The server version string is parsed with System.Version. Nothing in this method catches
        ' a parse failure, so an unparsable version ends the call with an exception.
        Dim currentServerVersion As Version = New Version(serverManager.CurrentFenrirexServerVersion)
        Log.AddText($"Server version is: {currentServerVersion}", True, "DetermineFormDisplayFields")

        Log.AddText($"SspAllowTokenDeviceChange is : {globalSettings.SspAllowTokenDeviceChange}", True, "DetermineFormDisplayFields")
        ' Device buttons depend on both the global setting and the server version. Version
        ' comparison goes component by component; for example, a server at 3.5 against minimums of
        ' 3.2 (show) and 3.6 (modify) adds ShowDevice only.
        If globalSettings.SspAllowTokenDeviceChange Then
            Dim requiredShowVersion As New Version(MinimumShowDeviceVersion)
            Dim requiredModifyVersion As New Version(MinimumModifyDeviceVersion)
            Dim requiredOathVersion As New Version(MinimumOathVersion)
            If currentServerVersion >= requiredShowVersion Then
                Log.AddText("Version is greater than show device version. Including FormDisplayFields.ShowDevice", True, "DetermineFormDisplayFields")
                returnValue += FormDisplayFields.ShowDevice
            End If
            If currentServerVersion >= requiredModifyVersion Then
                ' ModifyDevice and AddDevice share one version threshold, so they are always added
                ' together.
                Log.AddText("Version is greater than modify device version. Including FormDisplayFields.ModifyDevice and AddDevice", True, "DetermineFormDisplayFields")
                returnValue += FormDisplayFields.ModifyDevice
                returnValue += FormDisplayFields.AddDevice
            End If
            If currentServerVersion >= requiredOathVersion Then
                Log.AddText("Version is greater than oath support version. Including FormDisplayFields.OathSupport", True, "DetermineFormDisplayFields")
                returnValue += FormDisplayFields.OathSupport
            End If

        End If

        ' Online pairing needs only a non-empty cloud connection point and does not depend on
        ' SspAllowTokenDeviceChange.
        If Not String.IsNullOrEmpty(globalSettings.CloudConnectionPoint) Then
            returnValue += FormDisplayFields.OnlinePairing
        End If

        Log.AddText("Loading DLA user", True, "DetermineFormDisplayFields")
        ' The user is loaded unconditionally here, unlike the lazy load in DetermineDisplayFields,
        ' because all three set-PIN and pattern flags need user data.
        Dim dlaUser As New DLAUser(accountAndDomainName)
        dlaUser.Load()
        Log.AddText($"User {dlaUser} loaded", True, "DetermineFormDisplayFields")

        If dlaUser.PinGridEnabled Then returnValue += FormDisplayFields.SetPattern

        ' The OTC PIN button appears only when PIN+Pass is on and the PIN is separate from the AD
        ' password. When the PIN is the AD password, there is nothing separate to set.
        If dlaUser.PinPassEnabled AndAlso Not dlaUser.PinPassPinIsAdPassword Then
            returnValue += FormDisplayFields.SetOtcPin
        End If ' PIN+Pass is enabled

        ' Same rule for YubiKey OTP: the PIN button is added only when the YubiKey PIN is not the
        ' AD password.
        If dlaUser.YubiKeyOtpEnabled AndAlso Not dlaUser.YubiKeyOtpPinIsAdPassword Then
            returnValue += FormDisplayFields.SetYubiKeyOtpPin
        End If ' Yubikey OTP+PIN+Pass is enabled

        Log.AddText($"DetermineFormDisplayFields complete. Return value: {returnValue}", True, "DetermineFormDisplayFields")
        Log.AddLineBlank()

        Return returnValue
    End Function
#End Region

#Region " SaveVaultAdPassword "
    ''' <summary>
    ''' Returns an AuthenticationResponse as an Integer: Succeeded after storing,
    ''' FailServerUnavailable for empty input or an Offline server, and FailInvalidAccount for any
    ''' exception.
    ''' </summary>
    Public Function SaveVaultAdPassword(accountAndDomainName As String, password As String) As Integer Implements IFenrirexWinDLA.SaveVaultAdPassword
        Log.AddHeader1("SaveVaultAdPassword")
        Log.AddText("Received Values     accountName: " & accountAndDomainName, True, "SaveVaultAdPassword")
        Log.AddText("                       password: " & Logfile.FormatPassword(password, "Windows Desktop Agent"), True, "SaveVaultAdPassword")

        ' Or evaluates both sides, which is harmless here because String.IsNullOrEmpty accepts
        ' Nothing.
        If String.IsNullOrEmpty(accountAndDomainName) Or String.IsNullOrEmpty(password) Then
            Log.AddText("Unabled to save new password to the Online Vault when Offline. Returning ServerUnavailable", True, "SaveVaultAdPassword")
            Log.AddLineBlank()
            Return AuthenticationResponse.FailServerUnavailable
        End If

        ' The name is adjusted only after the empty check, so the adjustment never receives an
        ' empty name.
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)
        Try


            Log.AddText("Getting Authentication Server Status from Singleton.", True, "SaveVaultAdPassword")

            Dim currentStatus As AuthenticationServerStatus = Directory.Singleton.Instance.GetAuthenticationServerStatus
            Log.AddText($"currentStatus: {currentStatus}", True, "SaveVaultAdPassword")

            ' Only Offline is refused here. Any other status goes on to the store attempt.
            If currentStatus = AuthenticationServerStatus.Offline Then
                Log.AddLineBlank()
                Return AuthenticationResponse.FailServerUnavailable
            End If

            Log.AddText("Running StoreAdPassword", True, "SaveVaultAdPassword")
            ' GetAwaiter().GetResult() blocks until the asynchronous store completes and rethrows
            ' its original exception, which the Catch below turns into FailInvalidAccount.
            Authenticate.StoreAdPassword(accountAndDomainName, password).GetAwaiter.GetResult()

            Log.AddText("Returning Succeeded", True, "SaveVaultAdPassword")
            Log.AddLineBlank()
            Return AuthenticationResponse.Succeeded

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred saving AD password for the account {accountAndDomainName}: {ex}", True, "SaveVaultAdPassword")
            Log.AddText("Returning InvalidAccount", True, "SaveVaultAdPassword")
            Log.AddLineBlank()
            Return AuthenticationResponse.FailInvalidAccount
        End Try

    End Function

#End Region

#End Region

End Class
