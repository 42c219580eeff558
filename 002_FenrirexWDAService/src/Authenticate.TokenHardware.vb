' Three shared async methods send token requests to the authentication server, each through the
' authentication server manager taken from the directory singleton. ChangeTokenHardware and
' AddTokenHardware follow the same path. They build form fields, read the global settings and the
' desktop login agent policy, look up a WSAPI password for the account, split the account and
' domain, and post with those credentials. They then map the response to a return code, may
' refresh the user cache entry, and query the server status. GetUserProperty posts without
' credentials and returns the parsed result text. All three methods catch exceptions, log them,
' and return a fallback value instead of throwing.
Imports Fenrirex.Core
Imports Fenrirex.WDA

Partial Public NotInheritable Class Authenticate

#Region "Public Methods"

    ''' <summary>
    ''' Enables or disables self service (biometric) logon for a specified Swivel token.
    ''' </summary>
    ''' <param name="tokenId">Swivel token identifier.</param>
    ''' <param name="enabled">Indicates if token is enabled or disabled.</param>
    ''' <returns>Primitive Type: ComplexityCheckReturnCodes - The return code from the authentication server.</returns>
    Public Shared Async Function ChangeTokenHardware(accountAndDomainName As String, enabled As Boolean, tokenId As String) As Task(Of
        (returnCode As ComplexityCheckReturnCodes, serverStatus As AuthenticationServerStatus))

        Log.AddHeader2("ChangeTokenHardware")
        Log.AddText($"                accountAndDomainName: {accountAndDomainName}")
        Log.AddText($"                             enabled: {enabled}")
        Log.AddText($"                             tokenId: {tokenId}")

        Dim postData As New Dictionary(Of String, String)

        Try

            postData.Add("accountName", accountAndDomainName)
            ' The flag is sent as the lowercase literals "true" or "false", not as
            ' Boolean.ToString, which would give "True" or "False".
            postData.Add("enabled", If(enabled, "true", "false"))
            postData.Add("tokenID", tokenId)

            Dim openPassword As String = String.Empty

            Log.AddText("Getting global settings")
            ' The settings are needed only for the password lookup below. The policy is read now
            ' but used only after a successful post, to decide whether to update the cache.
            Dim settings = Fenrirex.WDA.Directory.Singleton.Instance.GetGlobalSettings()
            Dim dlaPolicy = Fenrirex.WDA.Directory.Singleton.Instance().GetDesktopLoginAgentPolicyValues
            Dim userAndPw As UserApiPasswordDetails = GetUserWsapiPassword(accountAndDomainName, settings)

            ' With a null or empty password the method stops before contacting the server. It
            ' returns the same pair as the Catch block, so callers cannot tell this case from an
            ' exception.
            If String.IsNullOrEmpty(userAndPw.Password) Then
                Log.AddText("Unable to continue as AD password is not available to authenticate to the WSAPI.")
                Return (ComplexityCheckReturnCodes.NoServerResponse, AuthenticationServerStatus.Unknown)
            End If

            openPassword = userAndPw.Password
            ' The password goes through Logfile.FormatPassword and is never written to the log
            ' directly.
            Log.AddText($"WsApi password: {Logfile.FormatPassword(openPassword)}")

            ' Get parsed account and domain name
            Dim nameParts = GetAccountAndDomainNameValues(accountAndDomainName)
            Log.AddText($"accountName: {nameParts.accountName}")
            Log.AddText($"domainName: {nameParts.domainName}")

            Log.AddText("Getting Authentication Server Manager from Singleton.")
            Dim authServerManager = Fenrirex.WDA.Directory.Singleton.Instance().GetAuthenticationServerManager

            Log.AddText("Calling PostDataToServerAsync() for TokenHardwareEnabled")
            ' This overload also takes the split account and domain and the WSAPI password, while
            ' postData still carries the combined accountAndDomainName as accountName.
            Dim serverResponse = Await authServerManager.PostDataToServerAsync("TokenHardwareEnabled", postData, nameParts.accountName, nameParts.domainName,
                                                                                    openPassword)
            Log.AddText($"Got data from url: {serverResponse}")
            ' GeneralFailure is only a starting value, because both branches below overwrite it.
            Dim complexityCode As ComplexityCheckReturnCodes = ComplexityCheckReturnCodes.GeneralFailure
            If serverResponse.Success Then
                complexityCode = ComplexityCheckReturnCodes.Success
                Log.AddText($"complexityCode: {complexityCode}")

                ' After a successful change the cached user entry is refreshed, keyed by the user
                ' returned with the password. This step is skipped when the policy disables
                ' offline logons.
                If dlaPolicy.DisableOfflineLogons = False Then
                    UpdateUserCacheEntry(userAndPw.User, accountAndDomainName)
                End If

            Else
                ' anything else is a failure
                complexityCode = ComplexityCheckReturnCodes.NoServerResponse
            End If

            Log.AddText($"Return Code: {complexityCode}")
            ' The status is queried again after the post. If that call throws, the Catch block
            ' returns NoServerResponse even when the server already accepted the change.
            Return (complexityCode, Await authServerManager.GetStatusAsync())

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred calling ChangeTokenHardware. {ex.Message}")
            ' Any exception from the singleton, the password lookup, the post or the status query
            ' ends up here with the same fallback pair.
            Return (ComplexityCheckReturnCodes.NoServerResponse, AuthenticationServerStatus.Unknown)
        End Try

    End Function

    ''' <summary>
    ''' Gets an Fenrirex user property.
    ''' </summary>
    ''' <param name="names">Property name to be returned.</param>
    ''' <returns>Primitive Type: System.String</returns>
    Public Shared Async Function GetUserProperty(accountAndDomainName As String, names As String) As Task(Of String)

        Log.AddHeader2("GetUserProperty")
        Log.AddText($"                accountAndDomainName: {accountAndDomainName}")
        Log.AddText($"                               names: {names}")

        Dim postData As New Dictionary(Of String, String)
        ' The result stays Nothing unless the response succeeds, so the caller gets Nothing both
        ' for an unsuccessful response and for an exception.
        Dim serverParsedResult As String = Nothing

        Try

            postData.Add("accountName", accountAndDomainName)
            postData.Add("names", names)

            Log.AddText("Getting Authentication Server Manager from Singleton.")
            Dim authServerManager = Fenrirex.WDA.Directory.Singleton.Instance().GetAuthenticationServerManager

            Log.AddText("Calling PostDataToServerAsync() for GetUserProperty")
            ' This overload is called without account, domain or password, unlike the two token
            ' hardware methods.
            Dim serverResponse = Await authServerManager.PostDataToServerAsync("GetUserProperty", postData)
            Log.AddText($"Got data from url: {serverResponse}")
            If serverResponse.Success Then
                ' Only a successful response is parsed, and the parsed text is returned unchanged.
                serverParsedResult = serverResponse.ParseResult()
                Log.AddText($"Got success. Returning parsed result: {serverParsedResult}")
            End If

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred calling GetUserProperty. {ex.Message}")
            Return Nothing
        End Try

        Return serverParsedResult

    End Function

    ''' <summary>
    ''' Adds a new Swivel token to a specified user's account.
    ''' </summary>
    ''' <param name="tokenId">Swivel token identifier.</param>
    ''' <param name="enabled">Indicates if token is enabled or disabled.</param>
    ''' <param name="tokenType">Type of token.</param>
    ''' <param name="remoteSeed">Represents the seed value stored on the device.</param>
    ''' <returns>Primitive Type: ComplexityCheckReturnCodes - The return code from the authentication server.</returns>
    Public Shared Async Function AddTokenHardware(accountAndDomainName As String, enabled As Boolean, tokenType As DeviceTypes, tokenId As String,
                                                  remoteSeed As String) As Task(Of (Complexity As ComplexityCheckReturnCodes, Status As AuthenticationServerStatus))

        Log.AddHeader2("AddTokenHardware")
        Log.AddText($"                accountAndDomainName: {accountAndDomainName}")
        Log.AddText($"                             enabled: {enabled}")
        Log.AddText($"                           tokenType: {tokenType}")
        Log.AddText($"                             tokenId: {tokenId}")

        Dim authServerManager As AuthenticationServerManager
        Dim postData As New Dictionary(Of String, String)

        Try

            Log.AddText("Getting Authentication Server Manager from Singleton.")
            authServerManager = Fenrirex.WDA.Directory.Singleton.Instance().GetAuthenticationServerManager
            ' The status is fetched before any field is built. This value is only logged and is
            ' not the status returned at the end.
            Dim serverStatus = Await authServerManager.GetStatusAsync()

            ' New Version throws on a null or malformed string. That lands in the Catch block and
            ' yields NoServerResponse with Unknown status.
            Dim serverVersion As New Version(authServerManager.CurrentFenrirexServerVersion)
            Log.AddText($"Server version is: {serverVersion} and status is: {serverStatus}.")

            postData.Add("accountName", accountAndDomainName)
            postData.Add("enabled", If(enabled, "true", "false"))
            postData.Add("tokenType", tokenType.ToString)
            postData.Add("tokenID", tokenId)

            ' Version compares each component as a number. For example, server 4.10 against a
            ' minimum of 4.9 compares 10 with 9, so the server counts as newer, where a plain
            ' string comparison would put "4.10" below "4.9".
            Dim minPushVersion As New Version(MinimumPushVersion)
            Log.AddText($"Performing add token hardware against server version {minPushVersion}")
            If serverVersion >= minPushVersion Then
                Log.AddText("Found server version that supports remote seed parameter. Adding parameter.")
                ' Only servers at or above the minimum receive remoteSeed, and the seed itself is
                ' never logged.
                postData.Add("remoteSeed", remoteSeed)
            Else
                Log.AddText("Found server version that does not support remote seed parameter. Excluding parameter.")
            End If

            Dim openPassword As String = String.Empty

            Log.AddText("Getting global settings")
            Dim settings = Fenrirex.WDA.Directory.Singleton.Instance().GetGlobalSettings()
            Dim dlaPolicy = Fenrirex.WDA.Directory.Singleton.Instance().GetDesktopLoginAgentPolicyValues
            ' In this method the password lookup runs after two server calls, the status query and
            ' the version read, whereas ChangeTokenHardware does it first.
            Dim userAndPw As UserApiPasswordDetails = GetUserWsapiPassword(accountAndDomainName, settings)

            If String.IsNullOrEmpty(userAndPw.Password) Then
                Log.AddText("Unable to continue as AD password is not available to authenticate to the WSAPI.")
                Return (ComplexityCheckReturnCodes.NoServerResponse, AuthenticationServerStatus.Unknown)
            End If

            openPassword = userAndPw.Password
            Log.AddText($"WsApi password: {Logfile.FormatPassword(openPassword)}")

            ' Get parsed account and domain name
            Dim nameParts = GetAccountAndDomainNameValues(accountAndDomainName)
            Log.AddText($"accountName: {nameParts.accountName}")
            Log.AddText($"domainName: {nameParts.domainName}")

            Log.AddText("Calling PostDataToServerAsync() for TokenHardwareEnabled")
            ' The action name sent here is "TokenHardwareAdd". The field set differs from
            ' ChangeTokenHardware by tokenType and the optional remoteSeed.
            Dim serverResponse = Await authServerManager.PostDataToServerAsync("TokenHardwareAdd", postData, nameParts.accountName, nameParts.domainName,
                                                                                    openPassword)
            Log.AddText($"Got data from url: {serverResponse}")
            Dim complexityCode As ComplexityCheckReturnCodes = ComplexityCheckReturnCodes.GeneralFailure
            If serverResponse.Success Then
                complexityCode = ComplexityCheckReturnCodes.Success
                Log.AddText($"complexityCode: {complexityCode}")

                ' This is the same cache rule as in ChangeTokenHardware: the entry is refreshed
                ' only after success and only while offline logons are allowed.
                If dlaPolicy.DisableOfflineLogons = False Then
                    UpdateUserCacheEntry(userAndPw.User, accountAndDomainName)
                End If

            Else
                ' anything else is a failure
                complexityCode = ComplexityCheckReturnCodes.NoServerResponse
            End If

            Log.AddText($"Return Code: {complexityCode}")
            ' The status is queried again here instead of reusing the earlier serverStatus, so the
            ' caller sees the server state after the add.
            Return (complexityCode,  Await authServerManager.GetStatusAsync())

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred calling AddTokenHardware. {ex.Message}")
            Return (ComplexityCheckReturnCodes.NoServerResponse, AuthenticationServerStatus.Unknown)
        End Try

    End Function


#End Region

End Class
