Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports Fenrirex.Core
Imports Fenrirex.Stubs
Imports Xunit

''' <summary>
''' The web service's jobs, each as its callers use it: form posts to api/&lt;method&gt;
''' on the running site, signed in where the job asks for rights.
''' </summary>
<Collection("Site")>
Public Class JobTests

    Private ReadOnly _site As RunningSite

    Public Sub New(site As RunningSite)
        _site = site
    End Sub

    Private Function Admin(method As String, ParamArray form As String()) As String
        Dim answer = _site.Post(method, _site.Administrator, form)
        Assert.True(answer.Status = HttpStatusCode.OK, method & ": " & answer.Text)
        Return answer.Text
    End Function

    ' PIN changes: PINpass provisioned (its PIN kept), a code sent by mail as
    ' it is asked for, the code accepted behind the PIN and a wrong one refused; a pre-send batch an
    ' administrator sends (SendToken) kept, so its code is accepted too; the PINs changed.
    <Fact>
    Public Sub ACodeSentByMailIsAcceptedBehindThePinAndAWrongOneRefused()
        Admin("PinPassProvision", "accountName", _site.Member, "PIN", "1357", "PINisADpassword", "false", "OTPcodeLength", "6")
        Admin("SetUserProperty", "accountName", _site.Member, "names", "PinPassDelivery,PinPassQueueType,PinPassPINMustChange", "values", $"{CInt(DeliveryMethods.Email)},{CInt(QueueOptions.RealTime)},False")

        Assert.Equal(CStr(CInt(LogonReturnCodes.Succeeded)), _site.Post("SendRealTimeToken", Nothing, "accountName", _site.Member).Text)
        Dim code = Regex.Match(RunningSite.Received(_site.Member.Split("\"c)(1) & "@fenrirex.test"), "Pass:\s+(\d{6})").Groups(1).Value

        Assert.NotEqual(CStr(CInt(LogonReturnCodes.Succeeded)), _site.Post("AuthenticateUser", Nothing, "accountName", _site.Member, "passcode", "1357" & If(code = "000000", "000001", "000000")).Text)
        Assert.Equal(CStr(CInt(LogonReturnCodes.Succeeded)), _site.Post("AuthenticateUser", Nothing, "accountName", _site.Member, "passcode", "1357" & code).Text)
        Admin("SetUserProperty", "accountName", _site.Member, "names", "PinPassQueueType", "values", CStr(CInt(QueueOptions.PreSend)))
        Admin("SendToken", "accountName", _site.Member)
        code = Regex.Match(RunningSite.Received(_site.Member.Split("\"c)(1) & "@fenrirex.test"), "Pass:\s+((\d ){5}\d)").Groups(1).Value.Replace(" ", "")
        Assert.Equal(CStr(CInt(LogonReturnCodes.Succeeded)), _site.Post("AuthenticateUser", Nothing, "accountName", _site.Member, "passcode", "1357" & code).Text)

        ' The agents' PIN changes need the current PIN.
        Assert.Equal(HttpStatusCode.Forbidden, _site.Post("PinPassChangePin", Nothing, "accountName", _site.Member, "pin", "2468", "currentPin", "9999").Status)
        Assert.Equal(HttpStatusCode.OK, _site.Post("PinPassChangePin", Nothing, "accountName", _site.Member, "pin", "2468", "currentPin", "1357").Status)
        Assert.Equal("2468", Admin("GetUserProperty", "accountName", _site.Member, "names", "PinPassPIN"))
        Assert.Equal(HttpStatusCode.OK, _site.Post("YubiKeyOtpChangePin", _site.Member, "accountName", _site.Member, "pin", "8642", "currentPin", "").Status)
        Assert.Equal(HttpStatusCode.Forbidden, _site.Post("YubiKeyOtpChangePin", _site.Member, "accountName", _site.Member, "pin", "1111", "currentPin", "").Status)
    End Sub

    ' Vault: an emergency code opens a RADIUS and a passwordless logon; without
    ' a licence the vault keeps no password, so the passwordless answer carries none; the code is
    ' refused once the override is off.
    <Fact>
    Public Sub AnEmergencyCodeOpensRadiusAndPasswordlessLogonsUntilItIsDisabled()
        Admin("EnableEmergencyOverride", "accountName", _site.Member, "emergencyOverrideExpiryMethod", "nLogins", "useADpassword", "false", "emergencyOverrideCode", "Override-4711")
        Assert.Equal(CStr(CInt(LogonReturnCodes.InvalidPIN)), _site.Post("VerifyEmergencyAccess", Nothing, "accountName", _site.Member, "passcode", "Override-0000").Text)
        Assert.Equal(CStr(CInt(LogonReturnCodes.Succeeded)), _site.Post("VerifyEmergencyAccess", Nothing, "accountName", _site.Member, "passcode", "Override-4711").Text)
        Dim radius = _site.Post("AuthenticateRadius", Nothing, "accountName", _site.Member, "passcode", "Override-4711", "IPAddress", "127.0.0.1").Xml
        Assert.Equal(RadiusRfcCodes.AccessAccept.ToString(), radius.Elements().First(Function(e) e.Name.LocalName = "RadiusReturnCode").Value)

        Assert.Equal(HttpStatusCode.OK, _site.Post("SetOnlineVaultAdPassword", _site.Member, "accountName", _site.Member, "plainTextPassword", RunningSite.Password).Status)
        Assert.Equal("False", Admin("GetUserProperty", "accountName", _site.Member, "names", "PasswordExistsInVault"))
        Dim certificate = Singleton.Instance().GetGlobalSettingsNoCache().FenrirexServerCertificate
        Assert.Equal("00,", _site.Post("AuthenticateUserAdPasswordless", Nothing, "accountName", _site.Member, "passcode", "Override-4711", "base64Cert", certificate).Text)

        Admin("DisableEmergencyOverride", "accountName", _site.Member)
        Assert.Equal(CStr(CInt(LogonReturnCodes.InvalidPIN)), _site.Post("AuthenticateUser", Nothing, "accountName", _site.Member, "passcode", "Override-4711").Text)
    End Sub

    ' The signed-in caller's AD password checked against the directory.
    <Fact>
    Public Sub AnAdPasswordIsCheckedForTheSignedInCaller()
        Assert.Equal("true", _site.Post("ValidateAdPassword", _site.Member, "accountName", _site.Member, "password", RunningSite.Password).Text)
        Assert.Equal("false", _site.Post("ValidateAdPassword", _site.Member, "accountName", _site.Member, "password", "Not-The-Password-1").Text)
    End Sub

    ' An administrator makes an account a Fenrirex user, reads and changes it, and deletes it.
    <Fact>
    Public Sub AnAdministratorMakesAUserReadsAndChangesItAndDeletesIt()
        Admin("CreateUserEx", "accountName", _site.Stranger, "firstName", "", "lastName", "", "mailAddress", "")
        Assert.Equal("True,True,False,False,False", Admin("GetUserProperty", "accountName", _site.Stranger, "names", "Exists,Enabled,HasPushDevices,PushEnabled,PushThrottled"))
        Admin("SetUserProperty", "accountName", _site.Stranger, "names", "PinGridTokenLifespan", "values", "7")
        Assert.Equal("7", Admin("GetUserProperty", "accountName", _site.Stranger, "names", "PinGridTokenLifespan"))
        Admin("DeleteUser", "accountName", _site.Stranger)
        Assert.Equal("False", Admin("GetUserProperty", "accountName", _site.Stranger, "names", "Exists"))
    End Sub

    ' A hardware token added, disabled and removed, as the user's token list shows.
    <Fact>
    Public Sub AHardwareTokenIsAddedDisabledAndRemoved()
        Dim token = Function() Admin("GetUserProperty", "accountName", _site.Member, "names", "TokenIDs").Trim(""""c).Split(","c).SingleOrDefault(Function(t) t.EndsWith(":cccccc123456"))
        Admin("TokenHardwareAdd", "accountName", _site.Member, "enabled", "true", "tokenType", TokenTypes.YubiKey.ToString(), "tokenId", "cccccc123456")
        Assert.Equal($"1:{CInt(DeviceTypes.YubiKey)}:cccccc123456", token())
        Admin("TokenHardwareEnabled", "accountName", _site.Member, "enabled", "false", "tokenID", "cccccc123456")
        Assert.Equal($"0:{CInt(DeviceTypes.YubiKey)}:cccccc123456", token())
        Admin("TokenHardwareRemove", "accountName", _site.Member, "tokenID", "cccccc123456")
        Assert.Null(token())
    End Sub

    ' A global setting changed and read back, a PINphrase question added and removed,
    ' the settings' XML for the agents.
    <Fact>
    Public Sub AGlobalSettingAndAPinPhraseQuestionAreChanged()
        Dim lifespan = Admin("GetSettingsProperty", "names", "RealTimeTokenLifespan")
        Admin("SetSettingsProperty", "names", "RealTimeTokenLifespan", "values", "20")
        Assert.Equal("20", Admin("GetSettingsProperty", "names", "RealTimeTokenLifespan"))
        Admin("SetSettingsProperty", "names", "RealTimeTokenLifespan", "values", lifespan)

        Dim question = $"Your first school ({Guid.NewGuid().ToString("N").Substring(0, 6)})?"
        Admin("PinPhraseAddQuestion", "question", question)
        Assert.Contains(question, Admin("GetSettingsProperty", "names", "PinPhraseQuestions"))
        Admin("PinPhraseRemoveQuestion", "question", question)
        Assert.DoesNotContain(question, Admin("GetSettingsProperty", "names", "PinPhraseQuestions"))
        Assert.Contains("<SchemaVersion>", _site.Post("GetGlobalSettings", Nothing).Text)
    End Sub

    ' A realm made, found, renamed and deleted.
    <Fact>
    Public Sub ARealmIsMadeFoundRenamedAndDeleted()
        Dim realm = "Realm-" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Admin("CreateRealm", "realmName", realm)
        Assert.Equal("true", Admin("RealmExists", "realm", realm))
        Admin("RenameRealm", "oldRealmName", realm, "newRealmName", realm & "b")
        Assert.Contains(realm & "b", _site.Post("GetRealms", _site.Administrator).Xml.Elements().Select(Function(e) e.Value))
        Admin("DeleteRealm", "realmName", realm & "b")
        Assert.Equal("false", Admin("RealmExists", "realm", realm & "b"))
        Assert.Contains(Environ("FENRIREX_AD_DOMAIN"), Admin("GetDomains"))
    End Sub

    ' The DC agent's hash database, a hash added and found.
    <Fact>
    Public Sub APasswordHashIsAddedAndFound()
        Dim hash = Guid.NewGuid().ToString("N")
        Assert.Equal("false", Admin("PasswordHashExists", "md4Hash", hash, "dnsDomain", Environ("FENRIREX_AD_DOMAIN")))
        Assert.Equal("true", Admin("AddUserPasswordHash", "userGuid", Guid.NewGuid().ToString(), "md4Hash", hash, "dnsDomain", Environ("FENRIREX_AD_DOMAIN")))
        Assert.Equal("true", Admin("PasswordHashExists", "md4Hash", hash, "dnsDomain", Environ("FENRIREX_AD_DOMAIN")))
    End Sub

    ' What needs the server's licence refuses without it: the policy is read,
    ' but no password check runs, and the server version is not given.
    <Fact>
    Public Sub WithoutALicenceThePolicyIsReadButNoPasswordCheckedAndNoVersionGiven()
        Assert.Contains("EnablePasswordPolicy:", _site.Post("GetPasswordPolicySettings", Nothing).Text)
        Assert.Contains("ValidLicence:False", _site.Post("CheckPasswordAgainstPolicy", Nothing, "accountName", _site.Member, "dnsDomain", Environ("FENRIREX_AD_DOMAIN"), "plainTextPassword", "password", "mode", "Local").Text)
        Assert.Equal(HttpStatusCode.ServiceUnavailable, _site.Post("GetServerVersion", Nothing).Status)
    End Sub

    ' The challenge handlers draw the user's PINgrid.
    <Fact>
    Public Sub TheHandlersDrawTheUsersPinGrid()
        Admin("PinGridProvision", "accountName", _site.Member, "gridSize", "6", "MIP", "1,2,3,4,5,6", "OverrideRestrictions", "true")
        Using client = RunningSite.SignedIn(Nothing)
            For Each handler In {"GetPinGridToken.ashx?", "GetToken.ashx?type=pingrid&"}
                Using response = client.GetAsync(_site.Address & handler & "accountName=" & Uri.EscapeDataString(_site.Member)).Result
                    Assert.Equal("image/png", response.Content.Headers.ContentType.MediaType)
                    Assert.Equal({&H89, &H50, &H4E, &H47}, response.Content.ReadAsByteArrayAsync().Result.Take(4).Select(Function(b) CInt(b)))
                End Using
            Next
        End Using
    End Sub

    ' Authenticator app: the owner enrols an app and its first code is accepted behind the PIN.
    <Fact>
    Public Sub AnEnrolledAuthenticatorAppsCodeIsAccepted()
        Admin("PinPassProvision", "accountName", _site.Member, "PIN", "1357", "PINisADpassword", "false", "OTPcodeLength", "6")
        Admin("SetUserProperty", "accountName", _site.Member, "names", "PinPassPINMustChange", "values", "False")
        Dim url = _site.Post("GetOathUrl", _site.Member, "accountName", _site.Member).Text
        Assert.StartsWith("otpauth://totp/", url)
        Dim secret = Regex.Match(url, "secret=([A-Z2-7]+)").Groups(1).Value
        Assert.Equal(CStr(CInt(LogonReturnCodes.Succeeded)), _site.Post("AuthenticateUser", Nothing, "accountName", _site.Member, "passcode", "1357" & Oath.Engine.GetCurrentPIN(secret, True)).Text)
        Assert.Equal(HttpStatusCode.Forbidden, _site.Post("GetOathUrl", _site.Forgetful, "accountName", _site.Member).Status)
    End Sub

    ' Reset: a reset code sent by mail resets the AD password; a wrong code does not.
    <Fact>
    Public Sub AMailedResetCodeResetsTheAdPassword()
        Assert.Equal("true", _site.Post("CreateUserPasswordReset", Nothing, "accountName", _site.Forgetful, "resetOption", PasswordResetTypes.Email.ToString()).Text)
        Dim code = Regex.Match(RunningSite.Received(_site.Forgetful.Split("\"c)(1) & "@fenrirex.test"), "code is(?:\s|<[^>]*>)*(\d+)").Groups(1).Value
        Assert.Equal(HttpStatusCode.Forbidden, _site.Post("ResetADpassword", Nothing, "accountName", _site.Forgetful, "resetCode", "000000", "newADpassword", "Reset-Pass-2").Status)
        Assert.Equal(HttpStatusCode.OK, _site.Post("ResetADpassword", Nothing, "accountName", _site.Forgetful, "resetCode", code, "newADpassword", "Reset-Pass-2").Status)
        Using client = RunningSite.SignedIn(_site.Forgetful, "Reset-Pass-2"), answer = client.GetAsync($"{_site.Address}api/ValidateAdPassword?accountName={Uri.EscapeDataString(_site.Forgetful)}&password=Reset-Pass-2").Result
            Assert.Contains(">true<", answer.Content.ReadAsStringAsync().Result)
        End Using
    End Sub

    ' Devices: a pairing started for the owner gives the relay's parameters; devices and
    ' credentials the account lacks are refused, and so is a push to an unpaired user. Paired with the
    ' phone stand-in, the user is pushed to, until Core reads the MFA licence's key: there is none, so
    ' no push goes out, the service is not available, and the event log tells of the failed request.
    <Fact>
    Public Sub APairedUserIsPushedToAsFarAsTheLicenceAndUnknownDevicesAreRefused()
        Dim parameters = _site.Post("GetPairKeyParameters", _site.Member, "accountName", _site.Member).Xml
        Dim value = Function(name As String) parameters.Elements().Single(Function(e) e.Name.LocalName = name).Value
        Assert.NotEmpty(value("MessageId"))
        Assert.NotEmpty(value("ParamK"))
        Assert.Equal(Singleton.Instance().GetGlobalSettingsNoCache().GetPushDomain(), value("Domain"))
        Assert.Equal(HttpStatusCode.InternalServerError, _site.Post("SyncDevice", _site.Member, "accountName", _site.Member, "deviceId", "no-such-device").Status)
        Assert.Equal(HttpStatusCode.InternalServerError, _site.Post("EnableFidoCredential", _site.Member, "accountName", _site.Member, "credentialId", "AAAA", "enabled", "false").Status)
        Dim push = Function() _site.Post("StartPushAuthentication", Nothing, "accountName", _site.Member, "transactionData", "", "description", "Windows Logon",
            "userAgent", "", "client", "Windows Desktop", "host", "Windows Desktop", "iconUrl", "", "clientIpAddress", "")
        Assert.Equal($"{PushLogonReturnCodes.InvalidAccount},", push().Text)

        Dim phone As New Phone With {.Relay = value("BaseUrl"), .Domain = value("Domain")}
        phone.Pair(value("MessageId"), value("ParamK"))
        Assert.Equal(phone.DeviceId, _site.Post("PairDevice", _site.Member, "accountName", _site.Member, "messageId", value("MessageId"), "tokenType", "Android", "isUpdate", "false", "deviceId", "").Text)
        Dim since = Date.UtcNow
        Assert.Equal($"{PushLogonReturnCodes.ServiceNotAvailable},", push().Text)
        Assert.Contains(Directory.GetFiles(Path.Combine(Environ("FENRIREX_RUN"), "eventlog/Application")).Where(Function(f) File.GetLastWriteTimeUtc(f) >= since).Select(AddressOf File.ReadAllText),
                        Function(entry) entry.Contains("A push request to a device failed: Object reference not set"))
        Admin("TokenHardwareRemove", "accountName", _site.Member, "tokenID", phone.DeviceId) ' the member's other logons take no push path
    End Sub

    ' Identity provider: an access token the provider issued to the account stands for the
    ' passcode; a token it did not issue is refused.
    <Fact>
    Public Sub AnAccessTokenOfTheIdentityProviderSignsTheUserIn()
        Dim token = RunningSite.AccessToken(_site.Member.Split("\"c)(1))
        For Each bearer In {(token, HttpStatusCode.OK), (token & "x", HttpStatusCode.Unauthorized)}
            Using client As New Http.HttpClient()
                client.DefaultRequestHeaders.Authorization = New Http.Headers.AuthenticationHeaderValue("Bearer", bearer.Item1)
                Dim form As New Http.FormUrlEncodedContent(New Dictionary(Of String, String) From {{"accountName", _site.Member}, {"base64Cert", ""}})
                Using answer = client.PostAsync(_site.Address & "api/AuthenticateUserOidc", form).Result
                    Assert.Equal(bearer.Item2, answer.StatusCode)
                    If answer.IsSuccessStatusCode Then Assert.Contains(">00,<", answer.Content.ReadAsStringAsync().Result)
                End Using
            End Using
        Next
    End Sub

End Class
