Imports System.Net
Imports System.Net.Sockets
Imports Xunit

Public Class PlatformTests

    <Theory>
    <InlineData(200, "TRUE", True, "")>
    <InlineData(200, "false", False, "Unexpected response: false")>
    <InlineData(503, "", False, "Http Status Code: ServiceUnavailable Service Unavailable")>
    Public Sub ConnectionTestReadsTheServersAnswer(status As Integer, body As String, ok As Boolean, message As String)
        ' Binding port 0 lets the system choose a free port. The probe is stopped before
        ' HttpListener takes that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        ' HttpListener prefixes must end with "/".
        Dim url = $"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}/api/licence/test/"
        probe.Stop()
        Using listener As New HttpListener()
            listener.Prefixes.Add(url)
            listener.Start()
            ' Serves exactly one request in the background with the given status and body.
            Dim serve = Threading.Tasks.Task.Run(Sub()
                                                     Dim context = listener.GetContext()
                                                     context.Response.StatusCode = status
                                                     Dim bytes = Text.Encoding.UTF8.GetBytes(body)
                                                     context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                                     context.Response.Close()
                                                 End Sub)
            ' The body "TRUE" succeeds with no message; any other body, or a non-success status,
            ' gives False and a message built from the body or the status.
            Assert.Equal(Tuple.Create(ok, message), HttpUtil.Create(False, New Logfile()).TestConnection(url, 10))
            ' Waits for the served request to finish before the listener is disposed.
            serve.Wait()
        End Using
    End Sub

    <Fact>
    Public Sub APlainClientFactoryIsNeverAProxiedOne()
        Dim proxied = HttpUtil.Create("proxy.fenrirex.test", 8080, True, True)
        ' The plain factory must be a different instance from the proxied one.
        Assert.NotSame(proxied, HttpUtil.Create(True, True))
    End Sub

    Private Shared Function Entry(aaguid As String, description As String) As String
        ' Doubled braces in the interpolated string produce literal JSON braces.
        Return $"{{""aaguid"": ""{aaguid}"", ""metadataStatement"": {{""description"": ""{description}""}}}}"
    End Function

    <Fact>
    Public Sub SecurityKeysComeFromTheNewerListPlusTheCustomList()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "fido-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        ' Two entries share the description "Twin Key", so their names must be told apart.
        IO.File.WriteAllText(IO.Path.Combine(folder, MetaData.FidoMetadataFileName), "{""no"": 5, ""entries"": [" &
            Entry("d8522d9f-575b-4866-88a9-ba99fa02f35b", "Bio Key") & "," & Entry("11111111-2222-3333-4444-555555555555", "Twin Key") & "," &
            Entry("66666666-7777-8888-9999-000000000000", "Twin Key") & "]}")
        IO.File.WriteAllText(IO.Path.Combine(folder, MetaData.CustomFidoMetadataFileName), "{""no"": 1, ""entries"": [" & Entry("aaaaaaaa-bbbb-cccc-dddd-eeeeeeeeeeee", "House Key") & "]}")
        Dim settings As New Registry()
        ' Keeps the previous ProgramFolder so the Finally block can restore it, or delete the
        ' value if there was none.
        Dim previous = settings.GetValue("ProgramFolder", Microsoft.Win32.RegistryValueKind.String, Nothing)
        settings.SetValue("ProgramFolder", folder)
        Try
            Dim log As New Logfile()
            Dim bioKey = MetaData.GetSecurityKey("d8522d9f-575b-4866-88a9-ba99fa02f35b", log)
            Assert.Equal("Bio Key", bioKey.ToString())
            Assert.True(SecurityKey.SupportsBioEnrollment(bioKey.Guid))
            Assert.Equal("House Key", MetaData.GetSecurityKey(New Guid("aaaaaaaa-bbbb-cccc-dddd-eeeeeeeeeeee"), log).ToString())
            ' An authenticator reports its AAGUID as raw bytes in written order.
            Dim twin = MetaData.GetSecurityKey(New Byte() {&H11, &H11, &H11, &H11, &H22, &H22, &H33, &H33, &H44, &H44, &H55, &H55, &H55, &H55, &H55, &H55}, log)
            ' A description that more than one entry shares gets the GUID appended to the name.
            Assert.Equal("Twin Key (11111111-2222-3333-4444-555555555555)", twin.ToString())
            Assert.False(SecurityKey.SupportsBioEnrollment(twin.Guid))
            ' An unknown AAGUID yields an empty key rather than an exception.
            Assert.True(MetaData.GetSecurityKey(Guid.NewGuid(), log).IsEmpty())
        Finally
            If previous Is Nothing Then settings.DeleteValue("ProgramFolder") Else settings.SetValue("ProgramFolder", previous)
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub NonGregorianCulturesAreReplacedForNewThreads()
        Dim thread = Threading.Thread.CurrentThread
        Dim culture = thread.CurrentCulture, uiCulture = thread.CurrentUICulture
        Try
            ' With a Gregorian culture, SetGregorianCalendar leaves the default thread culture
            ' unset.
            thread.CurrentCulture = New Globalization.CultureInfo("en-US")
            Calendar.SetGregorianCalendar(New Logfile())
            Assert.Null(Globalization.CultureInfo.DefaultThreadCurrentCulture)
            ' Thai dates run on the Buddhist calendar.
            thread.CurrentCulture = New Globalization.CultureInfo("th-TH")
            thread.CurrentUICulture = New Globalization.CultureInfo("th-TH")
            Calendar.SetGregorianCalendar(New Logfile())
            Calendar.SetGregorianCalendarUI(New Logfile())
            ' After the Thai culture, new threads get a culture whose calendar is Gregorian, and
            ' their UI culture is en-GB.
            Assert.IsType(Of Globalization.GregorianCalendar)(Globalization.CultureInfo.DefaultThreadCurrentCulture.Calendar)
            Assert.Equal("en-GB", Globalization.CultureInfo.DefaultThreadCurrentUICulture.Name)
        Finally
            ' Clears the process-wide defaults so that other tests start new threads with the
            ' system culture.
            Globalization.CultureInfo.DefaultThreadCurrentCulture = Nothing
            Globalization.CultureInfo.DefaultThreadCurrentUICulture = Nothing
            thread.CurrentCulture = culture
            thread.CurrentUICulture = uiCulture
        End Try
    End Sub

End Class
