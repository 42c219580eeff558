Imports System.ServiceProcess

Partial Public NotInheritable Class Authenticate
#Region "ADSelfService Interfaces"

    ''' <summary>
    ''' Posts the account name and new password to the server's SetOnlineVaultAdPassword endpoint.
    ''' Failures reach the caller as exceptions, not as a False result: a missing certificate, an
    ''' unsuccessful reply, or an error from the post.
    ''' </summary>
    Private Shared Async Function SetOnlineVaultAdPassword(accountAndDomainName As String, plainTextPassword As String) As Task

        Log.AddHeader2("SetOnlineVaultAdPassword")
        Log.AddText("Received Values     accountName: " & accountAndDomainName, True, "SetOnlineVaultAdPassword")
        Log.AddText("              plainTextPassword: " & Fenrirex.Logfile.FormatPassword(plainTextPassword, "Windows Desktop Agent"), True, "SetOnlineVaultAdPassword")
        ' The body always carries the full account name and the new password. For external users
        ' only the request credentials change.
        Dim data As New Dictionary(Of String, String)
        data.Add("accountName", accountAndDomainName)
        data.Add("plainTextPassword", plainTextPassword)

        Log.AddText("Getting global settings", True, "SetOnlineVaultAdPassword")
        Dim globalSettings = Directory.Singleton.Instance().GetGlobalSettings()

        ' Runs before the user lookup and the post, and lies outside the Try, so a missing
        ' certificate throws to the caller directly.
        If String.IsNullOrEmpty(globalSettings.FenrirexServerCertificate) Then
            Log.AddText("DLASettings.OnlineVaultCertificate: (Null Or Empty).", True, "SetOnlineVaultAdPassword")
            Throw New ApplicationException("No Online Vault Certificate is available in Global Settings.")
        End If

        Log.AddText("Calling GetUserProperty to determine is user is external user", True, "SetOnlineVaultAdPassword")
        ' A failed lookup returns Nothing, which VB compares as an empty string. The user is then
        ' treated as not external, and credentials are attached.
        Dim isExternalUser = Await GetUserProperty(accountAndDomainName, "ExternalUser")
        Log.AddText($"Got result from GetUserProperty: {isExternalUser}", True, "SetOnlineVaultAdPassword")
        ' Empty values stay for external users, so the post carries no user credentials.
        Dim httpClientAccountName As String = ""
        Dim httpClientDomainName As String = ""
        Dim httpClientPassword As String = ""

        ' Exact, case-sensitive match: any other result, including empty or "true", counts as not
        ' external, so the user's own account and new password are attached.
        If isExternalUser <> "True" Then
            Log.AddText("Adding credentials to the SetOnlineVaultAdPassword request because user is not external.", True, "SetOnlineVaultAdPassword")
            Dim httpClientCredentials = GetAccountAndDomainNameValues(accountAndDomainName)
            httpClientAccountName = httpClientCredentials.Item1
            httpClientDomainName = httpClientCredentials.Item2
            httpClientPassword = plainTextPassword
        End If

        Log.AddText($"Got httpClientDomainName: {httpClientDomainName}, httpClientAccountName: {httpClientAccountName}", True, "SetOnlineVaultAdPassword")


        Log.AddText("Getting Authentication Server Manager from Singleton.", True, "SetOnlineVaultAdPassword")
        ' The server manager is fetched before the Try, so an error here reaches the caller
        ' without the log line in the Catch below.
        Dim authenticationServerManager = Directory.Singleton.Instance().GetAuthenticationServerManager()
        Try
            Log.AddText("Calling PostDataToServerAsync()", True, "SetOnlineVaultAdPassword")

            Dim url = Await authenticationServerManager.PostDataToServerAsync("SetOnlineVaultAdPassword", data, httpClientAccountName, httpClientDomainName, httpClientPassword)
            Log.AddText($"Got data from url: {url}", True, "SetOnlineVaultAdPassword")
            ' This is thrown inside the Try, so the Catch below also logs its message before the
            ' caller sees it.
            If Not url.Success Then Throw New ApplicationException($"The server did not set the Online Vault password: {url.Result}")
        Catch ex As Exception
            Log.AddText($"Error: {ex.Message}", True, "SetOnlineVaultAdPassword")
            ' A bare Throw keeps the original stack trace, whether the error came from the post or
            ' from the failed-reply check above.
            Throw
        End Try
    End Function


#End Region
End Class
