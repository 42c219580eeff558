' Decides which fields the logon tiles show for push and browser (OIDC) sign-in, and passes OATH
' URL, pairing-key and device-pairing requests to the Authenticate layer. Both Determine methods
' build an Integer bit mask by addition: 0 means MFA off, a bare 128 means AD password only, and
' any path past the early exits carries 256 plus bits 1, 2, 4, 8, 16, 32, 64 and 128 from the
' server status, expiry, reset-contact, cache and vault checks. Policy, licence, server status and
' server manager all come from the shared Singleton. The three pairing-side methods return Nothing
' when the server is Offline. Otherwise they block on async Authenticate calls, and an exception
' ends in a null or empty result plus an Event Log error.
Imports Fenrirex.Core
Imports Fenrirex.WDA.Directory
Imports Singleton = Fenrirex.WDA.Directory.Singleton

Partial Public Class DesktopLoginAgentChannel
    Implements IFenrirexWinDLA

    ''' <summary>
    ''' The result is a sum of distinct powers of two, and each check adds at most one bit, so
    ''' callers can treat it as flags. The 128 bit is added in three branches that exclude one
    ''' another. Early exits return 0 or a bare 128 without the 256 bit. Example: a push user who is
    ''' online and cached, whose vault holds a password, and who has a mobile number and mail gets
    ''' 256 + 64 + 8 + 16 = 344.
    ''' </summary>
    Public Function DeterminePushLogonDisplayFields(accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.DeterminePushLogonDisplayFields

        Log.AddHeader1("DeterminePushLogonDisplayFields")
        Log.AddText("Received values       accountName: " & accountAndDomainName, True)

        ' The raw name is logged before this rewrite. Every check below, including the vault and
        ' directory lookups, uses the rewritten value.
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        Log.AddText("Getting shared GPO settings from Singleton.", True)

        ' Policy values are fetched from the shared Singleton on each call rather than held in a
        ' field of this class.
        Dim sharedGPOSettings As DesktopLoginAgentPolicy = Singleton.Instance().GetDesktopLoginAgentPolicyValues()
        Log.AddText(String.Format("GPO DisableMFA: {0}", sharedGPOSettings.DisableMFA), True)

        ' The early exits run in a fixed order of precedence. Policy-off and no-licence both
        ' return 0 before any directory or server lookup is made.
        If sharedGPOSettings.DisableMFA Then
            Log.AddText("MFA is disabled by policy. Return MFA off.", True)
            Return 0
        Else
            Log.AddText("Getting global settings from Singleton.", True)
        End If

        ' The licence is checked after the policy, so a policy that disables MFA returns 0 without
        ' touching global settings.
        If Not Singleton.Instance().GetGlobalSettings().MFALicenceExists Then
            Log.AddText("No MFA licence exists. Return MFA off.", True)
            Return 0
        End If

        'Check IsLocalSAMAccount - Allow.
        If sharedGPOSettings.AllowLocalSAMAccounts Then
            Log.AddText("AllowLocalSAMAccounts is enabled so check to see if the user is a Local User account.", True)
            If Authenticate.IsLocalSAMAccount(accountAndDomainName) Then
                Log.AddText("User is a Local user account so allow user to login using Password only. Return ADPAssword.", True)
                Return 128
            End If
        End If

        ' The status captured here only gates the DisableWDAOnLAN branch. It is read again before
        ' the offline bit is set.
        Dim currentAuthenticationServerStatus As AuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus()

        ' Shared by the branches below so that a user loaded once is reused instead of being
        ' fetched from the directory again.
        Dim directoryDLAUser As DLAUser = Nothing

        Log.AddText(String.Format("Checking AllowUsernameAndPasswordNonOTP: {0} and IsLocalSAMAccount.", sharedGPOSettings.AllowUsernameAndPasswordNonOTP), True)

        'Special config to allow a user to login with username and password if they exist in AD but have not yet been provisioned
        If sharedGPOSettings.AllowUsernameAndPasswordNonOTP = True AndAlso Authenticate.IsLocalSAMAccount(accountAndDomainName) = False Then
            Try
                If directoryDLAUser Is Nothing Then
                    Log.AddText("Loading DLA user in AllowUsernameAndPasswordNonOTP", True)
                    ' If Load throws here, the variable stays assigned. The device check below
                    ' then skips its own load, and the cache step reloads only when Loaded is
                    ' false.
                    directoryDLAUser = New DLAUser(accountAndDomainName)
                    directoryDLAUser.Load()

                    Log.AddText(String.Format("User {0} loaded", directoryDLAUser.ToString()), True)
                    Log.AddText(String.Format("User APL {0}", directoryDLAUser.APL), True)
                End If

                If directoryDLAUser.APL = 0 Then
                    Log.AddText("AllowUsernameAndPasswordNonOTP is enabled and User is NOT an MFA user, allow AD password login. Return ADPAssword", True)
                    Return 128
                End If
            Catch ex As Exception
                Log.AddText(String.Format("Error loading user with AllowUsernameAndPasswordNonOTP :  {0}", ex), True)
            End Try
        End If
        'End Special config to allow a user to login with username and password if user exists in AD but not provisioned

        'Special config to allow the user to use WDA when connected to a VPN. Disconnect the WDA and set the client to 'Authenticating (Online)'.
        If sharedGPOSettings.DisableWDAOnLAN = True AndAlso currentAuthenticationServerStatus = AuthenticationServerStatus.Online Then
            Log.AddText("DisableWDAOnLAN is true and AuthenticationServerStatus is Online. Turning DLA Components off.", True)

            ' The task starts only when the AllowUsernameAndPasswordNonOTP branch did not assign a
            ' user. If that branch did assign one, 128 is still returned but nothing is recorded.
            If directoryDLAUser Is Nothing Then
                Try
                    ' Task.Run is not awaited, so this Catch sees only failures in scheduling. An
                    ' exception thrown inside DisableMfaOnLan stays on the returned task and never
                    ' reaches this handler.
                    Task.Run(AddressOf DisableMfaOnLan)
                Catch ex As Exception
                    Log.AddText(String.Format("Error running user with DisableWDAOnLAN: {0}", ex), True)
                End Try
            End If


            Log.AddText(String.Format("DisableWDAOnLAN and status is Online. Return value: {0}", DisplayFields.ADPassword), True)
            Log.AddLineBlank()
            Return 128
        Else
            Log.AddText("WorkstationOnLan is false or DisableWDAOnLAN is false. Flagging DLA push is enabled.", True)
        End If

        Dim displayFieldsResult As Integer = 0

        ' Every path past the early exits carries 256. This is what tells a full result, such as
        ' 384, apart from the bare 128 password-only exits.
        displayFieldsResult += 256

        ' Failures here are logged and ignored, and evaluation continues with the 256 bit already
        ' set.
        Try
            If directoryDLAUser Is Nothing Then
                Log.AddText("Loading DLA user to check device count", True)
                directoryDLAUser = New DLAUser(accountAndDomainName)
                directoryDLAUser.Load()
            End If

            ' This also runs when the non-OTP branch already loaded the user, so in that case the
            ' user's details are logged twice.
            Log.AddText(String.Format("User {0} loaded", directoryDLAUser.ToString()), True)
            Log.AddText(String.Format("User APL {0}", directoryDLAUser.APL), True)

            ' Only users with the push provider flag are checked. Such a user whose device list is
            ' null or empty falls back to a bare 128, since no device exists to receive a push.
            ' Users without the flag skip the device lookup entirely.
            If directoryDLAUser.APL.HasFlag(ApplicationProviderLibraries.APPROVEME_PUSH) Then
                Log.AddText("User has Push APL flag. Loading devices", True)

                Dim devices As List(Of Fenrirex.Core.Device) = directoryDLAUser.GetDevices()

                If devices Is Nothing OrElse devices.Count = 0 Then
                    Log.AddText("User does not have any devices. Allow them to login with a password.", True)
                    Return 128
                End If
            End If
        Catch ex As Exception
            Log.AddText(String.Format("Error checking device count : {0}", ex), True)
        End Try

        ' Adds 128, showing the AD password field, in every case except one: passwordless is on,
        ' the offline vault certificate exists, and either the account is unknown or the vault
        ' already holds its password.
        If sharedGPOSettings.EnableAdPasswordless Then

            ' Without the vault certificate no per-user vault lookup is attempted, and the
            ' password field is shown.
            Dim vaultCertExists As Boolean = Directory.Common.OfflineVaultCertExists()

            Log.AddText(String.Format("OfflineVaultCertExists: {0}", vaultCertExists), True)

            If vaultCertExists Then
                Log.AddText("Check to see if the accountExists and that the user has a saved password.", True)

                ' An empty name, or one containing "Other user", is treated as an unknown account,
                ' so the password field stays hidden. String.Contains is ordinal and
                ' case-sensitive here.
                If String.IsNullOrEmpty(accountAndDomainName) OrElse accountAndDomainName.Contains("Other user") Then
                    Log.AddText("Accountname is empty. Assuming there is a password in the vault for the unknown user.", True)
                ElseIf AdPasswordExistsInVault(accountAndDomainName) Then
                    Log.AddText("A password is in the vault for the user.", True)
                Else
                    Log.AddText("A password was not found in the vault for the user. Showing the AD Password field.", True)
                    displayFieldsResult += 128
                End If
            Else
                Log.AddText("offlineVaultCertExists is false. Display AD Password field.", True)
                displayFieldsResult += 128
            End If
        Else
            Log.AddText("EnableAdPasswordless is false. Display AD Password field.", True)
            displayFieldsResult += 128
        End If


        'If the AuthenticationServerStatus is 'Off', add the text "Offline Mode" to the dropdown menu.
        Log.AddText("Checking Authentication Server status", True)

        ' Read again instead of reusing the earlier value, so a status change during the directory
        ' and vault work is reflected in the offline bit.
        currentAuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus()

        Log.AddText(String.Format("currentStatus: {0}", currentAuthenticationServerStatus), True)

        ' Offline returns right after adding 1, so offline results never include 64 or any expiry
        ' or reset bit. Example: passwordless off and offline gives 256 + 128 + 1 = 385.
        If currentAuthenticationServerStatus = AuthenticationServerStatus.Offline Then
            displayFieldsResult += 1
            Log.AddText(String.Format("Status is offline. Returning: {0}", displayFieldsResult), True)
            Return displayFieldsResult
        End If

        Dim serverManager As AuthenticationServerManager = Singleton.Instance().GetAuthenticationServerManager()
        ' System.Version throws for a null or malformed string. Nothing in this method catches
        ' that, so such an exception reaches the caller.
        Dim serverVersion As New Version(serverManager.CurrentFenrirexServerVersion)

        Log.AddText(String.Format("Server version is: {0}", serverVersion), True)

        If directoryDLAUser Is Nothing Then
            directoryDLAUser = New DLAUser(accountAndDomainName)
        End If

        ' Load runs below only for a cached user that is not already loaded. The earlier branches
        ' may have loaded it already.
        Dim userInCache As Boolean = directoryDLAUser.ExistsInCache()

        Log.AddText(String.Format("User {0} exists in cache: {1}", directoryDLAUser, userInCache), True)

        ' 64 marks a cached user. Every bit below is considered only inside this block, so
        ' uncached users never get expiry warnings or reset options.
        If userInCache Then
            displayFieldsResult += 64

            ' Covers both a user created just above and one whose earlier Load threw, since either
            ' can reach here with Loaded false.
            If Not directoryDLAUser.Loaded Then
                directoryDLAUser.Load()
                Log.AddText(String.Format("User {0} loaded", directoryDLAUser.ToString()), True)
            End If

            'Check password & account expiry
            If sharedGPOSettings.NotifyAdAccountExpireDays > 0 Then
                Log.AddText(String.Format(" NotifyAdAccountExpireDays: {0}", sharedGPOSettings.NotifyAdAccountExpireDays), True)

                Dim accountExpiryDate As DateTime = directoryDLAUser.AccountExpiresAD
                Dim currentDate As DateTime = Date.Now()

                'If GPO is not 0 days ( 0 = disabled) and an actual date can be found
                If accountExpiryDate < DateTime.MaxValue AndAlso
               accountExpiryDate > DateTime.MinValue AndAlso
               sharedGPOSettings.NotifyAdAccountExpireDays > 0 Then

                    ' TimeSpan.Days truncates toward zero. With a threshold of 5, an expiry 5 days
                    ' 23 hours away gives 5 and sets the flag, while 6 days 1 hour away gives 6
                    ' and does not. An account that has already expired yields zero or less and is
                    ' flagged too.
                    Dim ts = accountExpiryDate - currentDate

                    Log.AddText(String.Format("Found expiry date. Days left: {0}", ts.Days), True)

                    If ts.Days <= sharedGPOSettings.NotifyAdAccountExpireDays Then
                        Log.AddText("Adding PushLogonDisplayFields.ShowAccountExpiry", True)
                        displayFieldsResult += 2
                    End If
                End If
            End If

            If sharedGPOSettings.NotifyAdPasswordExpireDays > 0 Then
                Log.AddText(String.Format("NotifyAdPasswordExpireDays: {0}", sharedGPOSettings.NotifyAdPasswordExpireDays), True)

                Dim passwordExpiryDate As DateTime = directoryDLAUser.PasswordExpiryDateAD
                Dim currentDate As DateTime = Date.Now()

                'If GPO is not 0 days ( 0 = disabled) and an actual date can be found
                If passwordExpiryDate <> Nothing _
                    AndAlso sharedGPOSettings.NotifyAdPasswordExpireDays > 0 Then

                    Dim ts = passwordExpiryDate - currentDate

                    Log.AddText(String.Format("Found expiry date. Days left: {0}", ts.Days), True)

                    ' The same truncation applies as in the account check. A password expiring in
                    ' 2 days 6 hours, with a threshold of 2, gives 2 and adds 4.
                    If ts.Days <= sharedGPOSettings.NotifyAdPasswordExpireDays Then
                        Log.AddText("Adding PushLogonDisplayFields.ShowPasswordExpiry", True)
                        displayFieldsResult += 4
                    End If
                End If
            End If

            'If the mobile number is available, flag the EnablePasswordResetSms field
            If String.IsNullOrEmpty(directoryDLAUser.MobileNumber) = False Then
                Log.AddText("Adding flag for EnablePasswordResetSms.", True)
                displayFieldsResult += 8
            End If

            'Addition of secondary email address
            If String.IsNullOrEmpty(directoryDLAUser.MailAddress) = False Then
                Log.AddText("Adding flag for EnablePasswordResetEmail.", True)
                displayFieldsResult += 16
            End If

            If String.IsNullOrEmpty(directoryDLAUser.MailAddress2) = False Then
                Log.AddText("Adding flag for EnablePasswordResetAlternateEmail.", True)
                displayFieldsResult += 32
            End If
        End If

        Log.AddText(String.Format("DeterminePushLogonDisplayFields complete. Return value: {0}", displayFieldsResult), True)
        Log.AddLineBlank()

        Return displayFieldsResult
    End Function

    ''' <summary>
    ''' Mirrors DeterminePushLogonDisplayFields bit for bit, but has neither the
    ''' AllowUsernameAndPasswordNonOTP branch nor the push device-count check. So here a user
    ''' without devices or provider libraries is not sent to password-only. Example: online, cached,
    ''' passwordless off and no contact data gives 256 + 128 + 64 = 448.
    ''' </summary>
    Public Function DetermineOidcLogonDisplayFields(accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.DetermineOidcLogonDisplayFields

        Log.AddHeader1("DetermineOidcLogonDisplayFields")
        Log.AddText("Received values       accountName: " & accountAndDomainName, True)

        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        Log.AddText("Getting shared GPO settings from Singleton.", True)

        Dim sharedGPOSettings As DesktopLoginAgentPolicy = Singleton.Instance().GetDesktopLoginAgentPolicyValues()
        Log.AddText(String.Format("GPO DisableMFA: {0}", sharedGPOSettings.DisableMFA), True)

        If sharedGPOSettings.DisableMFA Then
            Log.AddText("MFA is disabled by policy. Return MFA off.", True)
            Return 0
        Else
            Log.AddText("Getting global settings from Singleton.", True)
        End If

        If Not Singleton.Instance().GetGlobalSettings().MFALicenceExists Then
            Log.AddText("No MFA licence exists. Return MFA off.", True)
            Return 0
        End If

        'Check IsLocalSAMAccount - Allow.
        If sharedGPOSettings.AllowLocalSAMAccounts Then
            Log.AddText("AllowLocalSAMAccounts is enabled so check to see if the user is a Local User account.", True)
            If Authenticate.IsLocalSAMAccount(accountAndDomainName) Then
                Log.AddText("User is a Local user account so allow user to login using Password only. Return ADPAssword.", True)
                Return 128
            End If
        End If

        Dim currentAuthenticationServerStatus As AuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus()

        ' No step before the cache check assigns this variable. So the DisableWDAOnLAN branch
        ' always starts the background task, and the user is always constructed fresh below.
        Dim directoryDLAUser As DLAUser = Nothing

        'Special config to allow the user to use WDA when connected to a VPN. Disconnect the WDA and set the client to 'Authenticating (Online)'.
        If sharedGPOSettings.DisableWDAOnLAN = True AndAlso currentAuthenticationServerStatus = AuthenticationServerStatus.Online Then
            Log.AddText("DisableWDAOnLAN is true and AuthenticationServerStatus is Online. Turning DLA Components off.", True)

            If directoryDLAUser Is Nothing Then
                Try
                    ' As in the push method, the task is not awaited, so exceptions inside
                    ' DisableMfaOnLan do not reach this Catch.
                    Task.Run(AddressOf DisableMfaOnLan)
                Catch ex As Exception
                    Log.AddText(String.Format("Error running user with DisableWDAOnLAN: {0}", ex), True)
                End Try
            End If


            Log.AddText(String.Format("DisableWDAOnLAN and status is Online. Return value: {0}", DisplayFields.ADPassword), True)
            Log.AddLineBlank()
            Return 128
        Else
            Log.AddText("WorkstationOnLan is false or DisableWDAOnLAN is false. Flagging DLA browser is enabled.", True)
        End If

        ' Starts from 256 just as the push method does, so the results of the two methods share
        ' one bit layout.
        Dim displayFieldsResult As Integer = 0

        displayFieldsResult += 256

        If sharedGPOSettings.EnableAdPasswordless Then

            Dim vaultCertExists As Boolean = Directory.Common.OfflineVaultCertExists()

            Log.AddText(String.Format("OfflineVaultCertExists: {0}", vaultCertExists), True)

            If vaultCertExists Then
                Log.AddText("Check to see if the accountExists and that the user has a saved password.", True)

                If String.IsNullOrEmpty(accountAndDomainName) OrElse accountAndDomainName.Contains("Other user") Then
                    Log.AddText("Accountname is empty. Assuming there is a password in the vault for the unknown user.", True)
                ElseIf AdPasswordExistsInVault(accountAndDomainName) Then
                    Log.AddText("A password is in the vault for the user.", True)
                Else
                    Log.AddText("A password was not found in the vault for the user. Showing the AD Password field.", True)
                    displayFieldsResult += 128
                End If
            Else
                Log.AddText("offlineVaultCertExists is false. Display AD Password field.", True)
                displayFieldsResult += 128
            End If
        Else
            Log.AddText("EnableAdPasswordless is false. Display AD Password field.", True)
            displayFieldsResult += 128
        End If


        'If the AuthenticationServerStatus is 'Off', add the text "Offline Mode" to the dropdown menu.
        Log.AddText("Checking Authentication Server status", True)

        currentAuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus()

        Log.AddText(String.Format("currentStatus: {0}", currentAuthenticationServerStatus), True)

        ' An offline result stops here with 1 added. Example: passwordless on, a vault certificate
        ' present and a stored password gives 256 + 1 = 257.
        If currentAuthenticationServerStatus = AuthenticationServerStatus.Offline Then
            displayFieldsResult += 1
            Log.AddText(String.Format("Status is offline. Returning: {0}", displayFieldsResult), True)
            Return displayFieldsResult
        End If

        Dim serverManager As AuthenticationServerManager = Singleton.Instance().GetAuthenticationServerManager()
        Dim serverVersion As New Version(serverManager.CurrentFenrirexServerVersion)

        Log.AddText(String.Format("Server version is: {0}", serverVersion), True)

        If directoryDLAUser Is Nothing Then
            directoryDLAUser = New DLAUser(accountAndDomainName)
        End If

        ' ExistsInCache is asked before any Load, and Load runs below only for a cached user, so
        ' this method never loads an uncached user.
        Dim userInCache As Boolean = directoryDLAUser.ExistsInCache()

        Log.AddText(String.Format("User {0} exists in cache: {1}", directoryDLAUser, userInCache), True)

        If userInCache Then
            displayFieldsResult += 64

            If Not directoryDLAUser.Loaded Then
                directoryDLAUser.Load()
                Log.AddText(String.Format("User {0} loaded", directoryDLAUser.ToString()), True)
            End If

            'Check password & account expiry
            If sharedGPOSettings.NotifyAdAccountExpireDays > 0 Then
                Log.AddText(String.Format(" NotifyAdAccountExpireDays: {0}", sharedGPOSettings.NotifyAdAccountExpireDays), True)

                Dim accountExpiryDate As DateTime = directoryDLAUser.AccountExpiresAD
                Dim currentDate As DateTime = Date.Now()

                'If GPO is not 0 days ( 0 = disabled) and an actual date can be found
                If accountExpiryDate < DateTime.MaxValue AndAlso
               accountExpiryDate > DateTime.MinValue AndAlso
               sharedGPOSettings.NotifyAdAccountExpireDays > 0 Then

                    Dim ts = accountExpiryDate - currentDate

                    Log.AddText(String.Format("Found expiry date. Days left: {0}", ts.Days), True)

                    If ts.Days <= sharedGPOSettings.NotifyAdAccountExpireDays Then
                        Log.AddText("Adding OidcLogonDisplayFields.ShowAccountExpiry", True)
                        displayFieldsResult += 2
                    End If
                End If
            End If

            If sharedGPOSettings.NotifyAdPasswordExpireDays > 0 Then
                Log.AddText(String.Format("NotifyAdPasswordExpireDays: {0}", sharedGPOSettings.NotifyAdPasswordExpireDays), True)

                Dim passwordExpiryDate As DateTime = directoryDLAUser.PasswordExpiryDateAD
                Dim currentDate As DateTime = Date.Now()

                'If GPO is not 0 days ( 0 = disabled) and an actual date can be found
                If passwordExpiryDate <> Nothing _
                    AndAlso sharedGPOSettings.NotifyAdPasswordExpireDays > 0 Then

                    Dim ts = passwordExpiryDate - currentDate

                    Log.AddText(String.Format("Found expiry date. Days left: {0}", ts.Days), True)

                    If ts.Days <= sharedGPOSettings.NotifyAdPasswordExpireDays Then
                        Log.AddText("Adding OidcLogonDisplayFields.ShowPasswordExpiry", True)
                        displayFieldsResult += 4
                    End If
                End If
            End If

            'If the mobile number is available, flag the EnablePasswordResetSms field
            If String.IsNullOrEmpty(directoryDLAUser.MobileNumber) = False Then
                Log.AddText("Adding flag for EnablePasswordResetSms.", True)
                displayFieldsResult += 8
            End If

            'Addition of secondary email address
            If String.IsNullOrEmpty(directoryDLAUser.MailAddress) = False Then
                Log.AddText("Adding flag for EnablePasswordResetEmail.", True)
                displayFieldsResult += 16
            End If

            If String.IsNullOrEmpty(directoryDLAUser.MailAddress2) = False Then
                Log.AddText("Adding flag for EnablePasswordResetAlternateEmail.", True)
                displayFieldsResult += 32
            End If
        End If

        Log.AddText(String.Format("DetermineOidcLogonDisplayFields complete. Return value: {0}", displayFieldsResult), True)
        Log.AddLineBlank()

        Return displayFieldsResult
    End Function

    ''' <summary>
    ''' Returns Nothing in three cases: the server is Offline, an exception occurs (also written to
    ''' the Event Log with ID 4410), or Authenticate.GetOathUrl yields Nothing. Callers cannot tell
    ''' these apart from the return value alone.
    ''' </summary>
    Public Function GetOathUrl(accountName As String) As String Implements IFenrirexWinDLA.GetOathUrl
        Log.AddHeader1("GetOathUrl")
        Log.AddText($"Received values    accountName     : {accountName}", True)

        accountName = Authenticate.CheckModifyForMspUniqueId(accountName)

        Try
            Log.AddText("Getting Authentication Server Status from Singleton.", True)
            Dim currentAuthenticationServerStatus As AuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus()
            Log.AddText($"currentStatus: {currentAuthenticationServerStatus}", True)
            ' The offline test sits inside the Try, so even a failure while reading the status
            ' ends in the Catch with a Nothing result rather than an exception to the caller.
            If currentAuthenticationServerStatus = AuthenticationServerStatus.Offline Then
                Log.AddText("Unabled to get oath url when Offline. Returning null.", True)
                Log.AddLineBlank()
                Return Nothing
            End If

            Log.AddText("Calling Authenticate.GetOathUrl", True)
            ' GetAwaiter().GetResult() blocks this thread until the task finishes. It rethrows the
            ' task's exception directly rather than wrapped in AggregateException, so the Catch
            ' below sees the original exception type.
            Dim oathUrl = Authenticate.GetOathUrl(accountName).GetAwaiter().GetResult()
            Log.AddText($"GetOathUrl: {IIf(oathUrl Is Nothing, "null", oathUrl)}", True)
            Return oathUrl

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in GetOathUrl. Returning null. {ex}.", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in GetOathUrl. {Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 4410)
        End Try

        Log.AddText("Returning null", True)
        Log.AddLineBlank()
        Return Nothing

    End Function

    ''' <summary>
    ''' Callers get one of three results. Offline gives Nothing. Success gives the converted
    ''' parameters. No key pair from the server, or a thrown exception, gives the empty
    ''' PairKeyParameters created below; exceptions also write event ID 4405.
    ''' </summary>
    Public Function GetPairKeyParameters(accountName As String) As PairKeyParameters Implements IFenrirexWinDLA.GetPairKeyParameters
        Log.AddHeader1("GetPairKeyParameters")
        Log.AddText($"Received values    accountName     : {accountName}", True)

        accountName = Authenticate.CheckModifyForMspUniqueId(accountName)

        ' Created up front so that the paths after the offline check that fail still return a
        ' non-null object.
        Dim pkp As PairKeyParameters = New PairKeyParameters()

        Try
            Log.AddText("Getting Authentication Server Status from Singleton.", True)
            Dim currentAuthenticationServerStatus As AuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus()
            Log.AddText($"currentStatus: {currentAuthenticationServerStatus}", True)
            ' Offline returns Nothing rather than the empty object that the failure paths below
            ' return.
            If currentAuthenticationServerStatus = AuthenticationServerStatus.Offline Then
                Log.AddText("Unabled to start pairing when Offline. Returning null.", True)
                Log.AddLineBlank()
                Return Nothing
            End If

            Log.AddText("Calling Authenticate.GetPairKeyParameters", True)
            ' Item1 carries the key pair data and Item2 the server status. Only Item1 feeds the
            ' result, passed through Directory.Common.GetPairKeyParameters; Item2 is logged.
            Dim keyPairAndStatus = Authenticate.GetPairKeyParameters(accountName).GetAwaiter().GetResult()
            Log.AddText($"KeyPairParameters: {IIf(keyPairAndStatus.Item1 Is Nothing, "null", keyPairAndStatus.Item1)}", True)
            Log.AddText($"ServerStatus: {keyPairAndStatus.Item2}", True)
            If keyPairAndStatus.Item1 IsNot Nothing Then
                pkp = Directory.Common.GetPairKeyParameters(keyPairAndStatus.Item1)
            End If
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in GetPairKeyParameters. Returning null. {ex}.", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in GetPairKeyParameters. {Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 4405)
        End Try

        Log.AddText("Returning pairKeyParms", True)
        Log.AddLineBlank()
        Return pkp
    End Function

    ''' <summary>
    ''' All arguments reach Authenticate.PairDevice unchanged except accountName, which is rewritten
    ''' first. It returns Item1 of the result, or Nothing in three cases: Offline, Item1 is Nothing,
    ''' or an exception (event ID 4406).
    ''' </summary>
    Public Function PairDevice(accountName As String, messageId As String, tokenType As String, isUpdate As Boolean, deviceId As String) As String Implements IFenrirexWinDLA.PairDevice
        Log.AddHeader1("PairDevice")
        Log.AddText($"Received values    accountName: {accountName}", True)
        Log.AddText($"                     messageId: {messageId}", True)
        Log.AddText($"                     tokenType: {tokenType}", True)
        Log.AddText($"                      isUpdate: {isUpdate}", True)
        Log.AddText($"                      deviceId: {deviceId}", True)


        accountName = Authenticate.CheckModifyForMspUniqueId(accountName)

        Try
            Log.AddText("Getting Authentication Server Status from Singleton.", True)
            Dim currentAuthenticationServerStatus As AuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus()
            Log.AddText($"currentStatus: {currentAuthenticationServerStatus}", True)
            If currentAuthenticationServerStatus = AuthenticationServerStatus.Offline Then
                Log.AddText("Unabled to pair when Offline. Returning null.", True)
                Log.AddLineBlank()
                Return Nothing
            End If

            Log.AddText("Calling Authenticate.PairDevice", True)
            Dim result = Authenticate.PairDevice(accountName, messageId, tokenType, isUpdate, deviceId).GetAwaiter().GetResult()
            If result.Item1 IsNot Nothing Then
                ' The whole tuple is interpolated, so the log shows every item it carries, not
                ' only the returned string.
                Log.AddText($"Got result from PairDevice: {result}", True)
                Log.AddLineBlank()
                Return result.Item1
            Else
                Log.AddText("Got null result from PairDevice.", True)
            End If
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in PairDevice. Returning null. {ex}.", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in PairDevice. {Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 4406)
        End Try

        Log.AddText("Returning null", True)
        Log.AddLineBlank()
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs in the background when the DisableWDAOnLAN policy turns the agent's MFA off for a
    ''' workstation on the LAN: records that the logon tiles were told to ask for the AD password
    ''' only.
    ''' </summary>
    Private Sub DisableMfaOnLan()
        ' Runs on a thread-pool thread through Task.Run, so its log lines may appear after the
        ' caller's own return-value lines. It writes an Information event with ID 1570 rather than
        ' an error.
        Log.AddHeader2("DisableMfaOnLan")
        Log.AddText("DisableWDAOnLAN: MFA is off while the workstation is on the LAN.", True, "DisableMfaOnLan")
        EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "The workstation is on the LAN and the DisableWDAOnLAN policy is set. Multi-factor authentication is turned off; logons use the AD password only.", EventLogEntryType.Information, 1570)
    End Sub
End Class
