Imports Xunit

''' <summary>
''' Calls through 008's client (ServiceNamedPipe, the FIDO2 pipe client) to the running service:
''' start-up and the logon rules that answer before or without a server.
''' </summary>
<Collection("Agent")>
Public Class AgentServiceTests
    Implements IClassFixture(Of RunningAgent)

    Private Const InvalidPIN = 2, ServiceNotAvailable = 8, AccountRelatedErrors = 111

    <Fact>
    Public Sub BothPipesAnswerAndSafeModeLogonsAreSetUp()
        Assert.Equal(1, New ServiceNamedPipe().ServiceOperational())
        Using fido = Common.GetFido2NamedPipeClient()
            Assert.True(fido.Proxy.IsConnected())
        End Using

        Using safeBoot = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Control\Safeboot\Network\Fenrirex Credential Provider"),
              providers = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers")
            Assert.Equal("Service", safeBoot.GetValue(""))
            Assert.Equal(1, providers.GetValue("ProhibitFallbacks"))
        End Using
    End Sub

    <Fact>
    Public Sub LogonsWithoutAnAccountOrPasscodeAreRefusedBeforeAnyServerCall()
        Dim pipe As New ServiceNamedPipe()

        Assert.Equal(AccountRelatedErrors, pipe.ValidateUser("", "123456"))
        Assert.Equal(InvalidPIN, pipe.ValidateUser("FENRIREX\alice", ""))
    End Sub

    <Fact>
    Public Sub LogonsAnswerServiceNotAvailableWhenTheServerIsUnreachable()
        Dim pipe As New ServiceNamedPipe()

        Assert.Equal(ServiceNotAvailable, pipe.ValidateUser("FENRIREX\alice", "123456"))
    End Sub

    <Fact>
    Public Sub NoSecurityKeyIsFoundWhereNoneIsAttached()
        Using fido = Common.GetFido2NamedPipeClient()
            Assert.Empty(fido.Proxy.GetDevicesMessage().Devices)
        End Using
    End Sub

End Class

''' <summary>
''' The client's fixed answers when the service does not answer: the logon screen tells a
''' stopped service from a refused passcode by them.
''' </summary>
<Collection("Agent")>
Public Class StoppedAgentTests

    <Fact>
    Public Sub TheClientFallsBackWhenNoServiceListens()
        Dim pipe As New ServiceNamedPipe()

        Assert.Equal(0, pipe.ServiceOperational())
        Assert.Equal(8, pipe.ValidateUser("FENRIREX\alice", "123456"))
        Assert.Equal("6", pipe.StartPushAuthentication("FENRIREX\alice", "password"))
    End Sub

End Class
