Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' The library's own server manager, settings and log files as the Exchange Agent uses them.
''' No authentication server (020) answers here: the calls run to the network.
''' </summary>
<Collection("Machine")>
Public Class CompatibilityTests

    ''' <summary>A loopback port nothing listens on.</summary>
    Private Shared Function ClosedPort() As Integer
        ' Port 0 makes the system pick a free loopback port. Stopping the listener frees it again,
        ' so nothing answers there.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    <Fact>
    Public Async Function LocalhostIsTakenWithoutProbeAndACallToItFailsWithTheNetworkError() As Task
        Dim port = ClosedPort()
        ' The port is written as a string, and SSL is turned off, so calls go over plain http.
        Using serverSettings As New RegistryValues(Registry.AuthenticationServerPath,
                                 New Dictionary(Of String, Object) From {{"FenrirexServerNames", "localhost"}, {"FenrirexServerPort", CStr(port)}, {"FenrirexServerDisableSsl", 1}})
            ' ProcessSettings reads the key written above; the domain controller manager is built
            ' from those settings and the server manager from it.
            Dim manager As New AuthenticationServerManager(New DomainControllerManager(New ProcessSettings(ProcessType.ExchangeAgent)))

            ' Online is expected even though nothing listens, because localhost is taken without a
            ' probe.
            Assert.Equal(AuthenticationServerStatus.Online, Await manager.GetStatusAsync())
            Assert.Equal(GetType(AuthenticationServerManager).Assembly.GetName().Version.ToString(), manager.CurrentFenrirexServerVersion)
            ' The library's version is below the REST API's, so the challenge comes from the older handler.
            Assert.Equal("GetToken.ashx?type=pingrid&format=txt", Await manager.GetTokenUrlAsync(ApplicationProviderLibraries.PinGrid, True))

            ' The post really goes to the closed port. The refused connection is expected to come
            ' back as NotAcceptable, with "refused" in the result text.
            Dim response = Await manager.PostDataToServerAsync("GetUserProperty", New Dictionary(Of String, String) From {{"accountName", "alice"}, {"names", "Exists"}})
            Assert.False(response.Success)
            Assert.Equal(HttpStatusCode.NotAcceptable, response.StatusCode)
            Assert.Contains("refused", response.Result)
        End Using
    End Function

    <Fact>
    Public Async Function WhenNoServerOfThePolicyAnswersTheManagerIsOfflineAndSendsNothing() As Task
        ' Two closed ports, a 5-second timeout and an empty external address leave the manager no
        ' server that can answer.
        Dim policy As New AuthenticationServerManagerPolicy(New Logfile()) With {
            .FenrirexServerNames = {$"localhost:{ClosedPort()}", $"localhost:{ClosedPort()}"},
            .FenrirexServerAccessTimeout = TimeSpan.FromSeconds(5), .ExternalAccessServerAddress = ""}
        Dim manager As New AuthenticationServerManager(policy, Nothing)

        ' The targets are expected to be the policy's names, exactly as given and in the same
        ' order.
        Assert.Equal(policy.FenrirexServerNames, manager.GetTargetFenrirexServerNames())
        Assert.Equal(AuthenticationServerStatus.Offline, Await manager.GetStatusAsync())
        ' Offline, nothing is sent, and the response carries NoContent instead of a network error.
        Dim response = Await manager.GetDataFromServerAsync("GetServerVersion")
        Assert.False(response.Success)
        Assert.Equal(HttpStatusCode.NoContent, response.StatusCode)
    End Function

    ' Offline, the challenge's address is the older handler's; a policy without a port gives a
    ' server its scheme's default port.
    <Fact>
    Public Async Function OfflineTheTokenUrlIsTheHandlersAndNoPortMeansTheDefaultOne() As Task
        Dim policy As New AuthenticationServerManagerPolicy(New Logfile()) With {
            .FenrirexServerNames = {$"localhost:{ClosedPort()}"}, .FenrirexServerAccessTimeout = TimeSpan.FromSeconds(5), .ExternalAccessServerAddress = ""}
        Dim manager As New AuthenticationServerManager(policy, Nothing)

        ' Compared with the earlier call that gave "&format=txt", passing False here is expected
        ' to leave the format parameter off.
        Assert.Equal("GetToken.ashx?type=pinpass", Await manager.GetTokenUrlAsync(ApplicationProviderLibraries.PinPass, False))
        ' With no port in the name, the address is expected to carry no port, so https falls back
        ' to its default.
        Assert.Equal("https://fenrirex.test/Services/", manager.GetServiceAddress(AuthenticationServerType.WebService, "fenrirex.test"))
    End Function

    <Fact>
    Public Sub ServerResponseReadsTheServersXmlAnswer()
        ' The answer wraps the value in a string element of the tempuri.org namespace, with {0} as
        ' the place for the value.
        Dim answer = "<?xml version=""1.0"" encoding=""utf-8""?><string xmlns=""http://tempuri.org/"">{0}</string>"
        Dim response As New ServerResponse With {.Success = True, .StatusCode = HttpStatusCode.OK, .Result = String.Format(answer, "True,False")}
        Assert.Equal("True,False", response.ParseResult())

        response.Result = String.Format(answer, "succeeded")
        ' The word "succeeded" inside the XML maps to Succeeded.
        Assert.Equal(LogonReturnCodes.Succeeded, response.ParseReturnCode())
        response.Success = False
        ' Once Success is False, ServiceNotAvailable is expected, whatever Result holds.
        Assert.Equal(LogonReturnCodes.ServiceNotAvailable, response.ParseReturnCode())
    End Sub

    <Fact>
    Public Sub ExchangeAgentSettingsComeFromItsKeyAndEachLogNameHasOneFile()
        ' A new GUID in "N" form, 32 hex digits with no hyphens, gives each run its own log
        ' folder.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "fenrirex-015-" & Guid.NewGuid().ToString("N"))
        Using agentSettings As New RegistryValues("SOFTWARE\Fenrirex\Exchange Agent",
                                 New Dictionary(Of String, Object) From {{"LoggingFolder", folder}, {"LoggingEnabled", 1}, {"DomainGCs", "GC1.example.com, gc1.example.com"}})
            Dim settings As New ProcessSettings(ProcessType.ExchangeAgent)
            Assert.Equal({"gc1.example.com"}, settings.DomainGCs)
            Assert.True(settings.LoggingEnabled)

            Singleton.Initialise(settings)
            ' Asking twice for the same log name must return the same Logfile instance.
            Dim log = Singleton.Instance().GetLogfile("Exchange-{0}.log")
            Assert.Same(log, Singleton.Instance().GetLogfile("Exchange-{0}.log"))
            log.AddText("written", True)
            Assert.Contains("written", IO.File.ReadAllText(log.LogFilePath))
            ' The {0} in the log name is expected to be filled with text that begins with the
            ' current year.
            Assert.StartsWith(IO.Path.Combine(folder, "Exchange-" & Date.Now.Year), log.LogFilePath)
        End Using
        ' The folder is deleted only after the Using block ends.
        IO.Directory.Delete(folder, True)
    End Sub

End Class
