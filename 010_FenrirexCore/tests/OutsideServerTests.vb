Imports System.IO
Imports System.Threading
Imports Fenrirex.Core.Messages
Imports Fenrirex.Push
Imports Newtonsoft.Json
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509
Imports Xunit

''' <summary>
''' Core's jobs against the outside servers' stand-ins on loopback (tools/servers.sh): codes, letters
''' and alerts by e-mail and SMS (010-J9, J21, J22, J23), push pairing and approval (J10), licence
''' downloads (J24). The entry points above these calls read the global settings or the user from
''' the directory (Send2FARealTimeToken, Message.SendHtmlMessage, AlertManager, PushManager,
''' LicenceManager); until it is up, the tests call the next step down with settings built in memory.
''' </summary>
<Collection("Machine")>
Public Class OutsideServerTests
    Implements IDisposable

    Private ReadOnly _log As New Logfile()
    Private ReadOnly _registry As New RegistryValues(Registry.AuthenticationServerPath,
        New Dictionary(Of String, Object) From {{"OmantelMof", 1}, {"ProgramFolder", AppDomain.CurrentDomain.BaseDirectory}})
    Private ReadOnly _settings As GlobalSettings = PointedAtTheStandIns(Environ("FENRIREX_SMS_ACCOUNT").Split(":"c)(1))
    Private ReadOnly _run As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub Dispose() Implements IDisposable.Dispose
        _registry.Dispose()
    End Sub

    Private Shared Function PointedAtTheStandIns(smsKey As String) As GlobalSettings
        Dim settings As New GlobalSettings()
        settings.LoadDefaultSettings()
        settings.SMTPServer1 = "127.0.0.1"
        settings.SMTPPort1 = Environ("FENRIREX_SMTP_PORT")
        settings.SMTPFromAddress = "mfa@fenrirex.test"
        settings.SMSProviders = {$"18<->127.0.0.1:{Environ("FENRIREX_SMS_PORT")}<->{smsKey}<->True<->False<->False<->"}
        settings.CloudConnectionPoint = Environ("FENRIREX_PUSH_HOST")
        settings.SetDirectoryId(Guid.NewGuid().ToString())
        Return settings
    End Function

    Private Function NewUser(delivery As DeliveryMethods) As User
        Dim user As New User("mfa." & _run) With {.Exists = True, .Enabled = True, .APL = ApplicationProviderLibraries.PinPass,
            .MailAddress = $"jo.{_run}@fenrirex.test", .MobileNumber = "+4477009" & (Convert.ToInt64(_run, 16) Mod 100000).ToString("00000"),
            .PinPassDelivery = delivery, .PinPassTokenBuffer = {}}
        user.GenerateUserSeed()
        Return user
    End Function

    ''' <summary>Where the stand-in keeps what comes for a mailbox or a phone number.</summary>
    Private Shared Function Kept(store As String, address As String) As String
        Return Path.Combine(Environ(store), address.ToLower().TrimStart("+"c))
    End Function

    ''' <summary>The one message the stand-in kept for the address, once it came.</summary>
    Private Shared Function Received(store As String, address As String) As String
        Dim folder = Kept(store, address)
        For i = 1 To 100
            Dim message = If(Directory.Exists(folder), Directory.GetFiles(folder).SingleOrDefault(), Nothing)
            If message IsNot Nothing AndAlso New FileInfo(message).Length > 0 Then Return File.ReadAllText(message)
            Thread.Sleep(100)
        Next
        Throw New TimeoutException("Nothing came for " & address)
    End Function

    <Fact>
    Public Sub ARealTimeCodeGoesOutByEmailAndBySms()
        For Each delivery In {DeliveryMethods.Email, DeliveryMethods.SMS}
            Dim user = NewUser(delivery)
            Dim token = PinPass.Engine.GetMessage(PinPass.Engine.DefaultTimeStep, Nothing, _log) & "-0"
            Dim code = PinPass.Engine.GetTOTPToken(user.GetDeliverySeed(delivery), token.Substring(0, 16), 6, False)
            Try
                Common.SendRealTimeToken(user, _settings, ApplicationProviderLibraries.PinPass, delivery, token, "Pass:" & vbCrLf & code, _log)
            Catch ex As Exception When ex.StackTrace.Contains("SaveUser")
                ' The send is under way; the user, made in memory, is then saved to a directory that lacks it.
            End Try

            Assert.Equal({token}, user.PinPassTokenBuffer)
            If delivery = DeliveryMethods.Email Then
                Dim mail = Received("FENRIREX_MAIL_DIR", user.MailAddress)
                Assert.Contains("Subject: One Time Code token", mail)
                Assert.Contains(code, mail)
            Else
                Assert.Equal("Pass:" & vbCrLf & code, Received("FENRIREX_SMS_DIR", user.MobileNumber))
                Assert.Single(user.SMSRetryQueue)
            End If
        Next
    End Sub

    <Fact>
    Public Sub APresendBatchCarriesEachCodeOfTheBuffer()
        Dim user = NewUser(DeliveryMethods.Email)
        Dim seed = user.GetDeliverySeed(DeliveryMethods.Email)
        Dim buffer As String() = Nothing, sends As Date() = Nothing

        Dim sent = New Authenticate(_log, _settings).SendPresendToken(ApplicationProviderLibraries.PinPass, buffer, Nothing, 3, 6, seed, sends, DeliveryMethods.Email, user.MailAddress, Nothing, _log)

        Assert.Equal(3, sent.Length)
        Assert.Same(sent, buffer)
        Dim mail = Received("FENRIREX_MAIL_DIR", user.MailAddress)
        For Each entry In sent
            Dim code = PinPass.Engine.GetTOTPToken(seed, entry, 6, True)
            Assert.Matches("^(\d ){5}\d$", code)
            Assert.Contains(code, mail)
        Next
    End Sub

    <Fact>
    Public Sub AnHtmlLetterAndAnAlertGoOutAsHtml()
        Dim template = Path.Combine(Path.GetTempPath(), $"letter-{_run}.html")
        File.WriteAllText(template, "<html><title>Your PIN</title>Dear <!-- FirstName -->, your PIN is <!-- PIN --></html>")
        Dim letter As New HTMLPinPassLetter With {.AccountName = "jo", .PIN = "4321", .EmailAddressTo = $"letter.{_run}@fenrirex.test", .HtmlTemplateFileName = template}
        Dim alert As New HtmlAlertLockedOut With {.FirstName = "Jo", .LockoutDuration = 0, .EmailAddressTo = $"alert.{_run}@fenrirex.test",
            .HtmlTemplateFileName = AlertManager.ALERT_USER_LOCKED_OUT_TEMPLATE}
        Try
            For Each html As AbstractHtmlMessage In {letter, alert}
                ' What Message.SendHtmlMessage sends, with the server it would read from the directory.
                Dim body = html.RenderHtmlFromTemplate()
                Assert.True(Message.DeliverEmailMessage(_settings.SMTPServer1, _settings.SMTPPort1, _settings.SMTPServer2, _settings.SMTPPort2, _settings.SMTPEnableSSL,
                    _settings.SMTPUseWindowsCredentials, _settings.SMTPUsername, _settings.SMTPPassword, _settings.SMTPFromAddress, html.EmailAddressTo, html.EmailSubject, body, _log))
            Next
        Finally
            File.Delete(template)
        End Try

        Dim letterMail = Received("FENRIREX_MAIL_DIR", letter.EmailAddressTo)
        Assert.Contains("Subject: Your PIN", letterMail)
        Assert.Contains("Content-Type: text/html", letterMail)
        Dim alertMail = Received("FENRIREX_MAIL_DIR", alert.EmailAddressTo)
        Assert.Contains("Subject: Fenrirex: account locked out", alertMail)
        Assert.Contains("Content-Type: text/html", alertMail)
    End Sub

    <Fact>
    Public Sub AGatewayErrorLeavesTheBufferAndTheSendLimitUntouched()
        Dim authenticator As New Authenticate(_log, PointedAtTheStandIns("wrong-key"))
        Dim number = NewUser(DeliveryMethods.SMS).MobileNumber
        Dim sends As Date() = Nothing

        Assert.Null(authenticator.SendPresendToken(ApplicationProviderLibraries.PinPass, Nothing, Nothing, 1, 6, New Byte(31) {}, sends, DeliveryMethods.SMS, number, Nothing, _log))
        Assert.Null(sends)
        Assert.False(Directory.Exists(Kept("FENRIREX_SMS_DIR", number)))
    End Sub

    <Fact>
    Public Sub ARefusingMailServerSendsNothingAndADeadOneFallsOverToTheSecond()
        Dim refused = $"jo.{_run}@fenrirex.invalid"
        Assert.Null(New Authenticate(_log, _settings).SendPresendToken(ApplicationProviderLibraries.PinPass, Nothing, Nothing, 1, 6, New Byte(31) {}, Nothing, DeliveryMethods.Email, refused, Nothing, _log))
        Assert.False(Directory.Exists(Kept("FENRIREX_MAIL_DIR", refused)))

        Dim address = $"second.{_run}@fenrirex.test"
        Assert.True(Message.DeliverEmailMessage("127.0.0.1", "1", _settings.SMTPServer1, _settings.SMTPPort1, False, False, "", "", _settings.SMTPFromAddress, address, "Code", "1234", _log))
        Assert.Contains("1234", Received("FENRIREX_MAIL_DIR", address))
    End Sub

    ''' <summary>
    ''' What PushManager's AwaitPairConfirmation, FinalisePairValues and AuthenticatePush hand the
    ''' relay, with the push domain and cloud connection point they read from the directory. The
    ''' pushes begin behind the licence check: PushManager hands on the MFA licence's key, and no
    ''' licence is held here.
    ''' </summary>
    <Fact>
    Public Sub APairedPhoneApprovesOnePushAndDeniesTheNext()
        Dim domain = _settings.GetPushDomain()
        Dim keys = PushServer.GetServerParameters(_log)
        Dim messageId = Push.Common.CreateMessageId().ToString()
        Dim host = CloudConnectionPoint.GetCcpProxyHost(messageId, _settings.CloudConnectionPoint)
        Dim phone As New Phone(host, domain)
        Dim server As New PushServer(_log, TimeSpan.FromSeconds(20), TimeSpan.FromSeconds(10))

        phone.Pair(messageId, keys.PublicKey, "tag-" & _run)
        Dim pair = server.AwaitConfirmation(host, messageId, domain, keys).Result
        Assert.True(pair.IsValid())
        Dim device As New Device With {.Enabled = True}
        device.SetResult(pair)
        device.PairingId = server.FinaliseValues(host, messageId, domain, New Dictionary(Of String, String) From {{"pn", "jo"}}, pair.SharedKey).Result
        Assert.Equal(device.PairingId, phone.Read(messageId & "/pushvalues")("pi"))

        For Each answer In {PushResponse.Confirm, PushResponse.Reject}
            Dim phoneSaw = phone.Answer(device.PairingId, answer)
            Dim result = server.AuthenticatePush(CloudConnectionPoint.GetCcpProxyHost(device.PairingId, _settings.CloudConnectionPoint), device.PairingId, domain,
                device.PushNotificationId, Convert.FromBase64String(device.SharedKey), "licence-key", False, New Dictionary(Of String, String) From {{"user", "jo"}}, CancellationToken.None).Result
            Assert.Equal(answer, result.Status)
            Assert.Equal(answer = PushResponse.Confirm, result.Success)
            Assert.Equal("jo", phoneSaw.Result("user"))
        Next
    End Sub

    <Fact>
    Public Sub APushNobodyAnswersTimesOut()
        Dim server As New PushServer(_log, TimeSpan.FromSeconds(2), TimeSpan.FromSeconds(2))

        Dim result = server.AuthenticatePush(_settings.CloudConnectionPoint, "pairing-" & _run, _settings.GetPushDomain(), "tag-" & _run,
            New Byte(31) {}, "licence-key", False, New Dictionary(Of String, String), CancellationToken.None).Result

        Assert.True(result.TimedOut)
        Assert.False(result.Success)
    End Sub

    <Fact(Skip:="Needs the global settings in the directory (issue 4: InitialiseDirectory); the licence manager's alerts read them.")>
    Public Sub ALicenceDownloadIsRefusedAndTheProductStaysUnlicensed()
        Dim licences = Singleton.Instance().GetLicenceManager()

        Assert.Throws(Of ApplicationException)(Function() licences.DownloadTrialLicenceCode(New Licensing.Data.TrialLicence With {.DirectoryId = _settings.DirectoryID}))
        Assert.Throws(Of ApplicationException)(Function() licences.DownloadLicenceXml("MFA-" & _run))
        Assert.False(licences.HasLicence(LicenceProducts.Mfa))
        Assert.False(licences.LicenceValidated(LicenceProducts.Mfa))
    End Sub

    ''' <summary>Plays the user's phone at the relay, as the app does: pairs by ECDH, then reads and answers pushes.</summary>
    Private Class Phone
        Private ReadOnly _relay As Net.Http.HttpClient = HttpUtil.Create(False, New Logfile()).CreateHttpClient(TimeSpan.FromSeconds(30))
        Private ReadOnly _host As String
        Private ReadOnly _cache As String
        Private _key As Byte()
        Private _tag As String

        Public Sub New(host As String, domain As String)
            _host = host
            _cache = $"https://{host}/api/cache/{domain}/"
        End Sub

        ''' <summary>Answers the pairing code: a shared key from its own key pair and the server's public key, and its details under that key.</summary>
        Public Sub Pair(messageId As String, serverPublicKey As String, tag As String)
            Dim keys As AsymmetricCipherKeyPair
            Do ' A secret with a leading zero byte gives a key short of the 32 bytes PairResult.IsValid asks for: pair again.
                Dim generator = GeneratorUtilities.GetKeyPairGenerator("ECDH")
                generator.Init(New KeyGenerationParameters(New SecureRandom(), 256))
                keys = generator.GenerateKeyPair()
                Dim agreement = AgreementUtilities.GetBasicAgreement("ECDH")
                agreement.Init(keys.Private)
                _key = agreement.CalculateAgreement(PublicKeyFactory.CreateKey(Convert.FromBase64String(serverPublicKey))).ToByteArrayUnsigned()
            Loop Until _key.Length = 32
            _tag = tag
            Put(messageId & "/pushconfirm", New With {.DeviceId = "phone-1", .DeviceName = "Jo's phone", .PushNotificationId = tag},
                SubjectPublicKeyInfoFactory.CreateSubjectPublicKeyInfo(keys.Public).GetDerEncoded())
        End Sub

        Public Function Read(item As String) As Dictionary(Of String, String)
            Dim data = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(_relay.GetStringAsync(_cache & item & "/wait/20").Result)("Data")
            Dim nonce As Byte() = Nothing, cipher As Byte() = Nothing
            Dim associated = SymmetricCrypto.GetPayload(data, nonce, cipher)
            Return JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(Text.Encoding.UTF8.GetString(SymmetricCrypto.DecryptWithKey(nonce, cipher, associated, _key)))
        End Function

        ''' <summary>Once the notification comes, reads the push and answers it; gives the values it read.</summary>
        Public Function Answer(pairingId As String, status As PushResponse) As Task(Of Dictionary(Of String, String))
            Return Task.Run(Function()
                                Assert.Contains("""licence-key""", _relay.GetStringAsync($"https://{_host}/api/notifications/{_tag}/wait/20").Result)
                                Dim values = Read(pairingId & "/pushauthorise")
                                Put(pairingId & "/pushauthoriseresponse", New With {.Otp = "482913", .Nonce = "n-1", .Status = CInt(status).ToString()}, Nothing)
                                Return values
                            End Function)
        End Function

        Private Sub Put(item As String, values As Object, associated As Byte())
            Dim body = SymmetricCrypto.EncryptWithKey(Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(values)), _key, associated)
            _relay.PutAsync(_cache & item, New Net.Http.StringContent(body)).Result.EnsureSuccessStatusCode()
        End Sub
    End Class

End Class
