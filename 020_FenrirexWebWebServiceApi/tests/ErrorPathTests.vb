Imports System.Net
Imports Fenrirex.Core
Imports Xunit

''' <summary>The checks the jobs rest on: who may call, and what an unknown account or request gets.</summary>
<Collection("Site")>
Public Class ErrorPathTests

    Private ReadOnly _site As RunningSite

    Public Sub New(site As RunningSite)
        _site = site
    End Sub

    <Fact>
    Public Sub AnAdministratorsMethodRefusesTheAnonymousAndOtherUsers()
        ' Nothing sends no Authorization header, so the anonymous caller gets 401; a signed-in
        ' Member gets 403, as a known account is not an administrator.
        Assert.Equal(HttpStatusCode.Unauthorized, _site.Post("GetRealms", Nothing).Status)
        Assert.Equal(HttpStatusCode.Forbidden, _site.Post("GetRealms", _site.Member).Status)
        ' A user's own property is another's only with an administrator's rights.
        Assert.Equal(HttpStatusCode.Forbidden, _site.Post("SetOnlineVaultAdPassword", _site.Member, "accountName", _site.Administrator, "plainTextPassword", RunningSite.Password).Status)
    End Sub

    <Fact>
    Public Sub WrongCredentialsAreRefusedBeforeTheService()
        Using client As New Http.HttpClient()
            ' Basic credentials built by hand with a real administrator name and a wrong password,
            ' so the 401 shows the password itself is checked.
            client.DefaultRequestHeaders.Authorization = New Http.Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(_site.Administrator & ":wrong")))
            Assert.Equal(HttpStatusCode.Unauthorized, client.GetAsync(_site.Address & "api/GetRealms").Result.StatusCode)
        End Using
    End Sub

    <Fact>
    Public Sub AnUnknownAccountIsNoValidAccount()
        ' AuthenticateUser answers with the return code as text, which Post gives back as the XML
        ' wrapper's value; the name is in the test domain but was never created.
        Assert.Equal(CStr(CInt(LogonReturnCodes.InvalidAccount)), _site.Post("AuthenticateUser", Nothing, "accountName", RunningSite.Domain & "\nobody-here", "passcode", "123456").Text)
        Assert.Equal(HttpStatusCode.InternalServerError, _site.Post("SendRealTimeToken", Nothing, "accountName", RunningSite.Domain & "\nobody-here").Status)
    End Sub

    <Fact>
    Public Sub AnUnknownTokenTypeGetsNoToken()
        Using client As New Http.HttpClient()
            ' An anonymous GET to the handler: pingrid is a type it draws, grid is not, and that
            ' gives 500.
            Assert.Equal(HttpStatusCode.InternalServerError, client.GetAsync(_site.Address & "GetToken.ashx?type=grid").Result.StatusCode)
        End Using
    End Sub

End Class
