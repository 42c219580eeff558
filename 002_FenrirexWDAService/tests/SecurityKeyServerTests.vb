Imports System.Security.Principal
Imports Fenrirex.Core
Imports Fenrirex.Core.Models.Fido2
Imports Xunit

''' <summary>
''' The FIDO2 pipe's jobs that reach the server, called as the providers call
''' them (007 registers, disables, enables and removes a key, 003 keeps the password after a key
''' logon and asks whether the users of its tiles have keys, by their domain SIDs), for users made
''' as the console makes them.
''' </summary>
<Collection("Agent")>
Public Class SecurityKeyServerTests
    Implements IClassFixture(Of ServerAgent)

    Private ReadOnly _site As RunningSite

    Public Sub New(fixture As ServerAgent)
        _site = fixture.Site
    End Sub

    Private Shared Function ServerCredentials(account As String) As List(Of FidoCredential)
        Using user As New User(account)
            user.LoadProtected()
            Return user.GetFidoCredentials()
        End Using
    End Function

    <Fact>
    Public Sub AKeyIsRegisteredItsPasswordKeptDisabledEnabledAndRemovedOnTheServer()
        ' The agent signs in to the server with the password a logon left with it.
        Assert.Equal(CInt(LogonReturnCodes.Succeeded), New ServiceNamedPipe().SaveVaultAdPassword(_site.Member, RunningSite.Password))
        Dim id = Guid.NewGuid().ToByteArray()
        Using fido = Common.GetFido2NamedPipeClient()
            Assert.True(fido.Proxy.AddCredential(_site.Member, id, New Guid("ee882879-721c-4913-9775-3dfcce97072a"), {1, 2, 3}, 0))
            Assert.Equal(id, ServerCredentials(_site.Member).Single().Id)

            Assert.True(fido.Proxy.UpdateCredentialPassword(_site.Member, Convert.ToBase64String(id), "sealed-password"))
            Assert.Equal("sealed-password", ServerCredentials(_site.Member).Single().EncryptedPassword)

            For Each enabled In {False, True}
                Assert.True(fido.Proxy.EnableCredential(_site.Member, Convert.ToBase64String(id), enabled))
                Assert.Equal(enabled, ServerCredentials(_site.Member).Single().Enabled)
            Next

            Assert.True(fido.Proxy.RemoveCredential(_site.Member, Convert.ToBase64String(id)))
            Assert.Empty(ServerCredentials(_site.Member))
        End Using
    End Sub

    <Fact>
    Public Sub ADomainUsersSidIsAnsweredWithTheUsersKeys()
        Dim sid As String
        Using user As New User(_site.Forgetful)
            user.LoadProtected()
            user.AddCredential(New FidoCredential With {.Id = Guid.NewGuid().ToByteArray(), .Enabled = True, .AaGuid = New Guid("ee882879-721c-4913-9775-3dfcce97072a")})
            user.Save(True)
            sid = New SecurityIdentifier(user.AccountSid, 0).Value
        End Using

        Using fido = Common.GetFido2NamedPipeClient()
            Assert.True(fido.Proxy.UserHasCredentials(sid))
        End Using
    End Sub

End Class
