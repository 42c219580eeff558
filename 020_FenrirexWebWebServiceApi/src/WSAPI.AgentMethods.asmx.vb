Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Fenrirex.Core
Imports Fenrirex.Core.Models.Fido2
Imports Fenrirex.Push
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The methods the agents (002, 014) call that the other pieces lack: emergency access, push
''' logons, authenticator enrolment, device pairing, password resets, PIN changes, FIDO
''' credentials and the OpenID Connect logon. Each checks the network first, as the others do;
''' those that change an account need its owner or an administrator or operator.
''' </summary>
Partial Public Class WSAPI
    Inherits System.Web.Services.WebService

    ''' <summary>The parameters a device needs to pair with the server through the push relay.</summary>
    Public Class PairKeyParameters
        Public MessageId As String
        Public Domain As String
        Public ParamP As String
        Public ParamG As String
        Public ParamK As String
        Public BaseUrl As String
    End Class

    ''' <summary>
    ''' Nothing when the caller may change the account (its owner, an administrator or an
    ''' operator); otherwise the answer (401 or 403) has been given.
    ''' </summary>
    Private Function OwnerOrAdministratorRefused(accountName As String, apiCall As String) As Boolean
        If Not HttpContext.Current.User.Identity.IsAuthenticated Then
            ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
            Return True
        End If
        If CurrentUserRights(accountName) OrElse AdminOrOperatorRights(False) Then Return False
        ReturnHTTPStatusCode403(apiCall)
        Return True
    End Function

    ''' <summary>The user, protected data loaded; an account that is no Fenrirex user is refused.</summary>
    Private Function GetExistingUser(accountName As String) As User
        If String.IsNullOrEmpty(accountName) Then Throw New ArgumentNullException("accountName", "Value cannot be empty")
        Dim user As User = GetCoreUserProtected(accountName)
        If Not user.Exists Then Throw New ArgumentException("The specified account does not exist.")
        Return user
    End Function

    ''' <summary>Checks an emergency access code alone; returns a LogonReturnCodes value.</summary>
    <WebMethod()>
    Public Function VerifyEmergencyAccess(ByVal accountName As String, ByVal passcode As String) As Integer
        InitialiseLog()
        _log.AddHeader1("VerifyEmergencyAccess")
        _log.AddText("Received Values           accountName: " & accountName, True)
        If Not VerifyNetworkConnection() Then Return Nothing
        Try
            Using user As User = GetCoreUserProtected(accountName)
                If Not user.Exists Then Return LogonReturnCodes.InvalidAccount
                Dim granted As Boolean = user.AuthenticateEmergencyAccess(passcode)
                user.Save(False)
                _log.AddText(String.Format("granted: {0}", granted), True)
                Return If(granted, LogonReturnCodes.Succeeded, LogonReturnCodes.InvalidPIN)
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("VerifyEmergencyAccess failed with exception. {0}", ex), True)
            Throw New SoapException(String.Format("An error occurred calling VerifyEmergencyAccess. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>
    ''' Sends a push approval to the user's paired devices and waits for the answer. Returns
    ''' "PushLogonReturnCodes,one-time code": the code is the passcode of the logon that follows.
    ''' </summary>
    <WebMethod()>
    Public Function StartPushAuthentication(ByVal accountName As String, ByVal transactionData As String, ByVal description As String, ByVal userAgent As String,
                                            ByVal client As String, ByVal host As String, ByVal iconUrl As String, ByVal clientIpAddress As String) As String
        InitialiseLog()
        _log.AddHeader1("StartPushAuthentication")
        _log.AddText("Received Values           accountName: " & accountName, True)
        If Not VerifyNetworkConnection() Then Return Nothing
        ' An agent that sends no address is at the request's calling address.
        If String.IsNullOrEmpty(clientIpAddress) Then clientIpAddress = HttpContext.Current.Request.UserHostAddress
        Try
            Using user As User = GetCoreUserProtected(accountName)
                If Not user.Exists OrElse Not user.PushEnabled OrElse Not user.HasPushDevices Then Return $"{PushLogonReturnCodes.InvalidAccount},"
                Dim result As PushAuthenticationResult = New Authenticate(_log, GetCoreGlobalSettings()).StartPush(user, description, userAgent, client, host, iconUrl, clientIpAddress)
                _log.AddText(String.Format("result: {0}", result), True)
                Dim code As PushLogonReturnCodes
                If result.Status = PushResponse.Throttled Then
                    code = PushLogonReturnCodes.AccountRelatedErrors
                ElseIf result.TimedOut Then
                    code = PushLogonReturnCodes.Timeout
                ElseIf result.Success Then
                    code = PushLogonReturnCodes.Accept
                ElseIf result.Nonce Is Nothing Then
                    code = PushLogonReturnCodes.ServiceNotAvailable
                Else
                    code = PushLogonReturnCodes.Reject
                End If
                Return $"{code},{If(code = PushLogonReturnCodes.Accept, result.Otp, "")}"
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("StartPushAuthentication failed with exception. {0}", ex), True)
            Throw New SoapException(String.Format("An error occurred calling StartPushAuthentication. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>
    ''' Enrols an authenticator app: adds an OATH device with a new secret to the user and returns
    ''' its otpauth:// address (the QR code's content).
    ''' </summary>
    <WebMethod()>
    Public Function GetOathUrl(ByVal accountName As String) As String
        InitialiseLog()
        _log.AddHeader1("GetOathUrl")
        _log.AddText("Received Values           accountName: " & accountName, True)
        If Not VerifyNetworkConnection() OrElse OwnerOrAdministratorRefused(accountName, "GetOathUrl") Then Return Nothing
        Try
            Using user As User = GetExistingUser(accountName)
                Dim secret As String = Oath.SetupCode.CreateNewSecret()
                user.AddTokenHardware(New Device With {.Enabled = True, .DeviceType = DeviceTypes.Oath, .DeviceId = Guid.NewGuid().ToString("N"),
                                                       .RemoteSeed = secret, .RegistrationType = TokenRegistrationType.Manual, .DeviceName = "Authenticator"})
                user.Save(False)
                EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} enrolled an authenticator app for the account {1}.", GetCurrentIdentityName(), accountName), EventLogEntryType.Information, 1656)
                Return Oath.Engine.GenerateSetupCode(user.Realm, user.AccountName, secret, True).QrCodeSetupImageUrl
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("GetOathUrl failed with exception. {0}", ex), True)
            Throw New SoapException(String.Format("An error occurred calling GetOathUrl. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>
    ''' Starts pairing a device: new key parameters, kept on the user until the device answers
    ''' (PairDevice), with the message id, push domain and relay the device uses.
    ''' </summary>
    <WebMethod()>
    Public Function GetPairKeyParameters(ByVal accountName As String) As PairKeyParameters
        InitialiseLog()
        _log.AddHeader1("GetPairKeyParameters")
        _log.AddText("Received Values           accountName: " & accountName, True)
        If Not VerifyNetworkConnection() OrElse OwnerOrAdministratorRefused(accountName, "GetPairKeyParameters") Then Return Nothing
        Try
            Using user As User = GetExistingUser(accountName)
                Dim keys As KeySetupParameters = PushServer.GetServerParameters(_log)
                user.KeySetupParameters = keys
                user.Save(True)
                Dim globalSettings As GlobalSettings = GetCoreGlobalSettings()
                Return New PairKeyParameters With {.MessageId = Push.Common.CreateMessageId().ToString(), .Domain = globalSettings.GetPushDomain(),
                    .ParamP = keys.P, .ParamG = keys.G, .ParamK = keys.PublicKey, .BaseUrl = globalSettings.CloudConnectionPoint}
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("GetPairKeyParameters failed with exception. {0}", ex), True)
            Throw New SoapException(String.Format("An error occurred calling GetPairKeyParameters. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>
    ''' Waits for the device's answer to the pairing message, keeps the device on the user (in place
    ''' of deviceId when isUpdate) with push on, and hands the device its pairing values; returns the device id.
    ''' </summary>
    <WebMethod()>
    Public Function PairDevice(ByVal accountName As String, ByVal messageId As String, ByVal tokenType As String, ByVal isUpdate As Boolean, ByVal deviceId As String) As String
        InitialiseLog()
        _log.AddHeader1("PairDevice")
        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                            messageId: " & messageId, True)
        If Not VerifyNetworkConnection() OrElse OwnerOrAdministratorRefused(accountName, "PairDevice") Then Return Nothing
        Try
            Using user As User = GetExistingUser(accountName)
                If user.KeySetupParameters.IsEmpty() Then Throw New ApplicationException("No pairing was started for the account.")
                Dim host As String = CloudConnectionPoint.GetCcpProxyHost(messageId, GetCoreGlobalSettings().CloudConnectionPoint)
                Dim pushManager As PushManager = Singleton.Instance.GetPushManager
                Dim pair As PairResult = pushManager.AwaitPairConfirmation(host, messageId, user.KeySetupParameters)
                If Not pair.IsValid() Then Throw New ApplicationException("The device did not answer the pairing request.")
                Dim device As New Device With {.Enabled = True, .DeviceType = CType([Enum].Parse(GetType(DeviceTypes), tokenType, True), DeviceTypes),
                                               .RegistrationType = TokenRegistrationType.Paired}
                device.SetResult(pair)
                device.PairingId = pushManager.FinalisePairValues(host, messageId, New Dictionary(Of String, String) From {{"pn", user.AccountName}}, pair.SharedKey)
                If device.PairingId Is Nothing Then Throw New ApplicationException("The pairing values could not be handed to the device.")
                If isUpdate AndAlso Not String.IsNullOrEmpty(deviceId) Then user.RemoveTokenHardware(deviceId)
                user.AddTokenHardware(device)
                user.EnablePush()
                user.KeySetupParameters = KeySetupParameters.Empty
                user.Save(True)
                EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The identity {0} paired the device {1} with the account {2}.", GetCurrentIdentityName(), device.DeviceId, accountName), EventLogEntryType.Information, 1657)
                Return device.DeviceId
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("PairDevice failed with exception. {0}", ex), True)
            Throw New SoapException(String.Format("An error occurred calling PairDevice. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>Sends a paired device the account's current values through the push relay.</summary>
    <WebMethod()>
    Public Function SyncDevice(ByVal accountName As String, ByVal deviceId As String) As Boolean
        InitialiseLog()
        _log.AddHeader1("SyncDevice")
        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                             deviceId: " & deviceId, True)
        If Not VerifyNetworkConnection() OrElse OwnerOrAdministratorRefused(accountName, "SyncDevice") Then Return False
        Try
            Using user As User = GetExistingUser(accountName)
                Dim device As Device = user.Devices.Find(Function(d) d.DeviceId = deviceId AndAlso d.IsPaired())
                If device Is Nothing Then Throw New ArgumentException("The account has no paired device of that id.", "deviceId")
                Dim synced As Boolean = Singleton.Instance.GetPushManager.UpdateDevice(device, New Dictionary(Of String, String) From {{"pn", user.AccountName}}, True)
                If Not synced Then Throw New ApplicationException("The device could not be reached.")
                device.LastSync = DateTime.Now
                device.MustSync = False
                user.Save(True)
                Return True
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("SyncDevice failed with exception. {0}", ex), True)
            Throw New SoapException(String.Format("An error occurred calling SyncDevice. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>Enables or disables one of the user's FIDO credentials, named by its id in Base64.</summary>
    <WebMethod()>
    Public Function EnableFidoCredential(ByVal accountName As String, ByVal credentialId As String, ByVal enabled As Boolean) As String
        InitialiseLog()
        _log.AddHeader1("EnableFidoCredential")
        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                         credentialId: " & credentialId, True)
        If Not VerifyNetworkConnection() OrElse OwnerOrAdministratorRefused(accountName, "EnableFidoCredential") Then Return Nothing
        Try
            Using user As User = GetExistingUser(accountName)
                Dim credential = user.GetFidoCredentials().Find(Function(c) Convert.ToBase64String(c.Id) = credentialId)
                If credential Is Nothing Then Throw New ArgumentException("The account has no FIDO credential of that id.", "credentialId")
                credential.Enabled = enabled
                user.UpdateCredential(credential)
                user.Save(True)
                Return String.Format("FIDO credential {0} {1}.", credentialId, If(enabled, "enabled", "disabled"))
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("EnableFidoCredential failed with exception. {0}", ex), True)
            Throw New SoapException(String.Format("An error occurred calling EnableFidoCredential. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>
    ''' The FIDO credential the agent posts as JSON to api/&lt;Method&gt;/&lt;account&gt;; the
    ''' site hands the account on as accountName.
    ''' </summary>
    Private Function PostedFidoCredential() As FidoCredential
        Context.Request.InputStream.Position = 0
        Using reader As New IO.StreamReader(Context.Request.InputStream)
            Return JsonConvert.DeserializeObject(Of FidoCredential)(reader.ReadToEnd())
        End Using
    End Function

    ''' <summary>Adds a FIDO credential (a registered security key) to the user's.</summary>
    <WebMethod()>
    Public Function AddFidoCredential() As String
        Return ChangeFidoCredential("AddFidoCredential", "added", Sub(user, credential) user.AddCredential(credential))
    End Function

    ''' <summary>Replaces one of the user's FIDO credentials with the posted one of the same id (its sign count or kept password changed).</summary>
    <WebMethod()>
    Public Function UpdateFidoCredential() As String
        Return ChangeFidoCredential("UpdateFidoCredential", "updated", Sub(user, credential) user.UpdateCredential(credential))
    End Function

    ''' <summary>Removes the user's FIDO credential of the posted credential's id.</summary>
    <WebMethod()>
    Public Function RemoveFidoCredential() As String
        Return ChangeFidoCredential("RemoveFidoCredential", "removed", Sub(user, credential) user.RemoveCredential(credential, False))
    End Function

    ''' <summary>Changes the user's FIDO credentials by the posted credential, for the named method; saves the user.</summary>
    Private Function ChangeFidoCredential(method As String, done As String, change As Action(Of User, FidoCredential)) As String
        Dim accountName As String = Context.Request.QueryString("accountName")
        InitialiseLog()
        _log.AddHeader1(method)
        _log.AddText("Received Values           accountName: " & accountName, True)
        If Not VerifyNetworkConnection() OrElse OwnerOrAdministratorRefused(accountName, method) Then Return Nothing
        Try
            Using user As User = GetExistingUser(accountName)
                Dim credential = PostedFidoCredential()
                change(user, credential)
                user.Save(True)
                Return String.Format("FIDO credential {0} {1}.", Convert.ToBase64String(credential.Id), done)
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("{0} failed with exception. {1}", method, ex), True)
            Throw New SoapException(String.Format("An error occurred calling {0}. {1}", method, ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>Sends the user a one-time code for resetting the AD password, by the reset type; True when sent.</summary>
    <WebMethod()>
    Public Function CreateUserPasswordReset(ByVal accountName As String, ByVal resetOption As PasswordResetTypes) As Boolean
        InitialiseLog()
        _log.AddHeader1("CreateUserPasswordReset")
        _log.AddText("Received Values           accountName: " & accountName, True)
        _log.AddText("                          resetOption: " & resetOption.ToString, True)
        If Not VerifyNetworkConnection() Then Return False
        Try
            Using user As User = GetExistingUser(accountName)
                Return user.CreatePasswordReset(resetOption)
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("CreateUserPasswordReset failed with exception. {0}", ex), True)
            Throw New SoapException(String.Format("An error occurred calling CreateUserPasswordReset. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>Resets the AD password with the one-time code CreateUserPasswordReset sent.</summary>
    <WebMethod()>
    Public Function ResetADpassword(ByVal accountName As String, ByVal resetCode As String, ByVal newADpassword As String) As String
        InitialiseLog()
        _log.AddHeader1("ResetADpassword")
        _log.AddText("Received Values           accountName: " & accountName, True)
        If Not VerifyNetworkConnection() Then Return Nothing
        Try
            Using user As User = GetExistingUser(accountName)
                If New Authenticate(_log, GetCoreGlobalSettings()).VerifyOneTimeCode(user, resetCode) <> LogonReturnCodes.Succeeded Then
                    ReturnHTTPStatusCode(403, "The password reset code is not valid.")
                    Return Nothing
                End If
                user.ResetAdPassword(newADpassword, False, False)
                EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, String.Format("The AD password of the account {0} was reset with a one-time code.", accountName), EventLogEntryType.Information, 1658)
                Return String.Format("The AD password for the account {0} was reset successfully.", accountName)
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("ResetADpassword failed with exception. {0}", ex), True)
            Throw New SoapException(String.Format("An error occurred calling ResetADpassword. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>Changes the user's PINpass PIN, given the current one.</summary>
    <WebMethod()>
    Public Function PinPassChangePin(ByVal accountName As String, ByVal pin As String, ByVal currentPin As String) As String
        InitialiseLog()
        _log.AddHeader1("PinPassChangePin")
        _log.AddText("Received Values           accountName: " & accountName, True)
        If Not VerifyNetworkConnection() Then Return Nothing
        Try
            Using user As User = GetExistingUser(accountName)
                If user.PinPassPIN <> currentPin Then
                    ReturnHTTPStatusCode(403, "The current PIN is not correct.")
                    Return Nothing
                End If
                user.SetPinPassPIN(pin)
                user.Save(False)
                Return String.Format("The PINpass PIN for the account {0} was changed successfully.", accountName)
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("PinPassChangePin failed with exception. {0}", ex), True)
            Throw New SoapException(String.Format("An error occurred calling PinPassChangePin. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>Changes the user's YubiKey OTP PIN, given the current one.</summary>
    <WebMethod()>
    Public Function YubiKeyOtpChangePin(ByVal accountName As String, ByVal pin As String, ByVal currentPin As String) As String
        InitialiseLog()
        _log.AddHeader1("YubiKeyOtpChangePin")
        _log.AddText("Received Values           accountName: " & accountName, True)
        If Not VerifyNetworkConnection() OrElse OwnerOrAdministratorRefused(accountName, "YubiKeyOtpChangePin") Then Return Nothing
        Try
            Using user As User = GetExistingUser(accountName)
                If user.YubiKeyOtpPin <> currentPin Then
                    ReturnHTTPStatusCode(403, "The current PIN is not correct.")
                    Return Nothing
                End If
                user.SetYubiKeyOtpPin(pin)
                user.Save(False)
                Return String.Format("The YubiKey OTP PIN for the account {0} was changed successfully.", accountName)
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("YubiKeyOtpChangePin failed with exception. {0}", ex), True)
            Throw New SoapException(String.Format("An error occurred calling YubiKeyOtpChangePin. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function

    ''' <summary>
    ''' The logon through the identity provider: the request's Bearer access token, checked at the
    ''' provider (OidcAuthority) and issued to this account, stands for the passcode. Answers as
    ''' AuthenticateUserAdPasswordless: "LogonReturnCodes,vaulted password encrypted to base64Cert".
    ''' </summary>
    <WebMethod()>
    Public Function AuthenticateUserOidc(ByVal accountName As String, ByVal base64Cert As String) As String
        InitialiseLog()
        _log.AddHeader1("AuthenticateUserOidc")
        _log.AddText("Received Values           accountName: " & accountName, True)
        If Not VerifyNetworkConnection() Then Return Nothing
        Dim authorization As String = HttpContext.Current.Request.Headers("Authorization")
        If authorization Is Nothing OrElse Not authorization.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then
            ReturnHTTPStatusCode(401, "No access token was given.")
            Return Nothing
        End If
        Try
            Dim globalSettings As GlobalSettings = GetCoreGlobalSettings()
            Dim claims As JObject
            Using client As New HttpClient()
                client.DefaultRequestHeaders.Authorization = AuthenticationHeaderValue.Parse(authorization)
                Using response = client.GetAsync(globalSettings.IdentityServerSettings.OidcAuthority.TrimEnd("/"c) & "/userinfo").Result
                    If Not response.IsSuccessStatusCode Then
                        ReturnHTTPStatusCode(401, "The access token was not accepted by the identity provider.")
                        Return Nothing
                    End If
                    claims = JObject.Parse(response.Content.ReadAsStringAsync().Result)
                End Using
            End Using
            Using user As User = GetExistingUser(accountName)
                Dim signedIn As String = CStr(If(claims("preferred_username"), claims("sub")))
                If Not {user.AccountName, user.UPN, String.Format("{0}\{1}", user.Realm, user.AccountName), user.ToAdFormat()}.Contains(signedIn, StringComparer.OrdinalIgnoreCase) AndAlso
                   Not accountName.Equals(signedIn, StringComparison.OrdinalIgnoreCase) Then
                    ReturnHTTPStatusCode(403, "The access token was issued to another account.")
                    Return Nothing
                End If
                Dim result As String = CInt(LogonReturnCodes.Succeeded).ToString("00") & ","
                Try
                    result &= user.GetOnlineVaultAdPassword(base64Cert)
                Catch ex As Exception
                    _log.AddText(String.Format("No vaulted password: {0}", ex.Message), True)
                End Try
                Return result
            End Using
        Catch ex As Exception
            _log.AddText(String.Format("AuthenticateUserOidc failed with exception. {0}", ex), True)
            Throw New SoapException(String.Format("An error occurred calling AuthenticateUserOidc. {0}", ex.Message), SoapException.ClientFaultCode)
        End Try
    End Function

End Class
