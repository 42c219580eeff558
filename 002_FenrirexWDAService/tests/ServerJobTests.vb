Imports Fenrirex.Core
Imports Fenrirex.Stubs
Imports Xunit

''' <summary>
''' The jobs that need the user's data or an answer from the server, called through 008's client as
''' the providers call them, with the agent started by wda.sh against the running web service and
''' a user the console made.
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
        ' The phone answers at the relay, which keeps the answer until the server asks for it.
        Dim phone As New Phone With {.Relay = keys.BaseUrl, .Domain = keys.Domain}
        phone.Pair(keys.MessageId, keys.ParamK)
        Dim id = pipe.PairDevice(account, keys.MessageId, "Android", False, "")
        Using user As New User(account)
            user.LoadProtected()
            Assert.Equal(user.Devices.Single().DeviceId, id)
        End Using

        ' The server's ServiceNotAvailable still: Core's push manager stops at the MFA licence's key
        ' (none here) before anything is sent, where an empty address stopped it at its parse before.
        Assert.Equal("06,", pipe.StartPushAuthentication(account, RunningSite.Password))
        Dim stopped = New Diagnostics.EventLog("Application").Entries.Cast(Of EventLogEntry)().Last(Function(entry) entry.InstanceId = 4071)
        Assert.Equal("A push request to a device failed: Object reference not set to an instance of an object", stopped.Message)
    End Sub

    <Fact>
    Public Sub ThePhonesEnrolmentLinkCarriesTheLogoAsSet()
        Dim link = New ServiceNamedPipe().GetQrCodeUrl(_account, DeviceTypes.Android, 1)(0)
        Dim query = New Uri(link).Query.TrimStart("?"c).Split("&"c).Select(Function(pair) pair.Split("="c)).ToDictionary(Function(pair) pair(0), Function(pair) Uri.UnescapeDataString(pair(1)))
        Assert.Equal(ServerAgent.Logo, query("lu"))
        Assert.Equal(ServerAgent.LogoDescription, query("ld"))
    End Sub

    <Fact>
    Public Sub AnIdentityProvidersTokenForTheDomainAccountLogsOn()
        Assert.Equal("00,", New ServiceNamedPipe().OidcAuthenticate(_account, RunningSite.AccessToken(_account)))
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

    ''' <summary>Sets a value of the Password Policy group policy, which the site reads from this machine's registry.</summary>
    Private Shared Sub SetPasswordPolicy(name As String, value As Integer)
        Using policy = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Policies\Fenrirex\Password Policy")
            policy.SetValue(name, value)
            policy.Flush()
        End Using
    End Sub

    <Fact>
    Public Sub ThePasswordExpiryComesFromTheServersPolicy()
        SetPasswordPolicy("PasswordExpiryMaximumAgeDefault", 30)
        Dim pipe As New ServiceNamedPipe()
        ' A logon refreshes the agent's copy of the user from the server.
        Assert.Equal(Succeeded, pipe.ValidateUser(_account, _agent.Passcode()))

        ' 30 days from the password set a moment ago: the server counts the part day as a whole one,
        ' the agent whole days left.
        Assert.Equal(29, pipe.GetPasswordExpiryDays(_account))
    End Sub

    <Fact>
    Public Sub ThePasswordPolicyComesFromTheServer()
        SetPasswordPolicy("MinLength", 12)
        Assert.Equal("12", New ServiceNamedPipe().GetPasswordPolicy()("MinLength"))
    End Sub

End Class
