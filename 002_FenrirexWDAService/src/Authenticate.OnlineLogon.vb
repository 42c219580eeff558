' Each of the four functions asks the authentication server for something: it takes the server
' manager from the shared singleton, puts the request fields in a dictionary, posts them to a
' named endpoint, logs the reply and returns its parsed result. The logon and emergency-access
' paths turn a single-value reply into a logon return code. On success they pair that code with
' the server status, which a second call fetches after the post. On failure they return
' ErrorOccured with no status. The push path applies the policy's timeout, and the OATH path first
' gets a directory password and sends it with the account and domain values as extra credentials.
Imports Fenrirex.WDA.Directory

Partial Public NotInheritable Class Authenticate

    ''' <summary>
    ''' On success the status comes from a separate GetStatusAsync call made after the post, so it
    ''' shows the server state after this logon attempt. A failed post gives ErrorOccured and a
    ''' Nothing status, so callers must check the status for Nothing before using it.
    ''' </summary>
    Public Shared Async Function AuthenticateUserOnlineAsync(accountName As String, passcode As String) As Task(Of (Code As Core.LogonReturnCodes, Status As Core.AuthenticationServerStatus))

        Service.Log.AddHeader2("AuthenticateUserOnlineAsync")
        Service.Log.AddText("                         accountName: " & accountName, True, "AuthenticateUserOnlineAsync")
        ' The passcode value never reaches the log; only the fact that it is empty or non-empty
        ' does.
        Service.Log.AddText("                            passcode: " & If(String.IsNullOrEmpty(passcode), "<empty>", "********"), True, "AuthenticateUserOnlineAsync")

        ' Starts at ErrorOccured so any path that does not reach a parsed reply still reports an
        ' error.
        Dim returnCode As Core.LogonReturnCodes = Core.LogonReturnCodes.ErrorOccured
        Dim serverResponse As Core.ServerResponse

        Dim manager As Core.AuthenticationServerManager
        Service.Log.AddText("Getting Authentication Server Manager from Singleton.", True, "AuthenticateUserOnlineAsync")
        manager = Singleton.Instance.GetAuthenticationServerManager

        Dim values = New Dictionary(Of String, String)
        ' The keys are the field names the endpoint reads, so renaming them changes the request
        ' the server receives.
        values.Add("accountName", accountName)
        values.Add("passcode", passcode)
        Service.Log.AddText("Calling PostDataToServerAsync()", True, "AuthenticateUserOnlineAsync")
        serverResponse = Await manager.PostDataToServerAsync("AuthenticateUser", values)

        Service.Log.AddText(String.Format("Returned data from url (AuthenticateUser): {0}", serverResponse), True, "AuthenticateUserOnlineAsync")

        If serverResponse.Success Then
            ' the return value is a single value, not a json document
            returnCode = Directory.Common.GetReturnCode(serverResponse.ParseResult)
            Service.Log.AddText(String.Format("returnCode: {0}", returnCode), True, "AuthenticateUserOnlineAsync")


            ' GetStatusAsync is awaited only on this branch, so a failed post costs no second
            ' server call.
            Return (returnCode, Await manager.GetStatusAsync)
        Else
            returnCode = Core.LogonReturnCodes.ErrorOccured
            Return (returnCode, Nothing)
        End If

    End Function


    ''' <summary>
    ''' Works the same way as AuthenticateUserOnlineAsync but posts to VerifyEmergencyAccess. Its
    ''' tuple elements have no names, so callers read them as Item1 and Item2.
    ''' </summary>
    Public Shared Async Function AuthenticateUserEmergencyAccessAsync(accountName As String, passcode As String) As Task(Of (Core.LogonReturnCodes, Core.AuthenticationServerStatus))

        Service.Log.AddHeader2("AuthenticateUserEmergencyAccessAsync")
        Service.Log.AddText("                         accountName: " & accountName, True, "AuthenticateUserEmergencyAccessAsync")
        Service.Log.AddText("                            passcode: " & If(String.IsNullOrEmpty(passcode), "<empty>", "********"), True, "AuthenticateUserEmergencyAccessAsync")

        ' Has no starting value; both branches assign it before it is returned.
        Dim returnCode As Core.LogonReturnCodes
        Dim serverResponse As Core.ServerResponse

        Dim manager As Core.AuthenticationServerManager
        Service.Log.AddText("Getting Authentication Server Manager from Singleton.", True, "AuthenticateUserEmergencyAccessAsync")
        manager = Singleton.Instance.GetAuthenticationServerManager

        Dim values = New Dictionary(Of String, String) From {
            {"accountName", accountName},
            {"passcode", passcode}
        }
        Service.Log.AddText("Calling PostDataToServerAsync()", True, "AuthenticateUserEmergencyAccessAsync")
        serverResponse = Await manager.PostDataToServerAsync("VerifyEmergencyAccess", values)

        Service.Log.AddText(String.Format("Returned data from url (VerifyEmergencyAccess): {0}", serverResponse), True, "AuthenticateUserEmergencyAccessAsync")

        ' the return value is a single value, not a json document
        If serverResponse.Success Then
            returnCode = Directory.Common.GetReturnCode(serverResponse.ParseResult)
            Service.Log.AddText(String.Format("returnCode: {0}", returnCode), True, "AuthenticateUserEmergencyAccessAsync")

            Return (returnCode, Await manager.GetStatusAsync)
        Else
            returnCode = Core.LogonReturnCodes.ErrorOccured
            Return (returnCode, Nothing)
        End If


    End Function

    ''' <summary>
    ''' Returns the reply's parsed result as the push token, taken as it is, together with a status
    ''' that is fetched after the post whichever way the post went.
    ''' </summary>
    Public Shared Async Function StartPushAuthenticationAsync(accountName As String, transactionData As String, base64Cert As String) As Task(Of (String, Core.AuthenticationServerStatus))

        Service.Log.AddHeader2("StartPushAuthenticationAsync")
        Service.Log.AddText("                         accountName: " & accountName, True, "StartPushAuthenticationAsync")
        Service.Log.AddText("                     transactionData: " & transactionData, True, "StartPushAuthenticationAsync")
        Service.Log.AddText("                   base64Cert length: " & base64Cert.Length, True, "StartPushAuthenticationAsync")

        Dim pushToken As String

        Dim manager As Core.AuthenticationServerManager
        Service.Log.AddText("Getting Authentication Server Manager from Singleton.", True, "StartPushAuthenticationAsync")
        manager = Singleton.Instance.GetAuthenticationServerManager
        Dim policy As DesktopLoginAgentPolicy
        ' The policy is read here only for its PushAuthenticationTimeout, which is passed to the
        ' post below.
        policy = Singleton.Instance.GetDesktopLoginAgentPolicyValues

        Dim values = New Dictionary(Of String, String)
        values.Add("accountName", accountName)
        values.Add("transactionData", transactionData)
        ' These fixed fields describe the request as a Windows desktop logon; userAgent and
        ' clientIpAddress are sent as empty strings.
        values.Add("description", "Windows Logon")
        values.Add("userAgent", "")
        values.Add("client", "Windows Desktop")
        values.Add("host", "Windows Desktop")
        values.Add("iconUrl", "https://downloads.example/appicons/windows10.png")
        values.Add("clientIpAddress", "")

        Dim serverResponse As Core.ServerResponse
        Service.Log.AddText($"Calling StartPushAuthentication() with timeout of {policy.PushAuthenticationTimeout.TotalSeconds} seconds", True, "StartPushAuthenticationAsync")
        ' The third argument sets the timeout for this post. A policy timeout of 90 seconds, for
        ' example, is logged as 90 through TotalSeconds.
        serverResponse = Await manager.PostDataToServerAsync("StartPushAuthentication", values, policy.PushAuthenticationTimeout)
        Service.Log.AddText(String.Format("Returned data from url (StartPushAuthentication): {0}", serverResponse), True, "StartPushAuthenticationAsync")
        pushToken = serverResponse.ParseResult

        Dim status As Core.AuthenticationServerStatus = Await manager.GetStatusAsync
        Service.Log.AddText($"Returning response: {pushToken}, status: {status}", True, "StartPushAuthenticationAsync")
        Return (pushToken, status)

    End Function

    ''' <summary>
    ''' Returns the parsed reply of the GetOathUrl endpoint, or Nothing when no directory password
    ''' is available for the account.
    ''' </summary>
    Public Shared Async Function GetOathUrl(accountName As String) As Task(Of String)

        Service.Log.AddHeader2("GetOathUrl")
        Service.Log.AddText("                         accountName: " & accountName, True, "GetOathUrl")

        Dim wsapiPasswordDetails As UserApiPasswordDetails
        Dim wsapiPassword As String = String.Empty

        Service.Log.AddText("Getting global settings", True, "GetOathUrl")
        Dim globalSettings As DLAGlobalSettings = Singleton.Instance.GetGlobalSettings
        ' The directory password is needed because this endpoint authenticates to the WSAPI with
        ' the user's own credentials.
        wsapiPasswordDetails = GetUserWsapiPassword(accountName, globalSettings)
        ' A Nothing or empty password stops the function before any server call is made.
        If String.IsNullOrEmpty(wsapiPasswordDetails.Password) Then
            Service.Log.AddText("Unable to continue as AD password is not available to authenticate to the WSAPI.", True, "GetOathUrl")
            Return Nothing
        End If
        wsapiPassword = wsapiPasswordDetails.Password
        Service.Log.AddText($"WsApi password: {Fenrirex.Logfile.FormatPassword(wsapiPassword, "Windows Desktop Agent")}", True, "GetOathUrl")
        ' Item1 and Item2 of the result are logged and then passed as the account and domain
        ' credentials for the post.
        Dim accountAndDomainName = GetAccountAndDomainNameValues(accountName)
        Service.Log.AddText($"accountName: {accountAndDomainName.Item1}", True, "GetOathUrl")
        Service.Log.AddText($"domainName: {accountAndDomainName.Item2}", True, "GetOathUrl")


        Dim manager As Core.AuthenticationServerManager
        Service.Log.AddText("Getting Authentication Server Manager from Singleton.", True, "GetOathUrl")
        manager = Singleton.Instance.GetAuthenticationServerManager

        Dim values = New Dictionary(Of String, String)
        values.Add("accountName", accountName)
        Service.Log.AddText("Calling GetOathUrl()", True, "GetOathUrl")
        Dim serverResponse As Core.ServerResponse
        ' This overload sends the account, domain and password as credentials alongside the form
        ' values, while the form itself still carries the accountName exactly as the caller gave
        ' it.
        serverResponse = Await manager.PostDataToServerAsync("GetOathUrl", values, accountAndDomainName.Item1, accountAndDomainName.Item2, wsapiPassword)

        Service.Log.AddText(String.Format("Returned data from url (GetOathUrl): {0}", serverResponse), True, "GetOathUrl")

        ' The parsed result is returned as it is, without checking Success first.
        Return serverResponse.ParseResult

    End Function

End Class
