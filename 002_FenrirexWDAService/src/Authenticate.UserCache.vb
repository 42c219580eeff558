' Builds the text of a PINphrase challenge for a user, rewrites DOMAIN\account names with an MSP
' identifier read from the registry, splits names into account and domain, picks the source of a
' stored AD password, refreshes a user's cache entry, and sends passwordless and OIDC
' authentication requests to the authentication server. Global settings, the Desktop Login Agent
' policy and the authentication server manager all come from the shared Singleton instance, so
' these methods read and change the same objects as the rest of the class. The MSP identifier is
' kept in the shared _mspUniqueIdData field across calls. Every method writes its progress to the
' shared Log.
Imports Fenrirex.WDA.Directory
Imports Fenrirex.PinPhrase

Partial Public NotInheritable Class Authenticate

    ''' <summary>
    ''' Retrieve the PINphrase challenge for a user.
    ''' </summary>
    ''' <param name="accountAndDomainName">Either the SAN account for the user or the full UPN.</param>
    Public Shared Function GetPINphraseFromCache(accountAndDomainName As String) As String
        ' Returns a challenge string that starts with "What is ", or an empty string. It is empty
        ' when the input is empty, when the user object could not be created, or when the pseudo
        ' path fails before the phrase is assigned. Users who are not eligible get a challenge
        ' built from placeholder data, so the caller always receives text of the same form.
        Log.AddHeader2("GetPINphraseFromCache")
        Log.AddText("Received values  accountName: " & accountAndDomainName, True, "GetPINphraseFromCache")
        Dim pseudoQuestions() As String
        Dim charsIncludedInPseudoQuestions As Integer
        Dim length As Integer
        Dim phrase As String = String.Empty

        ' Start by testing for a blank username. There's no point in going further in the module if
        ' the username field is blank!
        If String.IsNullOrEmpty(accountAndDomainName) Then
            Log.AddText("accountName is empty. Return empty Phrase.", True, "GetPINphraseFromCache")
            Return String.Empty
        End If

        ' Defaults to False. It is set only when PINphrase is enabled and the account status is
        ' PASSTHROUGH.
        Dim userIsSetupForPinPhraseAndNeverHasDoneFullAdPasswordAuth As Boolean
        Dim dlUser As Fenrirex.WDA.Directory.DLAUser = Nothing

        ' Try to get a reference to the user. Normally, the user should exist if the application policy
        ' was evaluated.
        Try
            ' No user loaded yet. Load it now.
            Log.AddText("Loading User Settings.", True, "GetPINphraseFromCache")
            ' If the constructor throws, dlUser stays Nothing and the check below returns an empty
            ' string. If only Load throws, the constructed object is kept and the method goes on
            ' with it.
            dlUser = New Fenrirex.WDA.Directory.DLAUser(accountAndDomainName)
            dlUser.Load()
            Log.AddText($"User {dlUser} loaded.", True, "GetPINphraseFromCache")
        Catch ex As Exception
            Log.AddText("An unexpected error occurred loading user information. " & ex.Message, True, "GetPINphraseFromCache")
        End Try

        If dlUser Is Nothing Then
            Log.AddText("dlUser is Nothing. Return empty phrase.", True, "GetPINphraseFromCache")
            Return String.Empty
        End If

        Log.AddText("PinPhraseEnabled: " & dlUser.PinPhraseEnabled().ToString, True, "GetPINphraseFromCache")

        ' VB's And evaluates both operands, so GetAccountStatus runs even when PINphrase is
        ' disabled for the user.
        If dlUser.PinPhraseEnabled And (GetAccountStatus(dlUser) = Core.LogonReturnCodes.PASSTHROUGH) Then
            userIsSetupForPinPhraseAndNeverHasDoneFullAdPasswordAuth = True
            Log.AddText("User is valid for PINphrase.", True, "GetPINphraseFromCache")
        Else
            Log.AddText("User is NOT valid for PINphrase.", True, "GetPINphraseFromCache")
        End If

        Log.AddText("Getting global settings", True, "GetPINphraseFromCache")
        ' Both branches below read the question list and the multiple-questions-per-login flag
        ' from these settings.
        Dim GlobalSettings As DLAGlobalSettings = Fenrirex.WDA.Directory.Singleton.Instance.GetGlobalSettings

        ' If hoemPC or admin has not allowed the PIN challenge to be cached then
        ' generate psudo message and question here...
        If (Not userIsSetupForPinPhraseAndNeverHasDoneFullAdPasswordAuth) Or String.IsNullOrEmpty(dlUser.UserSeed) Then
            Log.AddText("Creating PINphrase challenge from pseudo-information.", True, "GetPINphraseFromCache")
            Try
                Log.AddText("Pseudo questions = " & GlobalSettings.PinPhraseQuestions.Length.ToString, True, "GetPINphraseFromCache")

                ' Yields the larger of 3 and CInt(length / 3), where CInt uses banker's rounding.
                ' For a 7-character name, 7/3 rounds to 2, so the loop gives 2 and then 3. For a
                ' 14-character name, 14/3 rounds to 5, so the loop exits after one pass with 5.
                While charsIncludedInPseudoQuestions < 3
                    charsIncludedInPseudoQuestions = CInt(accountAndDomainName.Length / 3) + length
                    length += 1
                End While
                ' length is reused from here on as the write index into pseudoQuestions.
                length = 0
                Try
                    ' Holds one placeholder answer per configured question, so the answer array
                    ' matches the question array in length. An empty question list gives
                    ' ReDim(-1), which is a zero-length array.
                    ReDim pseudoQuestions(GlobalSettings.PinPhraseQuestions.Length - 1)
                    For Each question As String In GlobalSettings.PinPhraseQuestions
                        pseudoQuestions(length) = "1234567890Abcd"
                        length += 1
                    Next
                    ' In this path the account name takes the place of the user seed, and the
                    ' character count from the loop above takes the place of the user's code
                    ' length.
                    Dim message As String = Engine.GetMessage(Now, dlUser.LastLogins, Log)
                    phrase = "What is " + Engine.GenerateChallengeMessage(charsIncludedInPseudoQuestions,
                                                                          message,
                                                                          accountAndDomainName,
                                                                          GlobalSettings.PinPhraseQuestions,
                                                                          pseudoQuestions,
                                                                          GlobalSettings.PinPhraseUseMultipleQuestionsPerLogin,
                                                                          Log
                                                                          )
                Catch ex As Exception
                    ' If the exception happens before the assignment above, phrase keeps its empty
                    ' initial value and the method returns an empty string.
                    Log.AddText(String.Format("Error generating pseudo PINphrase challenge. {0}", ex), True, "GetPINphraseFromCache")
                    ReDim pseudoQuestions(1)
                    pseudoQuestions(0) = "1234567890Abcd"
                End Try

            Catch ex As Exception
                Log.AddText(String.Format("Error writing out DLASettings value. {0}", ex), True, "GetPINphraseFromCache")
            End Try
        Else
            Log.AddText("Creating PINphrase phrase generated using user information from user settings.", True, "GetPINphraseFromCache")
            ' An enrolled user with no stored answers gets a single synthetic answer made from the
            ' account name and a fixed suffix. The real seed and code length are still used.
            If dlUser.PinPhraseAnswers.Length = 0 Then
                Dim pseudoAnswer As String() = {accountAndDomainName & "dummy1nf0"}
                Dim message As String = Engine.GetMessage(Now, dlUser.LastLogins, Log)
                phrase = "What is " + Engine.GenerateChallengeMessage(dlUser.PinPhraseCodeLength,
                                                                      message,
                                                                      dlUser.UserSeed,
                                                                      GlobalSettings.PinPhraseQuestions,
                                                                      pseudoAnswer,
                                                                      GlobalSettings.PinPhraseUseMultipleQuestionsPerLogin,
                                                                      Log
                                                                      )
            Else
                Dim message As String = Engine.GetMessage(Now, dlUser.LastLogins, Log)
                phrase = "What is " + Engine.GenerateChallengeMessage(dlUser.PinPhraseCodeLength,
                                                                      message,
                                                                      dlUser.UserSeed,
                                                                      GlobalSettings.PinPhraseQuestions,
                                                                      dlUser.PinPhraseAnswers,
                                                                      GlobalSettings.PinPhraseUseMultipleQuestionsPerLogin,
                                                                      Log
                                                                      )

                ' A code length of 0 means the whole answer is requested. The removed text, which
                ' starts with two spaces, must match the engine's output exactly. Only this branch
                ' applies the change.
                If dlUser.PinPhraseCodeLength = 0 Then
                    Log.AddText("PINPhrase configured to provide the full answer. Modifying challenge accordingly.", True, "GetPINphraseFromCache")
                    phrase = phrase.Replace("  characters from", "")
                End If
            End If

        End If

        ' The full challenge text is written to the log.
        Log.AddText("Phrase returned: " & phrase, True, "GetPINphraseFromCache")
        Return phrase


    End Function


    ''' <summary>
    ''' Check to see if the accountAndDoaminName should be modified for "MSP Unique ID" In other words, SAN-001\\A1234567
    ''' </summary>
    ''' <param name="accountAndDomainName">The accurately formated user name</param>
    ''' <returns>The username modified, if appropriate based on the MSP configuration.</returns>
    ''' <remarks>
    ''' The MSP configuration allows MSP administrators to configure the registry on endpoints to
    ''' isolate MSPs from one another. If MSP administrators wish to avoid the use of separate OUs
    ''' in AD, they can configure a registry value for each MSP. Fenrirex Desktop Login Agent will
    ''' query the registry and retrieve the registry data for that MSP, which may be a sequence of
    ''' characters or numbers similar to 002FA-0035-R1D5-M3B0
    ''' </remarks>
    Public Shared Function CheckModifyForMspUniqueId(accountAndDomainName As String) As String
        ' Swaps the domain part of DOMAIN\account for the MSP identifier stored in the registry
        ' location named by policy. Any missing piece returns the input unchanged. A Nothing input
        ' throws at the Contains call below.
        Log.AddHeader2("CheckModifyForMspUniqueId")
        Log.AddText("Getting shared GPO settings from Singleton.", True, "CheckModifyForMspUniqueId")
        Dim policy As DesktopLoginAgentPolicy = Fenrirex.WDA.Directory.Singleton.Instance.GetDesktopLoginAgentPolicyValues

        ' UPNs such as user@domain and bare account names have no backslash, so they pass through
        ' unchanged.
        If Not accountAndDomainName.Contains("\"c) Then
            Log.AddText($"accountAndDomainName does not contain '\'. Returning {accountAndDomainName}", True, "CheckModifyForMspUniqueId")
            Return accountAndDomainName
        End If

        If (String.IsNullOrEmpty(policy.MspUniqueIdKeyName)) Then
            Log.AddText($"MspUniqueIdKeyName is not set. Returning {accountAndDomainName}", True, "CheckModifyForMspUniqueId")
            Return accountAndDomainName
        End If

        If (String.IsNullOrEmpty(policy.MspUniqueIdKeyValue)) Then
            Log.AddText($"MspUniqueIdKeyValue is not set. Returning {accountAndDomainName}", True, "CheckModifyForMspUniqueId")
            Return accountAndDomainName
        End If

        ' Get the SAN portion of the account name so that it can be corrected later.
        Dim sanAccountPortion As String = accountAndDomainName.Split("\"c)(1)

        ' Get the data for the MspUniqueId from the registry. Only do this once.
        If String.IsNullOrEmpty(_mspUniqueIdData) Then
            ' _mspUniqueIdData is shared, so once a non-empty value is read, later calls reuse it
            ' without touching the registry, even if the policy key changes. An empty read leaves
            ' the field empty, so the read is tried again on the next call.
            Log.AddText($"Unique ID value not loaded. Loading from registry.", True, "CheckModifyForMspUniqueId")
            Try
                ' The default of "" means a missing value yields an empty string, which the check
                ' below turns into an unchanged return.
                _mspUniqueIdData = New Fenrirex.Registry(policy.MspUniqueIdKeyName).GetValue(policy.MspUniqueIdKeyValue, Microsoft.Win32.RegistryValueKind.String, "").ToString
            Catch ex As Exception
                Log.AddText($"Error reading registry value from ""{policy.MspUniqueIdKeyName}"" with value ""{policy.MspUniqueIdKeyValue}"". Returning {accountAndDomainName}. {ex}", True, "CheckModifyForMspUniqueId")
                Return accountAndDomainName
            End Try
        End If

        If String.IsNullOrEmpty(_mspUniqueIdData) Then
            Log.AddText($"Data for the unique ID was not found in the registry path ""{policy.MspUniqueIdKeyName}"" with value ""{policy.MspUniqueIdKeyValue}"". Returning {accountAndDomainName}", True, "CheckModifyForMspUniqueId")
            Return accountAndDomainName
        End If

        ' For example, "CORP\jdoe" with registry data "MSP-0042" gives "MSP-0042\jdoe". Only the
        ' second segment of the split is kept, so "A\B\C" gives "MSP-0042\B".
        Dim modifiedAccountAndDomainName As String = $"{_mspUniqueIdData}\{sanAccountPortion}"
        Log.AddText($"Using Unique ID data: {_mspUniqueIdData}. Returning {modifiedAccountAndDomainName} ", True, "CheckModifyForMspUniqueId")

        Return modifiedAccountAndDomainName
    End Function

    ''' <summary>
    ''' The "@" test comes first, so a name that contains both "@" and "\" is returned whole as the
    ''' account with an empty domain. For example, "CORP\jdoe" gives ("jdoe", "CORP"), and "jdoe"
    ''' gives ("jdoe", "").
    ''' </summary>
    Private Shared Function GetAccountAndDomainNameValues(accountAndDomainName As String) As (accountName As String, domainName As String)
        Log.AddHeader2("GetAccountAndDomainNameValues")

        Dim accountName, domainName As String

        If accountAndDomainName.Contains("@") Then
            domainName = String.Empty
            accountName = accountAndDomainName
        ElseIf accountAndDomainName.Contains("\") Then
            ' Segments after the second are dropped.
            domainName = accountAndDomainName.Split("\"c)(0)
            accountName = accountAndDomainName.Split("\"c)(1)
        Else
            domainName = String.Empty
            accountName = accountAndDomainName
        End If

        Return (accountName, domainName)
    End Function

    ''' <summary>
    ''' Takes the password from the offline vault when the vault is enabled and offline logons are
    ''' allowed. Otherwise it takes the password from the memory cache. The User field is filled
    ''' only on the vault path, and only when the vault holds a password.
    ''' </summary>
    Private Shared Function GetUserWsapiPassword(accountAndDomainName As String, settings As Fenrirex.WDA.Directory.DLAGlobalSettings) As UserApiPasswordDetails
        Log.AddHeader2("GetUserWsapiPassword")
        Log.AddText("Received Values     accountName: " & accountAndDomainName, True, "GetUserWsapiPassword")

        ' UserApiPasswordDetails is a Structure, so this assignment copies EmptyDetails. Setting
        ' fields on result leaves the shared EmptyDetails unchanged.
        Dim result As UserApiPasswordDetails = UserApiPasswordDetails.EmptyDetails

        Dim policy As DesktopLoginAgentPolicy = Fenrirex.WDA.Directory.Singleton.Instance.GetDesktopLoginAgentPolicyValues
        Log.AddText($"Password Vault Enabled: {settings.PasswordVaultEnabled}", True, "GetUserWsapiPassword")
        Log.AddText($"Offline Logons Enabled: {Not policy.DisableOfflineLogons}", True, "GetUserWsapiPassword")

        ' AndAlso short-circuits, so DisableOfflineLogons is read only when the vault is enabled.
        If settings.PasswordVaultEnabled AndAlso Not policy.DisableOfflineLogons Then
            Log.AddText("Loading User Settings.", True, "GetUserWsapiPassword")
            Dim dlUser As New Fenrirex.WDA.Directory.DLAUser(accountAndDomainName)
            ' Exceptions from the constructor or Load are not caught here and reach the caller.
            dlUser.Load()
            Log.AddText($"User {accountAndDomainName} loaded.", True, "GetUserWsapiPassword")
            Log.AddText($"AdPasswordExistsInVault: {dlUser.AdPasswordExistsInVault}.", True, "GetUserWsapiPassword")

            ' When the vault has no password, result stays empty. This branch does not fall back
            ' to the memory cache.
            If dlUser.AdPasswordExistsInVault Then
                result.User = dlUser
                Try
                    Log.AddText("Getting AD Password from Offline Vault.", True, "GetUserWsapiPassword")
                    ' User is assigned before the fetch, so if GetADpassword throws, the caller
                    ' receives the user with Password still Nothing.
                    result.Password = result.User.GetADpassword()
                    Log.AddText($"Using password stored in the Offline Vault. {Logfile.FormatPassword(result.Password, "Windows Desktop Agent")}", True, "GetUserWsapiPassword")
                Catch ex As Exception
                    Log.AddText($"Error loading user password: {ex.Message}", True, "GetUserWsapiPassword")
                End Try
            End If
        Else
            Log.AddText("Calling GetPasswordFromMemoryCache", True, "GetUserWsapiPassword")
            result.Password = GetPasswordFromMemoryCache(accountAndDomainName)
        End If

        Log.AddText($"Returning result: {result}.", True, "GetUserWsapiPassword")
        Return result

    End Function

    ''' <summary>
    ''' Reuses the caller's already loaded user when one is given. Otherwise it constructs and loads
    ''' the user by name before asking it to refresh from the directory.
    ''' </summary>
    Private Shared Sub UpdateUserCacheEntry(existingUser As DLAUser, accountAndDomainName As String)
        Dim currentUser As DLAUser = existingUser
        If currentUser Is Nothing Then
            Log.AddText("Loading User Settings.", True, "UpdateUserCacheEntry")
            currentUser = New Fenrirex.WDA.Directory.DLAUser(accountAndDomainName)
            currentUser.Load()
            Log.AddText($"User {accountAndDomainName} loaded.", True, "UpdateUserCacheEntry")
        End If
        Log.AddText("Calling UpdateCacheEntryFromDirectory()", True, "UpdateUserCacheEntry")
        currentUser.UpdateCacheEntryFromDirectory()
    End Sub

    ''' <summary>
    ''' Pairs a password with the user object it was read from. Either field may be Nothing, as
    ''' GetUserWsapiPassword shows.
    ''' </summary>
    Private Structure UserApiPasswordDetails
        Public Password As String
        Public User As Fenrirex.WDA.Directory.DLAUser

        ''' <summary>
        ''' Serves as the starting value for a result, with both fields set to Nothing.
        ''' </summary>
        Public Shared EmptyDetails As UserApiPasswordDetails = New UserApiPasswordDetails With {.Password = Nothing, .User = Nothing}

        Public Overrides Function ToString() As String
            ' The password is shown only through Logfile.FormatPassword, and the user only as
            ' present or absent, so the log line in GetUserWsapiPassword does not print the raw
            ' values.
            Return $"Password: {If(Password IsNot Nothing, Logfile.FormatPassword(Password, "Windows Desktop Agent"), "(Nothing)")}, User: {If(User Is Nothing, "(Nothing)", "Object")}"
        End Function
    End Structure

    ''' <summary>
    ''' Posts the account name, passcode and certificate to the "AuthenticateUserAdPasswordless"
    ''' endpoint through the shared manager. Returns the parsed result together with the server
    ''' status.
    ''' </summary>
    Public Shared Async Function AuthenticateUserOnlineAdPasswordlessAsync(accountName As String, passcode As String, base64Cert As String) As Task(Of (status As String, authenticationServerStatus As Core.AuthenticationServerStatus))

        Log.AddHeader2("AuthenticateUserOnlineAdPasswordlessAsync")

        Log.AddText($"                         accountName: {accountName}", True, "AuthenticateUserOnlineAdPasswordlessAsync")
        ' The passcode is written only through FormatPassword, and the certificate only by its
        ' length.
        Log.AddText($"                            passcode: {Logfile.FormatPassword(passcode, "Windows Desktop Agent")}", True, "AuthenticateUserOnlineAdPasswordlessAsync")
        Log.AddText($"                   base64Cert length: {If(Not String.IsNullOrEmpty(base64Cert), base64Cert.Length.ToString, "(NullOrEmpty)")}", True, "AuthenticateUserOnlineAdPasswordlessAsync")

        Log.AddText("Getting Authentication Server Manager from Singleton.", True, "AuthenticateUserOnlineAdPasswordlessAsync")
        Dim authenticationServerManager As Core.AuthenticationServerManager = Fenrirex.WDA.Directory.Singleton.Instance.GetAuthenticationServerManager()

        Dim arguments As New Dictionary(Of String, String)

        arguments.Add("accountName", accountName)
        arguments.Add("passcode", passcode)
        arguments.Add("base64Cert", base64Cert)

        Log.AddText("Calling PostDataToServerAsync()", True, "AuthenticateUserOnlineAdPasswordlessAsync")
        ' Exceptions from the post are not caught here and reach the caller.
        Dim returnedData As Core.ServerResponse = Await authenticationServerManager.PostDataToServerAsync("AuthenticateUserAdPasswordless", arguments)

        Log.AddText($"Returned data from url (AuthenticateUserOnlineAdPasswordlessAsync): {returnedData}", True, "AuthenticateUserOnlineAdPasswordlessAsync")
        Dim retVal As String = returnedData.ParseResult

        ' The status is read after the post, so it reflects the manager's state once the request
        ' has been made.
        Dim authenticationServerStatus As Core.AuthenticationServerStatus = Await authenticationServerManager.GetStatusAsync

        Return (retVal, authenticationServerStatus)

    End Function

    ''' <summary>
    ''' The access token is not placed in the posted arguments. It reaches the server through the
    ''' bearer token set on the manager, and it is never written to the log.
    ''' </summary>
    Public Shared Async Function AuthenticateUserOidcAsync(accountAndDomainName As String, accessToken As String, base64Cert As String) As Task(Of (status As String, authenticationServerStatus As Core.AuthenticationServerStatus))

        Log.AddHeader2("AuthenticateUserOidcAsync")

        Log.AddText($"                accountAndDomainName: {accountAndDomainName}", True, "AuthenticateUserOidcAsync")
        Log.AddText($"                   base64Cert length: {If(Not String.IsNullOrEmpty(base64Cert), base64Cert.Length.ToString, "(NullOrEmpty)")}", True, "AuthenticateUserOidcAsync")

        Log.AddText("Getting Authentication Server Manager from Singleton.", True, "AuthenticateUserOidcAsync")
        Dim authenticationServerManager As Core.AuthenticationServerManager = Fenrirex.WDA.Directory.Singleton.Instance.GetAuthenticationServerManager()

        ' Resolves the name through the asynchronous GetFullAccountAndDomainNameValues, not the
        ' local string splitter above.
        Dim accountNameAndDomainName As (accountName As String, domainName As String) = Await GetFullAccountAndDomainNameValues(accountAndDomainName)
        Log.AddText($"Got accountName: {accountNameAndDomainName.accountName} and domainName: {accountNameAndDomainName.domainName} from {accountAndDomainName}", True, "AuthenticateUserOidcAsync")

        ' Must run before PostDataToServerAsync so the request carries the token. The manager
        ' comes from the Singleton, so the token is stored on that shared object.
        authenticationServerManager.SetBearerToken(accountNameAndDomainName.accountName, accountNameAndDomainName.domainName, accessToken)

        Dim arguments As New Dictionary(Of String, String)

        arguments.Add("accountName", accountNameAndDomainName.accountName)
        arguments.Add("base64Cert", base64Cert)

        Log.AddText("Calling PostDataToServerAsync()", True, "AuthenticateUserOidcAsync")
        ' Passes the resolved account and domain, plus an empty string as the last argument,
        ' alongside the endpoint name and arguments.
        Dim returnedData As Core.ServerResponse = Await authenticationServerManager.PostDataToServerAsync("AuthenticateUserOidc", arguments, accountNameAndDomainName.accountName, accountNameAndDomainName.domainName, String.Empty)

        Log.AddText($"Returned data from url (AuthenticateUserOidcAsync): {returnedData}", True, "AuthenticateUserOidcAsync")
        Dim retVal As String = returnedData.ParseResult

        Dim authenticationServerStatus As Core.AuthenticationServerStatus = Await authenticationServerManager.GetStatusAsync

        Return (retVal, authenticationServerStatus)

    End Function
End Class
