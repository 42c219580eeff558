' Stores a user's AD password, fetches PIN tokens from the authentication server, and changes a
' user's grid pattern. Each method reads policy, global settings or the authentication server
' manager from the shared Singleton and logs its inputs, with secrets passed through
' Logfile.FormatPassword. The server-facing methods pick their endpoint or authentication mode by
' comparing the server's reported version with a minimum version constant. They return a tuple of
' the result and a server status queried again after the request. Local copies of credentials go
' to the memory cache or the offline vault, depending on the DisableOfflineLogons policy.
Imports System.Web
Imports Fenrirex.Core
Imports Fenrirex.WDA.Directory
Imports Singleton = Fenrirex.WDA.Directory.Singleton
Imports Fenrirex.WDA.Directory.Common


Partial Public NotInheritable Class Authenticate

    ''' <summary>
    ''' When the vault is enabled, the password is saved to the server vault first and then copied
    ''' locally. It goes to the memory cache if offline logons are disabled, or to the offline vault
    ''' otherwise. A failure in SetOnlineVaultAdPassword is not caught here and propagates to the
    ''' caller.
    ''' </summary>
    Public Shared Async Function StoreAdPassword(accountAndDomainName As String, plainTextPassword As String) As Task(Of LogonReturnCodes)
        Log.AddHeader2("StoreAdPassword")
        Log.AddText("Received Values     accountName: " & accountAndDomainName, True, "StoreAdPassword")
        Log.AddText("                       password: " & Logfile.FormatPassword(plainTextPassword, "Windows Desktop Agent"), True, "StoreAdPassword")

        Log.AddText("Getting global settings", True, "StoreAdPassword")
        Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()
        ' The policy is read once, and its DisableOfflineLogons flag is the only thing that
        ' chooses the local destination below.
        Dim desktopLoginAgentPolicy = Singleton.Instance().GetDesktopLoginAgentPolicyValues()
        Log.AddText("Password Vault Enabled: " & globalSettings.PasswordVaultEnabled.ToString(), True, "StoreAdPassword")
        Log.AddText("Disable Offline Logons: " & desktopLoginAgentPolicy.DisableOfflineLogons.ToString(), True, "StoreAdPassword")

        If globalSettings.PasswordVaultEnabled Then
            Log.AddText("Calling SetOnlineVaultAdPassword.", True, "StoreAdPassword")
            Await Authenticate.SetOnlineVaultAdPassword(accountAndDomainName, plainTextPassword)
            Log.AddText("Password save to Server Vault complete.", True, "StoreAdPassword")
            If desktopLoginAgentPolicy.DisableOfflineLogons Then
                Log.AddText("Calling AddCredentialsToMemoryCache()", True, "StoreAdPassword")
                Authenticate.AddCredentialsToMemoryCache(accountAndDomainName, plainTextPassword)
            Else
                ' Only the offline vault save is guarded: a failure there is logged and the method
                ' still returns AuthenticationSuccessful, because the server vault save already
                ' completed.
                Try
                    Dim serviceLogonUser As DLAUser = New DLAUser(accountAndDomainName)
                    Log.AddText($"Calling SetOfflineVaultAdPassword({Logfile.FormatPassword(plainTextPassword, "Windows Desktop Agent")})", True, "StoreAdPassword")
                    serviceLogonUser.SetOfflineVaultAdPassword(plainTextPassword)
                    Log.AddText($"AD Password save to Offline Vault complete.", True, "StoreAdPassword")
                Catch genex As Exception
                    Log.AddText($"Error: {genex.Message}", True, "StoreAdPassword")
                End Try
            End If
            Return LogonReturnCodes.AuthenticationSuccessful
        Else
            ' Even with the vault off, the credentials are cached in memory before the caller is
            ' told the service is not available.
            Log.AddText("Calling AddCredentialsToMemoryCache()", True, "StoreAdPassword")
            Authenticate.AddCredentialsToMemoryCache(accountAndDomainName, plainTextPassword)
            Log.AddText("Password Vault NOT Enabled. Returning ServiceNotAvailable.", True, "StoreAdPassword")
            Return LogonReturnCodes.ServiceNotAvailable
        End If
    End Function

    ''' <summary>
    ''' Builds a token request for the product type, sends it as a GET, and returns the parsed body.
    ''' If the response is not successful, it returns an empty string with status 0 instead of a
    ''' fresh status.
    ''' </summary>
    Public Shared Async Function GetPinTokenOnlineAsync(prod As ApplicationProviderLibraries, accountName As String) As Task(Of ([string] As String, status As AuthenticationServerStatus))
        Log.AddHeader2("GetPinTokenOnlineAsync")
        Log.AddText("Received Values                 prod: " & prod.ToString(), True, "GetPinTokenOnlineAsync")
        Log.AddText("                         accountName: " & accountName, True, "GetPinTokenOnlineAsync")

        Log.AddText("Getting Authentication Server Manager from Singleton.", True, "GetPinTokenOnlineAsync")
        Dim server = Singleton.Instance().GetAuthenticationServerManager()
        Dim desktopLoginAgentPolicy = Singleton.Instance().GetDesktopLoginAgentPolicyValues()

        Dim uriRelativePath As String
        Dim serverStatus As AuthenticationServerStatus = Await server.GetStatusAsync()
        ' There is no null fallback here, unlike ChangeUserPatternAsync. The Version constructor
        ' throws on a null or unparsable string, and nothing in this method catches it.
        Dim currentFenrirexServerVersion = New Version(server.CurrentFenrirexServerVersion)
        Log.AddText($"Server version is: {currentFenrirexServerVersion} and status is: {serverStatus}.", True, "GetPinTokenOnlineAsync")
        Dim restApiVersion As New Version(MinimumRestApiVersion)
        Log.AddText($"restApiVersion: {restApiVersion}", True, "GetPinTokenOnlineAsync")
        If (currentFenrirexServerVersion < restApiVersion) Then
            Log.AddText("Building URL for product " & prod.ToString(), True, "GetPinTokenOnlineAsync")
            Select Case prod
                Case ApplicationProviderLibraries.PinGridLib
                    uriRelativePath = "GetToken.ashx?type=pingrid&format=txt"
                Case ApplicationProviderLibraries.PinPassLib
                    uriRelativePath = "GetToken.ashx?type=pinpass"
                Case ApplicationProviderLibraries.PinPhraseLib
                    uriRelativePath = "GetToken.ashx?type=pinphrase"
                ' For any other product the path is empty, so the request becomes only the
                ' accountName query.
                Case Else
                    uriRelativePath = String.Empty
            End Select
        Else
            Log.AddText("Building URL for product " & prod.ToString(), True, "GetPinTokenOnlineAsync")
            Select Case prod
                Case ApplicationProviderLibraries.PinGridLib
                    uriRelativePath = "GetToken?type=pingrid&format=txt"
                Case ApplicationProviderLibraries.PinPassLib
                    uriRelativePath = "GetToken?type=pinpass"
                Case ApplicationProviderLibraries.PinPhraseLib
                    uriRelativePath = "GetToken?type=pinphrase"
                Case Else
                    uriRelativePath = String.Empty
            End Select
        End If

        Dim uriRelativePathAndQuery As String = $"{uriRelativePath}&accountName={HttpUtility.UrlEncode(accountName)}"
        Log.AddText($"uriRelativePathAndQuery: {uriRelativePathAndQuery}", True, "GetPinTokenOnlineAsync")

        Dim response As ServerResponse = Await server.GetDataFromServerAsync(uriRelativePathAndQuery)
        If response.Success Then
            Log.AddText($"Got data from url: {response}", True, "GetPinTokenOnlineAsync")
            Dim parsedResponse As String = response.ParseResult()
            ' The status is queried again after the request, so the caller sees the server state
            ' as it stands after this call.
            Dim serverStatus2 As AuthenticationServerStatus = Await server.GetStatusAsync()
            Return (parsedResponse, serverStatus2)
        End If
        ' The literal 0 converts to the zero value of AuthenticationServerStatus.
        Return (String.Empty, 0)
    End Function


    ''' <summary>
    ''' Newer servers get an anonymous POST that includes the current pattern. Older servers get the
    ''' same fields sent with Windows credentials built from the user's WsApi password. An accepted
    ''' pattern is also written to the local cache unless offline logons are disabled. Any exception
    ''' is reported as AccountRelatedError with status 0.
    ''' </summary>
    Public Shared Async Function ChangeUserPatternAsync(
        ByVal accountAndDomainName As String,
        ByVal matrixSize As Integer,
        ByVal pattern As String,
        ByVal existingPattern As String) As Task(Of (complexity As ComplexityCheckReturnCodes, status As AuthenticationServerStatus))

        Log.AddHeader2("ChangeUserPatternAsync")
        Log.AddText($"                accountAndDomainName: {accountAndDomainName}", True, "ChangeUserPatternAsync")
        Log.AddText($"                          matrixSize: {matrixSize}", True, "ChangeUserPatternAsync")
        Log.AddText($"                             pattern: {Logfile.FormatPassword(pattern, "Windows Desktop Agent")}", True, "ChangeUserPatternAsync")

        ' These become the posted form fields on both server paths.
        Dim returnValues As New Dictionary(Of String, String)

        ' ensure the pattern has no spaces and no trailing comma
        pattern = pattern.Replace(" ", "")
        ' Only one trailing comma is removed. "1, 5, 9," becomes "1,5,9", but "1,5,," becomes
        ' "1,5,". The log above shows the pattern before this normalisation, while the server and
        ' the cache receive the normalised form.
        If (pattern.EndsWith(",")) Then pattern = pattern.Substring(0, pattern.Length - 1)

        Try
            Log.AddText("Getting Authentication Server Manager from Singleton.", True, "ChangeUserPatternAsync")
            Dim server = Singleton.Instance().GetAuthenticationServerManager()
            Dim desktopLoginAgentPolicy = Singleton.Instance().GetDesktopLoginAgentPolicyValues()

            Dim serverStatus As AuthenticationServerStatus = Await server.GetStatusAsync()
            Dim currentFenrirexServerVersion = New Version(If(server.CurrentFenrirexServerVersion, "0.0.0.0"))
            Log.AddText($"Server version is: {currentFenrirexServerVersion} and status is: {serverStatus}.", True, "ChangeUserPatternAsync")
            Dim externalAccessVersion As New Version(MinimumExternalAccessVersion)
            Log.AddText($"externalAccessVersion: {externalAccessVersion}", True, "ChangeUserPatternAsync")
            Dim result2 As ServerResponse
            Dim complexityCode As ComplexityCheckReturnCodes = ComplexityCheckReturnCodes.UnknownError
            ' This is set only on the legacy path. The cache update below reuses it, or creates
            ' and loads a fresh user when it is still Nothing.
            Dim serviceLogonUser As DLAUser = Nothing

            ' The split account and domain are used only as credentials on the legacy path. The
            ' full combined name is what gets posted as accountName.
            Dim acctDomainNameValues = GetAccountAndDomainNameValues(accountAndDomainName)
            Log.AddText($"accountName: {acctDomainNameValues.accountName}", True, "ChangeUserPatternAsync")
            Log.AddText($"domainName: {acctDomainNameValues.domainName}", True, "ChangeUserPatternAsync")

            returnValues.Add("accountName", accountAndDomainName)
            returnValues.Add("gridSize", matrixSize.ToString())
            returnValues.Add("MIP", pattern)

            If (currentFenrirexServerVersion >= externalAccessVersion) Then
                Log.AddText("Use anonymous connection", True, "ChangeUserPatternAsync")
                ' Only this path sends existingPattern, and it is sent exactly as passed in,
                ' without the space and comma cleanup applied to the new pattern.
                returnValues.Add("currentMIP", existingPattern)
                Log.AddText("Calling PostDataToServerAsync() for PinGridChangeMIP", True, "ChangeUserPatternAsync")
                Dim result As ServerResponse = Await server.PostDataToServerAsync("PinGridChangeMIP", returnValues)
                result2 = result
                Log.AddText($"Got data from url {result2}", True, "ChangeUserPatternAsync")
            Else
                Log.AddText("Use Windows Authentication for legacy server connection", True, "ChangeUserPatternAsync")

                Log.AddText("Getting global settings", True, "ChangeUserPatternAsync")
                Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()

                ' get the user's password
                Dim apiPasswordDetails = GetUserWsapiPassword(accountAndDomainName, globalSettings)
                ' The user object obtained while reading the password is kept, so the later cache
                ' update does not need to construct and load it again.
                serviceLogonUser = apiPasswordDetails.User
                Log.AddText($"WsApi password: {Logfile.FormatPassword(apiPasswordDetails.Password, "Windows Desktop Agent")}", True, "ChangeUserPatternAsync")

                Log.AddText("Calling PostDataToServerAsync(PinGridChangeMIP)", True, "ChangeUserPatternAsync")
                ' The same form fields are posted, authenticated with the account, the domain and
                ' the WsApi password.
                Dim result As ServerResponse = Await server.PostDataToServerAsync("PinGridChangeMIP", returnValues, acctDomainNameValues.accountName, acctDomainNameValues.domainName, apiPasswordDetails.Password)
                result2 = result
                Log.AddText($"Got data from url {result2}", True, "ChangeUserPatternAsync")
            End If

            If result2.Success Then
                complexityCode = GetComplexityReturnCode(result2.ParseResult())
                Log.AddText($"complexityCode: {complexityCode}", True, "ChangeUserPatternAsync")
                ' The cache is updated only for an accepted pattern when offline logons are
                ' allowed. Otherwise the server change stands without any local copy.
                If complexityCode = ComplexityCheckReturnCodes.Accepted AndAlso desktopLoginAgentPolicy.DisableOfflineLogons = False Then
                    If serviceLogonUser Is Nothing Then
                        Log.AddText("Loading User Settings.", True, "ChangeUserPatternAsync")
                        serviceLogonUser = New DLAUser(accountAndDomainName)
                        ' On the anonymous path no user object exists yet, so the settings are
                        ' loaded before the cache is updated.
                        serviceLogonUser.Load()
                        Log.AddText($"User {accountAndDomainName} loaded.", True, "ChangeUserPatternAsync")
                    End If
                    Log.AddText("Calling PinGridUpdateMIPinCache", True, "ChangeUserPatternAsync")
                    serviceLogonUser.PinGridUpdateMIPinCache(matrixSize, pattern)
                End If
            Else
                Log.AddText("An unexpected error occurred or access is denied. Returning AccountRelatedError.", True, "ChangeUserPatternAsync")
                ' An unsuccessful response, whether an error or denied access, is reported as
                ' AccountRelatedError, never as UnknownError.
                complexityCode = ComplexityCheckReturnCodes.AccountRelatedError
            End If

            Log.AddText($"Return Code: {complexityCode}", True, "ChangeUserPatternAsync")
            ' The status is fetched after the change so that it reflects the server state
            ' following this request.
            Return (complexityCode, Await server.GetStatusAsync())
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred calling Url. {ex.Message}", True, "ChangeUserPatternAsync")
            ' This also catches failures after a successful server change, such as a failing cache
            ' update. In that case the caller sees AccountRelatedError even though the server
            ' accepted the pattern.
            Return (ComplexityCheckReturnCodes.AccountRelatedError, 0)
        End Try
    End Function


End Class
