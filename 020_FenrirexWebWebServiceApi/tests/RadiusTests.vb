Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Fenrirex.Core
Imports Xunit

''' <summary>
''' A RADIUS logon through the web service (AuthenticateRadius, Core's VerifyRadiusUser), with the
''' settings the installer's part (tools/install.sh) leaves: no access challenge asked for.
''' </summary>
<Collection("Site")>
Public Class RadiusTests

    Private ReadOnly _site As RunningSite

    Public Sub New(site As RunningSite)
        _site = site
    End Sub

    <Fact>
    Public Sub ThePinWithTheMailedCodeIsAcceptedAndWithAWrongCodeRejected()
        Dim account = _site.Forgetful
        Dim mail = Path.Combine(Environ("FENRIREX_MAIL_DIR"), account.Split("\"c)(1).ToLower() & "@fenrirex.test")
        Dim radius = Function(passcode As String) _site.Post("AuthenticateRadius", Nothing, "accountName", account, "passcode", passcode, "IPAddress", "127.0.0.1").Xml.Elements().First(Function(e) e.Name.LocalName = "RadiusReturnCode").Value
        Assert.Equal(HttpStatusCode.OK, _site.Post("PinPassProvision", _site.Administrator, "accountName", account, "PIN", "1357", "PINisADpassword", "false", "OTPcodeLength", "6").Status)
        Assert.Equal(HttpStatusCode.OK, _site.Post("SetUserProperty", _site.Administrator, "accountName", account, "names", "PinPassDelivery,PinPassQueueType,PinPassPINMustChange", "values", $"{CInt(DeliveryMethods.Email)},{CInt(QueueOptions.RealTime)},False").Status)
        ' Only this code's message in the account's mail, before and after (other tests mail it too).
        If Directory.Exists(mail) Then Directory.Delete(mail, True)
        Try
            Assert.Equal(CStr(CInt(LogonReturnCodes.Succeeded)), _site.Post("SendRealTimeToken", Nothing, "accountName", account).Text)
            Dim code = Regex.Match(RunningSite.Received(Path.GetFileName(mail)), "Pass:\s+(\d{6})").Groups(1).Value

            Assert.Equal(RadiusRfcCodes.AccessReject.ToString(), radius("1357" & If(code = "000000", "000001", "000000")))
            Assert.Equal(RadiusRfcCodes.AccessAccept.ToString(), radius("1357" & code))
        Finally
            If Directory.Exists(mail) Then Directory.Delete(mail, True)
        End Try
    End Sub

End Class
