Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Fenrirex.Core
Imports Xunit

''' <summary>
''' The test classes share one collection, so they run one at a time against one service.
''' </summary>
<CollectionDefinition("WinDLA")>
Public Class WinDLACollection
    Implements ICollectionFixture(Of WinDLAMachine)
End Class

''' <summary>
''' A desktop of the older agent on a directory that a legacy (4.x) server provisioned: a run folder
''' of this test project (Mono's registry, the agent's caches and logs), the directory's global
''' settings as the console's wizards make them where there are none yet (the directory is the one
''' tools/directory.sh runs), and a PinGrid user whose blobs the legacy server wrote (its protected
''' ones under the default key). Online and Offline run the service as the README does (windla.sh),
''' reading the directory itself (UseLegacyFenrirexServers): online (the one server named
''' localhost, which the agent takes without asking it) or offline (a server where nothing
''' listens), with safe-mode logons enabled; OnServer runs it on windla.sh's own policy.
''' </summary>
Public Class WinDLAMachine
    Implements IDisposable

    Friend Const Account = "windla-user"
    Friend Shared ReadOnly Domain As String = Environ("FENRIREX_AD_NETBIOS")
    ''' <summary>The user's pattern on an 8 by 8 grid: the diagonal.</summary>
    Friend Const Pattern = "1,10,19,28,37,46,55,64"
    Friend Const Seed = "0f8fad5b-d9cb-469f-a165-70867728950e"
    Friend Const Password = "WinDLA-Pass-1"

    ''' <summary>This test project's build folder (the runner's own domain has another base folder).</summary>
    Private Shared ReadOnly Folder As String = Path.GetDirectoryName(GetType(WinDLAMachine).Assembly.Location)
    Friend ReadOnly Checkout As String = Path.GetFullPath(Path.Combine(Folder, "../../../../.."))
    Private ReadOnly _log As New Logfile()

    Public Sub New()
        Dim run = Path.Combine(Folder, "run")
        If Directory.Exists(run) Then Directory.Delete(run, True)
        Directory.CreateDirectory(run)
        Environment.SetEnvironmentVariable("FENRIREX_RUN", run)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(run, "registry"))
        ' The service's event log is under the run folder too (tools/env.sh).
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(run, "eventlog"))
        Shell("tools/certificate.sh")
        SetUpDirectory()
        AddLegacyUser()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _nudge.Dispose()
        [Stop]()
    End Sub

    Friend Shared ReadOnly Property User As String
        Get
            Return Domain & "\" & Account
        End Get
    End Property

    ''' <summary>The digits the user reads off the grid the agent draws now.</summary>
    Friend Function Passcode() As String
        Dim cap = PinGrid.Engine.GenerateCAP(8, PinGrid.Engine.GetMessage(Now, Nothing, _log), Seed, _log)
        Return String.Concat(Pattern.Split(","c).Select(Function(cell) cap(CInt(cell) - 1)))
    End Function

    ''' <summary>The service running online, started where it runs otherwise.</summary>
    Friend Sub Online()
        If _running <> "online" Then Start(True)
    End Sub

    ''' <summary>
    ''' The service reading the web service's API: online as windla.sh points it where no policy
    ''' names a server (the site on this machine at $FENRIREX_HTTPS_PORT), or offline.
    ''' </summary>
    Friend Sub OnServer(Optional online As Boolean = True)
        If _running <> "server " & online Then Start(online, True)
    End Sub

    ''' <summary>The service running offline, after it cached the user while online.</summary>
    Friend Sub Offline()
        If _running = "offline" Then Return
        If Not _cached Then
            Online() ' which reads the user, and so caches it
            _cached = True
        End If
        Start(False)
    End Sub

    ''' <summary>
    ''' Mono's WCF TCP listener misses a connection that comes in as it goes back to accepting, and
    ''' that caller waits until another connects (or for the binding's 23 minutes). While the service
    ''' runs, a call every 2 seconds lets such a caller in.
    ''' </summary>
    Private ReadOnly _nudge As New Threading.Timer(Sub() If _started Then Call New WinDLACOM().ServiceOperational(), Nothing, 2000, 2000)

    Friend Sub [Stop]()
        _started = False
        Shell("023_FenrirexWinDLAService/windla.sh stop")
        _running = Nothing
    End Sub

    Private _running As String
    Private _started As Boolean
    Private _gridSize As Integer
    Private _cached As Boolean

    Private Sub Start(online As Boolean, Optional webApi As Boolean = False)
        [Stop]()
        Dim unused As New TcpListener(IPAddress.Loopback, 0)
        unused.Start()
        unused.Stop()
        Using policy = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Policies\Fenrirex\WinDLA")
            If online AndAlso webApi Then
                For Each name In {"UseLegacyFenrirexServers", "FenrirexServerNames", "FenrirexServerPort"}
                    policy.DeleteValue(name, False)
                Next
            Else
                policy.SetValue("UseLegacyFenrirexServers", If(webApi, 0, 1))
                policy.SetValue("FenrirexServerNames", If(online, "localhost", "127.0.0.1"))
                policy.SetValue("FenrirexServerPort", CType(unused.LocalEndpoint, IPEndPoint).Port.ToString())
            End If
            policy.SetValue("EnableOTPinSafeMode", 1)
            policy.Flush()
        End Using
        Dim opened = HostOpenings()
        Shell("023_FenrirexWinDLAService/windla.sh start")
        _started = True
        ' ServiceOperational answers 1 from the service; the COM class's own fallback is 0. Mono's
        ' WCF may leave a call unanswered that comes in while the host opens: the first is made once
        ' the service logs its host open, and one not answered in 10 seconds is made again.
        Dim started = Stopwatch.StartNew()
        While HostOpenings() = opened OrElse Not Answers(Function(bridge) bridge.ServiceOperational() = 1)
            If started.Elapsed > TimeSpan.FromSeconds(90) Then Throw New TimeoutException("The WinDLA service did not open its endpoint.")
            Threading.Thread.Sleep(500)
        End While
        ' The directory sync beside the start has the settings unloaded while it reads them, and a
        ' user asked for meanwhile is neither read nor cached: online, the user is read once it ran.
        While online AndAlso Not webApi AndAlso Not Answers(Function(bridge) bridge.GetUserPatternChangeGridSize(User) = _gridSize)
            If started.Elapsed > TimeSpan.FromSeconds(90) Then Throw New TimeoutException("The WinDLA service did not read the user.")
            Threading.Thread.Sleep(500)
        End While
        _running = If(webApi, "server " & online, If(online, "online", "offline"))
    End Sub

    ''' <summary>
    ''' A call of the COM class, on a new object as each call opens its own channel. Mono's WCF TCP
    ''' listener now and then loses a connection it accepted, and the service never sees that call
    ''' (the nudge above does not bring it in): a call not answered in 30 seconds is made again. So
    ''' is one whose connection the service reset meanwhile, or whose answer Mono stopped waiting
    ''' for: the COM class logs that error on the call's thread and answers its own fallback.
    ''' </summary>
    Friend Shared Function Bridge(Of T)(method As Func(Of WinDLACOM, T)) As T
        For attempt = 1 To 3
            Dim answer = Threading.Tasks.Task.Run(Function()
                                                      Dim log As New FileInfo(Path.Combine(Logs, "WinDLACOM-" & Now.ToString("yyyyMMdd") & ".log"))
                                                      Dim logged = If(log.Exists, log.Length, 0)
                                                      Return Tuple.Create(method(New WinDLACOM()), ChannelFailed(log.FullName, logged))
                                                  End Function)
            If answer.Wait(30000) AndAlso Not answer.Result.Item2 Then Return answer.Result.Item1
        Next
        Throw New TimeoutException("The WinDLA service answered none of three calls.")
    End Function

    ''' <summary>The logging folder of the service and the COM class, which windla.sh sets.</summary>
    Private Shared ReadOnly Property Logs As String
        Get
            Return Path.Combine(Environ("FENRIREX_RUN"), "windla", "logs")
        End Get
    End Property

    ''' <summary>Whether the COM class logged in log, after offset and on this thread, that its channel failed.</summary>
    Private Shared Function ChannelFailed(log As String, offset As Long) As Boolean
        Using reader As New StreamReader(New FileStream(log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            reader.BaseStream.Seek(offset, SeekOrigin.Begin)
            Dim failed = $"[{Threading.Thread.CurrentThread.ManagedThreadId}] Error: System."
            Dim text = reader.ReadToEnd()
            Return text.Contains(failed & "IO.IOException") OrElse text.Contains(failed & "TimeoutException")
        End Using
    End Function

    Private Shared Function Answers(check As Func(Of WinDLACOM, Boolean)) As Boolean
        Dim answer = Threading.Tasks.Task.Run(Function() check(New WinDLACOM()))
        Return answer.Wait(10000) AndAlso answer.Result
    End Function

    Private Shared Function HostOpenings() As Integer
        If Not Directory.Exists(Logs) Then Return 0
        Return Directory.GetFiles(Logs, "WinDLAService-*.log").Sum(Function(log) File.ReadLines(log).Count(Function(line) line.Contains("ServiceHost opened successfully")))
    End Function

    Private Sub Shell(command As String)
        Using script = Process.Start(New ProcessStartInfo("bash", "-c """ & command & """") With {.WorkingDirectory = Checkout, .UseShellExecute = False})
            script.WaitForExit()
            If script.ExitCode <> 0 Then Throw New InvalidOperationException(command & " failed")
        End Using
    End Sub

    ''' <summary>
    ''' What the console's directory and certificate wizards do on a directory that holds no
    ''' server certificate yet: the Fenrirex storage and the settings, with the server's
    ''' certificate and a key secured by it.
    ''' </summary>
    Private Shared Sub SetUpDirectory()
        Dim connection = Singleton.Instance().Connection
        Dim settings As New GlobalSettings()
        If connection.DirectoryConfigured() Then settings.Load()
        If String.IsNullOrEmpty(settings.FenrirexServerCertificate) Then
            If Not settings.LoadedBasic Then settings.LoadDefaultSettings()
            Using certificate As New AsymmetricCrypto()
                certificate.FromThumbprint(File.ReadAllText(Path.Combine(Environ("FENRIREX_RUN"), "server-certificate.thumbprint")).Trim())
                settings.FenrirexServerCertificate = certificate.GetBase64Cert(X509ContentType.Cert)
                settings.SecuredSymmetricKey = certificate.EncryptString(SymmetricCrypto.CreateEncryptionKeyString())
            End Using
            Dim output As New StringBuilder()
            Assert.True(connection.InitialiseDirectory(Environ("FENRIREX_AD_DOMAIN"), settings, output), output.ToString())
        End If
    End Sub

    ''' <summary>
    ''' The account made afresh (enabled, with a password), with the blobs a legacy server wrote on it: enabled for PinGrid on
    ''' an 8 by 8 grid (or another size), its pattern hashed with the directory's salt at the settings' level.
    ''' </summary>
    Friend Sub AddLegacyUser(Optional gridSize As Integer = 8)
        _gridSize = gridSize
        Dim domainDn = String.Join(",", Environ("FENRIREX_AD_DOMAIN").Split("."c).Select(Function(part) "DC=" & part))
        Dim path = $"LDAP://{Environ("FENRIREX_LDAP_SERVER")}/CN={Account},CN=Users,{domainDn}"
        If DirectoryServices.DirectoryEntry.Exists(path) Then
            Using existing As New DirectoryServices.DirectoryEntry(path)
                existing.DeleteTree()
            End Using
        End If
        Dim settings = Singleton.Instance().GetGlobalSettingsNoCache()
        Dim hash = PinGrid.Engine.GetMIPHash(Pattern, settings.GlobalSalt, If(settings.PinGridHASHLevel = 0, 4, settings.PinGridHASHLevel), _log)
        Dim today = Date.UtcNow.AddDays(-1).ToString("dd/MM/yyyy")
        Using users As New DirectoryServices.DirectoryEntry($"LDAP://CN=Users,{domainDn}"), entry = users.Children.Add("CN=" & Account, "user")
            entry.Properties("sAMAccountName").Value = Account
            entry.Properties("userPrincipalName").Value = Account & "@" & Environ("FENRIREX_AD_DOMAIN")
            For Each blob In {$"FenrirexCoreUser:<FenrirexLDAP><Enabled>True</Enabled><APL>1</APL><ValidFrom>{today}</ValidFrom><ValidTo>31/12/9998</ValidTo></FenrirexLDAP>",
                              "FenrirexCoreUserProtected:" & SymmetricCrypto.EncryptCompressed($"<FenrirexLDAP><UserSeed>{Seed}</UserSeed></FenrirexLDAP>", "FenrirexSecret"),
                              "FenrirexPinGridUser:<FenrirexLDAP><PinGridEnable2FA>False</PinGridEnable2FA><PinGridRequire2FA>False</PinGridRequire2FA></FenrirexLDAP>",
                              "FenrirexPinGridUserProtected:" & SymmetricCrypto.EncryptCompressed($"<FenrirexLDAP><PinGridMIP>{hash}</PinGridMIP><PinGridMIPCreationDate>{today}</PinGridMIPCreationDate><PinGridMatrixNumberOfSquares>{gridSize}</PinGridMatrixNumberOfSquares></FenrirexLDAP>", "FenrirexSecret")}
                entry.Properties("carLicense").Add(blob)
            Next
            entry.CommitChanges()
            entry.Invoke("SetPassword", Password)
            entry.Properties("userAccountControl").Value = &H200
            entry.CommitChanges()
        End Using
    End Sub

End Class
