Imports Xunit

''' <summary>
''' The jobs that need the user's data or an answer from the server, called through 008's client as
''' the providers call them, with the agent started by wda.sh against the running web service and
''' a user the console made (002-J6, J7, J8, J14, J15; 011-J1, J2).
''' </summary>
<Collection("Agent")>
Public Class ServerJobTests
    Implements IClassFixture(Of ServerAgent)

    Private Const Succeeded = 0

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
    Public Sub ThePasswordPolicyComesFromTheServer()
        Using policy = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Policies\Fenrirex\Password Policy")
            policy.SetValue("MinLength", 12)
            policy.Flush()
        End Using
        Assert.Equal("12", New ServiceNamedPipe().GetPasswordPolicy()("MinLength"))
    End Sub

End Class
