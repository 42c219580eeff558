' Implements the agent interface calls for device sync, account and password expiry, password
' reset by code, push throttling and OTP PIN changes. It also holds helpers for a short-lived
' per-account cache and the bit values of several display enums. The methods that reach the server
' follow one path: they rewrite the account name with CheckModifyForMspUniqueId, ask
' Singleton.Instance for the authentication server status and stop early when it is Offline, then
' block on an async Authenticate call. Every public method catches all exceptions, logs them,
' writes an event log entry and returns a fixed fallback instead of throwing, so callers see
' False, 0, empty strings or a return code rather than an error. The two cache helpers share the
' _lock object and work on whatever dictionary the caller passes in; AddQuickCacheEntry writes
' UTC-stamped entries that GetQuickCacheData honours for three seconds.
Imports System.Web
Imports Fenrirex.ClientErrorCodes
Imports Fenrirex.Common
Imports Fenrirex.Common.Enums
Imports Fenrirex.Core
Imports Fenrirex.WDA.Directory
Imports Singleton = Fenrirex.WDA.Directory.Singleton
Imports System.Drawing
Imports Fenrirex.WDA.Service.Languages

Partial Public Class DesktopLoginAgentChannel
    Implements IFenrirexWinDLA

    ''' <summary>
    ''' SyncDevice is called from within the RITS/GINA when the workstation goes online to sync off of the latest version of the OLA database from the AD server.
    ''' </summary>
    ''' <param name="accountName">sAMAccountName of the user</param>
    ''' <param name="deviceId">DeviceId of the service in Fenrirex Pass Id (since Fenrirex 3.0), formerly known as the remote seed</param>
    ''' <returns>Boolean value representing the success</returns>
    Public Function SyncDevice(accountName As String, deviceId As String) As Boolean Implements IFenrirexWinDLA.SyncDevice
        ' The account name and device id are logged as received, before CheckModifyForMspUniqueId
        ' may rewrite the account name, so the log keeps the caller's original value.
        Log.AddHeader1("SyncDevice")
        Log.AddText($"Received values    accountName: {accountName}", True, NameOf(SyncDevice))
        Log.AddText($"                      deviceId: {deviceId}", True, NameOf(SyncDevice))
        accountName = Authenticate.CheckModifyForMspUniqueId(accountName)

        Try
            Log.AddText("Getting Authentication Server Status from Singleton.", True, NameOf(SyncDevice))
            Dim currentStatus = Singleton.Instance.GetAuthenticationServerStatus()
            Log.AddText($"currentStatus: {currentStatus}", True, NameOf(SyncDevice))
            ' Nothing in a Boolean function becomes False, so an offline workstation gets the same
            ' answer as a failed sync. Every other status goes on to the server call.
            If currentStatus = AuthenticationServerStatus.Offline Then
                Log.AddText("Unabled to sync when Offline. Returning null.", True, NameOf(SyncDevice))
                Log.AddLineBlank()
                Return Nothing
            End If

            'Call the blocking version of SyncDevice in order to wait for the result to send back
            Log.AddText("Calling Authenticate.SyncDevice", True, NameOf(SyncDevice))
            ' GetAwaiter.GetResult blocks this thread until the task completes. It rethrows a
            ' faulted task's own exception rather than an AggregateException, so the catch below
            ' sees the real error type.
            Dim result = Authenticate.SyncDevice(accountName, deviceId).GetAwaiter.GetResult
            Log.AddText($"Got result: {result}", True, NameOf(SyncDevice))
            Log.AddLineBlank()
            ' Only the first tuple element is returned; the whole tuple is written to the log
            ' above.
            Return result.Item1
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in SyncDevice. Returning false. {ex}.", True, NameOf(SyncDevice))
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in SyncDevice. {Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 4408)
        End Try
        ' Reached only after an exception, because every path inside the Try returns.
        Log.AddText("Returning false", True, NameOf(SyncDevice))
        Log.AddLineBlank()
        Return False
    End Function

    ''' <summary>
    ''' Gets the days the account will expire.
    ''' </summary>
    ''' <param name="accountAndDomainName"></param>
    ''' <returns>Days</returns>
    Public Function GetAccountExpiryDays(accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.GetAccountExpiryDays
        Log.AddHeader1("GetAccountExpiryDays")
        Log.AddText($"accountAndDomainName: {accountAndDomainName}", True, NameOf(GetAccountExpiryDays))
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        Try
            Log.AddText("Loading DLA user", True, NameOf(GetAccountExpiryDays))
            ' A new DLAUser is built and Load is called on every request; nothing is kept between
            ' calls.
            Dim user = New DLAUser(accountAndDomainName)
            user.Load()
            Log.AddText($"User {user} loaded", True, NameOf(GetAccountExpiryDays))

            Dim now = DateTime.Now
            Dim expiryDate = user.AccountExpiresAD

            ' Either extreme DateTime is mapped to the fixed 999, so the subtraction below never
            ' yields a span of thousands of days in either direction.
            If expiryDate = DateTime.MinValue OrElse expiryDate = DateTime.MaxValue Then
                Return 999
            End If

            ' TimeSpan.Days keeps only whole days and truncates toward zero. An expiry 2 days 23
            ' hours ahead gives 2, and one 5 hours past gives 0, the same as one 5 hours ahead. A
            ' date a full day or more in the past gives a negative number.
            Return (expiryDate - now).Days
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in GetAccountExpiryDays. {ex}. Returning Nothing.", True, NameOf(GetAccountExpiryDays))
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in GetAccountExpiryDays.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3574)
        End Try
        ' Nothing converts to 0 for an Integer, so a failure returns the same value as an expiry
        ' less than a day away.
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the days left before the password expires.
    ''' </summary>
    ''' <param name="accountAndDomainName"></param>
    ''' <returns>Days</returns>
    Public Function GetPasswordExpiryDays(accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.GetPasswordExpiryDays
        Log.AddHeader1("GetPasswordExpiryDays")
        Log.AddText($"accountAndDomainName: {accountAndDomainName}", True, NameOf(GetPasswordExpiryDays))
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        Try
            Log.AddText("Loading DLA user", True, NameOf(GetPasswordExpiryDays))
            Dim user = New DLAUser(accountAndDomainName)
            user.Load()
            Log.AddText($"User {user} loaded", True, NameOf(GetPasswordExpiryDays))

            Dim now = DateTime.Now
            ' The password expiry date from the loaded user is compared against local
            ' DateTime.Now, as in GetAccountExpiryDays.
            Dim expiryDate = user.PasswordExpiryDateAD

            ' Only MinValue maps to 999 here; any other date, including MaxValue, goes through the
            ' subtraction.
            If expiryDate = DateTime.MinValue Then
                Return 999
            End If

            ' Uses the same truncation as GetAccountExpiryDays: an expiry 36 hours ahead yields 1.
            Return (expiryDate - now).Days
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in GetPasswordExpiryDays. {ex}. Returning Nothing.", True, NameOf(GetPasswordExpiryDays))
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in GetPasswordExpiryDays.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3578)
        End Try
        ' Nothing converts to 0 for an Integer, so a failure returns 0.
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends a password reset code through the given channel.
    ''' </summary>
    ''' <param name="accountName">SamAccountName</param>
    ''' <param name="resetOption"> (Email or SMS)</param>
    ''' <returns>True or False.</returns>
    Public Function SendPasswordResetCode(accountName As String, resetOption As PasswordResetTypes) As Boolean Implements IFenrirexWinDLA.SendPasswordResetCode
        Log.AddHeader1("SendPasswordResetCode")
        accountName = Authenticate.CheckModifyForMspUniqueId(accountName)

        Try
            ' The status check runs before the request, so an offline workstation returns False
            ' without calling Authenticate.
            Dim currentStatus = Singleton.Instance.GetAuthenticationServerStatus()
            Log.AddText($"currentStatus: {currentStatus}", True, NameOf(SendPasswordResetCode))
            If currentStatus = AuthenticationServerStatus.Offline Then
                Log.AddText($"Workstation is Offline. Returning false.", True, NameOf(SendPasswordResetCode))
                Return False
            End If

            ' Logged after the rewrite, so the log shows the account name that is actually sent.
            Log.AddText($"Received accountName: {accountName}, resetOption: {resetOption}", True, NameOf(SendPasswordResetCode))
            ' Blocks on CreateUserPasswordReset and passes its Boolean back unchanged. Any
            ' exception falls to the catch and yields False.
            Dim rt = Authenticate.CreateUserPasswordReset(accountName, resetOption).GetAwaiter.GetResult
            Return rt
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in SendPasswordResetCode. {ex}. Returning False.", True, NameOf(SendPasswordResetCode))
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in SendPasswordResetCode.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3575)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Gets the password reset options mobile number, email address, alternate email address for the user.
    ''' </summary>
    ''' <param name="accountAndDomainName"></param>
    ''' <returns></returns>
    Public Function GetPasswordResetValues(accountAndDomainName As String) As String() Implements IFenrirexWinDLA.GetPasswordResetValues
        Log.AddHeader1("GetPasswordResetValues")
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        Try
            Log.AddText("Loading DLA user", True, NameOf(GetPasswordResetValues))
            Dim user = New DLAUser(accountAndDomainName)
            user.Load()
            Log.AddText($"User {user} loaded", True, NameOf(GetPasswordResetValues))
            ' The order is fixed: mobile number, primary mail, secondary mail. Callers read the
            ' array by position.
            Return {user.MobileNumber, user.MailAddress, user.MailAddress2}
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in GetPasswordResetValues. {ex}. Returning False.", True, NameOf(GetPasswordResetValues))
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in GetPasswordResetValues.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3577)
        End Try
        ' The failure path also returns three elements, each an empty string, so callers indexing
        ' positions 0 to 2 get the same array shape either way.
        Return {"", "", ""}
    End Function

    ''' <summary>
    ''' Gets whether the user is throttled for push requests
    ''' </summary>
    ''' <param name="accountAndDomainName"></param>
    ''' <returns></returns>
    Public Function IsPushThrottled(accountAndDomainName As String) As Boolean Implements IFenrirexWinDLA.IsPushThrottled
        Log.AddHeader1("IsPushThrottled")
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        Try
            ' Push throttling is queried only when the server's reported version is at least
            ' MinimumPushThrottleVersion. Older servers get False without a property lookup.
            Dim manager = Singleton.Instance.GetAuthenticationServerManager()
            ' Version parses dotted numbers and compares them part by part, so 4.10 counts as
            ' newer than 4.9. A version string it can't parse throws, and the catch returns False.
            Dim currentServerVersion = New Version(manager.CurrentFenrirexServerVersion)
            Log.AddText($"Server version is: {currentServerVersion}", True, NameOf(IsPushThrottled))
            Dim minAllowedServerVersion = New Version(MinimumPushThrottleVersion)
            If currentServerVersion < minAllowedServerVersion Then
                Log.AddText("Server version does not support PushThrottled property. Returning false.", True, NameOf(IsPushThrottled))
                Return False
            End If

            ' The property is fetched by name and blocked on, and CBool turns the returned value
            ' into the answer. A value CBool can't convert throws into the catch, which returns
            ' False.
            Dim val = Authenticate.GetUserProperty(accountAndDomainName, "PushThrottled").GetAwaiter().GetResult()
            Return CBool(val)
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in IsPushThrottled. {ex}. Returning False.", True, NameOf(IsPushThrottled))
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in IsPushThrottled.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 4411)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Resets the users AD password
    ''' </summary>
    ''' <param name="accountName">SamAccountName</param>
    ''' <param name="resetCode">Reset code as sent to the user via Email or SMS</param>
    ''' <param name="newPassword">New password</param>
    ''' <returns>True or False</returns>
    Public Function ResetPassword(accountName As String, resetCode As String, newPassword As String) As Boolean Implements IFenrirexWinDLA.ResetPassword
        Log.AddHeader1("ResetPassword")
        Log.AddText($"Received values       accountName: {accountName}", True, NameOf(ResetPassword))
        ' The reset code and new password pass through Logfile.FormatPassword before being
        ' written, while the account name is logged as given.
        Log.AddText($"                        resetCode: {Logfile.FormatPassword(resetCode, "Windows Desktop Agent")}", True, NameOf(ResetPassword))
        Log.AddText($"                      newPassword: {Logfile.FormatPassword(newPassword, "Windows Desktop Agent")}", True, NameOf(ResetPassword))
        accountName = Authenticate.CheckModifyForMspUniqueId(accountName)

        Try
            ' The input checks run after the account name rewrite and before any server status
            ' lookup, so empty input never reaches the server. The account check applies to the
            ' rewritten name.
            If String.IsNullOrEmpty(accountName) Then
                Log.AddText($"accountName is empty. Returning false", True, NameOf(ResetPassword))
                Return False
            End If
            If String.IsNullOrEmpty(resetCode) Then
                Log.AddText($"resetCode is empty. Returning false", True, NameOf(ResetPassword))
                Return False
            End If
            If String.IsNullOrEmpty(newPassword) Then
                Log.AddText($"newPassword is empty. Returning false", True, NameOf(ResetPassword))
                Return False
            End If

            Log.AddText("Getting Authentication Server Status from Singleton.", True, NameOf(ResetPassword))
            Dim currentStatus = Singleton.Instance.GetAuthenticationServerStatus()
            Log.AddText($"currentStatus: {currentStatus}", True, NameOf(ResetPassword))
            ' An offline workstation stops here, before ResetADPassword is attempted.
            If currentStatus = AuthenticationServerStatus.Offline Then
                Log.AddText("Workstation is Offline. Returning false", True, NameOf(ResetPassword))
                Return False
            End If

            ' Only the result of ResetADPassword decides the return value.
            Dim success = Authenticate.ResetADPassword(accountName, resetCode, newPassword).GetAwaiter.GetResult
            Log.AddText($"Authenticate ResetADPassword complete. Return value: {success}", True, NameOf(ResetPassword))
            Log.AddLineBlank()

            ' The local store runs only after a successful reset and sits in its own Try. A
            ' failure there is logged as a warning and the method still returns True, and the
            ' value StoreAdPassword returns is only logged.
            If success Then
                Try
                    'Now store the password locally to update the Offline store and send to the WDAUserless and PLAP controls
                    Log.AddText("Processing password via StoreAdPassword.", True, NameOf(ResetPassword))
                    Dim rc = Authenticate.StoreAdPassword(accountName, newPassword).GetAwaiter.GetResult
                    Log.AddText($"StoreAdPassword complete. Return value: {rc}", True, NameOf(ResetPassword))
                Catch e As Exception
                    Log.AddText($"An unexpected error occurred storing the AD password. {e}", True, NameOf(ResetPassword))
                    EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred storing the AD password.{Environment.NewLine}{e.Message}", EventLogEntryType.Warning, 2570)
                End Try
            End If

            Return success
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in ResetPassword. {ex}. Returning False.", True, NameOf(ResetPassword))
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in ResetPassword.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3576)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads the minimum OTP PIN length from the global settings held by Singleton. It takes no
    ''' account name and does not check server status.
    ''' </summary>
    Public Function GetMinimumYubiKeyOtpPinCodeLength() As Integer Implements IFenrirexWinDLA.GetMinimumYubiKeyOtpPinCodeLength
        Log.AddHeader1("GetMinimumYubiKeyOtpPinCodeLength")

        Dim ret As Integer
        ' Unlike the other methods, the catch here assigns a usable number rather than a failure
        ' value, and the result is logged on both paths.
        Try
            Log.AddText("Getting global settings.", True, NameOf(GetMinimumYubiKeyOtpPinCodeLength))
            Dim globalSettings = Singleton.Instance.GetGlobalSettings()
            Log.AddText($"GetMinimumYubiKeyOtpPinCodeLength: {globalSettings.YubiKeyOtpPinMinLength}", True, NameOf(GetMinimumYubiKeyOtpPinCodeLength))
            ret = globalSettings.YubiKeyOtpPinMinLength
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in GetMinimumYubiKeyOtpPinCodeLength.{Environment.NewLine}{ex}. Return default value [4]", True, NameOf(GetMinimumYubiKeyOtpPinCodeLength))
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in GetMinimumYubiKeyOtpPinCodeLength.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7071)
            'Default value if anything fails.
            ret = 4
        End Try

        Log.AddText($"Returning GetMinimumYubiKeyOtpPinCodeLength: {ret}", True, NameOf(GetMinimumYubiKeyOtpPinCodeLength))
        Log.AddText($"GetMinimumYubiKeyOtpPinCodeLength complete.", True, NameOf(GetMinimumYubiKeyOtpPinCodeLength))
        Log.AddLineBlank()
        Return ret
    End Function

    ''' <summary>
    ''' Change the YubiKeyOtp Pin at the online server.
    ''' </summary>
    ''' <param name="accountAndDomainName"></param>
    ''' <param name="pin">The new PIN</param>
    ''' <returns></returns>
    Public Function YubiKeyOtpChangePin(accountAndDomainName As String, pin As String) As Integer Implements IFenrirexWinDLA.YubiKeyOtpChangePin
        Log.AddHeader1("YubiKeyOtpChangePin")
        Log.AddText($"Received values    accountAndDomainName: {accountAndDomainName}", True, NameOf(YubiKeyOtpChangePin))
        Log.AddText($"Received values                     pin: {Logfile.FormatPassword(pin, "")}", True, NameOf(YubiKeyOtpChangePin))
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        ' Starts as ServerUnavailable, so an exception anywhere below leaves this value to be
        ' returned after the catch.
        Dim complexityCode As ComplexityCheckReturnCodes = ComplexityCheckReturnCodes.ServerUnavailable
        Try
            Log.AddText("Getting Authentication Server Status from Singleton.", True, NameOf(YubiKeyOtpChangePin))
            Dim currentStatus = Singleton.Instance.GetAuthenticationServerStatus()
            Log.AddText($"currentStatus: {currentStatus}", True, NameOf(YubiKeyOtpChangePin))
            If currentStatus = AuthenticationServerStatus.Offline Then
                Log.AddText("Unabled to change YubiKey Otp PIN when Offline. Returning ServerUnavailable", True, NameOf(YubiKeyOtpChangePin))
                Log.AddLineBlank()
                Return ComplexityCheckReturnCodes.ServerUnavailable
            End If

            Dim oldPin As String
            Log.AddText("Loading DLA user", True, NameOf(YubiKeyOtpChangePin))
            Dim user = New DLAUser(accountAndDomainName)
            user.Load()
            Log.AddText($"User {user} loaded", True, NameOf(YubiKeyOtpChangePin))
            ' The change needs the current PIN from the user record. A missing user, or one
            ' without OTP enabled, stops here with AccountRelatedError before any server call.
            If user.Exists AndAlso user.YubiKeyOtpEnabled() Then
                oldPin = user.YubiKeyOtpPin
                Log.AddText($"Got PIN: {Logfile.FormatPassword(oldPin, "")}", True, NameOf(YubiKeyOtpChangePin))
            Else
                Log.AddText("User doesn't exist or is not a YubiKey OTP enabled user. Returning AccountRelatedError", True, NameOf(YubiKeyOtpChangePin))
                Return ComplexityCheckReturnCodes.AccountRelatedError
            End If

            ' The server receives the new PIN together with the old one read above. Item1 is the
            ' outcome code returned to the caller, and Item2 is the server status that handled the
            ' request.
            Dim result = Authenticate.YubiKeyOtpChangePin(accountAndDomainName, pin, oldPin).GetAwaiter.GetResult
            complexityCode = result.Item1
            Log.AddText($"complexityCode: {complexityCode}", True, NameOf(YubiKeyOtpChangePin))
            Log.AddText($"serverStatus: {result.Item2}", True, NameOf(YubiKeyOtpChangePin))
            ' Case 0 is success. An event is written only when the status is Online or
            ' WebServiceProxy, each with its own event id; any other status logs the success with
            ' no event.
            Select Case complexityCode
                Case 0
                    Log.AddText("YubiKey Otp Pin change successful", True, NameOf(YubiKeyOtpChangePin))
                    If result.Item2 = AuthenticationServerStatus.Online Then
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} successfully changed YubiKey Otp PIN using an online server.", EventLogEntryType.Information, 5070)
                    ElseIf result.Item2 = AuthenticationServerStatus.WebServiceProxy Then
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} successfully changed YubiKey Otp PIN using an external server.", EventLogEntryType.Information, 5071)
                    End If
                ' ServerUnavailable is only logged with no event entry, while every other non-zero
                ' code also writes a warning event.
                Case ComplexityCheckReturnCodes.ServerUnavailable
                    Log.AddText("Online Server and external server unavailable.", True, NameOf(YubiKeyOtpChangePin))
                Case Else
                    Log.AddText($"Online Server and external server connection failed ({complexityCode}).", True, NameOf(YubiKeyOtpChangePin))
                    EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to change YubiKey OTP PIN for {accountAndDomainName} with return code {complexityCode}", EventLogEntryType.Warning, 6020)
            End Select
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in YubiKeyOtpChangePin. {ex}.", True, NameOf(YubiKeyOtpChangePin))
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in YubiKeyOtpChangePin.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7072)
        End Try
        Log.AddText($"Returning YubiKeyOtpChangePin: {complexityCode}", True, NameOf(YubiKeyOtpChangePin))
        Log.AddLineBlank()
        ' The enum value is returned as its Integer number.
        Return complexityCode
    End Function

    ''' <summary>
    ''' Color.FromArgb unpacks the integer into alpha, red, green and blue bytes.
    ''' ColorTranslator.ToHtml renders such an unnamed color as #RRGGBB and drops the alpha, so
    ''' removing the # leaves six hex digits: &amp;HFF336699 becomes 336699.
    ''' </summary>
    Private Function GetQrColor(value As Integer) As String
        Return ColorTranslator.ToHtml(Color.FromArgb(value)).Replace("#", "")
    End Function

    ''' <summary>
    ''' Keeps one timestamped value per account in a dictionary the caller supplies. The work is
    ''' done under _lock, which GetQuickCacheData also takes, so adds and reads on the same cache
    ''' don't interleave.
    ''' </summary>
    Private Sub AddQuickCacheEntry(cache As Dictionary(Of String, Tuple(Of Date, String)), accountAndDomainName As String, data As String)
        Log.AddHeader2("AddQuickCacheEntry")
        Log.AddText($"Received values  accountAndDomainName: {accountAndDomainName}", True, NameOf(AddQuickCacheEntry))
        Log.AddText($"                                 data: {data}", True, NameOf(AddQuickCacheEntry))
        Log.AddText($"Quick cache size: {cache.Count}", True, NameOf(AddQuickCacheEntry))

        ' Empty account names and empty data are ignored, so the cache never holds an entry whose
        ' value is empty.
        If String.IsNullOrEmpty(accountAndDomainName) Then
            Log.AddText("No account name was provided to add to the quick cache.", True, NameOf(AddQuickCacheEntry))
            Return
        End If

        If String.IsNullOrEmpty(data) Then
            Log.AddText("No data was provided to add to the quick cache.", True, NameOf(AddQuickCacheEntry))
            Return
        End If

        SyncLock _lock
            ' Dictionary.Add throws on an existing key, so any older entry is removed first and
            ' the new one replaces it with a fresh timestamp.
            If cache.ContainsKey(accountAndDomainName) Then
                'There should only be one entry per account name
                Log.AddText($"An existing entry for account {accountAndDomainName} was found in the quick cache and will be removed: {cache(accountAndDomainName).Item2}", True, NameOf(AddQuickCacheEntry))
                cache.Remove(accountAndDomainName)
            End If

            'Add the account name
            Log.AddText($"Adding new entry for account {accountAndDomainName} into the quick cache: {data}", True, NameOf(AddQuickCacheEntry))
            ' The timestamp is taken in UTC to match the UTC comparison in GetQuickCacheData.
            cache.Add(accountAndDomainName, New Tuple(Of Date, String)(Now.ToUniversalTime(), data))
            Log.AddText($"Quick cache size: {cache.Count}", True, NameOf(AddQuickCacheEntry))
        End SyncLock
        Log.AddLineBlank()
    End Sub

    Private Function GetQuickCacheData(cache As Dictionary(Of String, Tuple(Of Date, String)), accountAndDomainName As String) As String
        Log.AddHeader2("GetQuickCacheData")
        Log.AddText($"Received values  accountAndDomainName: {accountAndDomainName}", True, NameOf(GetQuickCacheData))
        Log.AddText($"Quick cache size: {cache.Count}", True, NameOf(GetQuickCacheData))

        ' Entries count as valid for 3 seconds from the moment they were added.
        Dim expiryDate = TimeSpan.FromSeconds(3)
        Dim data = String.Empty
        SyncLock _lock
            If cache.ContainsKey(accountAndDomainName) Then
                Dim queuedEntry = cache(accountAndDomainName)
                Log.AddText($"An entry for account {accountAndDomainName} was found in the quick cache from {queuedEntry.Item1.ToLongTimeString()}.", True, NameOf(GetQuickCacheData))
                ' An entry is valid while its stored time plus 3 seconds is later than now. If it
                ' was added at 10:00:00.0 UTC, a read at 10:00:02.9 returns the data, and a read
                ' at 10:00:03.0 or later removes the entry. A valid entry stays in place, so
                ' repeated reads within the window return the same data.
                If queuedEntry.Item1.Add(expiryDate) > Now.ToUniversalTime() Then
                    Log.AddText($"Cache entry is still valid. Returning value.", True, NameOf(GetQuickCacheData))
                    data = queuedEntry.Item2
                Else
                    Log.AddText($"Cache entry has expired and will be removed. Returning empty string.", True, NameOf(GetQuickCacheData))
                    cache.Remove(accountAndDomainName)
                End If
            Else
                Log.AddText($"The account {accountAndDomainName} was not found in the quick cache.", True, NameOf(GetQuickCacheData))
            End If
            Log.AddText($"Quick cache size: {cache.Count}", True, NameOf(GetQuickCacheData))
        End SyncLock
        Log.AddLineBlank()

        ' String.Empty covers both a missing entry and an expired one.
        Return data
    End Function

    ''' <summary>
    ''' Each member is a separate bit, so several can be Or'ed into one number; for example,
    ''' ShowAccountExpiry Or EnablePasswordResetSms is 10. The members up to
    ''' EnablePasswordResetAlternateEmail carry the same numbers as in PasswordLogonDisplayFields.
    ''' </summary>
    Private Enum PushLogonDisplayFields
        None = 0
        Offline = 1
        ShowAccountExpiry = 2
        ShowPasswordExpiry = 4
        EnablePasswordResetSms = 8
        EnablePasswordResetEmail = 16
        EnablePasswordResetAlternateEmail = 32
        HasOfflineAccount = 64
        ADPassword = 128
        Otc = 256
    End Enum

    ''' <summary>
    ''' ShowAccountExpiry is 16 and ShowPasswordExpiry is 32 here, not 2 and 4 as in the logon
    ''' enums, so a mask built from one enum can't be read with another.
    ''' </summary>
    Private Enum DisplayFields
        Off = 0
        OTC = 1
        DevicelessOtpLink = 2
        SendMeATokenLink = 4
        ADPassword = 8
        ShowAccountExpiry = 16
        ShowPasswordExpiry = 32
    End Enum

    ''' <summary>
    ''' Also bit values: Offline Or SetPattern Or HasRemoteSeed is 11, and SetYubiKeyOtpPin at 512
    ''' is the highest bit.
    ''' </summary>
    Private Enum FormDisplayFields
        None = 0
        Offline = 1
        SetPattern = 2
        SetOtcPin = 4
        HasRemoteSeed = 8
        ShowDevice = 16
        ModifyDevice = 32
        AddDevice = 64
        OnlinePairing = 128
        OathSupport = 256
        SetYubiKeyOtpPin = 512
    End Enum

    ''' <summary>
    ''' Two bits only, so a combined mask ranges from 0 to 3.
    ''' </summary>
    Private Enum PasswordDisplayFields
        None = 0
        AllowPasswordChange = 1
        ChangeMfaLink = 2
    End Enum

    Private Enum PasswordLogonDisplayFields
        None = 0
        Offline = 1
        ShowAccountExpiry = 2
        ShowPasswordExpiry = 4
        EnablePasswordResetSms = 8
        EnablePasswordResetEmail = 16
        EnablePasswordResetAlternateEmail = 32
    End Enum

    ''' <summary>
    ''' Only this enum carries the Flags attribute, which makes ToString name combined members; for
    ''' example, Mfa Or Push prints as "Mfa, Push" instead of 5.
    ''' </summary>
    <Flags>
    Private Enum UsageFlags
        None = 0
        Mfa = 1
        Psm = 2
        Push = 4
        Oidc = 8
    End Enum

    ''' <summary>
    ''' The values are sequential, not bits, so each holds a single case. Or'ing them would collide:
    ''' Logon Or CredUi equals Plap.
    ''' </summary>
    Private Enum UsageScenarios
        Invalid = 0
        Logon = 1
        UnlockWorkstation = 2
        ChangePassword = 3
        CredUi = 4
        Plap = 5
    End Enum

    ''' <summary>
    ''' What SaveVaultAdPassword answers: the numbers of the same outcomes in LogonReturnCodes, which
    ''' the client's own fallback (InvalidAccount, 1) shares.
    ''' </summary>
    Private Enum AuthenticationResponse
        Succeeded = LogonReturnCodes.Succeeded
        FailInvalidAccount = LogonReturnCodes.InvalidAccount
        FailServerUnavailable = LogonReturnCodes.ServiceNotAvailable
    End Enum

End Class
