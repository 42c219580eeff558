' Changes a user's PIN on the authentication server for two token types, and resolves an account
' into its full name and domain. Each change method reads the server manager and the desktop login
' policy from the directory singleton, posts a name/value form to a named server action, and maps
' the response to a ComplexityCheckReturnCodes value paired with a freshly queried server status.
' After a successful change, unless the policy disables offline logons, the user's cache entry is
' refreshed through UpdateUserCacheEntry. Credentialed posts rely on GetUserWsapiPassword for the
' WSAPI password and the loaded user profile. In both change methods, exceptions are logged and
' turned into ServerError rather than rethrown.
Imports Fenrirex.Common.Interop.Winsdk.Common
Imports Fenrirex.Common.LowLevel
Imports Fenrirex.Common.LowLevel.Interop
Imports Fenrirex.Common.LowLevel.Interop.Winsdk.Common
Imports Fenrirex.Core
Imports Fenrirex.WDA
Imports Fenrirex.WDA.Directory
Imports Microsoft.Win32
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Principal
Imports System.Web

Partial Public NotInheritable Class Authenticate
#Region "Change Pin"

    '******************************************************************************************
    '* Function:    ChangePinPassPinAsync
    '*
    '******************************************************************************************
    Public Shared Async Function ChangePinPassPinAsync(accountAndDomainName As String, pin As String, existingPin As String) As Task(Of (ComplexityCheckReturnCodes, AuthenticationServerStatus))

        ' Returns a pair of a complexity return code and a server status. The new PIN is sent
        ' either as a direct PIN-change request or, for older servers, as a user property write,
        ' chosen by comparing the server version with MinimumExternalAccessVersion. PINs reach the
        ' log only through Logfile.FormatPassword.
        Log.AddHeader2("ChangePinPassPinAsync")
        Log.AddText($"                accountAndDomainName: {accountAndDomainName}", True, NameOf(ChangePinPassPinAsync))
        Log.AddText($"                                 pin: {Logfile.FormatPassword(pin, "")}", True, NameOf(ChangePinPassPinAsync))
        Log.AddText($"                         existingPin: {Logfile.FormatPassword(existingPin, "")}", True, NameOf(ChangePinPassPinAsync))
        ' The form fields are collected here and posted as key/value pairs; each branch adds each
        ' key once, so Dictionary.Add never meets a duplicate key.
        Dim content As New Dictionary(Of String, String)

        Try
            '
            ' Create the connection object.
            '
            Log.AddText("Getting Authentication Server Manager from Singleton.", True, NameOf(ChangePinPassPinAsync))

            Dim aSMgr As AuthenticationServerManager = Directory.Singleton.Instance().GetAuthenticationServerManager()
            Dim desktopLoginAgentPolicy As DesktopLoginAgentPolicy = Directory.Singleton.Instance.GetDesktopLoginAgentPolicyValues()

            ' This first status is only logged; the status returned to the caller comes from a
            ' second query after the post.
            Dim e As AuthenticationServerStatus = Await aSMgr.GetStatusAsync()
            Dim fenrirexServerVersion As New Version(If(aSMgr.CurrentFenrirexServerVersion, "0.0.0.0"))
            Log.AddText($"Server version is: {fenrirexServerVersion} and status is: {e}.", True, NameOf(ChangePinPassPinAsync))

            Dim externalAccessVersion As New Version(MinimumExternalAccessVersion)
            Log.AddText($"externalAccessVersion: {externalAccessVersion}", True, NameOf(ChangePinPassPinAsync))

            Dim user As DLAUser = Nothing
            Dim accountName As String
            Dim domainName As String
            ' The split account and domain parts are used only as credentials on the legacy
            ' branch; the anonymous branch sends the combined name.
            Dim t = GetAccountAndDomainNameValues(accountAndDomainName)
            accountName = t.Item1
            domainName = t.Item2
            Log.AddText($"accountName: {accountName}", True, NameOf(ChangePinPassPinAsync))
            Log.AddText($"domainName: {domainName}", True, NameOf(ChangePinPassPinAsync))

            Dim responseData As ServerResponse
            If fenrirexServerVersion >= externalAccessVersion Then
                Log.AddText("Use anonymous connection", True, NameOf(ChangePinPassPinAsync))

                content.Add("accountName", accountAndDomainName)
                content.Add("pin", pin) ' New pin password
                content.Add("currentPin", existingPin) ' Existing pin password

                Log.AddText("Calling PostDataToServerAsync() for PinPassChangePin", True, NameOf(ChangePinPassPinAsync))
                ' The request is posted without account credentials, and only this branch sends
                ' the existing PIN.
                responseData = Await aSMgr.PostDataToServerAsync("PinPassChangePin", CType(content, IEnumerable(Of KeyValuePair(Of String, String))))
                Log.AddText($"Got data from url: {responseData}", True, NameOf(ChangePinPassPinAsync))
            Else

                Log.AddText("Use Windows Authentication for legacy server connection", True, NameOf(ChangePinPassPinAsync))

                content.Add("accountName", accountAndDomainName)
                ' On this branch the PIN is written as the PinPassPIN user property through
                ' SetUserProperty, and existingPin is not sent at all.
                content.Add("names", "PinPassPIN")
                content.Add("values", pin)

                Log.AddText("Getting global settings", True, NameOf(ChangePinPassPinAsync))
                Dim settings As DLAGlobalSettings = Directory.Singleton.Instance().GetGlobalSettings
                '
                ' To use Windows authentication, we need to have the WSAPI password and this is used to
                ' connect the other PCA services. We will check the user profile and if it exists then
                ' we can load the existing password which was created during an earlier authentication.
                ' However if the user profile does nto exist, then we will calculate the password as per
                ' the installation settings during initialisation when creating the account.
                '
                Dim userApiPasswordDetails As UserApiPasswordDetails = GetUserWsapiPassword(accountAndDomainName, settings)
                ' The user profile loaded while resolving the password is kept, so the cache
                ' update after a success does not load it a second time.
                user = userApiPasswordDetails.User
                Log.AddText($"WsApi password: {Logfile.FormatPassword(userApiPasswordDetails.Password, "Windows Desktop Agent")}", True, NameOf(ChangePinPassPinAsync))

                Log.AddText("Calling PostDataToServerAsync() for SetUserProperty", True, NameOf(ChangePinPassPinAsync))
                ' The account name, the domain name and the WSAPI password authenticate this post.
                responseData = Await aSMgr.PostDataToServerAsync("SetUserProperty", content, accountName, domainName, userApiPasswordDetails.Password)
                Log.AddText($"Got data from url: {responseData}", True, NameOf(ChangePinPassPinAsync))
            End If

            ' Both branches below overwrite this default, so ServerError is returned only from the
            ' exception path.
            Dim returnCode As ComplexityCheckReturnCodes = ComplexityCheckReturnCodes.ServerError
            If responseData.Success Then
                returnCode = ComplexityCheckReturnCodes.Success
                Log.AddText($"complexityCode: {returnCode}", True, NameOf(ChangePinPassPinAsync))
                ' When the policy disables offline logons, caching is skipped entirely and a PIN
                ' change touches only the server.
                If Not desktopLoginAgentPolicy.DisableOfflineLogons Then

                    ' On the anonymous branch no profile has been loaded yet, so it is loaded here
                    ' from the combined name before the cache entry is refreshed.
                    If user Is Nothing Then
                        Log.AddText("Loading User Settings.", True, NameOf(ChangePinPassPinAsync))
                        user = New DLAUser(accountAndDomainName)
                        user.Load()
                        Log.AddText($"User {accountAndDomainName} loaded.", True, NameOf(ChangePinPassPinAsync))
                    End If
                    Log.AddText("Calling UpdateUserCacheEntry", True, NameOf(ChangePinPassPinAsync))
                    UpdateUserCacheEntry(user, accountAndDomainName)
                End If
            Else
                Log.AddText("An unexpected error occurred or access is denied. Returning AccountRelatedError.", True, NameOf(ChangePinPassPinAsync))
                ' Every unsuccessful server response, whatever its cause, is reported as
                ' AccountRelatedError.
                returnCode = ComplexityCheckReturnCodes.AccountRelatedError
            End If
            Log.AddText($"Return Code: {returnCode}", True, NameOf(ChangePinPassPinAsync))

            ' Status is queried again after the post, so the caller sees the server state that
            ' follows this request.
            Return (returnCode, Await aSMgr.GetStatusAsync())

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred calling Url. {ex.Message}", True, NameOf(ChangePinPassPinAsync))
        End Try
        ' Only an exception gets here. It maps to ServerError. The server status is queried again
        ' on this path, and ServiceConnected is kept only when that query fails as well.
        Dim status As AuthenticationServerStatus = AuthenticationServerStatus.ServiceConnected
        Try
            ' A fresh manager is taken from the singleton because aSMgr was declared inside the
            ' Try block and is out of scope here.
            status = Await Directory.Singleton.Instance().GetAuthenticationServerManager().GetStatusAsync()
        Catch
        End Try
        Return (ComplexityCheckReturnCodes.ServerError, status)

    End Function

