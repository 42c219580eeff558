' Sends device-pairing, device-sync and AD password-change requests to the authentication server
' through the shared AuthenticationServerManager taken from Singleton. GetPairKeyParameters,
' PairDevice and SyncDevice follow the same sequence. They read the global settings, fetch the
' user's WSAPI password with GetUserWsapiPassword, split the account into account and domain
' names, and post a named operation with a string dictionary. Each then pairs the outcome with the
' manager's GetStatusAsync result. ChangeADPassword skips the password lookup and turns any
' exception into False.
Imports Fenrirex
Imports Fenrirex.Core
Imports Fenrirex.WDA.Directory
Imports Singleton = Fenrirex.WDA.Directory.Singleton

Partial Public NotInheritable Class Authenticate

    ''' <summary>
    ''' Returns the server's raw Result text and the manager status. Unlike PairDevice and
    ''' SyncDevice, this post passes no timeout, so the manager's default applies.
    ''' </summary>
    Public Shared Async Function GetPairKeyParameters(accountName As String) As Task(Of (String, AuthenticationServerStatus))

        Log.AddHeader2("GetPairKeyParameters")
        Log.AddText("                         accountName: " + accountName)

        Dim wsApiPwd = String.Empty

        Log.AddText("Getting global settings")
        Dim ags = Singleton.Instance().GetGlobalSettings()

        Dim userApiPasswordDetails = GetUserWsapiPassword(accountName, ags)

        ' Without a WSAPI password the server is never contacted. The status returned is the
        ' enum's zero value, not one obtained from GetStatusAsync.
        If String.IsNullOrEmpty(userApiPasswordDetails.Password) Then
            Log.AddText("Unable to continue as AD password is not available to authenticate to the WSAPI.")
            Return (Nothing, 0)
        End If

        wsApiPwd = userApiPasswordDetails.Password

        ' The password goes through Logfile.FormatPassword and is never written to the log
        ' directly.
        Log.AddText($"WsApi password: {Fenrirex.Logfile.FormatPassword(wsApiPwd, "Windows Desktop Agent")}")

        'Get accountName  and domainName from sAMAccountName...
        Dim accountAndDomainNameValues = GetAccountAndDomainNameValues(accountName)

        Log.AddText($"accountName: {accountAndDomainNameValues.Item1}")
        Log.AddText($"domainName: {accountAndDomainNameValues.Item2}")

        Log.AddText("Getting Authentication Server Manager from Singleton.")
        Dim authenticationServerManager As AuthenticationServerManager = Singleton.Instance().GetAuthenticationServerManager()

        Dim postData As New Dictionary(Of String, String) From {
            {"accountName", accountName}
        }

        Log.AddText("Calling GetPairKeyParameters()")
        ' The body carries accountName exactly as passed in. The split account name, domain name
        ' and WSAPI password go to the post as separate credential arguments.
        Dim response As ServerResponse = Await authenticationServerManager.PostDataToServerAsync("GetPairKeyParameters", postData, accountAndDomainNameValues.Item1, accountAndDomainNameValues.Item2, wsApiPwd)
        Log.AddText($"Returned data from url (GetPairKeyParameters): {response}")

        ' The status is awaited only after the post has finished, so it reflects the manager's
        ' state following this request.
        Return (response.Result, Await authenticationServerManager.GetStatusAsync())

    End Function

    ''' <summary>
    ''' Requires a WSAPI password for accountName. On a failed response it returns Nothing with the
    ''' status, and on success it returns ParseResult rather than the raw Result.
    ''' </summary>
    Public Shared Async Function PairDevice(accountName As String, messageId As String, tokenType As String, isUpdate As Boolean, deviceId As String) As Task(Of (String, AuthenticationServerStatus))

        Log.AddHeader2("PairDevice")
        Log.AddText($"                       accountName: {accountName}")
        Log.AddText($"                         messageId: {messageId}")
        Log.AddText($"                         tokenType: {tokenType}")
        Log.AddText($"                          isUpdate: {isUpdate}")
        Log.AddText($"                          deviceId: {deviceId}")

        Dim wsApiPwd = String.Empty

        Log.AddText("Getting global settings")
        Dim ags = Singleton.Instance().GetGlobalSettings()

        Dim userApiPasswordDetails = GetUserWsapiPassword(accountName, ags)

        If String.IsNullOrEmpty(userApiPasswordDetails.Password) Then
            Log.AddText("Unable to continue as AD password is not available to authenticate to the WSAPI.")
            Return (Nothing, 0)
        End If

        wsApiPwd = userApiPasswordDetails.Password

        Log.AddText($"WsApi password: {Fenrirex.Logfile.FormatPassword(wsApiPwd, "Windows Desktop Agent")}")

        'Get accountName  and domainName from sAMAccountName...
        Dim accountAndDomainNameValues = GetAccountAndDomainNameValues(accountName)

        Log.AddText($"accountName: {accountAndDomainNameValues.Item1}")
        Log.AddText($"domainName: {accountAndDomainNameValues.Item2}")

        Log.AddText("Getting Authentication Server Manager from Singleton.")
        Dim authenticationServerManager As AuthenticationServerManager = Singleton.Instance().GetAuthenticationServerManager()

        ' The policy is read on every call, so a changed DevicePairTimeout takes effect on the
        ' next pairing attempt.
        Dim desktopLoginAgentPolicyValues As DesktopLoginAgentPolicy = Singleton.Instance().GetDesktopLoginAgentPolicyValues()

        ' All values must be strings, so isUpdate is written as lowercase "true" or "false"
        ' instead of Boolean.ToString, which would give "True" or "False".
        Dim postData As New Dictionary(Of String, String) From {
            {"accountName", accountName},
            {"messageId", messageId},
            {"tokenType", tokenType},
            {"isUpdate", If(isUpdate, "true", "false")},
            {"deviceId", deviceId}
        }

        ' TotalSeconds can be fractional, so a timeout of 90 seconds logs as 90 and one of 1.5
        ' seconds logs as 1.5.
        Log.AddText($"Calling PairDevice() using timeout of {desktopLoginAgentPolicyValues.DevicePairTimeout.TotalSeconds} seconds.")
        Dim response As ServerResponse = Await authenticationServerManager.PostDataToServerAsync("PairDevice", postData, accountAndDomainNameValues.Item1, accountAndDomainNameValues.Item2, wsApiPwd, desktopLoginAgentPolicyValues.DevicePairTimeout)
        Log.AddText($"Returned data from url (PairDevice): {response}")

        ' A failed response still yields a status, so callers can tell a server failure from the
        ' missing-password case, which returns status zero.
        If Not response.Success Then

            Return (Nothing, Await authenticationServerManager.GetStatusAsync())

        Else

            Return (response.ParseResult, Await authenticationServerManager.GetStatusAsync())

        End If

    End Function

    ''' <summary>
    ''' Reports only whether the server accepted the sync and discards any returned data. It reuses
    ''' DevicePairTimeout as its timeout because no separate sync timeout is read.
    ''' </summary>
    Public Shared Async Function SyncDevice(accountName As String, deviceId As String) As Task(Of (Boolean, AuthenticationServerStatus))

        Log.AddHeader2("SyncDevice")
        Log.AddText($"                       accountName: {accountName}")
        Log.AddText($"                          deviceId: {deviceId}")

        Dim wsApiPwd = String.Empty

        Log.AddText("Getting global settings")
        Dim ags = Singleton.Instance().GetGlobalSettings()

        Dim userApiPasswordDetails = GetUserWsapiPassword(accountName, ags)

        If String.IsNullOrEmpty(userApiPasswordDetails.Password) Then
            Log.AddText("Unable to continue as AD password is not available to authenticate to the WSAPI.")
            ' Returns False with status zero. Callers cannot tell this case from a server
            ' rejection by the Boolean alone.
            Return (False, 0)
        End If

        wsApiPwd = userApiPasswordDetails.Password

        Log.AddText($"WsApi password: {Fenrirex.Logfile.FormatPassword(wsApiPwd, "Windows Desktop Agent")}")

        'Get accountName  and domainName from sAMAccountName...
        Dim accountAndDomainNameValues = GetAccountAndDomainNameValues(accountName)

        Log.AddText($"accountName: {accountAndDomainNameValues.Item1}")
        Log.AddText($"domainName: {accountAndDomainNameValues.Item2}")

        Log.AddText("Getting Authentication Server Manager from Singleton.")
        Dim authenticationServerManager As AuthenticationServerManager = Singleton.Instance().GetAuthenticationServerManager()
        Dim desktopLoginAgentPolicyValues As DesktopLoginAgentPolicy = Singleton.Instance().GetDesktopLoginAgentPolicyValues()

        Dim postData As New Dictionary(Of String, String) From {
            {"accountName", accountName},
            {"deviceId", deviceId}
        }

        Log.AddText($"Calling SyncDevice() with timeout {desktopLoginAgentPolicyValues.DevicePairTimeout.TotalSeconds} seconds")
        Dim response As ServerResponse = Await authenticationServerManager.PostDataToServerAsync("SyncDevice", postData, accountAndDomainNameValues.Item1, accountAndDomainNameValues.Item2, wsApiPwd, desktopLoginAgentPolicyValues.DevicePairTimeout)
        Log.AddText($"Returned data from url (SyncDevice): {response}")

        ' Unlike the other two methods, there is no Try block here, so exceptions from the post or
        ' GetStatusAsync reach the caller.
        Return (response.Success, Await authenticationServerManager.GetStatusAsync())

    End Function


    ''' <summary>
    ''' Posts the old and new AD passwords in the request body using the overload without credential
    ''' arguments, so no WSAPI password is needed. Any exception is logged and reported as False.
    ''' </summary>
    Public Shared Async Function ChangeADPassword(accountName As String, oldPassword As String, newPassword As String) As Task(Of Boolean)

        Log.AddHeader2("ChangeADPassword")
        Log.AddText("                         accountName: " + accountName)

        Try

            Log.AddText("Getting Authentication Server Manager from Singleton.")
            Dim authenticationServerManager As AuthenticationServerManager = Singleton.Instance().GetAuthenticationServerManager()

            ' Neither password is logged. Only accountName appears in the header lines above.
            Dim postData As New Dictionary(Of String, String) From {
                {"accountName", accountName},
                {"oldADPassword", oldPassword},
                {"newADPassword", newPassword}
            }

            Log.AddText("Calling PostDataToServerAsync(ChangeADpassword)")
            ' The operation name is passed as "ChangeADpassword", which differs in case from this
            ' method's name, and it must match what the server expects.
            Dim serverReturnData = Await authenticationServerManager.PostDataToServerAsync("ChangeADpassword", postData)
            Log.AddText($"Returned data from url (ChangeADPassword): {serverReturnData}")

            Return serverReturnData.Success

        Catch ex As Exception
            ' The full exception, including its stack trace, is logged before returning False, so
            ' callers only see the failure as False.
            Log.AddText($"Exception occurred changing user's AD Password. {ex}")
            Return False
        End Try


    End Function

End Class
