Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports System.Xml.Linq
Imports Fenrirex.Core
Imports Xunit

''' <summary>
''' The test classes share one collection, so they run one at a time against one site.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of RunningSite)
End Class

''' <summary>
''' The web service's site as the README starts it (tools/web.sh), on free ports and with a run
''' folder (Mono's registry, logs) of this test project, after doing the installer's part
''' (tools/install.sh), the directory set up as the console's wizards do it where nothing has yet
''' (the directory is the one tools/directory.sh runs), the mail server, the push relay and the
''' password vault in the settings, and the server service's licence channel, which refuses as the server does
''' without a licence. Three new directory accounts: an administrator (in the Fenrirex
''' Administrators group), a Fenrirex user and an account that is none yet. The accounts are
''' deleted and the settings put back at the end.
''' </summary>
Public Class RunningSite
    Implements IDisposable

    Friend Const Password As String = "Wsapi-Pass-1"
    Friend Shared ReadOnly Domain As String = Environ("FENRIREX_AD_NETBIOS")
    Private Shared ReadOnly DomainDn As String = String.Join(",", Environ("FENRIREX_AD_DOMAIN").Split("."c).Select(Function(part) "DC=" & part))

    Private Shared ReadOnly Bin As String = Path.GetDirectoryName(GetType(RunningSite).Assembly.Location)
    Private ReadOnly _checkout As String = Path.GetFullPath(Path.Combine(Bin, "../../../../.."))
    Private ReadOnly _run As String = Guid.NewGuid().ToString("N").Substring(0, 6)
    Private ReadOnly _licenceChannel As New ServiceWire.NamedPipes.NpHost("/Fenrirex/Service/LicenceChannel")
    Private ReadOnly _original As New Dictionary(Of String, Object)

    ''' <summary>The site over HTTP on loopback, as the agents reach it: .../Services/</summary>
    Friend ReadOnly Address As String
    ''' <summary>The accounts, as DOMAIN\name: an administrator, two Fenrirex users (one resets its password), and one that is no Fenrirex user.</summary>
    Friend ReadOnly Administrator, Member, Forgetful, Stranger As String

    Public Sub New()
        Dim run = Path.Combine(Bin, "run")
        Dim site = Path.Combine(_checkout, "020_FenrirexWebWebServiceApi/src")
        Directory.CreateDirectory(run)
        File.WriteAllText(Path.Combine(run, "web.apps"), $"/Services {site}{vbLf}")
        Dim httpPort = FreePort()
        For Each setting In {("FENRIREX_RUN", run), ("MONO_REGISTRY_PATH", Path.Combine(run, "registry")), ("FENRIREX_WEB_APPS", Path.Combine(run, "web.apps")),
                             ("FENRIREX_HTTP_PORT", httpPort.ToString()), ("FENRIREX_HTTPS_PORT", FreePort().ToString()), ("FENRIREX_FASTCGI_PORT", FreePort().ToString())}
            Environment.SetEnvironmentVariable(setting.Item1, setting.Item2)
        Next
        Address = $"http://127.0.0.1:{httpPort}/Services/"

        Shell("tools/install.sh") ' the installer's part, which tools/web.sh does again at each start
        Directory.CreateDirectory("/Fenrirex/Service")
        _licenceChannel.AddService(Of IWindowsServiceLicenceChannel)(New RefusingLicenceChannel())
        _licenceChannel.Open()
        Shell("tools/certificate.sh")
        SetUpDirectory()
        ChangeSettings(New Dictionary(Of String, Object) From {
            {"SMTPServer1", "127.0.0.1"}, {"SMTPPort1", Environ("FENRIREX_SMTP_PORT")}, {"SMTPFromAddress", "mfa@fenrirex.test"}, {"PasswordVaultEnabled", True}, {"CloudConnectionPoint", Environ("FENRIREX_PUSH_HOST")},
            {"PsmEnabledDomains", Singleton.Instance().GetGlobalSettingsNoCache().PsmEnabledDomains.Union({Environ("FENRIREX_AD_DOMAIN")}).ToArray()}})
        Dim identityProvider = Singleton.Instance().GetGlobalSettingsNoCache().IdentityServerSettings
        identityProvider.OidcAuthority = "http://localhost:" & Environ("FENRIREX_OIDC_PORT")
        ChangeSettings(New Dictionary(Of String, Object) From {{"IdentityServerSettings", identityProvider}})
        Using hashes As New HashDatabase(Environ("FENRIREX_AD_DOMAIN"), New Logfile())
            If Not hashes.DatabaseExists() Then hashes.CreateDatabase()
        End Using
        Using resetCodes As New OneTimeCodeDatabase(User.PasswordResetContainer, New Logfile())
            If Not resetCodes.DatabaseExists() Then resetCodes.CreateDatabase()
        End Using

        Administrator = AddAccount("wsapi-admin")
        Using searcher As New DirectoryServices.DirectorySearcher(New DirectoryServices.DirectoryEntry("LDAP://" & DomainDn)) With {
                .Filter = $"(objectGUID={ActiveDirectoryTools.GetLDAPFilterStringFromGUID(New Guid(Singleton.Instance().GetGlobalSettingsNoCache().GUIDAdministrators))})"},
              group = searcher.FindOne().GetDirectoryEntry()
            group.Invoke("Add", $"LDAP://CN={Administrator.Split("\"c)(1)},CN=Users,{DomainDn}")
        End Using
        Member = AddAccount("wsapi-user")
        Forgetful = AddAccount("wsapi-reset")
        For Each account In {Member, Forgetful}
            Using user As New User(account)
                user.LoadProtected()
                user.Enabled = True
                user.ValidFrom = DateTime.Now
                user.ValidTo = New Date(9998, 12, 31)
                user.Create()
            End Using
        Next
        Stranger = AddAccount("wsapi-new")
        Shell("tools/web.sh start")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Shell("tools/web.sh stop")
        _licenceChannel.Close()
        For Each account In {Administrator, Member, Forgetful, Stranger}
            Using entry As New DirectoryServices.DirectoryEntry($"LDAP://CN={account.Split("\"c)(1)},CN=Users,{DomainDn}")
                entry.DeleteTree()
            End Using
        Next
        ChangeSettings(_original)
    End Sub

    ''' <summary>Sets these global settings (by name) in the directory, leaving the others as they are; the first value each had is put back at the end.</summary>
    Friend Sub ChangeSettings(values As Dictionary(Of String, Object))
        Dim settings = Singleton.Instance().GetGlobalSettingsNoCache()
        For Each value In values
            Dim setting = GetType(GlobalSettings).GetProperty(value.Key)
            If Not _original.ContainsKey(value.Key) Then _original(value.Key) = setting.GetValue(settings)
            setting.SetValue(settings, value.Value)
        Next
        settings.Save()
    End Sub

    ''' <summary>
    ''' What the console's directory and certificate wizards do on a directory that holds no
    ''' server certificate yet: the Fenrirex groups and storage, and the settings with the
    ''' certificate tools/certificate.sh made and a new key secured by it.
    ''' </summary>
    Private Shared Sub SetUpDirectory()
        Dim connection = Singleton.Instance().Connection
        Dim settings As New GlobalSettings()
        If connection.DirectoryConfigured() Then settings.Load()
        If Not String.IsNullOrEmpty(settings.FenrirexServerCertificate) Then Return
        If Not settings.LoadedBasic Then settings.LoadDefaultSettings()
        Using certificate As New AsymmetricCrypto()
            certificate.FromThumbprint(File.ReadAllText(Path.Combine(Environ("FENRIREX_RUN"), "server-certificate.thumbprint")).Trim())
            settings.FenrirexServerCertificate = certificate.GetBase64Cert(X509ContentType.Cert)
            settings.SecuredSymmetricKey = certificate.EncryptString(SymmetricCrypto.CreateEncryptionKeyString())
        End Using
        Dim output As New StringBuilder()
        Assert.True(connection.InitialiseDirectory(Environ("FENRIREX_AD_DOMAIN"), settings, output), output.ToString())
        settings.Save()
    End Sub

    ''' <summary>A new directory account, enabled, with the test password and a mail address; returns DOMAIN\name.</summary>
    Private Function AddAccount(name As String) As String
        Dim account = name & "-" & _run
        Using users As New DirectoryServices.DirectoryEntry("LDAP://CN=Users," & DomainDn), entry = users.Children.Add("CN=" & account, "user")
            entry.Properties("sAMAccountName").Value = account
            entry.Properties("mail").Value = account & "@fenrirex.test"
            entry.CommitChanges()
            entry.Invoke("SetPassword", Password)
            entry.Properties("userAccountControl").Value = &H200
            entry.CommitChanges()
        End Using
        Return Domain & "\" & account
    End Function

    Friend Sub Shell(command As String)
        Using script = Process.Start(New ProcessStartInfo("bash", "-c """ & command & """") With {.WorkingDirectory = _checkout, .UseShellExecute = False})
            script.WaitForExit()
            If script.ExitCode <> 0 Then Throw New InvalidOperationException(command & " failed")
        End Using
    End Sub

    Friend Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' Posts the form to api/&lt;method&gt; as the agents do, signed in as the account (Basic) or
    ''' anonymous (Nothing), and returns the answer's status, its text (the XML wrapper's value) and its XML.
    ''' </summary>
    Friend Function Post(method As String, account As String, ParamArray form As String()) As (Status As HttpStatusCode, Text As String, Xml As XElement)
        Dim fields As New List(Of KeyValuePair(Of String, String))
        For i = 0 To form.Length - 1 Step 2
            fields.Add(New KeyValuePair(Of String, String)(form(i), form(i + 1)))
        Next
        Using client = SignedIn(account), response = client.PostAsync(Address & "api/" & method, New FormUrlEncodedContent(fields)).Result
            Dim body = response.Content.ReadAsStringAsync().Result
            Dim xml = If(response.IsSuccessStatusCode AndAlso body.StartsWith("<?xml"), XElement.Parse(body), Nothing)
            Return (response.StatusCode, If(xml Is Nothing, body, xml.Value), xml)
        End Using
    End Function

    ''' <summary>An HTTP client that signs in as the account with Basic credentials (the test password unless given), or anonymous (Nothing).</summary>
    Friend Shared Function SignedIn(account As String, Optional password As String = RunningSite.Password) As HttpClient
        SignedIn = New HttpClient()
        If account IsNot Nothing Then
            SignedIn.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes($"{account}:{password}")))
        End If
    End Function

    ''' <summary>
    ''' An access token that the identity-provider stand-in issues to the user it is given as its
    ''' username hint, got as the browser logon gets it (authorization code with PKCE).
    ''' </summary>
    Friend Shared Function AccessToken(username As String) As String
        Dim authority = "http://localhost:" & Environ("FENRIREX_OIDC_PORT")
        Dim verifier = Guid.NewGuid().ToString("N") & Guid.NewGuid().ToString("N")
        Dim challenge = Convert.ToBase64String(System.Security.Cryptography.SHA256.Create().ComputeHash(Encoding.ASCII.GetBytes(verifier))).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        Using client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
            Dim signIn = client.GetAsync($"{authority}/authorize?client_id=wda&redirect_uri=http://127.0.0.1/cb&response_type=code&code_challenge_method=S256&code_challenge={challenge}&username={Uri.EscapeDataString(username)}").Result
            Dim code = Text.RegularExpressions.Regex.Match(signIn.Headers.Location.ToString(), "code=([^&]+)").Groups(1).Value
            Dim tokens = client.PostAsync(authority & "/token", New FormUrlEncodedContent(New Dictionary(Of String, String) From {
                {"grant_type", "authorization_code"}, {"code", Uri.UnescapeDataString(code)}, {"client_id", "wda"}, {"redirect_uri", "http://127.0.0.1/cb"}, {"code_verifier", verifier}})).Result.Content.ReadAsStringAsync().Result
            Return Text.RegularExpressions.Regex.Match(tokens, """access_token"":\s*""([^""]+)""").Groups(1).Value
        End Using
    End Function

    ''' <summary>The newest message the outside servers' mail stand-in kept for the address, once it came.</summary>
    Friend Shared Function Received(address As String) As String
        Dim folder = Path.Combine(Environ("FENRIREX_MAIL_DIR"), address.ToLower())
        For i = 1 To 100
            Dim message = If(Directory.Exists(folder), Directory.GetFiles(folder).OrderBy(Function(f) File.GetLastWriteTimeUtc(f)).LastOrDefault(), Nothing)
            If message IsNot Nothing AndAlso New FileInfo(message).Length > 0 Then Return File.ReadAllText(message)
            Thread.Sleep(100)
        Next
        Throw New TimeoutException("Nothing came for " & address)
    End Function

End Class

''' <summary>
''' The server service's licence channel, which the web service asks: without a licence the server
''' refuses every product, and so does this.
''' </summary>
Public Class RefusingLicenceChannel
    Implements IWindowsServiceLicenceChannel

    Public Function IsLicenceValid(product As LicenceProducts) As Boolean Implements IWindowsServiceLicenceChannel.IsLicenceValid
        Return False
    End Function

    Public Function GetUsageCount(product As LicenceProducts) As Tuple(Of Integer, Integer) Implements IWindowsServiceLicenceChannel.GetUsageCount
        Return Nothing
    End Function

    Public Function UpdateUsageCount(product As LicenceProducts) As Tuple(Of Integer, Integer) Implements IWindowsServiceLicenceChannel.UpdateUsageCount
        Return Nothing
    End Function
End Class
