Imports System.Net
Imports AuthRad.wsFenrirex
Imports Xunit

''' <summary>024's SOAP client proxy against the running service.</summary>
<Collection("Site")>
Public Class ProxyTests

    Private ReadOnly _site As RunningSite

    Public Sub New(site As RunningSite)
        _site = site
    End Sub

    ' The proxy calls the service over SOAP, signed in, and its answers come back typed.
    <Fact>
    Public Sub TheProxyCallsTheServiceSignedIn()
        Using service As New WSAPI() With {.Url = _site.Address & "WSAPI.asmx", .Credentials = New NetworkCredential(_site.Administrator.Split("\"c)(1), RunningSite.Password, RunningSite.Domain)}
            Assert.DoesNotContain("No-Such-Realm", service.GetRealms())
            Assert.False(service.RealmExists("No-Such-Realm"))
            Assert.Contains("EnablePasswordPolicy:", service.GetPasswordPolicySettings())
        End Using
        Using anonymous As New WSAPI() With {.Url = _site.Address & "WSAPI.asmx"}
            Assert.Equal(HttpStatusCode.Unauthorized, CType(Assert.Throws(Of WebException)(Function() anonymous.GetRealms()).Response, HttpWebResponse).StatusCode)
        End Using
    End Sub

End Class
