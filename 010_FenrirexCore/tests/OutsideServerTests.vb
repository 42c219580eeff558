Imports System.DirectoryServices
Imports System.IO
Imports System.Threading
Imports Fenrirex.Core.Messages
Imports Fenrirex.Push
Imports Fenrirex.Stubs
Imports Xunit

''' <summary>
''' Core's jobs against the outside servers' stand-ins on loopback (tools/servers.sh), through its own
''' entry points with the global settings saved in the directory and users made there: codes,
''' letters and alerts by e-mail and SMS, push pairing and approval,
''' licence downloads. Each test puts back the settings it changes.
''' </summary>
<Collection("Machine")>
Public Class OutsideServerTests
    Implements IClassFixture(Of DirectoryDomain), IDisposable

    Private Shared _numbers As Integer
    Private ReadOnly _domain As DirectoryDomain
    Private ReadOnly _log As New Logfile()
    Private ReadOnly _registry As New RegistryValues(Registry.AuthenticationServerPath,
        New Dictionary(Of String, Object) From {{"OmantelMof", 1}, {"ProgramFolder", AppDomain.CurrentDomain.BaseDirectory}})
    Private ReadOnly _previous As New Dictionary(Of String, Object)

    Public Sub New(domain As DirectoryDomain)
        _domain = domain
        SaveSettings(New Dictionary(Of String, Object) From {
            {"SMTPServer1", "127.0.0.1"}, {"SMTPPort1", Environ("FENRIREX_SMTP_PORT")}, {"SMTPServer2", ""}, {"SMTPFromAddress", "mfa@fenrirex.test"},
            {"SMSProviders", SmsProviders(Environ("FENRIREX_SMS_ACCOUNT").Split(":"c)(1))}, {"CloudConnectionPoint", Environ("FENRIREX_PUSH_HOST")},
            {"AlertMfaAccountLockedOut", SendAlertTo.User}})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SaveSettings(New Dictionary(Of String, Object)(_previous))
        _registry.Dispose()
    End Sub

    ''' <summary>Saves the values into the directory's global settings, keeping for Dispose the first value each replaced.</summary>
    Private Sub SaveSettings(values As Dictionary(Of String, Object))
        Dim settings = Singleton.Instance().GetGlobalSettingsNoCache()
        For Each value In values
            If Not _previous.ContainsKey(value.Key) Then _previous(value.Key) = CallByName(settings, value.Key, CallType.Get)
            CallByName(settings, value.Key, CallType.Let, value.Value)
        Next
        settings.Save()
        Singleton.Instance().GetGlobalSettingsNoCache()
    End Sub

    Private Shared Function SmsProviders(key As String) As String()
        Return {$"18<->127.0.0.1:{Environ("FENRIREX_SMS_PORT")}<->{key}<->True<->False<->False<->"}
    End Function

    ''' <summary>A new domain account's MFA user, with a mailbox and a phone of its own, set up for PinPass codes sent this way.</summary>
    Private Function NewMfaUser(name As String, delivery As DeliveryMethods, queue As QueueOptions) As User
        Dim account = _domain.NewAccount(name)
        Using entry As New DirectoryEntry($"LDAP://CN={account},CN=Users,{DirectoryDomain.DomainDn}")
            entry.Properties("mail").Value = $"{account}@fenrirex.test"
            entry.Properties("mobile").Value = $"+447{Convert.ToInt64(_domain.Run, 16) Mod 10000000:0000000}{Interlocked.Increment(_numbers):00}"
            entry.CommitChanges()
        End Using
        Dim user As New User($"{DirectoryDomain.NetBios}\{account}")
        user.LoadBasic()
        user.Enabled = True
        user.ValidFrom = #1/1/1753#  ' valid always, as the console makes users
        user.ValidTo = #12/31/9998#
        user.Create()
        user = Reload(user)
        user.PinPassProvision("4821", False, 6)
        user.PinPassDelivery = delivery
        user.PinPassQueueType = queue
        user.Save()
        Return Reload(user)
    End Function

    Private Shared Function Reload(user As User) As User
        Dim again As New User(user.UPN)
        again.LoadProtected()
        Return again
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
        Dim settings = Singleton.Instance().GetGlobalSettings()
        For Each delivery In {DeliveryMethods.Email, DeliveryMethods.SMS}
            Dim user = NewMfaUser("realtime" & delivery, delivery, QueueOptions.RealTime)

            Assert.Equal(LogonReturnCodes.Succeeded, New Authenticate(_log, settings).Send2FARealTimeToken(user, ApplicationProviderLibraries.PinPass))

            Dim saved = Reload(user)
            Dim token = Assert.Single(saved.PinPassTokenBuffer)
            Dim code = PinPass.Engine.GetTOTPToken(user.GetDeliverySeed(delivery), token.Substring(0, 16), 6, False)
            If delivery = DeliveryMethods.Email Then
                Dim mail = Received("FENRIREX_MAIL_DIR", user.MailAddress)
                Assert.Contains("Subject: One Time Code token", mail)
                Assert.Contains(code, mail)
            Else
                Assert.Equal(settings.PinPassMessagePrefix & vbCrLf & "Pass:" & vbCrLf & code, Received("FENRIREX_SMS_DIR", user.MobileNumber))
                Assert.Single(saved.SMSRetryQueue)
            End If
        Next
    End Sub

    <Fact>
    Public Sub APresendBatchCarriesEachCodeOfTheBuffer()
        Dim user = NewMfaUser("batch", DeliveryMethods.Email, QueueOptions.PreSend)
        user.PinPassTokensPerMessage = 3

        Call New Message().SendToken(user)

        Assert.Equal(3, user.PinPassTokenBuffer.Length)
        Dim mail = Received("FENRIREX_MAIL_DIR", user.MailAddress)
        For Each entry In user.PinPassTokenBuffer
            Dim code = PinPass.Engine.GetTOTPToken(user.GetDeliverySeed(DeliveryMethods.Email), entry, 6, True)
            Assert.Matches("^(\d ){5}\d$", code)
            Assert.Contains(code, mail)
        Next
    End Sub

    <Fact>
    Public Sub AnHtmlLetterAndAnAlertGoOutAsHtml()
        Dim user = NewMfaUser("alert", DeliveryMethods.None, QueueOptions.None)
        Dim template = Path.Combine(Path.GetTempPath(), $"letter-{_domain.Run}.html")
        File.WriteAllText(template, "<html><title>Your PIN</title>Dear <!-- FirstName -->, your PIN is <!-- PIN --></html>")
        Dim letter As New HTMLPinPassLetter With {.AccountName = user.AccountName, .PIN = "4321", .EmailAddressTo = "letter." & user.MailAddress, .HtmlTemplateFileName = template}
        Try
            Call New Message().SendHtmlMessage(letter)
        Finally
            File.Delete(template)
        End Try
        Call New AlertManager(_log).SendLockoutAlert(user)

        Dim letterMail = Received("FENRIREX_MAIL_DIR", letter.EmailAddressTo)
        Assert.Contains("Subject: Your PIN", letterMail)
        Assert.Contains("Content-Type: text/html", letterMail)
        Dim alertMail = Received("FENRIREX_MAIL_DIR", user.MailAddress)
        Assert.Contains("Subject: Fenrirex: account locked out", alertMail)
        Assert.Contains("Content-Type: text/html", alertMail)
    End Sub

    <Fact>
    Public Sub AGatewayErrorLeavesTheBufferAndTheSendLimitUntouched()
        SaveSettings(New Dictionary(Of String, Object) From {{"SMSProviders", SmsProviders("wrong-key")}})
        Dim user = NewMfaUser("smserror", DeliveryMethods.SMS, QueueOptions.PreSend)

        Call New Message().SendToken(user)

        Assert.Empty(If(user.PinPassTokenBuffer, {}))
        Assert.Empty(If(user.SMSRetryQueue, {}))
        Assert.False(Directory.Exists(Kept("FENRIREX_SMS_DIR", user.MobileNumber)))
    End Sub

    <Fact>
    Public Sub ARefusingMailServerSendsNothingAndADeadOneFallsOverToTheSecond()
        Dim refused = $"jo.{_domain.Run}@fenrirex.invalid"
        Assert.Throws(Of ApplicationException)(Sub() Message.SendMessage(refused, "Code", "1234"))
        Assert.False(Directory.Exists(Kept("FENRIREX_MAIL_DIR", refused)))

        SaveSettings(New Dictionary(Of String, Object) From {{"SMTPPort1", "1"}, {"SMTPServer2", "127.0.0.1"}, {"SMTPPort2", Environ("FENRIREX_SMTP_PORT")}})
        Dim address = $"second.{_domain.Run}@fenrirex.test"
        Message.SendMessage(address, "Code", "1234")
        Assert.Contains("1234", Received("FENRIREX_MAIL_DIR", address))
    End Sub

    ''' <summary>
    ''' Pairs through PushManager with the push domain and cloud connection point of the directory's
    ''' settings. The pushes begin behind the licence check: PushManager.AuthenticatePush hands on
    ''' the MFA licence's key, and no licence is held here.
    ''' </summary>
    <Fact>
    Public Sub APairedPhoneApprovesOnePushAndDeniesTheNext()
        Dim settings = Singleton.Instance().GetGlobalSettings()
        Dim keys = PushServer.GetServerParameters(_log)
        Dim messageId = Push.Common.CreateMessageId().ToString()
        Dim host = CloudConnectionPoint.GetCcpProxyHost(messageId, settings.CloudConnectionPoint)
        Dim phone As New Phone With {.Relay = host, .Domain = settings.GetPushDomain()}
        Dim pushManager = Singleton.Instance().GetPushManager()

        phone.Pair(messageId, keys.PublicKey)
        Dim pair = pushManager.AwaitPairConfirmation(host, messageId, keys)
        Assert.True(pair.IsValid())
        Dim device As New Device With {.Enabled = True}
        device.SetResult(pair)
        device.PairingId = pushManager.FinalisePairValues(host, messageId, New Dictionary(Of String, String) From {{"pn", "jo"}}, pair.SharedKey)
        Assert.Equal(device.PairingId, phone.ReadPairingValues(messageId)("pi"))

        Dim server As New PushServer(_log, TimeSpan.FromSeconds(20), TimeSpan.FromSeconds(10))
        For Each answer In {PushResponse.Confirm, PushResponse.Reject}
            Dim phoneSaw = Task.Run(Function() phone.Answer(answer))
            Dim result = server.AuthenticatePush(CloudConnectionPoint.GetCcpProxyHost(device.PairingId, device), device.PairingId, settings.GetPushDomain(),
                device.PushNotificationId, Convert.FromBase64String(device.SharedKey), "licence-key", False, New Dictionary(Of String, String) From {{"user", "jo"}}, CancellationToken.None).Result
            Assert.Equal(answer, result.Status)
            Assert.Equal(answer = PushResponse.Confirm, result.Success)
            Assert.Contains("""licence-key""", phoneSaw.Result.Notification)
            Assert.Equal("jo", phoneSaw.Result.Values("user"))
        Next
    End Sub

    <Fact>
    Public Sub APushNobodyAnswersTimesOut()
        Dim settings = Singleton.Instance().GetGlobalSettings()
        Dim server As New PushServer(_log, TimeSpan.FromSeconds(2), TimeSpan.FromSeconds(2))

        Dim result = server.AuthenticatePush(settings.CloudConnectionPoint, "pairing-" & _domain.Run, settings.GetPushDomain(), "tag-" & _domain.Run,
            New Byte(31) {}, "licence-key", False, New Dictionary(Of String, String), CancellationToken.None).Result

        Assert.True(result.TimedOut)
        Assert.False(result.Success)
    End Sub

    <Fact>
    Public Sub ALicenceDownloadIsRefusedAndTheProductStaysUnlicensed()
        Singleton.Instance().Reset(True)
        Dim licences = Singleton.Instance().GetLicenceManager()

        Assert.Throws(Of ApplicationException)(Function() licences.DownloadTrialLicenceCode(New Licensing.Data.TrialLicence With {.DirectoryId = Singleton.Instance().GetGlobalSettings().DirectoryID}))
        Assert.Throws(Of ApplicationException)(Function() licences.DownloadLicenceXml("MFA-" & _domain.Run))
        Assert.False(licences.HasLicence(LicenceProducts.Mfa))
        Assert.False(licences.LicenceValidated(LicenceProducts.Mfa))
    End Sub

End Class
