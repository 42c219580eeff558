' Exposes the desktop login agent's service operations for registering and removing token
' hardware, sending a real-time token and validating a logon. Every operation follows the same
' sequence: it logs the received values (with secrets passed through Logfile.FormatPassword),
' normalizes the account name with Authenticate.CheckModifyForMspUniqueId, reads the shared
' authentication server status from Singleton, calls an asynchronous Authenticate method by
' blocking on it, then logs and writes event entries based on the returned code. Each operation
' turns its enum result into an Integer for the interface. Exceptions are caught inside each
' method, so a failure returns whatever code was set beforehand rather than propagating.
Imports Fenrirex.Core
Imports Fenrirex.WDA.Directory
Imports Singleton = Fenrirex.WDA.Directory.Singleton

Public Partial Class DesktopLoginAgentChannel
    Implements IFenrirexWinDLA

    ''' <summary>
    ''' Returns a ComplexityCheckReturnCodes value as an Integer. Three outcomes are possible: the
    ''' server's complexity code, ServerUnavailable when the shared status is Offline, or
    ''' ServerUnavailable after an exception that happens before the server replies. The log header
    ''' and messages use the name AddTokenHardware, so log searches should use that name as well as
    ''' AddDeviceHardware.
    ''' </summary>
    Public Function AddDeviceHardware(accountAndDomainName As String, enabled As Boolean, tokenType As DeviceTypes, tokenId As String, remoteSeed As String) As Integer Implements IFenrirexWinDLA.AddDeviceHardware
        Log.AddHeader1("AddTokenHardware")
        Log.AddText("Received values    accountAndDomainName: " & accountAndDomainName, True, "AddDeviceHardware")
        Log.AddText("Received values                 enabled: " & enabled, True, "AddDeviceHardware")
        Log.AddText("Received values               tokenType: " & tokenType, True, "AddDeviceHardware")
        Log.AddText("Received values                 tokenId: " & tokenId, True, "AddDeviceHardware")
        ' The remote seed is the only received value here that is logged through
        ' Logfile.FormatPassword. Every other parameter is written as it was received.
        Log.AddText("Received values              remoteSeed: " & Logfile.FormatPassword(remoteSeed, ""), True, "AddDeviceHardware")

        ' The name is normalized before the server call and before any event log message. The
        ' server request and every later log line therefore use the modified name, not the one the
        ' caller sent.
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        Dim complexityCode As ComplexityCheckReturnCodes = ComplexityCheckReturnCodes.ServerUnavailable
        Try
            Log.AddText("Getting Authentication Server Status from Singleton.", True, "AddDeviceHardware")
            ' The status is read once from the shared Singleton. It decides whether a server call
            ' is attempted at all.
            Dim currentStatus As AuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus
            Log.AddText($"currentStatus: {currentStatus}", True, "AddDeviceHardware")

            If currentStatus = AuthenticationServerStatus.Offline Then
                'Can not do this while offline. There is no offline option to
                Log.AddText("Unabled to add token hardware Offline. Returning ServerUnavailable", True, "AddDeviceHardware")
                Log.AddLineBlank()
                ' This early Return leaves from inside the Try block. It skips the closing
                ' "Returning" log line and blank line at the end of the method, but it still
                ' writes its own blank line.
                Return ComplexityCheckReturnCodes.ServerUnavailable
            End If


            ' GetAwaiter().GetResult() blocks the calling thread until the task finishes. A fault
            ' in the task is rethrown as its original exception (not an AggregateException), and
            ' the Catch block below handles it.
            Dim result = Authenticate.AddTokenHardware(accountAndDomainName, enabled, tokenType, tokenId, remoteSeed).GetAwaiter().GetResult()
            complexityCode = result.Complexity
            Log.AddText($"complexityCode: {complexityCode}", True, "AddDeviceHardware")
            Log.AddText($"serverStatus: {result.Status}", True, "AddDeviceHardware")
            ' Success writes an Information entry only when the reporting server is OnlineServer
            ' (1560) or ExternalAccessServer (1561). Any other status on success writes no event.
            ' ServerUnavailable is only written to the file log. Every other code writes Warning
            ' 2567.
            Select Case complexityCode
                Case ComplexityCheckReturnCodes.Succeeded
                    Log.AddText("Token added successful", True, "AddDeviceHardware")

                    'Write success to event log
                    If result.Status = AuthenticationServerStatus.OnlineServer Then
                        Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} successfully changed token hardware using an online server.", EventLogEntryType.Information, 1560)
                    ElseIf result.Status = AuthenticationServerStatus.ExternalAccessServer Then
                        Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} successfully changed token hardware using an external server.", EventLogEntryType.Information, 1561)
                    End If
                Case ComplexityCheckReturnCodes.ServerUnavailable
                    Log.AddText($"Online Server and external server unavailable.", True, "AddDeviceHardware")
                Case Else
                    Log.AddText($"Online Server and external server connection failed ({complexityCode}).", True, "AddDeviceHardware")

                    'Write failure to event log
                    Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to add token hardware for {accountAndDomainName} with return code {complexityCode}", EventLogEntryType.Warning, 2567)
            End Select
        Catch e As Exception
            ' The file log receives the full exception text, including the stack trace. The event
            ' log entry only gets e.Message.
            Log.AddText($"An unexpected error occurred in AddTokenHardware. {e}.", True, "AddDeviceHardware")
            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in AddTokenHardware. {Environment.NewLine}{e.Message}", EventLogEntryType.Error, 3566)
        End Try
        Log.AddText($"Returning AddTokenHardware: {complexityCode}", True, "AddDeviceHardware")
        Log.AddLineBlank()

        ' CInt exposes the enum's underlying number. The interface's callers must interpret the
        ' value using ComplexityCheckReturnCodes.
        Return CInt(complexityCode)
    End Function

    ''' <summary>
    ''' Mirrors AddDeviceHardware, but only the account and token id are sent to
    ''' Authenticate.RemoveTokenHardware. It uses its own event IDs: 1562/1563 for success, 2568 for
    ''' failure and 3567 for exceptions. It has the same default of ServerUnavailable.
    ''' </summary>
    Public Function RemoveDeviceHardware(accountAndDomainName As String, tokenId As String) As Integer Implements IFenrirexWinDLA.RemoveDeviceHardware
        Log.AddHeader1("RemoveTokenHardware")
        Log.AddText("Received values    accountAndDomainName: " & accountAndDomainName, True, "RemoveDeviceHardware")
        Log.AddText("Received values                 tokenId: " & tokenId, True, "RemoveDeviceHardware")

        ' As in AddDeviceHardware, the account name is normalized before the server call and the
        ' event messages. No empty-name check is made first.
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        ' This default is returned when an exception occurs before the server result is read.
        Dim complexityCode As ComplexityCheckReturnCodes = ComplexityCheckReturnCodes.ServerUnavailable
        Try
            Log.AddText("Getting Authentication Server Status from Singleton.", True, "RemoveDeviceHardware")
            Dim currentStatus As AuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus
            Log.AddText($"currentStatus: {currentStatus}", True, "RemoveDeviceHardware")

            If currentStatus = AuthenticationServerStatus.Offline Then
                'Can not do this while offline. There is no offline option to
                Log.AddText("Unabled to remove token hardware Offline. Returning ServerUnavailable", True, "RemoveDeviceHardware")
                Log.AddLineBlank()
                ' This skips the closing "Returning" log lines, the same as the offline return in
                ' AddDeviceHardware.
                Return ComplexityCheckReturnCodes.ServerUnavailable
            End If


            ' This blocks synchronously on the asynchronous removal. Exceptions from the task land
            ' in the Catch block below, where complexityCode keeps its default.
            Dim result = Authenticate.RemoveTokenHardware(accountAndDomainName, tokenId).GetAwaiter().GetResult()
            complexityCode = result.Complexity
            Log.AddText($"complexityCode: {complexityCode}", True, "RemoveDeviceHardware")
            Log.AddText($"serverStatus: {result.Status}", True, "RemoveDeviceHardware")
            ' This branch structure is the same as in AddDeviceHardware. On success, no event is
            ' written when the status is neither OnlineServer nor ExternalAccessServer.
            Select Case complexityCode
                Case ComplexityCheckReturnCodes.Succeeded
                    Log.AddText("Token removed successful", True, "RemoveDeviceHardware")

                    'Write success to event log
                    If result.Status = AuthenticationServerStatus.OnlineServer Then
                        Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} successfully removed token hardware using an online server.", EventLogEntryType.Information, 1562)
                    ElseIf result.Status = AuthenticationServerStatus.ExternalAccessServer Then
                        Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} successfully removed token hardware using an external server.", EventLogEntryType.Information, 1563)
                    End If
                Case ComplexityCheckReturnCodes.ServerUnavailable
                    Log.AddText($"Online Server and external server unavailable.", True, "RemoveDeviceHardware")
                Case Else
                    Log.AddText($"Online Server and external server connection failed ({complexityCode}).", True, "RemoveDeviceHardware")

                    'Write failure to event log
                    Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to remove token hardware for {accountAndDomainName} with return code {complexityCode}", EventLogEntryType.Warning, 2568)
            End Select
        Catch e As Exception
            Log.AddText($"An unexpected error occurred in RemoveTokenHardware. {e}.", True, "RemoveDeviceHardware")
            ' The event log entry records only the exception message. The full exception goes to
            ' the file log on the line above.
            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in RemoveTokenHardware. {Environment.NewLine}{e.Message}", EventLogEntryType.Error, 3567)
        End Try
        Log.AddText($"Returning RemoveTokenHardware: {complexityCode}", True, "RemoveDeviceHardware")
        Log.AddLineBlank()

        Return CInt(complexityCode)
    End Function

    ''' <summary>
    ''' Returns a LogonReturnCodes value as an Integer, not a ComplexityCheckReturnCodes value.
    ''' Unlike the hardware methods, it checks for an empty account name before normalizing. It
    ''' writes no event entries for success or server failure, only for exceptions.
    ''' </summary>
    Public Function SendRealTimeToken(accountName As String) As Integer Implements IFenrirexWinDLA.SendRealTimeToken
        Log.AddHeader1("SendRealTimeToken")
        Log.AddText("Received values        accountName: " & accountName, True, "SendRealTimeToken")
        ' A Nothing or empty name is rejected before CheckModifyForMspUniqueId or the Singleton
        ' are touched. No server call is attempted for it.
        If String.IsNullOrEmpty(accountName) Then
            Log.AddText("No accountName specified, returning AccountRelatedErrors.", True, "SendRealTimeToken")
            Log.AddText("SendRealTimeToken complete.", True, "SendRealTimeToken")
            Log.AddLineBlank()

            ' This early return writes its own "complete" line and blank line, because the shared
            ' closing lines at the end of the method are skipped.
            Return LogonReturnCodes.AccountRelatedErrors

        End If

        accountName = Authenticate.CheckModifyForMspUniqueId(accountName)

        Dim returnCode As LogonReturnCodes = LogonReturnCodes.ServiceNotAvailable
        Try
            Log.AddText("Getting Authentication Server Status from Singleton.", True, "SendRealTimeToken")
            Dim currentStatus As AuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus
            Log.AddText($"currentStatus: {currentStatus}", True, "SendRealTimeToken")

            If currentStatus = AuthenticationServerStatus.Offline Then
                'Can not do this while offline. There is no offline option to
                Log.AddText("Unabled to send realtime token when Offline. Returning ServiceNotAvailable", True, "SendRealTimeToken")
                Log.AddLineBlank()
                ' This return skips both closing log lines, the "Returning" line and the
                ' "complete" line.
                Return LogonReturnCodes.ServiceNotAvailable
            End If

            Log.AddText("Sending token via Online or External servers.", True, "SendRealTimeToken")
            ' This blocks on the asynchronous send. Either server type can satisfy the request,
            ' and result.Status reports which one did.
            Dim result = Authenticate.SendRealTimeTokenOnlineAsync(accountName).GetAwaiter.GetResult()
            returnCode = result.Code
            ' Only the file log records the outcome here. A success whose status is neither
            ' OnlineServer nor ExternalAccessServer logs nothing beyond the earlier lines.
            Select Case returnCode
                Case LogonReturnCodes.Succeeded
                    If result.Status = AuthenticationServerStatus.OnlineServer Then
                        Log.AddText($"Token sent via Online Server.", True, "SendRealTimeToken")

                    ElseIf result.Status = AuthenticationServerStatus.ExternalAccessServer Then
                        Log.AddText($"Token sent via External Access Server.", True, "SendRealTimeToken")
                    End If
                Case LogonReturnCodes.ServiceNotAvailable
                    Log.AddText($"Online or external server was not available.", True, "SendRealTimeToken")
                Case Else
                    Log.AddText($"Online or external server connection failed ({returnCode}).", True, "SendRealTimeToken")
            End Select
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in SendRealTimeToken. {ex}", True, "SendRealTimeToken")
            ' Event 3892 is the only event log entry this method writes.
            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in SendRealTimeToken.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 3892)
        End Try
        Log.AddText($"Returning SendRealTimeToken: {returnCode}", True, "SendRealTimeToken")
        Log.AddText("SendRealTimeToken complete.", True, "SendRealTimeToken")
        Log.AddLineBlank()

        Return CInt(returnCode)
    End Function

    ''' <summary>
    ''' Returns a LogonReturnCodes value as an Integer. The checks run in a fixed order: empty name,
    ''' local SAM account, normalization, policy-based passcode check, then either offline
    ''' validation against the local user cache or online validation. After a successful online
    ''' validation, the local cache is refreshed so that later offline logons can succeed.
    ''' </summary>
    Public Function ValidateUser(accountAndDomainName As String, passcode As String) As Integer Implements IFenrirexWinDLA.ValidateUser
        Log.AddHeader1("ValidateUser")
        Log.AddText("Received values         accountName: " & accountAndDomainName, True, "ValidateUser")
        ' The passcode is logged only through Logfile.FormatPassword.
        Log.AddText("                           passcode: " & Logfile.FormatPassword(passcode, ""), True, "ValidateUser")

        If String.IsNullOrEmpty(accountAndDomainName) Then
            Log.AddText("No accountName specified. Return AccountRelatedErrors.", True, "ValidateUser")
            Log.AddLineBlank()

            ' An empty account name is rejected before the SAM check, the MSP normalization and
            ' the policy read.
            Return LogonReturnCodes.AccountRelatedErrors

        End If

        ' The SAM check uses the name exactly as received, before MSP normalization. When it
        ' passes, the method returns Succeeded immediately, without checking the passcode, the
        ' policy, the server status or writing any event entry.
        If Authenticate.IsValidLocalSAMAccount(accountAndDomainName) Then
            'Authenticate to local SAM account
            'This is the same as the DLL-based Windows Desktop Agent. Must have succeeded or returned right there so we can use SAML MFA
            Log.AddText("We have a successful local SAM Account logon. Return Succeeded.", True, "ValidateUser")
            Log.AddLineBlank()
            Return LogonReturnCodes.Succeeded
        End If

        ' Normalization happens after the SAM check, so the local-account path never sees the
        ' modified name.
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

        Log.AddText("Getting shared GPO settings from Singleton.", True, "ValidateUser")
        ' The policy is read once here and reused for the passcode check, the offline branch, the
        ' handling of unknown users and the cache update.
        Dim gpoSettings As DesktopLoginAgentPolicy = Singleton.Instance().GetDesktopLoginAgentPolicyValues()

        ' An empty passcode is refused only when the policy does not allow username-and-password
        ' logons without an OTP. For example, passcode "" with AllowUsernameAndPasswordNonOTP
        ' False returns InvalidPIN. With the setting True, an empty passcode continues to server
        ' or local validation.
        If String.IsNullOrEmpty(passcode) And Not gpoSettings.AllowUsernameAndPasswordNonOTP Then
            Log.AddText("No passcode specified. Return InvalidPIN.", True, "ValidateUser")
            Log.AddLineBlank()

            Return LogonReturnCodes.InvalidPIN
        End If

        ' This value is returned when offline logons are disabled, when an exception occurs before
        ' a result code is assigned, or when the online server reports it.
        Dim returnCode As LogonReturnCodes = LogonReturnCodes.ServiceNotAvailable

        Try
            Log.AddText("Getting Authentication Server Status from Singleton.", True, "ValidateUser")
            Dim currentStatus As AuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus
            Log.AddText($"currentStatus: {currentStatus}", True, "ValidateUser")

            ' While offline, validation can only use the locally cached user data, and only if the
            ' policy permits offline logons.
            If currentStatus = AuthenticationServerStatus.Offline Then
                'Try local system DLL first incase we eventually load a closer listening agent. Check the DLL setting first
                Log.AddText("Authenticating Offline.", True, "ValidateUser")
                Log.AddText($"DisableOfflineLogons: {gpoSettings.DisableOfflineLogons}", True, "ValidateUser")
                ' When offline logons are disabled, returnCode stays ServiceNotAvailable and no
                ' event entry is written.
                If gpoSettings.DisableOfflineLogons Then
                    Log.AddText("Offline logins have been disabled.", True, "ValidateUser")
                Else
                    'This is the same as the DLL-based Windows Desktop Agent. Use local system DLL to see if user has permission to logon
                    Log.AddText("Using local system for logon.", True, "ValidateUser")
                    Dim user As DLAUser
                    Try
                        Log.AddText("Loading DLA user", True, "ValidateUser")
                        user = New DLAUser(accountAndDomainName)
                        user.Load()
                        Log.AddText($"User {user} loaded", True, "ValidateUser")
                    Catch ex As Exception
                        Log.AddText($"Unexpected error occurred loading user. {vbCrLf}{ex}", True, "ValidateUser")
                        ' A failure to load the local user returns AccountRelatedErrors straight
                        ' away. It skips authentication, event logging and the closing log lines.
                        Return LogonReturnCodes.AccountRelatedErrors
                    End Try

                    ' The loaded user object and the passcode are checked locally. The result then
                    ' goes through the same code-to-event mapping as the online branch.
                    returnCode = Authenticate.AuthenticateUserLocal(user, passcode)
                    Log.AddText($"AuthenticateUserLocal retCode: {returnCode}", True, "ValidateUser")
                    Select Case returnCode
                        ' SucceededPasswordExpired is treated as a success for event logging. It
                        ' is returned unchanged, so the caller still sees the expired-password
                        ' code.
                        Case LogonReturnCodes.Succeeded, LogonReturnCodes.SucceededPasswordExpired
                            'Write success to event log
                            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} successfully authenticated offline using local system desktop logon engine.", EventLogEntryType.Information, 1552)
                            Log.AddText($"{accountAndDomainName} successfully authenticated offline using local system desktop logon engine.", True, "ValidateUser")

                        Case LogonReturnCodes.InvalidAccount
                            Log.AddText("Fenrirex User does not exist.", True, "ValidateUser")

                            ' An unknown user is turned into Succeeded only when the policy allows
                            ' non-OTP logons. Otherwise returnCode stays InvalidAccount.
                            If gpoSettings.AllowUsernameAndPasswordNonOTP Then
                                'Unlike the AuthenticationServer, allow login with only a username and password
                                Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP allows non-Fenrirex users to login using the local server. Return success for OTC authentication", True, "ValidateUser")
                                Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} is not an Fenrirex user however Allow Username And Password for non-Fenrirex users is allowed using the local server. Return success for OTC authentication.", EventLogEntryType.Information, 1558)
                                returnCode = LogonReturnCodes.Succeeded

                            Else
                                Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP disallows non-Fenrirex users to login using the local system.", True, "ValidateUser")
                                Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} is not an Fenrirex user and Allow Username And Password for non-Fenrirex users is not allowed using the local server. Returning invalid logon attempt.", EventLogEntryType.Warning, 2562)
                            End If

                        ' Event ID 2550 is shared with the online invalid-passcode case and the
                        ' online catch-all case. The message text, not the ID, tells them apart.
                        Case LogonReturnCodes.InvalidPIN
                            'Write failure to event log
                            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to authenticate user {accountAndDomainName}. Invalid Passcode was supplied using local server.", EventLogEntryType.Warning, 2550)
                            Log.AddText("Failed to authenticate user " & accountAndDomainName & ". Invalid Passcode was supplied using local server.", True, "ValidateUser")

                        ' Any other local result keeps its code and writes Warning 2554.
                        Case Else
                            'Write failure to event log
                            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to authenticate user {accountAndDomainName}. Invalid Passcode was supplied to local system desktop logon engine.", EventLogEntryType.Warning, 2554)
                            Log.AddText("Offline Login complete failure.", True, "ValidateUser")
                    End Select

                End If

            Else
                'Make the Authentication Server check. Use the RADIUS server logic located in Authenticate.vb
                Log.AddText("Authenticating against online servers.", True, "ValidateUser")
                ' This blocks on the online validation. result.Status names the kind of server
                ' that answered and is included in the event messages.
                Dim result = Authenticate.AuthenticateUserOnlineAsync(accountAndDomainName, passcode).GetAwaiter.GetResult()
                returnCode = result.Code
                Log.AddText($"retCode: {returnCode}", True, "ValidateUser")
                Log.AddText($"status: {result.Status}", True, "ValidateUser")
                Select Case returnCode
                    Case LogonReturnCodes.Succeeded, LogonReturnCodes.SucceededPasswordExpired
                        'Write success to event log
                        Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} successfully authenticated to an {result.Status} server.", EventLogEntryType.Information, 1550)
                        Log.AddText($"{accountAndDomainName} successfully authenticated to an {result.Status} server.", True, "ValidateUser")

                        'We succeeded online. Update the DLL-cache
                        Log.AddText($"DisableOfflineLogons: {gpoSettings.DisableOfflineLogons}", True, "ValidateUser")
                        ' The local cache is only maintained when offline logons are enabled. If
                        ' the cache is not written here, the offline branch has nothing up to date
                        ' to validate against.
                        If gpoSettings.DisableOfflineLogons Then
                            Log.AddText("Offline Logons are disabled, nothing to record locally.", True, "ValidateUser")
                        Else
                            ' A failure while updating the cache is logged only. returnCode keeps
                            ' the online success value, so the logon still succeeds.
                            Try
                                Log.AddText("Loading DLA user", True, "ValidateUser")
                                Dim user As New DLAUser(accountAndDomainName)
                                user.Load()
                                Log.AddText($"User {user} loaded", True, "ValidateUser")
                                Log.AddText("Calling UpdateCacheEntryFromDirectory()", True, "ValidateUser")
                                ' The cache entry is refreshed from the directory before the login
                                ' message is built from user.LastLogins.
                                user.UpdateCacheEntryFromDirectory()
                                'We should always have the LastLogins since you can't logon without having it set
                                Dim message As String = Fenrirex.PinGrid.Engine.GetMessage(DateTime.UtcNow, user.LastLogins, Log)
                                Log.AddText($"message: {message}", True, "ValidateUser")
                                Log.AddText("Running RecordValidLogin", True, "ValidateUser")
                                user.RecordValidLogin(message)
                            Catch ex As Exception
                                Log.AddText($"Unexpected error occurred processing the user {accountAndDomainName}: {ex}", True, "ValidateUser")
                            End Try

                        End If

                    Case LogonReturnCodes.InvalidAccount
                        Log.AddText("Fenrirex User does not exist.", True, "ValidateUser")

                        ' This rule matches the offline branch: an unknown user becomes Succeeded
                        ' only when the policy allows non-OTP logons. Otherwise InvalidAccount is
                        ' returned.
                        If gpoSettings.AllowUsernameAndPasswordNonOTP Then
                            Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP allows non-Fenrirex users to login. Returning Succeeded", True, "ValidateUser")
                            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} is not an Fenrirex user however Allow Username And Password for non-Fenrirex users is allowed. Return Succeeded for OTC authentication.", EventLogEntryType.Information, 1555)
                            returnCode = LogonReturnCodes.Succeeded
                        Else
                            Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP disallows non-Fenrirex users to login. Returning InvalidAccount", True, "ValidateUser")
                            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountAndDomainName} is not an Fenrirex user and Allow Username And Password for non-Fenrirex users is not allowed. Returning invalid logon attempt.", EventLogEntryType.Warning, 2559)
                        End If

                    Case LogonReturnCodes.InvalidPIN
                        Log.AddText($"Invalid Passcode was supplied to an {result.Status} server.", True, "ValidateUser")
                        'Write failure to event log
                        Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to authenticate user {accountAndDomainName}. Invalid Passcode was supplied to an {result.Status} server.", EventLogEntryType.Warning, 2550)

                    ' ServiceNotAvailable from the server writes Warning 2557. The message points
                    ' readers to earlier event entries for the underlying cause.
                    Case LogonReturnCodes.ServiceNotAvailable
                        Log.AddText($"Failed to authenticate user {accountAndDomainName}. An Authentication Server could not be contacted.", True, "ValidateUser")
                        'Write failure to event log
                        Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to authenticate user {accountAndDomainName}. An Authentication Server could not be contacted, see previous event log entries for further information.", EventLogEntryType.Warning, 2557)

                    ' Any remaining code is returned unchanged. The code itself and the server
                    ' status are written to the event.
                    Case Else
                        'Write failure to event log
                        Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Failed to authenticate user {accountAndDomainName} to an {result.Status} server. Error code: {returnCode}", EventLogEntryType.Warning, 2550)

                End Select

            End If

        Catch ex As Exception
            ' An exception leaves returnCode at whatever value it held at that point: the default,
            ' or a code already assigned by a branch.
            Log.AddText($"An unexpected error occurred in ValidateUser: {ex}", True, "ValidateUser")
            Fenrirex.EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in ValidateUser:{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3894)
        End Try
        Log.AddText($"Returning ValidateUser code: {returnCode}", True, "ValidateUser")
        Log.AddText("ValidateUser complete.", True, "ValidateUser")
        Log.AddLineBlank()

        ' Codes changed by the policy, such as InvalidAccount becoming Succeeded, are returned
        ' here in their changed form.
        Return CInt(returnCode)

    End Function

End Class
