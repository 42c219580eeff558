Imports Xunit

''' <summary>
''' The COM class calling the service (023) that windla.sh points at the running web service, whose
''' API it reads: a user the console made is read and laid out and logs on
''' online, passwordless and offline from the cache.
''' </summary>
<Collection("WinDLA")>
Public Class ServerTests
    Implements IClassFixture(Of ConsoleUser)

    Private Const Succeeded = 0, PinGridProduct = 1

    Private ReadOnly _machine As WinDLAMachine
    Private ReadOnly _user As ConsoleUser
    Private ReadOnly _account As String

    Public Sub New(machine As WinDLAMachine, user As ConsoleUser)
        _machine = machine
        _user = user
        _account = user.Site.Member
        machine.OnServer()
    End Sub

    <Fact>
    Public Sub AConsoleMadeUserIsReadFromTheServerAndLogsOnOfflineFromTheCache()
        Assert.Equal(PinGridProduct, WinDLAMachine.Bridge(Function(b) b.GetProvisionedProductPerUser(_account)))
        Assert.Equal(8, WinDLAMachine.Bridge(Function(b) b.GetUserPatternChangeGridSize(_account)))
        Assert.Equal(Succeeded, WinDLAMachine.Bridge(Function(b) b.ValidateUser(_account, _user.Passcode())))

        ' Offline, the grid of the coming minute, on which neither side recorded a logon yet: the
        ' agent's tolerance takes it.
        _machine.OnServer(online:=False)
        Assert.Equal(Succeeded, WinDLAMachine.Bridge(Function(b) b.ValidateUser(_account, _user.Passcode(_user.ServerGrid(Now.AddMinutes(1))))))
    End Sub

    <Fact>
    Public Sub APasswordlessLogonIsCheckedByTheServer()
        ' Succeeded, with no password: the server's vault keeps none without a licence.
        Assert.Equal("00,", WinDLAMachine.Bridge(Function(b) b.ValidateUserAdPasswordless(_account, _user.Passcode())))
    End Sub

End Class