#End Region

#Region "PinPass"

    ''' <summary>
    ''' Changes the PIN of a YubiKey OTP token. Unlike ChangePinPassPinAsync, it always posts with
    ''' WSAPI credentials whatever the server version, and on an exception it reports Unknown status
    ''' without querying the server again.
    ''' </summary>
    Public Shared Async Function YubiKeyOtpChangePin(accountAndDomainName As String, pin As String, existingPin As String) As Task(Of (ComplexityCheckReturnCodes, AuthenticationServerStatus))

        Log.AddHeader2("YubiKeyOtpChangePin")
        Log.AddText($"                accountAndDomainName: {accountAndDomainName}", True, NameOf(YubiKeyOtpChangePin))
        Log.AddText($"                                 pin: {Logfile.FormatPassword(pin, "")}", True, NameOf(YubiKeyOtpChangePin))
        Log.AddText($"                         existingPin: {Logfile.FormatPassword(existingPin, "")}", True, NameOf(YubiKeyOtpChangePin))
        Dim content As New Dictionary(Of String, String)

        Try
            '
            ' Create the connection object.
            '
            Log.AddText("Getting Authentication Server Manager from Singleton.", True, NameOf(YubiKeyOtpChangePin))

            Dim aSMgr As AuthenticationServerManager = Directory.Singleton.Instance().GetAuthenticationServerManager()
            Dim desktopLoginAgentPolicy As DesktopLoginAgentPolicy = Directory.Singleton.Instance.GetDesktopLoginAgentPolicyValues()
            ' Version and status are only logged here; neither affects which request is sent.
            Dim fenrirexServerVersion As New Version(If(aSMgr.CurrentFenrirexServerVersion, "0.0.0.0"))
            Dim e As AuthenticationServerStatus = Await aSMgr.GetStatusAsync()
            Log.AddText($"Server version is: {fenrirexServerVersion} and status is: {e}.", True, NameOf(YubiKeyOtpChangePin))

            ' These are the same three fields as the anonymous PinPass request, but they go to the
            ' YubiKeyOtpChangePin action together with credentials.
            content.Add("accountName", accountAndDomainName)
            content.Add("pin", pin) ' New pin password
            content.Add("currentPin", existingPin) ' Existing pin password

            Dim wsApiPassword As String = String.Empty

            Log.AddText("Getting global settings", True, NameOf(YubiKeyOtpChangePin))
            Dim settings As DLAGlobalSettings = Directory.Singleton.Instance().GetGlobalSettings
            '
            ' To use Windows authentication, we need to have the WSAPI password and this is used to
            ' connect the other PCA services. We will check the user profile and if it exists then
            ' we can load the existing password which was created during an earlier authentication.
            ' However if the user profile does nto exist, then we will calculate the password as per
            ' the installation settings during initialisation when creating the account.
            '
            Dim userApiPasswordDetails As UserApiPasswordDetails = GetUserWsapiPassword(accountAndDomainName, settings)
            ' Without a WSAPI password the credentialed post cannot be made, so the method stops
            ' before calling the change action and reports AccountRelatedError with
            ' ServiceConnected rather than a queried status.
            If String.IsNullOrEmpty(userApiPasswordDetails.Password) Then
                Log.AddText("Unable to continue as AD password is not available to authenticate to the WSAPI.", True, NameOf(YubiKeyOtpChangePin))
                Return (ComplexityCheckReturnCodes.AccountRelatedError, AuthenticationServerStatus.ServiceConnected)
            End If

            wsApiPassword = userApiPasswordDetails.Password
            Log.AddText($"WsApi password: {Logfile.FormatPassword(wsApiPassword, "Windows Desktop Agent")}", True, NameOf(YubiKeyOtpChangePin))


            ' The account and domain parts serve only as credentials; the form itself keeps the
            ' combined name.
            Dim accountAndDomainInfo = GetAccountAndDomainNameValues(accountAndDomainName)
            Log.AddText($"accountName: {accountAndDomainInfo.Item1}", True, NameOf(YubiKeyOtpChangePin))
            Log.AddText($"domainName: {accountAndDomainInfo.Item2}", True, NameOf(YubiKeyOtpChangePin))

            Log.AddText("Calling PostDataToServerAsync() for YubiKeyOtpChangePin", True, NameOf(YubiKeyOtpChangePin))
            Dim responseData As ServerResponse = Await aSMgr.PostDataToServerAsync("YubiKeyOtpChangePin", CType(content, IEnumerable(Of KeyValuePair(Of String, String))), accountAndDomainInfo.Item1, accountAndDomainInfo.Item2, wsApiPassword)
            Log.AddText($"Got data from url: {responseData}", True, NameOf(YubiKeyOtpChangePin))

            Dim returnCode As ComplexityCheckReturnCodes = ComplexityCheckReturnCodes.ServerError
            If responseData.Success Then
                returnCode = ComplexityCheckReturnCodes.Success
                Log.AddText($"complexityCode: {returnCode}", True, NameOf(YubiKeyOtpChangePin))
                If Not desktopLoginAgentPolicy.DisableOfflineLogons Then
                    ' The user object comes from GetUserWsapiPassword, so no separate profile load
                    ' happens here, unlike the anonymous path of ChangePinPassPinAsync.
                    UpdateUserCacheEntry(userApiPasswordDetails.User, accountAndDomainName)
                End If
            Else
                ' As in ChangePinPassPinAsync, any failed response maps to AccountRelatedError.
                returnCode = ComplexityCheckReturnCodes.AccountRelatedError
            End If
            Log.AddText($"Return Code: {returnCode}", True, NameOf(YubiKeyOtpChangePin))

            Return (returnCode, Await aSMgr.GetStatusAsync())

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred calling Url in YubiKeyOtpChangePin. {ex.Message}", True, NameOf(YubiKeyOtpChangePin))
            ' No status query is attempted here, so callers get Unknown for every exception.
            Return (ComplexityCheckReturnCodes.ServerError, AuthenticationServerStatus.Unknown)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Resolves an account name into an account and short upper-case domain pair, asking the server
    ''' only when the local split does not yield both parts. Unlike the change methods, it has no
    ''' Try block.
    ''' </summary>
    Public Shared Async Function GetFullAccountAndDomainNameValues(accountAndDomainName As String) As Task(Of (String, String))
        Log.AddHeader1(NameOf(GetFullAccountAndDomainNameValues))

        Dim info = GetAccountAndDomainNameValues(accountAndDomainName)
        ' Both parts must be non-empty for the local split to be accepted; a name lacking either
        ' part falls through to the server lookup.
        If Not String.IsNullOrEmpty(info.Item2) AndAlso Not String.IsNullOrEmpty(info.Item1) Then
            Return info
        Else
            Dim fullAccountAndDomainName As String
            Log.AddText($"Calling {NameOf(GetUserProperty)}", True, NameOf(GetFullAccountAndDomainNameValues))
            ' Two properties are requested in one call, and the result is read as one
            ' comma-separated string with the account first and the realm second.
            fullAccountAndDomainName = Await GetUserProperty(accountAndDomainName, "AccountName,Realm")
            Log.AddText($"Got result from {NameOf(GetUserProperty)}: {fullAccountAndDomainName}", True, NameOf(GetFullAccountAndDomainNameValues))

            If Not String.IsNullOrEmpty(fullAccountAndDomainName) Then
                Dim d As String() = fullAccountAndDomainName.Split(","c)
                Dim accountName As String = d(0)
                ' The realm is upper-cased and cut at its first dot, so a result of
                ' "alice,corp.example.com" yields ("alice", "CORP"); a realm without a dot is kept
                ' whole after upper-casing.
                Dim realm As String = d(1).ToUpper()
                If realm.Contains("."c) Then
                    realm = realm.Split("."c)(0)
                End If
                Log.AddText($"Got AccountName: {accountName}, Realm: {realm}", True, NameOf(GetFullAccountAndDomainNameValues))
                Return (accountName, realm)
            End If
        End If
        ' Reached only when the server lookup returned an empty string or Nothing.
        Return (Nothing, Nothing)
    End Function
End Class
