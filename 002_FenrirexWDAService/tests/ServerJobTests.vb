Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Fenrirex.Core
Imports Xunit

''' <summary>
''' The jobs that need the user's data or an answer from the server, called through 008's client as
''' the providers call them, with the agent started by wda.sh against the running web service and
''' a user the console made (002-J6 to J9, J12 to J15; 011-J1, J2).
''' </summary>
<Collection("Agent")>
Public Class ServerJobTests
    Implements IClassFixture(Of ServerAgent)

    Private Const Succeeded = 0, InvalidPIN = 2

    Private ReadOnly _agent As ServerAgent
    Private ReadOnly _account As String

    Public Sub New(agent As ServerAgent)
        _agent = agent
        _account = agent.Site.Member
    End Sub

    <Fact>
    Public Sub TheUserCachedAtAnOnlineLogonLogsOnOffline()
        Assert.Equal(Succeeded, New ServiceNamedPipe().ValidateUser(_account, _agent.Passcode()))
        _agent.Start(False)
        Try
            Dim pipe As New ServiceNamedPipe()
            Assert.Equal(Succeeded, pipe.ValidateUser(_account, _agent.Passcode(pipe.GenerateGridCap(_account))))
        Finally
            _agent.Start(True)
        End Try
    End Sub

    <Fact>
    Public Sub TheAccountExpiryComesFromTheUserTheServerSends()
        Assert.Equal(10, New ServiceNamedPipe().GetAccountExpiryDays(_account))
    End Sub

    <Fact>
    Public Sub APasswordlessLogonIsCheckedByTheServer()
        ' Succeeded, with no password: the server's vault keeps none without a licence.
        Assert.Equal("00,", New ServiceNamedPipe().ValidateUserAdPasswordless(_account, _agent.Passcode()))
    End Sub

    <Fact>
    Public Sub APushLogonIsStartedOnTheServer()
        ' The server's answer for a user with no push phone.
        Assert.Equal("00,", New ServiceNamedPipe().StartPushAuthentication(_account, RunningSite.Password))
    End Sub

    <Fact>
    Public Sub APhonePairedThroughTheAgentIsPushedToUntilTheLicenceCheck()
        Dim account = _agent.Site.Forgetful, pipe As New ServiceNamedPipe()
        Assert.Equal(Succeeded, pipe.SaveVaultAdPassword(account, RunningSite.Password))
        Dim keys = pipe.GetPairKeyParameters(account)
        Dim phone = Path.Combine(RunningAgent.Checkout, "stubs/phone/bin/Debug/net48/Phone.exe")
        Using answering = Process.Start(New ProcessStartInfo("mono", String.Join(" ", phone, "pair", Path.Combine(Environ("FENRIREX_RUN"), "phone.json"), keys.BaseUrl, keys.Domain, keys.MessageId, keys.ParamK)) With {.UseShellExecute = False})
            Dim id = pipe.PairDevice(account, keys.MessageId, "Android", False, "")
            answering.WaitForExit()
            Using user As New User(account)
                user.LoadProtected()
                Assert.Equal(user.Devices.Single().DeviceId, id)
            End Using
        End Using

        ' The server's ServiceNotAvailable still: Core's push manager stops at the MFA licence's key
        ' (none here) before anything is sent, where an empty address stopped it at its parse before.
        Assert.Equal("06,", pipe.StartPushAuthentication(account, RunningSite.Password))
        Dim stopped = New Diagnostics.EventLog("Application").Entries.Cast(Of EventLogEntry)().Last(Function(entry) entry.InstanceId = 4071)
        Assert.Equal("A push request to a device failed: Object reference not set to an instance of an object", stopped.Message)
    End Sub

    <Fact>
    Public Sub AnIdentityProvidersTokenForTheDomainAccountLogsOn()
        Dim authority = "http://localhost:" & Environ("FENRIREX_OIDC_PORT")
        Dim verifier = Guid.NewGuid().ToString("N")
        Dim challenge = Convert.ToBase64String(SHA256.Create().ComputeHash(Encoding.ASCII.GetBytes(verifier))).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        Using client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
            Dim signIn = client.GetAsync($"{authority}/authorize?client_id=wda&redirect_uri=http://127.0.0.1/cb&response_type=code&code_challenge_method=S256&code_challenge={challenge}&username={Uri.EscapeDataString(_account)}").Result
            Dim tokens = client.PostAsync(authority & "/token", New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"grant_type", "authorization_code"},
                {"code", Regex.Match(signIn.Headers.Location.Query, "code=([^&]+)").Groups(1).Value}, {"client_id", "wda"}, {"redirect_uri", "http://127.0.0.1/cb"}, {"code_verifier", verifier}})).Result.Content.ReadAsStringAsync().Result

            Assert.Equal("00,", New ServiceNamedPipe().OidcAuthenticate(_account, Regex.Match(tokens, """access_token"":\s*""([^""]+)""").Groups(1).Value))
        End Using
    End Sub

    <Fact>
    Public Sub AChangedPatternLogsOnAndTheOldOneNoLonger()
        Dim pipe As New ServiceNamedPipe(), pattern = "3,12,22,25,41,46,52,63"
        Dim oldPasscode = _agent.Passcode()

        Assert.Equal(Succeeded, pipe.PINgridChangePattern(_account, 8, pattern))
        _agent.Pattern = pattern
        Assert.Equal(InvalidPIN, pipe.ValidateUser(_account, oldPasscode))
        Assert.Equal(Succeeded, pipe.ValidateUser(_account, _agent.Passcode()))
    End Sub

    <Fact>
    Public Sub ThePasswordExpiryComesFromTheServersPolicy()
        Using policy = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Policies\Fenrirex\Password Policy")
            policy.SetValue("PasswordExpiryMaximumAgeDefault", 30)
            policy.Flush()
        End Using
        Dim pipe As New ServiceNamedPipe()
        ' A logon refreshes the agent's copy of the user from the server.
        Assert.Equal(Succeeded, pipe.ValidateUser(_account, _agent.Passcode()))

        ' 30 days from the password set a moment ago: the server counts the part day as a whole one,
        ' the agent whole days left.
        Assert.Equal(29, pipe.GetPasswordExpiryDays(_account))
    End Sub

    <Fact>
    Public Sub ThePasswordPolicyComesFromTheServer()
        Using policy = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Policies\Fenrirex\Password Policy")
            policy.SetValue("MinLength", 12)
            policy.Flush()
        End Using
        Assert.Equal("12", New ServiceNamedPipe().GetPasswordPolicy()("MinLength"))
    End Sub

End Class
