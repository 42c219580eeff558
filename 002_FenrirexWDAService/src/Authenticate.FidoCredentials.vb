' Three shared async methods on Authenticate send a user's token-hardware or FIDO credential
' change to the authentication server. Each one follows the same path. It reads global settings
' and policy from Singleton and gets the user's WSAPI password through GetUserWsapiPassword. It
' then splits the account from the domain and posts to the server with those credentials. On
' success it refreshes the user cache entry unless offline logons are disabled. It returns the
' outcome together with a freshly awaited server status, and a missing password or any exception
' returns a failure.
Imports Fenrirex.Core
Imports Fenrirex.Core.Models.Fido2
Imports Fenrirex.WDA.Directory
Imports Singleton = Fenrirex.WDA.Directory.Singleton

Partial Public NotInheritable Class Authenticate

#Region "Enable / disable token hardware for a user account"

    ''' <summary>
    ''' Success maps to ComplexityCheckReturnCodes.Success. A missing WSAPI password, a failed
    ''' server response and an exception all map to PasswordResetCodeInvalid, so a caller cannot
    ''' tell these cases apart by the code alone.
    ''' </summary>
    Public Shared Async Function RemoveTokenHardware(ByVal accountAndDomainName As String, ByVal tokenId As String) As Task(Of (Complexity As ComplexityCheckReturnCodes, Status As AuthenticationServerStatus))

        ' log the parameters
        Log.AddHeader2("RemoveTokenHardware")
        Log.AddText($"                accountAndDomainName: {accountAndDomainName}")
        Log.AddText($"                             tokenId: {tokenId}")

        ' The parameter keys are accountName and tokenID. The full combined account-and-domain
        ' string is sent as accountName, not the split account name.
        Dim parameters As New Dictionary(Of String, String)

        Try
            parameters.Add("accountName", accountAndDomainName)
            parameters.Add("tokenID", tokenId)

            Dim wsapiPassword As String = String.Empty
            Log.AddText("Getting global settings")
            Dim settings As DLAGlobalSettings = Singleton.Instance.GetGlobalSettings

            ' The returned tuple carries Password, used as the WSAPI credential, and User, which
            ' is reused later for the cache update.
            Dim data = Authenticate.GetUserWsapiPassword(accountAndDomainName, settings)

            ' With no password the method returns before any server call is made. The literal 0
            ' becomes the zero value of the status type.
            If String.IsNullOrEmpty(data.Password) Then
                Log.AddText("Unable to continue as AD password is not available to authenticate to the WSAPI.")
                Return (ComplexityCheckReturnCodes.PasswordResetCodeInvalid, 0)
            End If

            wsapiPassword = data.Password

            Log.AddText($"WsApi password: {Logfile.FormatPassword(wsapiPassword, "Windows Desktop Agent")}")

            ' get the account and domain name strings
            Dim accountAndDomain = Authenticate.GetAccountAndDomainNameValues(accountAndDomainName)
            ' Item1 is the account name and Item2 is the domain. They are passed to the server
            ' manager as separate credential arguments.
            Log.AddText($"accountName: {accountAndDomain.Item1}")
            Log.AddText($"domainName: {accountAndDomain.Item2}")

            ' get the authentication server manager from the Singleton
            Log.AddText("Getting Authentication Server Manager from Singleton.")
            Dim authenticationServerManager As AuthenticationServerManager = Singleton.Instance.GetAuthenticationServerManager
            ' The policy is read before the post, so the cache decision below uses the values in
            ' force when the call started.
            Dim policyValues As DesktopLoginAgentPolicy = Singleton.Instance.GetDesktopLoginAgentPolicyValues

            Log.AddText("Calling PostDataToServerAsync() for TokenHardwareEnabled")

            ' get the response from the server
            Dim response As ServerResponse = Await authenticationServerManager.PostDataToServerAsync("TokenHardwareRemove", parameters, accountAndDomain.Item1, accountAndDomain.Item2, wsapiPassword)
            Log.AddText($"Got data from url: {response}")

            ' InvalidObject is only a starting value, because both branches below overwrite it.
            Dim complexityCode = ComplexityCheckReturnCodes.InvalidObject
            If response.Success Then
                complexityCode = ComplexityCheckReturnCodes.Success
                Log.AddText($"complexityCode: {complexityCode}")

                ' The cached user entry is refreshed only when offline logons are allowed. With
                ' DisableOfflineLogons set to True, the cache is left untouched even after a
                ' successful change.
                If policyValues.DisableOfflineLogons = False Then
                    ' update the user cache
                    UpdateUserCacheEntry(data.User, accountAndDomainName)
                End If
            Else
                complexityCode = ComplexityCheckReturnCodes.PasswordResetCodeInvalid
            End If

            Log.AddText($"Return Code: {complexityCode}")
            ' The status is fetched again after the post rather than reused, so it reflects the
            ' server manager's state after this request.
            Return (complexityCode, Await authenticationServerManager.GetStatusAsync)

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred calling TokenHardwareRemove. {ex.Message}")
            ' Nothing gives the default status value, matching the early-return case.
            Return (ComplexityCheckReturnCodes.PasswordResetCodeInvalid, Nothing)
        End Try

    End Function

#End Region

    Public Shared Async Function PostFidoCredentialAsync(ByVal accountAndDomainName As String, ByVal credential As FidoCredential, ByVal method As String) As Task(Of (Boolean, AuthenticationServerStatus))

        ' log the parameters
        Log.AddHeader2("PostFidoCredentialAsync")
        Log.AddText($"                accountAndDomainName: {accountAndDomainName}")
        Log.AddText($"                          credential: {credential}")
        Log.AddText($"                              method: {method}")

        Try
            Log.AddText("Getting Authentication Server Manager from Singleton.")
            Dim authenticationServerManager As AuthenticationServerManager = Singleton.Instance.GetAuthenticationServerManager
            Dim getStatusTask As Task(Of AuthenticationServerStatus) = authenticationServerManager.GetStatusAsync
            Dim asmStatus = Await getStatusTask
            Dim asmServerVersion As New Version(If(authenticationServerManager.CurrentFenrirexServerVersion, "0.0.0.0"))
            Log.AddText($"Server version is: {asmServerVersion} and status is: {asmStatus}.")

            Dim wsapiPassword As String = String.Empty
            Log.AddText("Getting global settings")
            Dim settings As DLAGlobalSettings = Singleton.Instance.GetGlobalSettings
            Dim policyValues As DesktopLoginAgentPolicy = Singleton.Instance.GetDesktopLoginAgentPolicyValues
            Dim result As Boolean = False
            ' Unlike RemoveTokenHardware, the initial status is awaited before the password
            ' lookup, so a server-status failure ends the call before any credentials are read.
            Dim data = Authenticate.GetUserWsapiPassword(accountAndDomainName, settings)

            If String.IsNullOrEmpty(data.Password) Then
                Log.AddText("Unable to continue as AD password is not available to authenticate to the WSAPI.")
                Return (False, 0)
            End If

            wsapiPassword = data.Password

            Log.AddText($"WsApi password: {Logfile.FormatPassword(wsapiPassword, "Windows Desktop Agent")}")

            ' get the account and domain name strings
            Dim accountAndDomain = Authenticate.GetAccountAndDomainNameValues(accountAndDomainName)
            Log.AddText($"accountName: {accountAndDomain.Item1}")
            Log.AddText($"domainName: {accountAndDomain.Item2}")

            Log.AddText($"Calling PostDataToServerAsync() for {method}")

            ' get the response from the server
            Dim response As ServerResponse = Await authenticationServerManager.PostObjectToServerAsync(Of FidoCredential)($"{method}/{Uri.EscapeDataString(accountAndDomainName)}", credential, accountAndDomain.Item1, accountAndDomain.Item2, wsapiPassword)
            Log.AddText($"Got data from url: {response}")
            If response.Success Then
                result = True
                If policyValues.DisableOfflineLogons = False Then
                    ' update the user cache
                    UpdateUserCacheEntry(data.User, accountAndDomainName)
                End If
            End If

            Log.AddText($"Returning result: {result}")
            ' The result is False both for a failed response and for the early return, so only the
            ' status distinguishes a server that is reachable but refusing.
            Return (result, Await authenticationServerManager.GetStatusAsync)

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred calling PostFidoCredentialAsync. {ex.Message}")
            Return (False, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' The method turns one FIDO credential on or off for the account, identified by credentialId.
    ''' It returns True only when the server reports success.
    ''' </summary>
    Public Shared Async Function EnableFidoCredentialAsync(ByVal accountAndDomainName As String, ByVal credentialId As String, ByVal enabled As Boolean) As Task(Of (Boolean, AuthenticationServerStatus))

        ' log the parameters
        Log.AddHeader2("EnableFidoCredentialAsync")
        Log.AddText($"                accountAndDomainName: {accountAndDomainName}")
        Log.AddText($"                        credentialId: {credentialId}")
        Log.AddText($"                             enabled: {enabled}")

        ' The dictionary is filled only after the password check. Each key is added exactly once,
        ' so Dictionary.Add cannot throw on a duplicate here.
        Dim parameters As New Dictionary(Of String, String)

        Try
            Log.AddText("Getting Authentication Server Manager from Singleton.")
            Dim authenticationServerManager As AuthenticationServerManager = Singleton.Instance.GetAuthenticationServerManager
            Dim getStatusTask As Task(Of AuthenticationServerStatus) = authenticationServerManager.GetStatusAsync
            Dim asmStatus = Await getStatusTask
            Dim asmServerVersion As New Version(If(authenticationServerManager.CurrentFenrirexServerVersion, "0.0.0.0"))
            Log.AddText($"Server version is: {asmServerVersion} and status is: {asmStatus}.")

            Dim wsapiPassword As String = String.Empty
            Log.AddText("Getting global settings")
            Dim settings As DLAGlobalSettings = Singleton.Instance.GetGlobalSettings
            Dim policyValues As DesktopLoginAgentPolicy = Singleton.Instance.GetDesktopLoginAgentPolicyValues
            Dim result As Boolean = False
            Dim data = Authenticate.GetUserWsapiPassword(accountAndDomainName, settings)

            If String.IsNullOrEmpty(data.Password) Then
                Log.AddText("Unable to continue as AD password is not available to authenticate to the WSAPI.")
                Return (False, 0)
            End If

            wsapiPassword = data.Password

            Log.AddText($"WsApi password: {Logfile.FormatPassword(wsapiPassword, "Windows Desktop Agent")}")

            ' get the account and domain name strings
            Dim accountAndDomain = Authenticate.GetAccountAndDomainNameValues(accountAndDomainName)
            Log.AddText($"accountName: {accountAndDomain.Item1}")
            Log.AddText($"domainName: {accountAndDomain.Item2}")

            parameters.Add("accountName", accountAndDomainName)
            parameters.Add("credentialid", credentialId)
            ' An explicit lowercase "true"/"false" is sent, because Boolean.ToString would give
            ' "True"/"False".
            parameters.Add("enabled", If(enabled, "true", "false"))

            Log.AddText("Calling PostDataToServerAsync() for EnableFidoCredential")

            ' get the response from the server
            Dim response As ServerResponse = Await authenticationServerManager.PostDataToServerAsync("EnableFidoCredential", parameters, accountAndDomain.Item1, accountAndDomain.Item2, wsapiPassword)
            Log.AddText($"Got data from url: {response}")
            If response.Success Then
                result = True
                ' The cache refresh follows the same policy rule as the other two methods.
                If policyValues.DisableOfflineLogons = False Then
                    ' update the user cache
                    UpdateUserCacheEntry(data.User, accountAndDomainName)
                End If
            End If

            Log.AddText($"Returning result: {result}")
            Return (result, Await authenticationServerManager.GetStatusAsync)

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred calling EnableFidoCredentialAsync. {ex.Message}")
            ' Any exception, including one from the status or version lookups, produces (False,
            ' Nothing).
            Return (False, Nothing)
        End Try

    End Function

End Class
